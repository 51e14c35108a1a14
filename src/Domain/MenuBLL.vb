Namespace Cylaza.Sysatro.CAS.Domain

    Public Class MenuBLL

        ''' <summary>
        ''' One row, with CMENU_UNIQUEID, for each menu right the user holds in that module and
        ''' hospital.
        ''' </summary>
        Public Function GetUserMenuData(ByVal HoCode As Object, ByVal UserCode As Object, ByVal UserName As Object, ByVal ModuleCode As String, ByVal unused1 As String, ByVal unused2 As String) As DataTable
            Return GetDataTable("SELECT cmenu_uniqueid FROM menuright WHERE ho_code = @p0 AND us_code = @p1 AND module = @p2", HoCode, UserCode, ModuleCode)
        End Function

    End Class

End Namespace

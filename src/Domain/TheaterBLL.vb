Namespace Cylaza.Sysatro.CAS.Domain

    Public Class TheaterBLL

        ''' <summary>
        ''' The hospital's doctors of the type (speciality) whose name contains the search.
        ''' </summary>
        Public Function GetDoctorsListByType(ByVal DocType As String, ByVal HoCode As Object, ByVal search As String, ByVal unused As String) As DataTable
            Return GetDataTable("SELECT doc_name, do_code FROM doctor WHERE doc_type = @p0 AND (@p1 = '' OR ho_code = @p1) AND strpos(upper(doc_name), upper(@p2)) > 0 ORDER BY doc_name", DocType, Convert.ToString(HoCode), search)
        End Function

    End Class

End Namespace

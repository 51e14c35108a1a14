Namespace Cylaza.Sysatro.CAS.Domain

    Public Class InPatientBLL

        ''' <summary>
        ''' The patient's in-patient diagnoses, newest first.
        ''' </summary>
        Public Function GetNSDiagnosisList(ByVal PtNo As String) As DataTable
            Return LabResultBLL.GetDiagnosis("IP", PtNo, "", "vsd_date")
        End Function

    End Class

End Namespace

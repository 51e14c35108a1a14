Namespace Cylaza.Sysatro.CAS.Domain

    Public Class PatientBLL

        ''' <summary>
        ''' The patient number as stored. The typed text is trimmed and upper-cased; digits alone
        ''' become the number of the patient whose stored number has those digits, leading zeros
        ''' aside (42 finds PT000042). Where no patient matches, the trimmed, upper-cased text.
        ''' </summary>
        Public Function PatientNumberConvert(ByVal typed As String) As String
            Dim number As String = typed.Trim().ToUpper()
            If number.Length > 0 AndAlso number.All(AddressOf Char.IsDigit) Then
                Dim dt As DataTable = GetDataTable("SELECT pt_no FROM patient WHERE ltrim(regexp_replace(pt_no, '[^0-9]', '', 'g'), '0') = ltrim(@p0, '0') ORDER BY pt_no", number)
                If dt.Rows.Count > 0 Then Return dt.Rows(0)("pt_no").ToString()
            End If
            Return number
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Builds one parameterised query on the multihospital table from a Criteria's conditions and
    ''' returns the matching rows.
    ''' </summary>
    Public Class MultiHospitalBLL

        ''' <summary>
        ''' The group's hospitals (MultiHospitalName, MH_Code) that meet every criterion.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal oCriteria As Criteria) As DataTable
            ' Maps each criterion's field name, ignoring case, to its column. A field not listed
            ' raises KeyNotFoundException.
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"MultiHospitalName", "mhc_desc"}, {"MH_Code", "mh_code"}}
            ' WHERE TRUE lets every criterion append " AND ..." without treating the first
            ' condition differently.
            Dim sql As String = "SELECT mhc_desc AS multihospitalname, mh_code FROM multihospital WHERE TRUE"
            Dim values As New List(Of Object)
            For Each item As String() In oCriteria.Items
                If item(1).ToUpper() = "LIKE" Then
                    ' The parameter number is the count of values bound so far, so the first
                    ' criterion uses @p0, the second @p1, and so on.
                    sql &= " AND strpos(upper(" & columns(item(0)) & "), upper(@p" & values.Count & ")) > 0"
                Else
                    sql &= " AND " & columns(item(0)) & " " & item(1) & " @p" & values.Count
                End If
                values.Add(item(2))
            Next
            Return GetDataTable(sql & " ORDER BY mhc_desc", values.ToArray())
        End Function

    End Class

End Namespace

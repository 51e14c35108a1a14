' Partial page class that answers asynchronous requests from a lab results screen by building HTML
' fragments and writing them straight into the response. The diagnosis loader fetches three tables
' for one patient (inpatient, outpatient scoped by the session hospital code, and discharge
' summary) and renders each as a scrollable numbered table. The user lookup renders a clickable
' list of matching users. The two procedure loaders fetch bill lines limited to the procedure
' groups the session user holds for "LR", listing either distinct main procedures or the sub-items
' of one main code. Each method reads session values, and on error it logs or writes the message
' instead of raising.
#Region " Imports "

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.UI
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions

#End Region

Partial Class LRAjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Laboratory Page "

#Region " Populate Data"

    ''' <summary>
    ''' Writes one fragment holding three tables, each with the same six columns; IPNo plays no part
    ''' in the output.
    ''' </summary>
    Public Sub LR_LoadDiagnosis(Optional ByVal PtNo As String = "", Optional ByVal IPNo As String = "")
        Dim GenFunction As New GenFunction
        Try
            Dim dtbDiagnosis As New DataTable
            Dim dtbDiagnosisOP As New DataTable
            Dim dtbDiagnosisSummary As New DataTable
            Dim BizLayer As New InPatientBLL
            Dim strResult As New System.Text.StringBuilder
            Dim Count As Integer = 0
            Dim CountOP As Integer = 0
            ' Len returns 0 for both an empty string and Nothing, so either value skips all three
            ' lookups.
            If Len(PtNo) > 0 Then
                dtbDiagnosis = BizLayer.GetNSDiagnosisList(PtNo)
                dtbDiagnosisOP = (New LabResultBLL).GetOPDiagnosis(PtNo, Session("HoCode"))
                dtbDiagnosisSummary = (New LabResultBLL).GetDischargeSummaryDiagnosis(PtNo)
            Else
                ' Only the inpatient table becomes Nothing; the outpatient and summary tables stay
                ' as new empty tables, so their row counts below read zero rather than failing on
                ' a null reference.
                dtbDiagnosis = Nothing
            End If

            strResult.AppendLine("<div class='SubText'>IP Diagnosis Details</div>  ")
            ' This 500px wrapper stays open around all three sections and is closed only after the
            ' discharge summary table.
            strResult.AppendLine("<div style='height:500px;'>  ")
            strResult.AppendLine("<div style='height:150px;overflow:auto;'>  ")
            strResult.AppendLine("<table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tbldiagnosisListIP'>  ")
            strResult.AppendLine("    <thead>")
            strResult.AppendLine("      <tr> ")
            strResult.AppendLine("        <th><b>SI#</b></th>  ")
            strResult.AppendLine("        <th><b>Doctor</b></th>")
            strResult.AppendLine("        <th><b>Diagnosis</b></th>")
            strResult.AppendLine("        <th><b>ICD Code</b></th>")
            strResult.AppendLine("        <th><b>Status</b></th>")
            strResult.AppendLine("        <th><b>Date</b></th>  ")
            strResult.AppendLine("      </tr>                ")
            strResult.AppendLine("     </thead>              ")
            strResult.AppendLine("     <tbody>")

            ' The IsNothing test covers the empty patient number case set above.
            If Not IsNothing(dtbDiagnosis) AndAlso dtbDiagnosis.Rows.Count > 0 Then
                For Each Row As DataRow In dtbDiagnosis.Select
                    Count = Count + 1
                    strResult.AppendLine("      <tr> ")
                    ' Count gives a 1-based serial number, so the third row shows 3.
                    strResult.AppendLine("<td>" & Count & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("DOCNAME"))) & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("DIAGNOSIS"))) & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("ICD_CODE"))) & "</td>")
                    ' STATUS maps DBNull to a blank cell, 1 to Primary and any other value, such
                    ' as 0 or 2, to Secondary.
                    If IsDBNull(Row("STATUS")) Then
                        strResult.AppendLine("<td></td>")
                    ElseIf Row("STATUS") = 1 Then
                        strResult.AppendLine("<td>Primary</td>")
                    Else
                        strResult.AppendLine("<td>Secondary</td>")
                    End If
                    ' Dates render day first with two-digit day and month and a four-digit year; a
                    ' null date leaves the cell empty.
                    strResult.AppendLine("<td>" & If(Not IsDBNull(Row("VSD_DATE")), GenFunction.GetDateString(Row("VSD_DATE"), "dd/MM/yyyy"), "") & "</td>")
                    strResult.AppendLine("</tr>")

                Next
            End If
            ' Count is still 0 when the table was Nothing or had no rows, so a single placeholder
            ' row spanning all six columns keeps the table from being blank.
            If Count = 0 Then
                strResult.AppendLine("<tr style='cursor:default'>")
                strResult.AppendLine("<td colspan='6' style='text-align:left'>No Data Found !</td>")
                strResult.AppendLine("</tr>")
            End If

            strResult.AppendLine("        </tbody></table>")
            strResult.AppendLine("</div>")


            strResult.AppendLine("<div class='SubText'>OP Diagnosis Details</div>  ")
            strResult.AppendLine("<div style='height:150px; overflow:auto;'>  ")
            strResult.AppendLine("<table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tbldiagnosisListOP'>  ")
            strResult.AppendLine("    <thead>")
            strResult.AppendLine("      <tr> ")
            strResult.AppendLine("        <th><b>SI#</b></th>  ")
            strResult.AppendLine("        <th><b>Doctor</b></th>")
            strResult.AppendLine("        <th><b>Diagnosis</b></th>")
            strResult.AppendLine("        <th><b>ICD Code</b></th>")
            strResult.AppendLine("        <th><b>Status</b></th>")
            strResult.AppendLine("        <th><b>Date</b></th>  ")
            strResult.AppendLine("      </tr>                ")
            strResult.AppendLine("     </thead>              ")
            strResult.AppendLine("     <tbody>")
            ' No null check here; the empty-patient path relies on the new, empty table created
            ' above.
            If dtbDiagnosisOP.Rows.Count > 0 Then
                For Each Row As DataRow In dtbDiagnosisOP.Select
                    CountOP = CountOP + 1
                    strResult.AppendLine("      <tr> ")
                    strResult.AppendLine("<td>" & CountOP & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("DOCNAME"))) & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("DIAGNOSIS"))) & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("ICD_CODE"))) & "</td>")
                    If IsDBNull(Row("STATUS")) Then
                        strResult.AppendLine("<td></td>")
                    ElseIf Row("STATUS") = 1 Then
                        strResult.AppendLine("<td>Primary</td>")
                    Else
                        strResult.AppendLine("<td>Secondary</td>")
                    End If
                    strResult.AppendLine("<td>" & If(Not IsDBNull(Row("VSD_DATE")), GenFunction.GetDateString(Row("VSD_DATE"), "dd/MM/yyyy"), "") & "</td>")
                    strResult.AppendLine("</tr>")

                Next
            End If

            ' The outpatient section keeps its own counter, so its numbering starts at 1
            ' independently of the inpatient list.
            If CountOP = 0 Then
                strResult.AppendLine("<tr style='cursor:default'>")
                strResult.AppendLine("<td colspan='6' style='text-align:left'>No Data Found !</td>")
                strResult.AppendLine("</tr>")
            End If
            strResult.AppendLine("        </tbody></table></div>")

            strResult.AppendLine("<div class='SubText'>Discharge Summary</div>  ")
            strResult.AppendLine("<div style='height:150px; overflow:auto;'>  ")
            strResult.AppendLine("<table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tbldiagnosisListSummary'>  ")
            strResult.AppendLine("    <thead>")
            strResult.AppendLine("      <tr> ")
            strResult.AppendLine("        <th><b>SI#</b></th>  ")
            strResult.AppendLine("        <th><b>Doctor</b></th>")
            strResult.AppendLine("        <th><b>Diagnosis</b></th>")
            strResult.AppendLine("        <th><b>ICD Code</b></th>")
            strResult.AppendLine("        <th><b>Status</b></th>")
            strResult.AppendLine("        <th><b>Date</b></th>  ")
            strResult.AppendLine("      </tr>                ")
            strResult.AppendLine("     </thead>              ")
            strResult.AppendLine("     <tbody>")
            ' Resetting Count restarts summary numbering at 1; without it, a patient with four
            ' inpatient rows would see the summary start at 5 and the empty-table check below
            ' would never fire once the inpatient list had rows.
            Count = 0
            If dtbDiagnosisSummary.Rows.Count > 0 Then
                For Each Row As DataRow In dtbDiagnosisSummary.Select
                    Count = Count + 1
                    strResult.AppendLine("      <tr> ")
                    strResult.AppendLine("<td>" & Count & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("DOCNAME"))) & "</td>")
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("DIAGNOSIS"))) & "</td>")
                    ' The summary reads icd_code and DiagDate instead of ICD_CODE and VSD_DATE;
                    ' DataRow lookup by name ignores case when no two columns differ only by case.
                    strResult.AppendLine("<td>" & HttpUtility.HtmlEncode(Convert.ToString(Row("icd_code"))) & "</td>")
                    If IsDBNull(Row("STATUS")) Then
                        strResult.AppendLine("<td></td>")
                    ElseIf Row("STATUS") = 1 Then
                        strResult.AppendLine("<td>Primary</td>")
                    Else
                        strResult.AppendLine("<td>Secondary</td>")
                    End If
                    strResult.AppendLine("<td>" & If(Not IsDBNull(Row("DiagDate")), GenFunction.GetDateString(Row("DiagDate"), "dd/MM/yyyy"), "") & "</td>")
                    strResult.AppendLine("</tr>")

                Next
            End If

            If Count = 0 Then
                strResult.AppendLine("<tr style='cursor:default'>")
                strResult.AppendLine("<td colspan='6' style='text-align:left'>No Data Found !</td>")
                strResult.AppendLine("</tr>")
            End If
            strResult.AppendLine("        </tbody></table></div>")
            strResult.AppendLine("</div>  ")
            ' The whole fragment is written once here, so an exception at any earlier step sends
            ' nothing to the client.
            Response.Write(strResult.ToString)

        Catch ex As Exception
            ' The log entry carries the method name, the message and the raw request URL for
            ' tracing which call failed.
            GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Searches users by Searchval and writes an unordered list whose items call the client-side
    ''' InsertEditUsers with the user's name and code.
    ''' </summary>
    Private Sub LR_EditUsers(Optional ByVal Searchval As String = "")
        Dim dtbUsers As New DataTable
        Dim BizLayer As New LabResultBLL
        Try
            dtbUsers = BizLayer.GetEditUsers(Searchval)
            Dim strResult As New System.Text.StringBuilder
            If dtbUsers.Rows.Count > 0 Then
                strResult.AppendLine("<Ul>")
                For Each Row As DataRow In dtbUsers.Rows
                    ' The default argument is an empty string, so this branch runs only when
                    ' Nothing is passed; the first row's name then becomes the highlight term for
                    ' every later row.
                    If IsNothing(Searchval) Then
                        Searchval = Row("USC_NAME").ToString
                    End If
                    ' Name and code are escaped for a JavaScript string literal first and then for
                    ' the HTML attribute, so quotes in either value cannot end the onclick handler
                    ' early.
                    strResult.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertEditUsers('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(Row("USC_NAME")))) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(Row("US_CODE")))) & "');"">" & HighlightMatch(Row("USC_NAME").ToString, Searchval) & "</a></li>")
                Next
                strResult.AppendLine("</Ul>")
            Else
                ' An empty result still returns a list, holding one red item, so the client always
                ' receives the same list structure.
                strResult.AppendLine("<Ul>")
                strResult.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                strResult.AppendLine("</Ul>")
            End If
            Response.Write(strResult.ToString)
        Catch ex As Exception
            ' Unlike the other loaders, the encoded error message is sent to the client as the
            ' response body.
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub



#End Region

#Region "Samples List View"

    ''' <summary>
    ''' Writes a numbered list of the distinct main procedures on a bill, limited to the user's
    ''' procedure groups.
    ''' </summary>
    Public Sub LR_LoadProcedures(ByVal BillNo As String, Optional ByVal BillSlno As String = "")
        Dim GenFunction As New GenFunction
        Dim Count As Integer = 0
        Try
            Dim dtbSelectedProcedures As New DataTable
            Dim bizLayer As New SampleCollectionBLL
            Dim ProcGroupCodes As String = ""
            ' ProcGroupCodes starts empty, so this block runs on every call and builds the group
            ' filter from the session user's "LR" groups.
            If ProcGroupCodes.Trim.Length = 0 Then
                Dim dtbProcType As New DataTable
                Dim LabResultBL As New LabResultBLL
                dtbProcType = LabResultBL.GetProcedureGroups("LR", Session("UserCode"))

                If dtbProcType.Rows.Count > 0 Then
                    For Each dr As DataRow In dtbProcType.Select("", "PGC_DESC")
                        ' Builds a quoted, comma-separated list in PGC_DESC order, e.g. codes A
                        ' and B give "'A','B',"; the trailing comma is trimmed at the call below,
                        ' giving "'A','B'". With no groups, an empty string is passed.
                        ProcGroupCodes = ProcGroupCodes.Trim & "'" & dr("PG_CODE") & "',"
                    Next

                End If
            End If

            ' The sub-procedure loader makes this same call with "N" as the last argument in place
            ' of "Y".
            dtbSelectedProcedures = bizLayer.GetBillDetailsByBillNo(BillNo, BillSlno, Session("HoCode").ToString.Trim, ProcGroupCodes.TrimEnd(","), "Y")
            Dim strProc As New System.Text.StringBuilder
            ' With no rows, nothing is appended and an empty string is written.
            If Not IsNothing(dtbSelectedProcedures) And dtbSelectedProcedures.Rows.Count > 0 Then
                strProc.Append("<div  style='max-height:190px;overflow:auto;margin-top:5px'>")
                strProc.Append("<table style='width:100%'>")
                Dim DtMain As New DataTable
                ' ToTable with True keeps only distinct values of Main, so a main procedure
                ' appearing on several bill lines is listed once.
                DtMain = dtbSelectedProcedures.DefaultView.ToTable(True, "Main")

                For Each dr As DataRow In DtMain.Select
                    Count = Count + 1
                    strProc.Append("<tr>")
                    strProc.Append("<td style='padding-right:8px;vertical-align:top;border-bottom:1px solid rgb(230, 230, 230);color:gray'>" & Count & ".")
                    strProc.Append("</td><td style='vertical-align:top;border-bottom:1px solid rgb(230, 230, 230)'>")
                    ' StrConv with vbProperCase capitalises each word, e.g. "COMPLETE BLOOD COUNT"
                    ' becomes "Complete Blood Count", before HTML encoding.
                    strProc.Append(HttpUtility.HtmlEncode(StrConv(dr("Main"), vbProperCase)))
                    strProc.Append("</td></tr>")
                Next
                strProc.Append("</table>")
                strProc.Append("</div>")

            End If

            Response.Write(strProc.ToString)
        Catch ex As Exception
            GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a numbered list of the Sub values on bill lines whose PD_CODE equals MainPdcode,
    ''' using the same group filter as the main procedure loader.
    ''' </summary>
    Public Sub LR_LoadSubProcedures(ByVal BillNo As String, Optional ByVal BillSlno As String = "", Optional ByVal MainPdcode As String = "")
        Dim GenFunction As New GenFunction
        Dim Count As Integer = 0
        Try
            Dim dtbSelectedProcedures As New DataTable
            Dim bizLayer As New SampleCollectionBLL
            Dim ProcGroupCodes As String = ""
            ' As in the main loader, the empty start value makes the group lookup run on every
            ' call.
            If ProcGroupCodes.Trim.Length = 0 Then
                Dim dtbProcType As New DataTable
                Dim LabResultBL As New LabResultBLL
                dtbProcType = LabResultBL.GetProcedureGroups("LR", Session("UserCode"))

                If dtbProcType.Rows.Count > 0 Then
                    For Each dr As DataRow In dtbProcType.Select("", "PGC_DESC")
                        ProcGroupCodes = ProcGroupCodes.Trim & "'" & dr("PG_CODE") & "',"
                    Next

                End If
            End If

            dtbSelectedProcedures = bizLayer.GetBillDetailsByBillNo(BillNo, BillSlno, Session("HoCode").ToString.Trim, ProcGroupCodes.TrimEnd(","), "N")
            Dim strProc As New System.Text.StringBuilder
            If Not IsNothing(dtbSelectedProcedures) And dtbSelectedProcedures.Rows.Count > 0 Then
                strProc.Append("<div  style='max-height:190px;overflow:auto;margin-top:5px'>")
                strProc.Append("<table style='width:100%'>")

                ' Single quotes in MainPdcode are doubled so they cannot end the filter
                ' expression; an empty MainPdcode matches only rows whose PD_CODE is empty. If no
                ' row matches, an empty table shell is still written.
                For Each dr As DataRow In dtbSelectedProcedures.Select("PD_CODE='" & Replace(MainPdcode, "'", "''") & "'")
                    Count = Count + 1
                    strProc.Append("<tr>")
                    strProc.Append("<td style='padding-right:8px;vertical-align:top;border-bottom:1px solid rgb(230, 230, 230);color:gray'>" & Count & ".")
                    strProc.Append("</td><td style='vertical-align:top;border-bottom:1px solid rgb(230, 230, 230)'>")
                    ' Each sub-item is proper-cased and HTML-encoded the same way as the main
                    ' procedure names.
                    strProc.Append(HttpUtility.HtmlEncode(StrConv(dr("Sub"), vbProperCase)))
                    strProc.Append("</td></tr>")
                Next
                strProc.Append("</table>")
                strProc.Append("</div>")

            End If

            ' Nothing is appended when the bill has no rows, so the client receives an empty body.
            Response.Write(strProc.ToString)
        Catch ex As Exception
            ' Errors are only logged, so the client gets an empty response rather than a message.
            GenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


#End Region


#End Region

End Class

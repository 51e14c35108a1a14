' Answers lab-result lookup requests by asking LabResultBLL for one reference list at a time and
' writing a bare HTML <ul> fragment straight into the response. Each result row becomes a link
' whose script call passes that row's values to a client-side Insert… function. Every argument
' goes through JsArg, and the visible label goes through HighlightMatch so the search term is
' marked. Some queries are scoped by the HoCode and OutletCode session values. Depending on the
' method, failures are either logged through GenFunction, which leaves the body empty, or returned
' to the client as an HTML-encoded message.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

#Region "LR Worklist"
    Private Sub LR_WorkList(ByVal FromDate As String, Optional ByVal ToDate As String = "", Optional ByVal Type As String = "I", Optional ByVal Status As String = "All", Optional ByVal chkPending As String = "", Optional ByVal chkCompleted As String = "")

        Dim sb = New StringBuilder()


        Try

            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            ' Logs the running method's name (found by reflection), the exception message and the
            ' raw request URL, so a log entry can be matched to the query string that caused it.
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes each matching patient type as a link calling InsertPatientTypes(description, code).
    ''' An empty result still yields a one-item No Data Found list, so the client gets a &lt;ul&gt;
    ''' rather than an empty body.
    ''' </summary>
    Private Sub LR_PatientTypes(Optional ByVal Searchval As String = "")

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            dt = objDataBLL.GetPatientTypes(Searchval)
            If (dt.Rows.Count > 0) Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    ' The values sit inside a single-quoted JS string, inside a double-quoted
                    ' onclick attribute, which is why both pass through JsArg. The href is a void
                    ' call, so a click runs only the onclick.
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertPatientTypes('" & JsArg(dr.Item("ptc_desc")) & "','" & JsArg(dr.Item("pt_code")) & "');"">" & HighlightMatch(dr.Item("ptc_desc").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            ' Unlike the methods that log, this sends the exception message back to the caller. It
            ' is HTML-encoded so it renders as text inside the list area.
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
    Private Sub LR_WorkGroups(Optional ByVal Searchval As String = "")

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            ' Besides the search text, results are filtered by the session's HoCode and
            ' OutletCode, which are passed as stored, without conversion.
            dt = objDataBLL.GetWorkGroups(Session("HoCode"), Session("OutletCode"), Searchval)
            If (dt.Rows.Count > 0) Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertWorkGroups('" & JsArg(dr.Item("WGC_DESC")) & "','" & JsArg(dr.Item("WG_CODE")) & "');"">" & HighlightMatch(dr.Item("WGC_DESC").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
    Private Sub LR_GetDoctor(Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim objDataBLL As New LabResultBLL()
            ' Session("HoCode").ToString throws when the key is absent. That lands in the Catch,
            ' which logs the error and writes nothing to the response.
            dt = objDataBLL.GetDoctorList(sWord, Session("HoCode").ToString)
            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' Here the code comes first and the name second, the reverse of the
                    ' onclick-based lists. The whole call lives in href, which is where JsArg's
                    ' rewriting of % matters.
                    sb.AppendLine("<li><a href=""javascript:InsertDoctor('" & JsArg(dr("DO_CODE").ToString.Trim) & "','" & JsArg(dr.Item("DOC_NAME").ToString.Trim) & "');"">" & HighlightMatch(dr.Item("DOC_NAME").ToString, sWord) & "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Sub LR_NusringStation(Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim objDataBLL As New LabResultBLL()
            ' Follows the LR_GetDoctor pattern, passing the trimmed NS_CODE and then the trimmed
            ' description to InsertNursingStation.
            dt = objDataBLL.GetNursingStationList(sWord, Session("HoCode").ToString)
            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href=""javascript:InsertNursingStation('" & JsArg(dr("NS_CODE").ToString.Trim) & "','" & JsArg(dr.Item("NSC_DESC").ToString.Trim) & "');"">" & HighlightMatch(dr.Item("NSC_DESC").ToString, sWord) & "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Sub LR_SampleTypes(Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim objDataBLL As New LabResultBLL()
            ' Follows the LR_GetDoctor pattern again, with the code first and the description
            ' second.
            dt = objDataBLL.GetSampleTypes(sWord, Session("HoCode").ToString)
            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href=""javascript:InsertSampleTypes('" & JsArg(dr("SM_CODE").ToString.Trim) & "','" & JsArg(dr.Item("SMC_DESC").ToString.Trim) & "');"">" & HighlightMatch(dr.Item("SMC_DESC").ToString, sWord) & "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' There is no empty-result branch here. When nothing matches, an empty string is written
    ''' instead of a No Data Found item. The second argument to GetLabTechnician is always an empty
    ''' string.
    ''' </summary>
    Private Sub LR_LabTechnicians(Optional ByVal Searchval As String = "")

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            ' Note the argument order: the search text first, then the empty second argument,
            ' whereas the session-scoped lookups above take the search text first and HoCode
            ' second.
            dt = objDataBLL.GetLabTechnician(Searchval, "")
            If (dt.Rows.Count > 0) Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertTechnicians('" & JsArg(dr.Item("LTC_DESC")) & "','" & JsArg(dr.Item("LT_CODE")) & "');"">" & HighlightMatch(dr.Item("LTC_DESC").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
    Private Sub LR_GetGttDataForProcedure(PdCode As String, Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim objDataBLL As New LabResultBLL()
            ' PdCode limits the values to one procedure. NCH is passed to JsArg untrimmed, while
            ' NVL_DESC is trimmed first.
            dt = objDataBLL.GetGttDataForProcedure(PdCode, sWord)
            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href=""javascript:InsertData('" & JsArg(dr("NVL_DESC").ToString.Trim) & "','" & JsArg(dr("NCH")) & "');"">" & HighlightMatch(dr.Item("NVL_DESC").ToString, sWord) & "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Each item passes the same caller-supplied CtrlId as its second argument instead of a per-row
    ''' code. The client therefore receives the chosen unit together with that id.
    ''' </summary>
    Private Sub LR_GetProcedUnit(PdCode As String, Optional ByVal sWord As String = "", Optional ByVal CtrlId As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim objDataBLL As New LabResultBLL()
            dt = objDataBLL.GetProcedureUnits(PdCode, sWord)
            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' PDC_UNIT is used both as the inserted value and as the highlighted label, so
                    ' the unit text is the only per-row data.
                    sb.AppendLine("<li><a href=""javascript:InsertProcedure('" & JsArg(dr("PDC_UNIT").ToString.Trim) & "','" & JsArg(CtrlId) & "');"">" & HighlightMatch(dr.Item("PDC_UNIT").ToString, sWord) & "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString)
        Catch ex As Exception
            Dim objGenFunction As New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same shape as LR_PatientTypes: the description is passed before the code, and an empty
    ''' result gives a No Data Found item.
    ''' </summary>
    Private Sub LR_Specimens(Optional ByVal Searchval As String = "")

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            dt = objDataBLL.GetSpecimens(Searchval)
            If (dt.Rows.Count > 0) Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertSpecimens('" & JsArg(dr.Item("SMC_DESC")) & "','" & JsArg(dr.Item("SM_CODE")) & "');"">" & HighlightMatch(dr.Item("SMC_DESC").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
    Private Sub LR_Investigations(Optional ByVal Searchval As String = "")

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            dt = objDataBLL.GetInvestigations(Searchval)
            If (dt.Rows.Count > 0) Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    ' InsertInvestigations receives MIC_DESC and then MI_CODE, matching the
                    ' description-then-code order of the other onclick lists.
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertInvestigations('" & JsArg(dr.Item("MIC_DESC")) & "','" & JsArg(dr.Item("MI_CODE")) & "');"">" & HighlightMatch(dr.Item("MIC_DESC").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' rwNo defaults to 1. Being an Integer, it is concatenated without JsArg as the third argument
    ''' to InsertOrganismGroups, so each link carries that row number back to the client.
    ''' </summary>
    Private Sub LR_OrganismGroups(Optional ByVal Searchval As String = "", Optional ByVal rwNo As Integer = 1)

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            dt = objDataBLL.GetOrganismGroups(Searchval)
            If (dt.Rows.Count > 0) Then
                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertOrganismGroups('" & JsArg(dr.Item("ogc_desc")) & "','" & JsArg(dr.Item("OG_CODE")) & "','" & rwNo & "');"">" & HighlightMatch(dr.Item("ogc_desc").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Specimen narrows the growth values, and rwNo is passed back as the third script argument, as
    ''' in LR_OrganismGroups.
    ''' </summary>
    Private Sub LR_GrowthValues(Optional ByVal Searchval As String = "", Optional ByVal rwNo As Integer = 1, Optional ByVal Specimen As String = "")

        Dim objDataBLL As New LabResultBLL()
        Dim dt As New DataTable

        Dim sb = New StringBuilder()

        Try
            ' Each single quote in the search text is doubled before the lookup, so a'b becomes
            ' a''b. Highlighting below uses the unmodified Searchval, so the marked text matches
            ' what the user typed.
            dt = objDataBLL.GetGrowthValues(Searchval.Replace("'", "''"), Specimen)
            ' As in LR_LabTechnicians, an empty result writes an empty string, not a No Data Found
            ' item.
            If (dt.Rows.Count() > 0) Then

                sb.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGrowthValues('" & JsArg(dr.Item("GRC_DESC")) & "','" & JsArg(dr.Item("GR_CODE")) & "','" & rwNo & "');"">" & HighlightMatch(dr.Item("GRC_DESC").ToString, Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Makes a value usable as a single-quoted JS string inside an HTML attribute. Convert.ToString
    ''' turns Nothing or DBNull into an empty string. JavaScriptStringEncode escapes quotes,
    ''' backslashes and control characters. % becomes \x25 because the browser percent-decodes
    ''' javascript: URLs in href before running them, so a literal % could change the string.
    ''' HtmlAttributeEncode then protects the surrounding attribute quotes. Example: 50% becomes
    ''' 50\x25, and the script still sees 50%.
    ''' </summary>
    Private Shared Function JsArg(ByVal value As Object) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(value)).Replace("%", "\x25"))
    End Function

    ''' <summary>
    ''' An empty or null search term skips highlighting and returns the label HTML-encoded.
    ''' </summary>
    Private Shared Function HighlightMatch(ByVal text As String, ByVal searchText As String) As String
        If String.IsNullOrEmpty(searchText) Then Return HttpUtility.HtmlEncode(text)
        ' Regex.Escape makes the term match literally, so 1+1 becomes the pattern 1\+1. The
        ' three-argument overload also receives the raw term.
        Return HighlightMatch(text, Regex.Escape(searchText), searchText)
    End Function
End Class

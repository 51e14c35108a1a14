Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Web.Services.Description
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Text
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LRAjaxRequest : Inherits System.Web.UI.Page


    ''' <summary>
    ''' Fetches doctors of the given type for the session's HOCODE, filtered by Searchval, and
    ''' writes them as an HTML list whose items call InsertDoctors with the doctor's name and code.
    ''' With no rows it writes an empty string rather than a "not found" item.
    ''' </summary>
    Private Sub LR_SpecialityWiseDoctors(ByVal DocType As String, Optional ByVal Searchval As String = "")
        Dim _oTheaterBLL As New TheaterBLL
        Dim _theaterdt As New DataTable
        Dim sb As New StringBuilder
        Try
            _theaterdt = _oTheaterBLL.GetDoctorsListByType(DocType, HttpContext.Current.Session("HOCODE"), Searchval, "")
            If _theaterdt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each _row As DataRow In _theaterdt.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctors('" & JsArg(_row("DOC_NAME")) & "','" & JsArg(_row("DO_CODE")) & "');"">" &
                            HighlightMatch(_row("DOC_NAME").ToString(), Searchval) & "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString)
        Catch ex As Exception
            ' On any failure the response holds only the HTML-encoded exception message, because
            ' the single Response.Write at the end of the Try was never reached.
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Lists medicine categories matching sWord; each item's href calls InsertMedCategory with
    ''' code, description and alias. Unlike the doctor list, the opening and closing Ul are written
    ''' even when no row matches, wrapping a red "No Category Found" item.
    ''' </summary>
    Private Sub LR_ReagentGetMedCategory(Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sbSearchRes As New StringBuilder
        Try
            dt = New LabResultBLL().GetMedicineCategory(sWord)
            sbSearchRes.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each Dr As DataRow In dt.Rows
                    ' Single quotes in description and alias become \' so they cannot close the
                    ' JavaScript string literal inside the href; the code is only trimmed.
                    sbSearchRes.AppendLine("<li><a href=""javascript:InsertMedCategory('" & Dr("MC_CODE").ToString().Trim & "','" & Dr("MCC_DESC").ToString().Trim.Replace("'", "\'") & "','" &
                                          Dr("MCC_ALIAS").ToString().Trim.Replace("'", "\'") & "');"">" &
                        HighlightMatch(Dr("MCC_DESC").ToString, sWord) & "</a></li>")
                Next
            Else
                sbSearchRes.AppendLine("<li><a><span style='color:red'>No Category Found</span></a></li>")
            End If
            sbSearchRes.AppendLine("</Ul>")
            Response.Write(sbSearchRes.ToString)
        Catch ex As Exception
            ' Failures are only logged with method name, message and raw URL; this method then
            ' writes nothing to the response.
            Dim ObjGenFunction As New GenFunction
            ObjGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists outlet-wise medicines from ReagentGetMedListWROutlet; every item calls FillMedList
    ''' with the same seven values, while mode decides which column is shown and highlighted.
    ''' </summary>
    Private Sub LR_ReagentWROutletMedCategory(ByVal sword As String, ByVal Oucode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "")
        Dim oLRBLL As New LabResultBLL
        Dim dt As New DataTable
        Dim sSearchRes As New StringBuilder
        Try
            dt = oLRBLL.ReagentGetMedListWROutlet(sword, Oucode, mc_code, mode)
            If dt.Rows.Count > 0 Then
                sSearchRes.AppendLine("<Ul>")
                For Each Dr As DataRow In dt.Rows
                    ' Mode "AL" shows and highlights the alias (Itc_Alias); any other mode,
                    ' including the empty default, shows MedDesc.
                    If mode = "AL" Then
                        ' MedCode and MC_CODE go through Server.UrlEncode, so a space arrives in
                        ' FillMedList as "+", while the other five values go through JsArg.
                        sSearchRes.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:FillMedList('" & JsArg(Dr("MedDesc")) & "','" & Server.UrlEncode(Dr("MedCode")) & "','" & Server.UrlEncode(Dr("MC_CODE")) & "','" & JsArg(Dr("MCC_DESC")) & "','" & JsArg(Dr("Itc_Alias")) & "','" & JsArg(Dr("ITC_BREAKABLE")) & "','" & JsArg(Dr("ITN_BREAKQTY")) & "');"">" &
                                HighlightMatch(Dr("Itc_Alias").ToString(), sword) & "</a></li>")
                    Else
                        sSearchRes.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:FillMedList('" & JsArg(Dr("MedDesc")) & "','" & Server.UrlEncode(Dr("MedCode")) & "','" & Server.UrlEncode(Dr("MC_CODE")) & "','" & JsArg(Dr("MCC_DESC")) & "','" & JsArg(Dr("Itc_Alias")) & "','" & JsArg(Dr("ITC_BREAKABLE")) & "','" & JsArg(Dr("ITN_BREAKQTY")) & "');"">" &
                       HighlightMatch(Dr("MedDesc").ToString(), sword) & "</a></li>")
                    End If
                Next
                sSearchRes.AppendLine("</Ul>")
            Else
                sSearchRes.AppendLine("<Ul>")
                sSearchRes.AppendLine("<li><a><span style='color:red'>No Items Found </span></a></li>")
                sSearchRes.AppendLine("</Ul>")
            End If
            Response.Write(sSearchRes.ToString)
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub

End Class

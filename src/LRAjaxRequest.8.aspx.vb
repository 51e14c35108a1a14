Imports System.Web
Imports Telerik.Web.UI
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


    Private Sub LR_SpecialityWiseDoctors(ByVal DocType As String, Optional ByVal Searchval As String = "")
        Dim _oTheaterBLL As New TheaterBLL
        Dim _theaterdt As New DataTable
        Dim _sre As New StringBuilder
        Try
            _theaterdt = _oTheaterBLL.GetDoctorsListByType(DocType, HttpContext.Current.Session("HOCODE"), Searchval, "")
            If _theaterdt.Rows.Count > 0 Then
                _sre.AppendLine("<Ul>")
                For Each _row As DataRow In _theaterdt.Rows
                    _sre.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctors('" & _row("DOC_NAME") & "','" & _row("DO_CODE") & "');"">" &
                            Text.RegularExpressions.Regex.Replace(_row("DOC_NAME").ToString(), Text.RegularExpressions.Regex.Escape(Searchval), "<span style='color:red'>" + Searchval + "</span>", Text.RegularExpressions.RegexOptions.IgnoreCase) & "</a></li>")
                Next
                _sre.AppendLine("</Ul>")
            End If
            Response.Write(_sre.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    Private Sub LR_ReagentGetMedCategory(Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sbSearchRes As New StringBuilder
        sbSearchRes.Append("")
        Try
            dt = New LabResultBLL().GetMedicineCategory(sWord)
            sbSearchRes.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each Dr As DataRow In dt.Rows
                    sbSearchRes.AppendLine("<li><a href=""javascript:InsertMedCategory('" & Dr("MC_CODE").ToString().Trim & "','" & Dr("MCC_DESC").ToString().Trim.Replace("'", "\'") & "','" &
                                          Dr("MCC_ALIAS").ToString().Trim.Replace("'", "\'") & "');"">" &
                        System.Text.RegularExpressions.Regex.Replace(Dr("MCC_DESC").ToString, System.Text.RegularExpressions.Regex.Escape(sWord), "<span style='color:red'>" + sWord + "</span>",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase) & "</a></li>")
                Next
            Else
                sbSearchRes.AppendLine("<li><a><span style='color:red'>No Category Found</span></a><li>")
            End If
            sbSearchRes.AppendLine("</Ul>")
            Response.Write(sbSearchRes.ToString)
        Catch ex As Exception
            Dim ObjGenFunction As New GenFunction
            ObjGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    Private Sub LR_ReagentWROutletMedCategory(ByVal sword As String, ByVal Oucode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "")
        Dim oLRBLL As New LabResultBLL
        Dim dt As New DataTable
        Dim sSearchRes As New StringBuilder
        Try
            Dim cnt As String = 0
            dt = oLRBLL.ReagentGetMedListWROutlet(sword, Oucode, mc_code, mode)
            If dt.Rows.Count > 0 Then
                sSearchRes.AppendLine("<Ul>")
                For Each Dr As DataRow In dt.Rows
                    If mode = "AL" Then
                        sSearchRes.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:FillMedList('" & Dr("MedDesc") & "','" & Server.UrlEncode(Dr("MedCode")) & "','" & Server.UrlEncode(Dr("MC_CODE")) & "','" & Dr("MCC_DESC") & "','" & Dr("Itc_Alias") & "','" & Dr("ITC_BREAKABLE") & "','" & Dr("ITN_BREAKQTY") & "');"">" &
                                Text.RegularExpressions.Regex.Replace(Dr("Itc_Alias").ToString(), Text.RegularExpressions.Regex.Escape(sword), "<span style='color:red'>" + sword + "</span>", Text.RegularExpressions.RegexOptions.IgnoreCase) & "</a></li>")
                    Else
                        sSearchRes.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:FillMedList('" & Dr("MedDesc") & "','" & Server.UrlEncode(Dr("MedCode")) & "','" & Server.UrlEncode(Dr("MC_CODE")) & "','" & Dr("MCC_DESC") & "','" & Dr("Itc_Alias") & "','" & Dr("ITC_BREAKABLE") & "','" & Dr("ITN_BREAKQTY") & "');"">" &
                       Text.RegularExpressions.Regex.Replace(Dr("MedDesc").ToString(), Text.RegularExpressions.Regex.Escape(sword), "<span style='color:red'>" + sword + "</span>", Text.RegularExpressions.RegexOptions.IgnoreCase) & "</a></li>")
                    End If
                Next
                sSearchRes.AppendLine("</Ul>")
            Else
                sSearchRes.AppendLine("<Ul>")
                sSearchRes.AppendLine("<li><a><span style='color:red'>No Items Found </span></a><li>")
                sSearchRes.AppendLine("</Ul>")
            End If
            Response.Write(sSearchRes.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

End Class

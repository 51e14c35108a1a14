Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Text
Imports System.Text.RegularExpressions

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

#Region "GetOrgnisms"


    ''' <summary>
    ''' Lists organisms matching Searchval within GroupName; each item calls InsertOrganismNames
    ''' with organism description and code, group code and group description, and echoes rwNo back
    ''' as the fifth argument (row 1 by default).
    ''' </summary>
    Private Sub LR_OrganismNames(Optional ByVal Searchval As String = "", Optional ByVal rwNo As Int32 = 1, Optional ByVal GroupName As String = "")

        Dim oLabResultBLL As New LabResultBLL
        Dim dtDetails As New DataTable
        Dim sb As New StringBuilder
        Try
            dtDetails = oLabResultBLL.GetOrganismNames(Searchval, GroupName)
            If dtDetails.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each drv As DataRow In dtDetails.Rows
                    ' The search goes to HighlightMatch escaped as the pattern and raw as the
                    ' display text, so a search like "E. coli" matches the dot literally instead
                    ' of any character.
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertOrganismNames('" & JsArg(drv("ORC_DESC")) & "','" & JsArg(drv("OR_CODE")) & "','" & JsArg(drv("OG_CODE")) & "','" & JsArg(drv("ogc_desc")) & "','" & rwNo & "');" + """" + ">" + HighlightMatch(drv("ORC_DESC").ToString(), Regex.Escape(Searchval), Searchval) + "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Lists blood groups matching Searchval; each item calls InsertBloodGroop with the group name,
    ''' BG_CODE and the Rh type.
    ''' </summary>
    Private Sub LR_BloodGroup(Optional ByVal Searchval As String = "")

        Dim oLabResultBLL As New LabResultBLL
        Dim dtDetails As New DataTable
        Dim sb As New StringBuilder
        Dim oGenfunction As New GenFunction
        Try
            dtDetails = oLabResultBLL.GetBloodGroup(Searchval)

            If dtDetails.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
                For Each drv As DataRow In dtDetails.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertBloodGroop('" & JsArg(drv("grpname")) & "','" & JsArg(drv("BG_CODE")) & "','" & JsArg(drv("BGC_RHTYPE")) & "');" + """" + ">" + HighlightMatch(drv("grpname").ToString(), Regex.Escape(Searchval), Searchval) + "</a></li>")
                Next
                sb.AppendLine("</Ul>")
            Else
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            ' Clearing drops the partly built list; because Response.Write is the last step in the
            ' Try, none of it reached the client, and the error item is written without an
            ' enclosing Ul.
            sb.Clear()
            sb.AppendLine("<li><a><span style='color:red'>Error Occured</span></a></li>")
            oGenfunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write(sb.ToString())
        End Try
    End Sub

#End Region

#Region "GetReport"

    ''' <summary>
    ''' Lists report formats whose description contains sWord, optionally limited by PdCode; a
    ''' Nothing PdCode becomes an empty string before the call.
    ''' </summary>
    Private Sub LR_GetReport(ByVal PdCode As String, Optional ByVal sWord As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim pdcod As String
            pdcod = ""
            If Not IsNothing(PdCode) Then
                pdcod = PdCode
            End If
            Dim oLRBLL As New LabResultBLL
            ' The filter is passed as a ready SQL fragment: sWord is trimmed, upper-cased and its
            ' quotes doubled, so "it's " becomes and upper(DFC_DESC) like '%IT''S%'. Highlighting
            ' below uses the untrimmed sWord.
            dt = oLRBLL.GetReport(" and upper(DFC_DESC) like '%" & sWord.Trim().ToUpper().Replace("'", "''") & "%' ", pdcod)
            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each drType As DataRow In dt.Rows
                    ' Each item's href calls InsertReport with code, description, head and
                    ' details, all trimmed before JsArg.
                    sb.AppendLine("<li><a href=" + """" + "javascript:InsertReport('" + JsArg(drType("DF_CODE").ToString().Trim()) + "','" + JsArg(drType("DFC_DESC").ToString().Trim()) + "','" + JsArg(drType("DFC_HEAD").ToString().Trim()) + "','" + JsArg(drType("DFC_DETAILS").ToString().Trim()) + "');" + """" + ">" + HighlightMatch(drType("DFC_DESC").ToString(), Regex.Escape(sWord), sWord) + "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString())
        Catch exp As Exception
            ' As in the blood group list, the partial list is dropped and a single error item
            ' replaces it after logging.
            sb.Clear()
            sb.AppendLine("<li><a><span style='color:red'>Error Occured</span></a></li>")
            Dim oGenFunction As New GenFunction
            oGenFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + exp.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, exp, "", "")
            Response.Write(sb.ToString())
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes a fixed three-item list (Sensitive S, Resistant R, Moderatly Sensitive MS) with no
    ''' data lookup; Searchval only drives highlighting, so all three items are always listed.
    ''' CurTableName, rowIndex and cellIndex are echoed to InsertResultTypes unchanged.
    ''' </summary>
    Private Sub LR_MicrobiologyResults(Optional ByVal Searchval As String = "", Optional ByVal CurTableName As String = "", Optional ByVal rowIndex As String = "", Optional ByVal cellIndex As String = "")

        Dim sb As New StringBuilder
        Dim oGenfunction As New GenFunction
        Try
            sb.AppendLine("<Ul>")
            ' Each literal label appears twice, as the InsertResultTypes text and as the
            ' highlighted display, with S, R or MS as the code.
            sb.AppendLine("<li><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertResultTypes('Sensitive','S','" & JsArg(CurTableName) & "','" & JsArg(rowIndex) & "','" & JsArg(cellIndex) & "');" + """" + ">" + HighlightMatch("Sensitive", Regex.Escape(Searchval), Searchval) + "</a></li>")
            sb.AppendLine("<li><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertResultTypes('Resistant','R','" & JsArg(CurTableName) & "','" & JsArg(rowIndex) & "','" & JsArg(cellIndex) & "');" + """" + ">" + HighlightMatch("Resistant", Regex.Escape(Searchval), Searchval) + "</a></li>")
            sb.AppendLine("<li nowrap><a href='javascript:void(0)' onclick=" + """" + "javascript:InsertResultTypes('Moderatly Sensitive','MS','" & JsArg(CurTableName) & "','" & JsArg(rowIndex) & "','" & JsArg(cellIndex) & "');" + """" + ">" + HighlightMatch("Moderatly Sensitive", Regex.Escape(Searchval), Searchval) + "</a></li>")
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString())
        Catch ex As Exception
            sb.Clear()
            sb.AppendLine("<li><a><span style='color:red'>Error Occured</span></a></li>")
            oGenfunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write(sb.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Get datas for Antibiotics page
    ''' </summary>
    ''' <param name="sFilter"></param>
    ''' <remarks></remarks>
    Private Sub LR_Antibiotics(Optional ByVal sFilter As String = "", Optional ByVal ctrl As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            ' A Nothing ctrl is replaced by an empty string so JsArg always receives a string; the
            ' value is echoed as the third InsertAntibiotics argument.
            Dim ctrl1 As String
            ctrl1 = ""
            If Not IsNothing(ctrl) Then
                ctrl1 = ctrl
            End If
            Dim oLRBLL As New LabResultBLL
            ' Only sFilter reaches the query; ctrl never affects which antibiotics are listed.
            dt = oLRBLL.GetAntibiotics(sFilter)

            sb.AppendLine("<Ul>")
            ' An empty result still yields the Ul, wrapping one red "No Data Found" item, so the
            ' client always gets a list.
            If dt.Rows.Count > 0 Then
                For Each drType As DataRow In dt.Rows
                    sb.AppendLine("<li><a href=" + """" + "javascript:InsertAntibiotics('" + JsArg(drType("AN_CODE").ToString().Trim()) + "','" + JsArg(drType("ANC_DESC").ToString().Trim()) + "','" + JsArg(ctrl1) + "');" + """" + ">" + HighlightMatch(drType("ANC_DESC").ToString(), Regex.Escape(sFilter), sFilter) + "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString())
        Catch exp As Exception
            sb.Clear()
            sb.AppendLine("<li><a><span style='color:red'>Error Occured</span></a></li>")
            Dim oGenFunction As New GenFunction
            oGenFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + exp.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, exp, "", "")
            Response.Write(sb.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Get datas for Hospitals
    ''' </summary>
    ''' <param name="sFilter"></param>
    ''' <remarks></remarks>
    Private Sub LR_Hospitals(Optional ByVal sFilter As String = "")
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Try
            Dim oCrit As New Criteria
            ' Builds a single LIKE criterion on MultiHospitalName with the raw sFilter; items call
            ' InsertMultiHospital with the trimmed name and MH_Code.
            oCrit.Add("MultiHospitalName", "LIKE", sFilter, "")
            dt = New MultiHospitalBLL().RetrieveAsDt(oCrit)

            sb.AppendLine("<Ul>")
            If dt.Rows.Count > 0 Then
                For Each drType As DataRow In dt.Rows
                    sb.AppendLine("<li><a href=" + """" + "javascript:InsertMultiHospital('" + JsArg(drType("MultiHospitalName").ToString().Trim()) + "','" + JsArg(drType("MH_Code").ToString().Trim()) + "');" + """" + ">" + HighlightMatch(drType("MultiHospitalName").ToString(), Regex.Escape(sFilter), sFilter) + "</a></li>")
                Next
            Else
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
            End If
            sb.AppendLine("</Ul>")
            Response.Write(sb.ToString())
        Catch exp As Exception
            sb.Clear()
            sb.AppendLine("<li><a><span style='color:red'>Error Occured</span></a></li>")
            Dim oGenFunction As New GenFunction
            oGenFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + exp.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, exp, "", "")
            Response.Write(sb.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Builds display HTML for text with every case-insensitive match of pattern wrapped in a red
    ''' span. The match itself is replaced by searchText, so casing follows the search: text
    ''' "Amoxicillin" with pattern and search "amo" gives &lt;span
    ''' style='color:red'&gt;amo&lt;/span&gt;xicillin, with m.Index 0 and last then set to 3.
    ''' </summary>
    Private Shared Function HighlightMatch(ByVal text As String, ByVal pattern As String, ByVal searchText As String) As String
        Dim result As New StringBuilder
        Dim last As Integer = 0
        ' With an empty pattern the regex matches at every position, so empty red spans land
        ' between each character and the visible text stays the same.
        For Each m As Match In Regex.Matches(text, pattern, RegexOptions.IgnoreCase)
            ' Encodes only the slices between matches, so markup in the data never reaches the
            ' page as HTML while the highlight span does.
            result.Append(HttpUtility.HtmlEncode(text.Substring(last, m.Index - last)))
            result.Append("<span style='color:red'>").Append(HttpUtility.HtmlEncode(searchText)).Append("</span>")
            ' Moving last past the match keeps the next slice and the final tail from repeating
            ' matched characters.
            last = m.Index + m.Length
        Next
        ' Appends whatever follows the last match, or the whole encoded text when nothing matched.
        result.Append(HttpUtility.HtmlEncode(text.Substring(last)))
        Return result.ToString()
    End Function

End Class

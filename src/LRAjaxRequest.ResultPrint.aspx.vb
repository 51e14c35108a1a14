Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.Script.Serialization

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads this user's menu rights for module "LR" from session HoCode, UserCode and UserName via
    ''' GetUserMenuData and keeps the table in ViewState under "Rights".
    ''' </summary>
    Private Sub LoadRights()
        Dim dtblStat As DataTable
        Dim objMenu As New MenuBLL()
        dtblStat = objMenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
        Me.ViewState("Rights") = dtblStat
    End Sub

    ''' <summary>
    ''' Shortens a value for display: DBNull gives an empty string, a value whose trimmed length
    ''' exceeds 30 gives its first 30 characters plus ".." (a 40-character name becomes 32
    ''' characters), anything else is returned as is. The length test uses the trimmed text but the
    ''' cut uses the untrimmed one, so leading spaces count toward the 30.
    ''' </summary>
    Function TrimData(ByVal Val As Object) As String
        If IsDBNull(Val) Then
            Return ""
        ElseIf Val.ToString.Trim.Length > 30 Then
            Return Val.ToString.Substring(0, 30) + ".."
        Else
            Return Val
        End If
    End Function

    ''' <summary>
    ''' Builds the block/unblock grid for lab result printing. ResultType "Block" lists results not
    ''' yet blocked with a Block button each; any other value lists blocked results with reason,
    ''' user, date and an Unblock button. Rows are grouped by patient, then bill, then test, and
    ''' written as one HTML fragment.
    ''' </summary>
    Private Sub LR_ResultPrint()
        Dim objgen As New GenFunction
        Dim ObjLabFacad As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
        Dim dtblLab As New DataTable
        Dim stbActivity As New System.Text.StringBuilder()
        Dim objSettings As New SettingsBLL()
        Dim objHospital As New HospitalSettingsDto
        Try
            objgen.CheckSession()
            objHospital = objSettings.GetHospitalSettings()



            Dim BlockResult As String = ""
            ' In Block mode rows whose tsc_printed is null count as "N" through nvl; the unblock
            ' view takes only "B". The fragment is handed to GetPrintBlockUnblock with the other
            ' filters.
            If Request("ResultType").Trim = "Block" Then
                BlockResult = "  and  nvl(a.tsc_printed,'N') = 'N' "
            Else
                BlockResult = " and  a.tsc_printed = 'B' "
            End If

            ' Each optional filter missing from the request (Request returns Nothing) becomes an
            ' empty string; present values are trimmed.
            Dim Clinician As String = ""
            If Not IsNothing(Request("Clini")) Then
                Clinician = Request("Clini").Trim
            End If
            Dim BillNo As String = ""
            If Not IsNothing(Request("BillNo")) Then
                BillNo = Request("BillNo").Trim
            End If

            Dim PtType As String = ""
            If Not IsNothing(Request("PtType")) Then
                PtType = Request("PtType").Trim
            End If

            Dim PtNo As String = ""
            Dim ObjPatient As New Cylaza.Sysatro.CAS.Domain.PatientBLL()
            If Not IsNothing(Request("PtNo")) Then
                ' Unlike the other filters, the patient number goes through PatientNumberConvert
                ' after trimming.
                PtNo = ObjPatient.PatientNumberConvert(Request("PtNo").Trim)
            End If
            Dim strSerno As String = ""
            If Not IsNothing(Request("Serviceno")) Then
                strSerno = Request("Serviceno").Trim
            End If
            dtblLab = ObjLabFacad.GetPrintBlockUnblock(BlockResult, Clinician, BillNo, PtType, PtNo, strSerno)
            Dim dv As New DataView(dtblLab)
            Dim dtBlockPtnum As DataTable
            ' Distinct (pt_no, ptc_name) pairs drive the outer loop, so each patient gets one
            ' header row even with many bills or tests; two names on the same pt_no give two
            ' headers.
            dtBlockPtnum = dv.ToTable(True, "pt_no", "ptc_name")
            If Request("ResultType").Trim = "Block" Then ''//Block Result 
                stbActivity.AppendLine("<div  class='DivResultHead' style='width:100%;box-sizing:border-box;padding:3px;'  id='DivResultHead' >")
                stbActivity.Append("<table width='100%'  border='0' cellspacing='0' class='CommonTable' cellpadding='4' id='tblIpList' style='padding:0px;margin-top:0px'>")
                stbActivity.AppendLine("<thead>")
                stbActivity.AppendLine("<tr>")
                stbActivity.AppendLine("<th style='text-align:center;width:2%'>Sl#</th>")
                stbActivity.AppendLine("<th style='width:40% !important'>Main Test</th>")
                stbActivity.AppendLine("<th style='width:40% !important'>Test</th>")
                stbActivity.AppendLine("<th>&nbsp;</th>")
                stbActivity.AppendLine("</tr>")
                ' slNo is declared outside the loops, so numbering runs across all patients and
                ' bills instead of restarting per bill.
                Dim slNo As Integer = 0
                For Each drv As DataRow In dtBlockPtnum.Select()
                    stbActivity.AppendLine("<tr>")
                    ' Hidden cells precede a cell spanning the four visible columns, which holds a
                    ' nested table with patient ID and name.
                    stbActivity.AppendLine("<td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td colspan='4'><table class='Pthead' style='border-spacing:initial' width='100%'><tr><td style='width:50% !important'>Patient ID :<b> " & HtmlText(drv("pt_No")) & "</td><td style='width:50% !important'>Name :<b> " & HtmlText(drv("ptc_name")) & "</b></td></tr></table></td>")
                    stbActivity.AppendLine("</tr>")
                    stbActivity.AppendLine("</thead>")
                    stbActivity.AppendLine("<tbody>")
                    Dim dvBill As New DataView(dtblLab)
                    Dim BillArry() As DataRow
                    ' Bills are found by patient number and name; when pt_no is DBNull only the
                    ' name can be matched, so patients without a number who share a name share
                    ' their bills. Single quotes in the name are doubled for the DataTable.Select
                    ' expression.
                    If Not IsDBNull(drv("pt_no")) Then
                        ' ToTable(True, ...) collapses the test rows to one row per distinct bill
                        ' before Select filters them.
                        BillArry = dvBill.ToTable(True, "BMC_SLNO", "bm_no", "bmd_date", "pt_no", "ptc_name").Select("pt_no='" & drv("pt_no") & "' and ptc_name='" & drv("ptc_name").ToString().Replace("'", "''") & "' ")
                    Else
                        BillArry = dvBill.ToTable(True, "BMC_SLNO", "bm_no", "bmd_date", "pt_no", "ptc_name").Select("ptc_name='" & drv("ptc_name").ToString().Replace("'", "''") & "' ")
                    End If
                    If BillArry.Count > 0 Then
                        For Each drBill As DataRow In BillArry
                            stbActivity.AppendLine("<tr>")
                            ' bmd_date must be a valid date: CDate on DBNull throws, and the catch
                            ' then replaces the whole grid with the failure message. The
                            ' invariant-culture format gives day/month/year with a 12-hour clock
                            ' and AM/PM.
                            stbActivity.AppendLine("<td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td colspan='4'><table style='border-spacing:initial' class='BillHead' width='100%'><tr><td style='width: 50% !important;'>Bill# :<b> " & HtmlText(drBill("bm_no")) & "</b></td><td style='width: 50% !important;'>Bill Date :<b> " & CDate(drBill("bmd_date")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "</b></td></tr></table></td>")
                            stbActivity.AppendLine("</tr>")
                            ' Test rows are matched to the bill by bmc_slno only, quoted as a
                            ' string in the Select expression.
                            For Each drvBlockPt As DataRow In dtblLab.Select("bmc_slno='" & drBill("bmc_slno") & "'")
                                slNo = slNo + 1
                                stbActivity.AppendLine("<tr style='font-size:12px;'>")
                                stbActivity.AppendLine("<td style='text-align:center;'>" & slNo & "</td>")
                                stbActivity.AppendLine("<td style=''><div class='Trimchar'>" & HtmlText(drvBlockPt("MainTest")) & "</div></td>")
                                stbActivity.AppendLine("<td style=''><div class='Trimchar'>" & HtmlText(drvBlockPt("pdc_desc")) & "</div></td>")
                                ' The Block button carries patient, bill and test identifiers in
                                ' data- attributes, all passed through HtmlText; its extra class
                                ' "sub" followed by bm_no is shared by every button of the same
                                ' bill.
                                stbActivity.AppendLine("<td style='text-align:right' > <input type='button' title='Block result print' style='margin-top: 1px;margin-bottom: 1px;width:100px' data-Ptname='" & HtmlText(drvBlockPt("ptc_name")) & "' data-test='" & HtmlText(drvBlockPt("tsc_pdcodesub")) & "' data-PatId='" & HtmlText(drvBlockPt("pt_no")) & "' data-bmcslno='" & HtmlText(drvBlockPt("bmc_slno")) & "' data-bmno='" & HtmlText(drvBlockPt("bm_no")) & "' data-pdcode='" & HtmlText(drvBlockPt("pd_code")) & "' data-TestName='" & HtmlText(drvBlockPt("pdc_desc")) & "' data-bmccnt='" & HtmlText(drvBlockPt("bmc_cnt")) & "' class='btnBlock NewButton  sub" + HtmlText(drvBlockPt("bm_no")) + "' value='Block'  /></td>")
                                stbActivity.AppendLine("</tr>")
                            Next
                        Next
                    End If
                Next
                stbActivity.AppendLine("</tbody>")
            Else
                ' The unblock grid has six columns, so its patient and bill header rows use five
                ' hidden cells and a colspan of 6.
                stbActivity.AppendLine("<div  class='DivResultHead' style='overflow:auto;width:100%;box-sizing:border-box;padding:3px;' id='DivResultHead' >")
                stbActivity.Append("<table width='100%'  border='0' cellspacing='0' class='CommonTable' cellpadding='4' id='tblIpList' style='margin-top:0px;'>")
                stbActivity.AppendLine("<thead>")
                stbActivity.AppendLine("<tr>")
                stbActivity.AppendLine("<th style='text-align:center;width:2%'>Sl#</th>")
                stbActivity.AppendLine("<th style='width:35% !important'>Test</th>")
                stbActivity.AppendLine("<th style='width:25% !important'>Block Reason</th>")
                stbActivity.AppendLine("<th style='width:10% !important'>Blocked User</th>")
                stbActivity.AppendLine("<th style='width:25% !important'>Date</th>")
                stbActivity.AppendLine("<th style='width:3% !important;' >&nbsp;</th>")
                stbActivity.AppendLine("</tr>")
                stbActivity.AppendLine("</thead>")
                stbActivity.AppendLine("<tbody>")
                Dim slNo As Integer = 0
                For Each drv As DataRow In dtBlockPtnum.Select()
                    stbActivity.AppendLine("<tr>")
                    stbActivity.AppendLine("<td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td colspan='6'><table style='border-spacing:initial' class='Pthead' width='100%'><tr><td style='width: 50% !important;'>Patient ID :<b> " & HtmlText(drv("pt_No")) & "</td><td style='width: 50% !important;'>Name : <b>" & HtmlText(drv("ptc_name")) & "</b></td></tr></table></td>")
                    stbActivity.AppendLine("</tr>")

                    Dim dvBill As New DataView(dtblLab)
                    Dim BillArry() As DataRow
                    If Not IsDBNull(drv("pt_no")) Then

                        BillArry = dvBill.ToTable(True, "BMC_SLNO", "bm_no", "bmd_date", "pt_no", "ptc_name").Select("pt_no='" & drv("pt_no") & "' and ptc_name='" & drv("ptc_name").ToString().Replace("'", "''") & "' ")

                    Else
                        BillArry = dvBill.ToTable(True, "BMC_SLNO", "bm_no", "bmd_date", "pt_no", "ptc_name").Select("ptc_name='" & drv("ptc_name").ToString().Replace("'", "''") & "' ")
                    End If
                    If BillArry.Count > 0 Then
                        For Each drBill As DataRow In BillArry
                            stbActivity.AppendLine("<tr>")
                            stbActivity.AppendLine("<td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td style='display:none'></td><td colspan='6'><table style='border-spacing:initial' class='BillHead'  width='100%'><tr><td style='width: 10%;'>Bill# : <b>" & HtmlText(drBill("bm_no")) & "</b></td><td style='width: 55%;'>Bill Date :<b> " & CDate(drBill("bmd_date")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "</b></td></tr></table></td>")
                            stbActivity.AppendLine("</tr>")
                            For Each drvBlockPt As DataRow In dtblLab.Select("bmc_slno='" & drBill("bmc_slno") & "'")
                                slNo = slNo + 1
                                stbActivity.AppendLine("<tr>")
                                stbActivity.AppendLine("<td style='text-align:center;'>" & slNo & "</td>")
                                stbActivity.AppendLine("<td style=''><div class='Trimchar'>" & HtmlText(drvBlockPt("pdc_desc")) & "</div></td>")
                                stbActivity.AppendLine("<td><div class='Trimchar'>" & HtmlText(drvBlockPt("RBC_REASON")) & "</div></td>")
                                Dim RegUser As String = ""
                                ' A null block user or block date leaves the cell empty; the block
                                ' date is shown without seconds, unlike the bill date.
                                If Not IsDBNull(drvBlockPt("BlockUser")) Then
                                    RegUser = drvBlockPt("BlockUser")
                                End If

                                Dim Task_Date As String = ""
                                If Not IsDBNull(drvBlockPt("RBD_BLOCKDATE")) Then
                                    Task_Date = CDate(drvBlockPt("RBD_BLOCKDATE")).ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                                End If
                                stbActivity.AppendLine("<td>" + HtmlText(RegUser) + "</td>")
                                stbActivity.AppendLine("<td style='white-space:nowrap !important;'>" + Task_Date + "</td>")
                                ' The Unblock button carries the same data- attributes as the
                                ' Block button, with the class suffix taken from the bill row's
                                ' bm_no.
                                stbActivity.AppendLine("<td style='text-align:right'> <input type='button' title='Unblock result print' style='margin-top: 1px;margin-bottom: 1px;width:100px' tooltip='block'   data-Ptname='" & HtmlText(drvBlockPt("ptc_name")) & "' data-test='" & HtmlText(drvBlockPt("tsc_pdcodesub")) & "' data-PatId='" & HtmlText(drvBlockPt("pt_no")) & "' data-bmcslno='" & HtmlText(drvBlockPt("bmc_slno")) & "' data-bmno='" & HtmlText(drvBlockPt("bm_no")) & "' data-pdcode='" & HtmlText(drvBlockPt("pd_code")) & "' data-TestName='" & HtmlText(drvBlockPt("pdc_desc")) & "' data-bmccnt='" & HtmlText(drvBlockPt("bmc_cnt")) & "'  class='btnUnBlock NewButton sub" + HtmlText(drBill("bm_no")) + "' value='Unblock'  /></td>")
                                stbActivity.AppendLine("</tr>")
                            Next
                        Next
                    End If
                Next
                stbActivity.AppendLine("</tbody>")
            End If
            ' Both branches leave the table and wrapper div open, so the closing tags are written
            ' once here.
            stbActivity.AppendLine("</table>")
            stbActivity.AppendLine("</div>")

            Response.Write(stbActivity.ToString())
        Catch ex As Exception
            ' Failures are logged with method name and URL, and the client gets one fixed message
            ' instead of a partial grid, since Response.Write is the last step of the Try.
            Dim objError As GenFunction = New GenFunction()
            objError.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed To Load Verification Home! Please Check Error Log !")
        End Try
    End Sub

    ''' <summary>
    ''' Lists lab tests for the interpretation picker, filtered by template type, group type and a
    ''' search text, and writes them as a clickable HTML list calling
    ''' InsertInterpretationProcedures.
    ''' </summary>
    Private Sub LR_InterpretationProcedures(Optional ByVal Searchval As String = "", Optional ByVal Ptype As String = "", Optional ByVal TemplateType As String = "")
        Dim ObjLabFacad As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
        Dim dtblLab As New DataTable
        Dim stbActivity As New System.Text.StringBuilder()
        Dim Condition As String = ""
        Try
            If TemplateType = "F" Then
                Condition = " VW_PRODESCRIPTION.PDC_REPTYPE IN ('R','H','J','K') "
            Else
                Condition = " VW_PRODESCRIPTION.PDC_REPTYPE IN ('N','X','I') "
                Condition &= "   AND VW_PRODESCRIPTION.pdc_interpretation = 'Y'"
            End If
            ' Ptype "P" keeps only rows with PDC_GROUP 'N' and "G" only 'Y'; any other Ptype adds
            ' no group filter.
            If Ptype = "P" Then
                Condition &= " AND VW_PRODESCRIPTION.PDC_GROUP='N' "
            ElseIf Ptype = "G" Then
                Condition &= " AND VW_PRODESCRIPTION.PDC_GROUP='Y' "
            End If
            If Len(Searchval) > 0 Then
                ' The search is trimmed, upper-cased and quote-doubled inside a LIKE pattern, so
                ' o'neil becomes like '%O''NEIL%'. An empty Searchval adds no clause.
                Condition &= " AND VW_PRODESCRIPTION.PDC_DESC like '%" + UCase(Trim(Searchval)).Replace("'", "''") + "%' "
            End If

            ' The condition string and the trimmed session HoCode are handed to GetLabTest as they
            ' are.
            dtblLab = ObjLabFacad.GetLabTest(Condition, Trim(Session("HoCode")))

            If dtblLab.Rows.Count > 0 Then
                stbActivity.AppendLine("<Ul>")
                ' Highlighting runs on HTML-encoded text with the encoded search, so a search
                ' containing "&" matches the "&amp;" in the encoded description. The search is not
                ' trimmed here, so " amo" filters like "AMO" but only highlights where a space
                ' precedes it.
                Dim EncodedSearchval As String = HttpUtility.HtmlEncode(Searchval)
                For Each dr As DataRow In dtblLab.Rows
                    ' Arguments are JavaScript-string-encoded first and then attribute-encoded,
                    ' because the browser decodes the onclick attribute before the script parses
                    ' it; reversing the order would break the string literals. The matched text is
                    ' replaced by the encoded search, so its casing follows the search, and an
                    ' empty search adds empty spans between characters.
                    stbActivity.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertInterpretationProcedures('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("pd_code").ToString)) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(dr("PDC_DESC").ToString)) & "');"">" & System.Text.RegularExpressions.Regex.Replace(HttpUtility.HtmlEncode(dr("PDC_DESC").ToString), System.Text.RegularExpressions.Regex.Escape(EncodedSearchval), Function(m As System.Text.RegularExpressions.Match) "<span style='color:red'>" + EncodedSearchval + "</span>", System.Text.RegularExpressions.RegexOptions.IgnoreCase) & "</a></li>")
                Next

                stbActivity.AppendLine("</Ul>")
            Else
                stbActivity.AppendLine("<Ul>")
                stbActivity.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                stbActivity.AppendLine("</Ul>")
            End If

            Response.Write(stbActivity.ToString())

        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub
End Class

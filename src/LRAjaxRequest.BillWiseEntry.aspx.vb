' Builds an HTML fragment that lists lab bills awaiting result entry and writes it straight to the
' response for an AJAX caller. Request parameters, along with session values PgCode, LbCode and
' HoCode, are turned into a quoted procedure-group list and a string of AND-joined SQL conditions,
' which LabResultBLL.GetTestResult consumes. The returned rows are collapsed to distinct
' bill-level rows and sorted by bill number. Each row becomes a clickable header block with
' badges, and counters gathered in that loop feed a summary panel and a legend bar that are
' appended afterwards. CheckSession runs before any session value is read, and any exception is
' logged and replaced by a short plain-text failure message.
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Configuration
Imports System.IO
Imports System.Globalization
Imports System.Linq
Imports System.Text

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

#Region "Billwise Load "

    ''' <summary>
    ''' Produces no return value: every path ends in Response.Write, either the "Procedure Group Not
    ''' Found" table, the full dashboard, or the failure text from the outer Catch.
    ''' </summary>
    Private Sub LR_ResultEntryBillWiseHomeLoad()
        Dim genFun As New GenFunction()
        Try
            ' Runs first because later steps call ToString on Session("LbCode") and
            ' Session("HoCode"), which throw when those entries are missing.
            genFun.CheckSession()
            Dim _SettingsBll As New SettingsBLL()
            Dim hSetDto As New HospitalSettingsDto
            hSetDto = _SettingsBll.GetHospitalSettings
            Dim _Da As DataTable = New DataTable()

            Dim PtDisList As DataTable


            ' Assigning Nothing to a DateTime gives DateTime.MinValue, so when either date
            ' parameter is absent both stay at that value and the date-range filter further down
            ' is skipped.
            Dim fdate As DateTime = Nothing, tdate As DateTime = Nothing
            Dim sbHtml As New StringBuilder()

            Dim _LabResultBll As New LabResultBLL

            Dim pgcode As String = ""
            Dim PatWiseWhere As String

            Dim pgCodes As New DataTable


            ' Both Fdate and Tdate must be present before either is parsed. A value that is not
            ' dd/MM/yyyy falls back on its own: a from-date of "abc" becomes two months before
            ' now, and a bad to-date becomes now.
            If IsNothing(Request("Fdate")) = False And IsNothing(Request("Tdate")) = False Then

                If genFun.ConvertToDate(Request("Fdate").Trim, fdate, "dd/MM/yyyy") = False Then
                    fdate = DateTime.Now.AddMonths(-2)
                End If
                If genFun.ConvertToDate(Request("Tdate").Trim, tdate, "dd/MM/yyyy") = False Then
                    tdate = DateTime.Now
                End If

            End If
            ' Convert.ToString turns a missing session entry into an empty string, so a missing
            ' PgCode takes neither branch and ends in the "Procedure Group Not Found" output.
            pgcode = Convert.ToString(Session("PgCode"))
            If pgcode.Trim = "ALL" Then

                ' "ALL" expands to every group returned for the requested module and user, quoted
                ' and comma-joined: rows A1 and B2 give "'A1','B2',", and the TrimEnd drops the
                ' final comma.
                pgCodes = _LabResultBll.GetProcedureGroups(Request("Module"), CType(Session("UserCode"), String))
                pgcode = ""
                For Each Dr As DataRow In pgCodes.Rows
                    pgcode = pgcode & "'" & Dr("PG_CODE") & "',"

                Next
                pgcode = pgcode.Trim().TrimEnd(",")

            ElseIf pgcode <> Nothing AndAlso pgcode <> "ALL" Then
                ' A stored list is quoted item by item. For example "~X,Y" loses the leading tilde
                ' to give "X,Y", the Replace turns it into "X','Y", and the two Inserts wrap it as
                ' "'X','Y'".
                If pgcode.StartsWith("~") Then
                    pgcode = pgcode.Remove(0, 1)
                End If
                pgcode = pgcode.Replace(",", "','").TrimStart()
                pgcode = pgcode.Insert(0, "'")
                pgcode = pgcode.Insert(pgcode.Length, "'")
            End If

            ' Reached when no group codes exist for this user. The message is written and the
            ' method returns before any result query runs.
            If pgcode.Trim = "" Then
                sbHtml.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sbHtml.AppendLine("<tr><td colspan='12'>")
                sbHtml.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                sbHtml.AppendLine("        </td></tr>")
                sbHtml.AppendLine("        </table>")
                Response.Write(sbHtml)
                Exit Sub

            End If
            ' Every fragment added below starts with its own AND, so the string is always a run of
            ' extra conditions with no leading WHERE. Single quotes in user values are doubled
            ' before they are embedded.
            PatWiseWhere = ""

            ' NumType selects the column that NumWise is matched against. NumWise is read without
            ' a null check, so a request carrying NumType but no NumWise throws on Trim and ends
            ' in the generic failure message.
            If IsNothing(Request("NumType")) = False Then
                Dim strSum As String
                strSum = Request("NumType").Trim

                Select Case strSum

                    Case "BW"
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim strPayType As String = Request("PayType").Trim
                            Dim LabeSinglPage As Integer = 0
                            Dim strLabeSinglPage As String = ConfigurationManager.AppSettings.Item("SinglePageLabeResult")
                            If Not IsNothing(strLabeSinglPage) Then
                                LabeSinglPage = CType(strLabeSinglPage, Integer)
                            End If
                            ' BW keeps only bill serials that have test results at the session lab
                            ' outlet and carry the given bill number, and, when PayType is
                            ' non-blank, the given bmc_cacr value.
                            PatWiseWhere = PatWiseWhere & " and billmast.bmc_slno in (SELECT (billmast.bmc_slno)  FROM billmast, testresult WHERE "
                            PatWiseWhere = PatWiseWhere & "    billmast.bmc_slno = testresult.bmc_slno   "
                            PatWiseWhere = PatWiseWhere & " " & IIf(strPayType.Trim.Length > 0, " AND billmast.bmc_cacr = '" & strPayType.Replace("'", "''") & "'", "") & "     "
                            PatWiseWhere = PatWiseWhere & " AND testresult.laboutlet = '" & Session("LbCode").ToString().Trim & "' "
                            PatWiseWhere = PatWiseWhere & "   AND billmast.bm_no = '" + Request("NumWise").Trim.Replace("'", "''") + "')"
                        End If

                    Case "PW"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' PW passes the typed number through PatientNumberConvert before
                            ' quoting it, so the stored patient number format is matched rather
                            ' than the raw input.
                            PatWiseWhere = PatWiseWhere & " and billmast.pt_no='" + Replace(New PatientBLL().PatientNumberConvert(Request("NumWise").Trim), "'", "''") & "' "
                        End If

                    Case "SW"
                        If Request("NumWise").Trim.Length > 0 Then
                            PatWiseWhere = PatWiseWhere & " and testresult.smc_slno ='" & Request("NumWise").Trim.Replace("'", "''") & "' "

                        End If

                    Case "WW"
                        If Request("NumWise").Trim.Length > 0 Then
                            PatWiseWhere = PatWiseWhere & " and testresult.TSC_WORKLISTNO  ='" & Request("NumWise").Trim.Replace("'", "''") & "' "
                        End If
                    Case "SR"
                        If Request("NumWise").Trim.Length > 0 Then

                            ' SR is a case-insensitive substring match on the patient's PTC_SERVNO
                            ' through a correlated subquery, so an input of "ab" matches a stored
                            ' "XABY".
                            PatWiseWhere = PatWiseWhere & " AND (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) like '%" & Request("NumWise").ToUpper().Trim.Replace("'", "''") & "%' "


                        End If

                End Select

            End If

            ' The range covers whole days: 00:00:00 on fdate through 23:59:59 on tdate. Formatting
            ' with the invariant culture keeps the text in line with the dd/MM/yyyy masks given to
            ' to_date.
            If Not fdate = Nothing And Not tdate = Nothing Then
                PatWiseWhere = PatWiseWhere & " and billmast.BMD_DATE between to_date('" + fdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" + tdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Each of the following optional filters adds a condition only when its parameter is
            ' present and non-blank after trimming.
            If IsNothing(Request("Clinic")) = False AndAlso Request("Clinic").Trim.Length > 0 Then

                PatWiseWhere = PatWiseWhere & " and billmast.mh_code  ='" + Request("Clinic").Trim.Replace("'", "''") + "' "
            End If

            If IsNothing(Request("PtName")) = False AndAlso Request("PtName").Trim.Length > 0 Then

                ' The patient name is matched as an uppercase substring, so "ann" finds "JOANNA".
                PatWiseWhere = PatWiseWhere & " and upper(billmast.PTC_NAME) like '%" + Request("PtName").ToString().ToUpper().Trim().Replace("'", "''") + "%' "
            End If

            If IsNothing(Request("Doctor")) = False AndAlso Request("Doctor").Trim.Length > 0 Then


                PatWiseWhere = PatWiseWhere & " and billmast.DO_CODE  ='" + Request("Doctor").Trim.Replace("'", "''") + "' "
            End If


            If IsNothing(Request("Cust")) = False AndAlso Request("Cust").Trim.Length > 0 Then

                PatWiseWhere = PatWiseWhere & " and billmast.CU_CODE  ='" + Request("Cust").Trim.Replace("'", "''") + "' "
            End If


            If IsNothing(Request("Insur")) = False AndAlso Request("Insur").Trim.Length > 0 Then

                PatWiseWhere = PatWiseWhere & " and billmast.INS_SLNO  ='" + Request("Insur").Trim.Replace("'", "''") + "' "
            End If

            If IsNothing(Request("Insur")) = False AndAlso Request("Insur").Trim.Length > 0 Then

                PatWiseWhere = PatWiseWhere & " and billmast.INS_SLNO  ='" + Request("Insur").Trim.Replace("'", "''") + "' "
            End If

            If IsNothing(Request("Test")) = False AndAlso Request("Test").Trim.Length > 0 Then


                PatWiseWhere = PatWiseWhere & " and testresult.PD_CODE  ='" + Request("Test").Trim.Replace("'", "''") + "' "
            End If

            If IsNothing(Request("Policy")) = False AndAlso Request("Policy").Trim.Length > 0 Then

                ' This condition names PATINSURANCE directly, so it only works when that table is
                ' part of the query the string is appended to.
                PatWiseWhere = PatWiseWhere & " and PATINSURANCE.INS_POLICYNO='" + Request("Policy").Trim.Replace("'", "''") + "' "
            End If
            ' VV and VI match ttc_pttype exactly. IP means any BMC_IPOP value other than 'O', the
            ' same rule the loop uses for its IP count. Any other PatCat value adds nothing.
            If IsNothing(Request("PatCat")) = False AndAlso Request("PatCat").Trim.Length > 0 Then

                If Request("PatCat").Trim() = "VV" Then
                    PatWiseWhere = PatWiseWhere & " and testresult.ttc_pttype='VV' "
                ElseIf Request("PatCat").Trim() = "VI" Then
                    PatWiseWhere = PatWiseWhere & " and testresult.ttc_pttype='VI' "
                ElseIf Request("PatCat").Trim() = "IP" Then
                    PatWiseWhere = PatWiseWhere & " and billmast.BMC_IPOP  <> 'O' "
                ElseIf Request("PatCat").Trim() = "OP" Then
                    PatWiseWhere = PatWiseWhere & " and billmast.BMC_IPOP ='O' "
                End If

            End If

            ' Only the exact value "Y" filters, restricting the list to TSC_URGENT 'H', which the
            ' loop below shows as the HP badge.
            If IsNothing(Request("Emergency")) = False AndAlso Request("Emergency").Trim.Length > 0 Then
                If Request("Emergency").Trim = "Y" Then
                    PatWiseWhere = PatWiseWhere & " and testresult.TSC_URGENT='H' "
                End If
            End If

            ' The lab outlet restriction is always added, regardless of NumType, so results from
            ' other outlets never appear.
            PatWiseWhere = PatWiseWhere & " AND testresult.laboutlet = '" & Session("LbCode").ToString().Trim & "' "

            ' The empty arguments leave the remaining parameters blank, so all other narrowing
            ' comes from pgcode and PatWiseWhere. _Da is kept intact because its raw row count
            ' becomes the "Total Pending" figure.
            _Da = _LabResultBll.GetTestResult(pgcode, Session("LbCode").ToString().Trim, Session("HoCode").ToString().Trim(), "", "", "", PatWiseWhere)
            Dim view As New DataView(_Da)


            ' ToTable(True, ...) keeps the distinct combinations of these columns only. Rows for
            ' one bill collapse into a single header unless a listed column differs, for example
            ' two TSC_URGENT values, in which case both combinations survive as separate headers.
            PtDisList = view.ToTable(True, "BMC_SLNO", "pt_no", "ptc_name", "PTC_SEX", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "bmd_date", "DOC_NAME", "MHC_DESC", "BM_NO", "ttc_pttype", "TSC_URGENT", "BMC_IPOP", "InfectStatus", "insured", "BMC_MLC", "bmc_donor", "NsBed")

            sbHtml.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")

            sbHtml.AppendLine("   	<div id='DivInPatListPending' style='width: 100%;max-height: 450px;overflow: auto;'>")
            ' i numbers the header blocks, giving ids DivResultHead1, DivResultHead2 and so on.
            ' The totals below are counted per distinct row shown, not per test.
            Dim i As Integer = 0
            Dim TotVip As Integer = 0, TotVVip As Integer = 0, TotEmrgncy As Integer = 0
            Dim TotIP As Integer = 0, TotOP As Integer = 0
            Dim TotMlc As Integer = 0


            If PtDisList.Rows.Count > 0 Then

                ' Sorting by BM_NO keeps the headers in bill-number order, whatever order
                ' GetTestResult returned them in.
                For Each dr As DataRow In PtDisList.Select("", "BM_NO asc")
                    i = i + 1
                    sbHtml.AppendLine("<div style='width:100%;' class='LGShadow'>")
                    ' The bill number is placed both as a CSS class and in data attributes,
                    ' together with the patient number and bill serial. All of them are
                    ' HTML-encoded so they cannot break out of the attribute quotes.
                    sbHtml.AppendLine("<div  class='DivResultHead " & HttpUtility.HtmlEncode(Convert.ToString(dr("BM_NO"))) & "' style='margin-top: 12px;' id='DivResultHead" & i & "' data-ptno= '" & HttpUtility.HtmlEncode(Convert.ToString(dr("pt_no"))) & "' data-BmcSlno='" & HttpUtility.HtmlEncode(Convert.ToString(dr("BMC_SLNO"))) & "' data-BmNo='" & HttpUtility.HtmlEncode(Convert.ToString(dr("BM_NO"))) & "' >")
                    sbHtml.Append("<table width='100%'  border='0' cellspacing='0' cellpadding='4' id='tblIpList' style='background-color: #DCEDC8;   margin-bottom: 0px;   border: 1px solid #43A047;   cursor: pointer;   Colour on Right Small box : #9CCC65cursor: pointer;'>")
                    sbHtml.AppendLine("<tr>")

                    Dim InfDispnoByCntg As String = ""


                    ' A NULL InfectStatus shows no icon. "VL" shows the Vulnerable icon, "CN" adds
                    ' the Contagious class to it, and any other value shows nothing.
                    If IsDBNull(dr("InfectStatus")) = False Then
                        Dim InfPtNo As String = ""
                        If IsDBNull(dr("PT_NO")) = False Then
                            InfPtNo = HttpUtility.HtmlEncode(Convert.ToString(dr("PT_NO")))
                        End If
                        If dr("InfectStatus") = "VL" Then
                            InfDispnoByCntg = "<div class='InfectionFlag' data-infdisptno='" & InfPtNo & "'><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' >"
                        End If

                        If dr("InfectStatus") = "CN" Then
                            InfDispnoByCntg = "<div class='InfectionFlag' data-infdisptno='" & InfPtNo & "'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'>"

                        End If
                    End If

                    Dim vip As String = ""


                    ' Only the exact strings "VIP" and "VVIP" add a badge and increase their
                    ' counters. Other patient types leave vip blank.
                    If dr("ttc_pttype") = "VIP" Then
                        TotVip = TotVip + 1
                        vip = "<img style=' float: right;padding: 2px 4px;' src='../img/vip.png' alt='VIP' />"
                    ElseIf dr("ttc_pttype") = "VVIP" Then
                        TotVVip = TotVVip + 1
                        vip = "<img style=' float: right;padding: 2px 4px;' src='../img/vvip.png' alt='VVIP' /> "
                    End If

                    Dim High As String = ""


                    ' TSC_URGENT 'H' both increases the high-priority total and builds the HP
                    ' badge placed beside the patient number.
                    If dr("TSC_URGENT") = "H" Then
                        TotEmrgncy = TotEmrgncy + 1
                        High = "<div  class='Priority Legend ' title='High Priority Request' style='float:right;margin: -2px;' >"
                        High = High & "<b>HP</b></div>"
                    End If

                    Dim OpIp As String = ""

                    ' Anything other than 'O', including an unexpected code, is counted and
                    ' labelled as IP, so TotOP plus TotIP always equals the number of rows listed.
                    If dr("BMC_IPOP") = "O" Then
                        TotOP = TotOP + 1
                        OpIp = "<div  class='OP Legend '  style='float:right;height: 11px;padding: 4px;'>OP</div>"
                    Else
                        TotIP = TotIP + 1
                        OpIp = "<div  class='IP Legend ' style='float:right;height: 11px;padding: 4px;'>IP</div>"

                    End If


                    sbHtml.AppendLine("<td style='width:15%'>Bill # <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("BM_NO"))) & "</span>" & OpIp & "</td>")

                    sbHtml.AppendLine("<td class='EnableSelection' >Patient # <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("pt_no"))) & "</span>" & High.Trim() & "" & vip & "" & InfDispnoByCntg & "")

                    ' This cell shows only the year part of the age. The full years, months and
                    ' days breakdown is built later for the name cell.
                    sbHtml.AppendLine("  Age/Sex : <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("PTN_YEARAGE"))) & "/" & HttpUtility.HtmlEncode(Convert.ToString(dr("PTC_SEX"))) & "</span>")

                    If IsDBNull(dr("NsBed")) = False Then
                        sbHtml.AppendLine("  NS/Bed : <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("NsBed"))) & "</span>")
                    End If


                    ' The MLC label and the insured umbrella appear only for the exact value "Y".
                    If dr("BMC_MLC") = "Y" Then
                        sbHtml.AppendLine("<div style=' float: right;padding: 2px 4px;    BACKGROUND-COLOR: #4DA744;' class='Legend '>MLC</div>")
                    End If

                    If dr("insured") = "Y" Then
                        sbHtml.AppendLine("<img src='../Img/umbrella.png' style='float:right;'  title='Insured indication' />")
                    End If

                    sbHtml.AppendLine("</td>")

                    sbHtml.AppendLine("<td  style='width:30%'>Hospital : <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("MHC_DESC"))) & "</span></td>")
                    sbHtml.AppendLine("<td rowspan='2' align='center' style='background-color: rgba(158, 132, 158, 0.68);width: 30px;'><div><img src='../Img/ArrowDown.png' title='View Result'></div></td>")

                    sbHtml.AppendLine("</tr>")
                    sbHtml.AppendLine("<tr>")
                    ' Uses a fixed English month abbreviation through the invariant culture, so
                    ' the display does not change with the server's culture settings.
                    sbHtml.AppendLine("<td>Bill Date <span class='DispValue'>" & CType(dr("bmd_date"), Date).ToString("dd MMM yyyy", CultureInfo.InvariantCulture) & "</span></td>")

                    Dim GEndr = ""

                    ' Maps the sex code to a word. An unknown code or a NULL leaves GEndr empty,
                    ' so the age text below stands on its own.
                    If IsDBNull(dr("PTC_SEX")) = False Then
                        Select Case dr("PTC_SEX")
                            Case "M"
                                GEndr = "Male"
                            Case "F"
                                GEndr = "Female"
                            Case "T"
                                GEndr = "Transgender"
                            Case "O"
                                GEndr = "Other"
                        End Select
                    End If

                    ' Each age part defaults to 0 when its column is NULL.
                    Dim age = 0
                    Dim ageM = 0
                    Dim ageD = 0
                    If IsDBNull(dr("PTN_YEARAGE")) = False Then
                        age = CType(dr("PTN_YEARAGE"), Integer)
                    End If

                    If IsDBNull(dr("PTN_MONTHAGE")) = False Then
                        ageM = CType(dr("PTN_MONTHAGE"), Integer)
                    End If

                    If IsDBNull(dr("PTN_DAYAGE")) = False Then
                        ageD = CType(dr("PTN_DAYAGE"), Integer)
                    End If
                    ' The age breakdown is added only if some part is non-zero. For example, F
                    ' with 0 years, 3 months and 12 days gives "Female, 0 Ys,3 Ms,12 Ds", while
                    ' all zeros leave just "Female".
                    If age > 0 Or ageM > 0 Or ageD > 0 Then
                        If GEndr.Length > 0 Then
                            GEndr = GEndr & ", " & age & " Ys," & ageM & " Ms," & ageD & " Ds"
                        Else
                            GEndr = age & " Ys," & ageM & " Ms," & ageD & " Ds"
                        End If

                    End If

                    ' "--" stands in for a missing name so the cell never renders blank.
                    Dim ptname As String = "--"
                    If (IsDBNull(dr("ptc_name")) = False) Then
                        ptname = dr("ptc_name")
                    End If

                    Dim vipVvip As String = ""

                    ' LoadRights runs once for each row that has a patient number. A failure is
                    ' logged and queues a warning script, and the loop carries on with the next
                    ' bill.
                    If (IsDBNull(dr("PT_NO")) = False) Then
                        Try
                            LoadRights()
                        Catch ex As Exception
                            genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                            genFun.RunScript(Me, "ShowError('Warning','Unable to confirm rights');", False)

                        End Try
                    Else
                        vipVvip = ""
                    End If

                    Dim Donar As String = ""


                    ' The donor icon appears only when bmc_donor is exactly "Y".
                    If dr("bmc_donor") = "Y" Then
                        Donar = "<img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' />"
                    End If


                    ' The name is proper-cased and then encoded. GEndr contains only fixed words
                    ' and integers, which is why it is appended without encoding.
                    sbHtml.AppendLine("<td>Name  <span class='DispValue'>" & HttpUtility.HtmlEncode(StrConv(ptname, VbStrConv.ProperCase)) & "&nbsp;/" & GEndr & "&nbsp;" & vipVvip & "</span>" & Donar & "</td>")


                    sbHtml.AppendLine("<td>Doctor <span class='DispValue'>" & HttpUtility.HtmlEncode(StrConv(dr("DOC_NAME"), VbStrConv.ProperCase)) & "</span></td>")

                    sbHtml.AppendLine("</tr>")
                    sbHtml.AppendLine("</table></div>")
                    ' An empty, hidden DivResult follows each header block inside that bill's
                    ' wrapper.
                    sbHtml.AppendLine("<div style='display:none;'  class='DivResult'>")
                    sbHtml.AppendLine("</div>")
                    sbHtml.AppendLine("</div>")
                Next
            Else

                ' Shown when the filters match no rows. The summary and legend are still appended
                ' below with every counter at zero.
                sbHtml.Append("<table width='100%' style='    margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sbHtml.AppendLine("<tr><td colspan='12'>")
                sbHtml.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>No Result Found !</div>")
                sbHtml.AppendLine("        </td></tr>")
                sbHtml.AppendLine("        </table>")
            End If

            ' Closes DivInPatListPending and then DivDashBoardIP, in the reverse of the order they
            ' were opened.
            sbHtml.AppendLine("    </div>")
            sbHtml.AppendLine(" </div>")




            ' The summary reuses the loop counters, except "Total Pending", which is the raw _Da
            ' row count before de-duplication. A bill with three identical result rows adds 3
            ' there but only 1 to OP or IP.
            sbHtml.AppendLine("         <div id='DivRightSummary' class='LGShadow' >                  ")
            sbHtml.AppendLine("  <img class='NewButton' id='btnRefreshVeri' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute; margin-left: 2%;margin-top: 1%;' onclick='ReloadPage();' /> 	<h1 style='margin-top: 0px;margin-left: 11%;'>Summary Information</h1>             ")
            sbHtml.AppendLine("      <!-- Summary Values and Notes -->                               ")
            sbHtml.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHtml.AppendLine("     	<div class='SummaryCount OPS'>" & TotOP & "</div>")
            sbHtml.AppendLine("         <div class='SummaryNote OPS'>OP Pending</div>          ")
            sbHtml.AppendLine("     </div>")

            sbHtml.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHtml.AppendLine("     	<div class='SummaryCount IPS'>" & TotIP & "</div>")
            sbHtml.AppendLine("         <div class='SummaryNote IPS'>IP Pending</div>        ")
            sbHtml.AppendLine("     </div>")
            sbHtml.AppendLine("      <div class='SummaryMain'>                                       ")
            sbHtml.AppendLine("     	<div class='SummaryCount VVIPS'>" & TotVVip & "</div> ")
            sbHtml.AppendLine("         <div class='SummaryNote VVIPS'>VVIP Result</div>        ")
            sbHtml.AppendLine("     </div>  ")
            sbHtml.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHtml.AppendLine("     	<div class='SummaryCount VIPS'>" & TotVip & "</div>")
            sbHtml.AppendLine("         <div class='SummaryNote VIPS'>VIP Result</div>           ")
            sbHtml.AppendLine("     </div> ")

            sbHtml.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHtml.AppendLine("     	<div class='SummaryCount EMRS'>" & TotEmrgncy & "</div>")
            sbHtml.AppendLine("         <div class='SummaryNote EMRS'>High Priority</div>           ")
            sbHtml.AppendLine("     </div> ")

            sbHtml.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHtml.AppendLine("     	<div class='SummaryCount'>" & _Da.Rows.Count & "</div>")
            sbHtml.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")
            sbHtml.AppendLine("     </div>")

            sbHtml.AppendLine(" </div> ")
            ' The legend bar repeats the VIP, VVIP, OP, IP and HP totals beside their icons. The
            ' contagious, vulnerable, MLC, insured, donor and outside-test icons are fixed keys
            ' with no counts.
            sbHtml.AppendLine("<div id='DivLegendBar'>")
            sbHtml.AppendLine("<div><img src='../img/vip.png' alt='VIP' />")
            sbHtml.AppendLine(" <span ")
            sbHtml.AppendLine("  style='cursor: pointer;' class='Datacount'>" & TotVip & "</span></div>")
            sbHtml.AppendLine(" <div><img src='../img/vvip.png' alt='VVIP' />")
            sbHtml.AppendLine("        <span ")
            sbHtml.AppendLine("            style='cursor: pointer;' class='Datacount'>" & TotVVip & "</span></div>")
            sbHtml.AppendLine("<div> <div id='DivOP' title='OP Requests' class='OP Legend '>")
            sbHtml.AppendLine("        OP<span  ")
            sbHtml.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 9px;' class='Datacount'>" & TotOP & "</span></div></div>")
            sbHtml.AppendLine("<div> <div id='DivIP' title='IP Requests' style='    margin-left: 18px;            ' class='IP Legend '>")
            sbHtml.AppendLine("        IP<span  ")
            sbHtml.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & TotIP & "</span></div></div>")

            sbHtml.AppendLine("<div> <div id='DivEmrgency'   class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            sbHtml.AppendLine("     <b>HP</b><span  ")
            sbHtml.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & TotEmrgncy & "</span></div></div>")
            sbHtml.AppendLine("      <div id='Div5'>")
            sbHtml.AppendLine("      <div title='Contagious' style='float: right;margin-left: -3px;'>")
            sbHtml.AppendLine("          <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>")
            sbHtml.AppendLine("  </div>")

            sbHtml.AppendLine("      <div id='Div6'>")
            sbHtml.AppendLine("      <div title='Vulnerable' style='float: right;margin-left: -3px;'>")
            sbHtml.AppendLine("          <img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div>")
            sbHtml.AppendLine("  </div>")
            sbHtml.AppendLine("      <div id='Div7'>")

            sbHtml.AppendLine("  </div>")

            sbHtml.AppendLine("<div style='float: left;'> <div title='MLC Results'  style=' padding: 2px 4px;    BACKGROUND-COLOR: #4DA744;' class='Legend '>MLC</div></div>")
            sbHtml.AppendLine("<div style='float: left;'> <img  src='../Img/umbrella.png' style='float: left;MARGIN-LEFT: 17px;'  title='Insured indication' /></div>")
            sbHtml.AppendLine("<div><img style='float:right;background-color: rgba(0, 0, 0, 0.35);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' /></div>")

            sbHtml.AppendLine("    <div></div><img src='../LabResult/Img/OutSideTest.png' style='float:right;' title='Outside Test Indication'>")
            sbHtml.AppendLine("</div>")

            ' The whole fragment is written in a single call at the end, so an exception anywhere
            ' above leaves no partial HTML in the response.
            Response.Write(sbHtml.ToString())

        Catch ex As Exception
            ' A new GenFunction is created here because genFun is declared inside the Try block
            ' and is not in scope in the Catch. The log records the method name, message and raw
            ' URL.
            Dim _GenFun As New GenFunction()
            _GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed To Load Verification Home! Please Check Error Log !")
        End Try

    End Sub
#End Region

End Class

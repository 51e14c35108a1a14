' Builds an HTML fragment listing lab results awaiting verification and writes it straight to the
' response rather than through page controls. The worker method reads filter values from the
' request and session and turns them into two things: a quoted procedure group list and an SQL
' condition string. Both go to LabResultBLL.GetResultVerification. The rows it returns are
' collapsed into distinct header rows, and each one is rendered as a clickable block. Counters
' gathered in the same loop fill a summary panel and legend bar appended after the list, and
' values from data rows pass through HtmlText before entering the markup.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The whole fragment is built in one StringBuilder and written once at the end, so the client
    ''' receives one of three things: the complete markup, the procedure-group message, or a single
    ''' failure line. It never receives part of the list.
    ''' </summary>
    Private Sub LR_ResultVerificationHomeLoad()
        Dim ObjGen As New GenFunction
        Dim ObjLR As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
        Dim objdtResultVerify As New DataTable
        ' Assigning Nothing to a DateTime gives DateTime.MinValue. That value serves as the "no
        ' date supplied" marker later tested before any date filter is added.
        Dim FromDate As DateTime = Nothing
        Dim ToDate As DateTime = Nothing
        Dim ObjHosSettings As Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Dim ObjSettingsBLL As Cylaza.Sysatro.CAS.Domain.SettingsBLL
        Dim SBInpatientQuery As New System.Text.StringBuilder
        ObjSettingsBLL = New Cylaza.Sysatro.CAS.Domain.SettingsBLL
        ObjHosSettings = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Dim ProcGroupCode As String
        ProcGroupCode = ""
        Try
            ObjGen.CheckSession()
            ObjHosSettings = ObjSettingsBLL.GetHospitalSettings()
            Dim DtProcdureGroup As New DataTable
            Dim dateType As String = Request("DateType")
            ' The dates are parsed only when both Fdate and Tdate are present. If either is
            ' missing, both stay at MinValue and the query gets no date range at all.
            If IsNothing(Request("Fdate")) = False And IsNothing(Request("Tdate")) = False Then
                ' When Fdate does not convert under the dd/MM/yyyy pattern, the start falls back
                ' to two months before now. Only the date part is used later, because the value is
                ' reformatted without its time.
                If ObjGen.ConvertToDate(Request("Fdate").Trim, FromDate, "dd/MM/yyyy") = False Then
                    FromDate = DateTime.Now.AddMonths(-2)
                End If
                ' An unparseable Tdate falls back to today, so a bad end date still yields a range
                ' ending on the current day.
                If ObjGen.ConvertToDate(Request("Tdate").Trim, ToDate, "dd/MM/yyyy") = False Then
                    ToDate = DateTime.Now
                End If
            End If
            ' Convert.ToString turns a missing session value into an empty string, so
            ' ProcGroupCode is never Nothing from here on.
            ProcGroupCode = Convert.ToString(Session("PgCode"))
            ' "ALL" is replaced by every group GetProcedureGroups returns for the module and user.
            ' Rows A1 and B2 first build "'A1','B2',", and the trailing comma is then trimmed to
            ' give "'A1','B2'".
            If ProcGroupCode.Trim = "ALL" Then
                DtProcdureGroup = ObjLR.GetProcedureGroups(Request("Module"), Session("UserCode"))
                ProcGroupCode = ""
                For Each DRow As DataRow In DtProcdureGroup.Rows
                    ProcGroupCode = ProcGroupCode + "'" & DRow("PG_CODE") & "',"
                Next
                ' An empty group table leaves the string empty, which leads to the "Procedure
                ' Group Not Found" response below.
                ProcGroupCode = ProcGroupCode.Trim().TrimEnd(",")
            ElseIf ProcGroupCode = Nothing OrElse ProcGroupCode = "ALL" Then
            Else
                ' A leading tilde is dropped before quoting. For example, "~H1,H2" becomes
                ' "H1,H2", then "H1','H2", and finally "'H1','H2'" after the outer quotes are
                ' inserted.
                If ProcGroupCode.StartsWith("~") Then
                    ProcGroupCode = ProcGroupCode.Remove(0, 1)
                End If
                ProcGroupCode = ProcGroupCode.Replace(",", "','").TrimStart()
                ProcGroupCode = ProcGroupCode.Insert(0, "'")
                ProcGroupCode = ProcGroupCode.Insert(ProcGroupCode.Length, "'")
            End If

            ' Without at least one procedure group nothing is queried. A message table is written
            ' instead and the method returns before the main markup starts.
            If ProcGroupCode.Trim = "" Then
                SBInpatientQuery.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                SBInpatientQuery.AppendLine("<tr><td colspan='12'>")
                SBInpatientQuery.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                SBInpatientQuery.AppendLine("        </td></tr>")
                SBInpatientQuery.AppendLine("        </table>")
                Response.Write(SBInpatientQuery)
                Exit Sub
            End If

            Dim SbCondn As String = ""
            ' NumType selects which column the NumWise value is matched against. NumWise is read
            ' with .Trim and no presence check, so a request carrying NumType without NumWise
            ' throws, and the outer Catch then writes the failure line.
            If IsNothing(Request("NumType")) = False Then
                Select Case Request("NumType").Trim
                    ' BW restricts the result to bills whose bm_no equals NumWise through a
                    ' subquery on billmast and testresult. That subquery is tied to the session
                    ' lab outlet and, when PayType is non-empty, to bmc_cacr.
                    Case "BW"
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim PayTypeC As String = Request("PayType").Trim()
                            Dim SPrintNew As Integer = 0
                            ' A SinglePageLabeResult setting of 1 removes the entered-flag
                            ' condition from the subquery. A non-numeric setting fails the
                            ' implicit Integer conversion and ends in the outer Catch.
                            Dim ConfigSetting As String = System.Configuration.ConfigurationManager.AppSettings("SinglePageLabeResult")
                            If IsNothing(ConfigSetting) = False Then
                                SPrintNew = ConfigSetting
                            End If
                            SbCondn = SbCondn + " and billmast.bmc_slno in (SELECT (billmast.bmc_slno)  FROM billmast, testresult WHERE "
                            SbCondn = SbCondn + "    billmast.bmc_slno = testresult.bmc_slno   "
                            SbCondn = SbCondn + " " & IIf(PayTypeC.Trim.Length > 0, " AND billmast.bmc_cacr = '" + PayTypeC.Replace("'", "''") + "'", "") & "     "
                            SbCondn = SbCondn + " AND testresult.laboutlet = '" + Session("LbCode").ToString.Trim() + "' "
                            SbCondn = SbCondn + "   AND billmast.bm_no = '" + Request("NumWise").Trim.Replace("'", "''") + "'"

                            ' With SPrintNew not 1, the lab parameter decides which entered flags
                            ' qualify. "Y" admits only 'Y', and anything else admits 'Y' or 'J'.
                            ' NVL maps a null flag to 'N', so such rows are always left out.
                            If New LabResultBLL().GetLabParameter(Session("HoCode"), Session("LbCode")).AllowMechineResltForEntryUser = "Y" Then
                                ' The closing parenthesis of the subquery is appended in both
                                ' branches, whatever SPrintNew holds, so the IN clause is always
                                ' closed.
                                SbCondn = SbCondn & "  " + IIf(SPrintNew = 1, "", " AND NVL (testresult.tsc_entered, 'N') = 'Y'") + " ) "
                            Else
                                SbCondn = SbCondn & "  " + IIf(SPrintNew = 1, "", " AND NVL (testresult.tsc_entered, 'N') in ('Y','J')") + " ) "
                            End If
                        End If
                    Case "PW"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The typed number is first passed through
                            ' PatientBLL.PatientNumberConvert. The converted value, not the raw
                            ' input, is compared with billmast.pt_no.
                            SbCondn = SbCondn + " and billmast.pt_no='" + Replace(New PatientBLL().PatientNumberConvert(Request("NumWise").Trim), "'", "''") + "' "
                        End If

                    Case "SW"
                        If Request("NumWise").Trim.Length > 0 Then
                            SbCondn = SbCondn + " and testresult.smc_slno ='" + Request("NumWise").Trim.Replace("'", "''") + "' "
                        End If
                    Case "SR"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The value is uppercased and matched as a substring of the uppercased
                            ' PTC_SERVNO of the bill's patient, via a correlated subquery. Input
                            ' "ab1" therefore matches a stored value such as "XAB12".
                            SbCondn = SbCondn & " AND (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) like '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If

                    Case "PN"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The name search is a case-insensitive containment match, the same
                            ' shape as the PtName filter further down.
                            SbCondn = SbCondn & " AND UPPER(BILLMAST.PTC_NAME) LIKE '%" & Request("NumWise").ToString.ToUpper.Trim.Replace("'", "''") & "%' "
                        End If

                End Select
            End If
            ' A date condition is added only when both dates hold real values and DateType is "BW"
            ' or "EW". Any other DateType leaves the range off even though the dates were parsed.
            If FromDate <> Nothing And ToDate <> Nothing Then
                If dateType = "BW" Then
                    ' The range covers whole days, from 00:00:00 on the start day to 23:59:59 on
                    ' the end day. Formatting with the invariant culture keeps the day/month order
                    ' matching the to_date mask.
                    SbCondn = SbCondn + " and billmast.BMD_DATE between to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                ElseIf dateType = "EW" Then
                    ' EW applies the same whole-day range to the result entry date on testresult
                    ' instead of the bill date.
                    SbCondn = SbCondn + " and testresult.TSD_ENTDATE between to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                End If
            End If
            ' Each optional filter below is added only when its parameter is present and non-blank
            ' after trimming. The conditions are appended with "and", so they all narrow the
            ' result together.
            If IsNothing(Request("Clinic")) = False Then
                If Request("Clinic").Trim.Length > 0 Then
                    SbCondn = SbCondn + " and billmast.mh_code  ='" & Request("Clinic").Trim.Replace("'", "''") & "' "
                End If
            End If
            If IsNothing(Request("PtName")) = False Then
                If Request("PtName").Trim.Length > 0 Then
                    SbCondn = SbCondn & " and upper(billmast.PTC_NAME) like '%" & Request("PtName").ToString.ToUpper.Trim.Replace("'", "''") & "%' "
                End If
            End If
            If IsNothing(Request("Doctor")) = False Then
                If Request("Doctor").Trim.Length > 0 Then
                    SbCondn = SbCondn + " and billmast.DO_CODE  ='" & Request("Doctor").Trim.Replace("'", "''") & "' "
                End If
            End If
            If IsNothing(Request("Cust")) = False Then
                If Request("Cust").Trim.Length > 0 Then
                    SbCondn = SbCondn + " and billmast.CU_CODE  ='" & Request("Cust").Trim.Replace("'", "''") & "' "
                End If
            End If
            If IsNothing(Request("Insur")) = False Then
                If Request("Insur").Trim.Length > 0 Then
                    ' This condition and the Policy one refer to the patinsurance table, which
                    ' this method never names in a FROM clause. The condition string is only
                    ' meaningful inside the query GetResultVerification builds around it.
                    SbCondn = SbCondn + " and patinsurance.in_code  ='" & Request("Insur").Trim.Replace("'", "''") & "' "
                End If
            End If
            If IsNothing(Request("Test")) = False Then
                If Request("Test").Trim.Length > 0 Then
                    SbCondn = SbCondn + " and testresult.PD_CODE  ='" & Request("Test").Trim.Replace("'", "''") & "' "
                End If
            End If

            ' Only the exact value "P" adds the pending condition. It keeps tests whose entered
            ' flag is 'N' or null, and any other value is ignored.
            If IsNothing(Request("Pending")) = False Then
                If Request("Pending").Trim = "P" Then
                    SbCondn = SbCondn + " and nvl(testresult.TSC_ENTERED,'N')='N'  "
                End If
            End If
            If IsNothing(Request("Policy")) = False Then
                If Request("Policy").Trim.Length > 0 Then
                    SbCondn = SbCondn + " and PATINSURANCE.INS_POLICYNO='" & Request("Policy").Trim.Replace("'", "''") & "' "
                End If
            End If

            If IsNothing(Request("InterfaceRslt")) = False Then
                If Request("InterfaceRslt").Trim.Length > 0 Then
                    ' "Both" means no filter. Any other value is compared with the machine-result
                    ' flag, where null counts as 'N'.
                    If Request("InterfaceRslt").Trim <> "Both" Then
                        SbCondn = SbCondn + " and NVL (TSC_MACHINERESULT, 'N')='" & Request("InterfaceRslt").Trim.Replace("'", "''") & "' "
                    End If
                End If
            End If
            ' VV and VI filter on testresult.ttc_pttype. IP keeps every bill whose BMC_IPOP is not
            ' 'O', and OP keeps only 'O'. Unknown codes add nothing.
            If IsNothing(Request("PatCat")) = False Then
                If Request("PatCat").Trim.Length > 0 Then
                    If Request("PatCat").Trim = "VV" Then
                        SbCondn = SbCondn & " and testresult.ttc_pttype='VV' "
                    ElseIf Request("PatCat").Trim = "VI" Then
                        SbCondn = SbCondn & " and testresult.ttc_pttype='VI' "
                    ElseIf Request("PatCat").Trim = "IP" Then
                        SbCondn = SbCondn & " and billmast.BMC_IPOP  <> 'O' "
                    ElseIf Request("PatCat").Trim = "OP" Then
                        SbCondn = SbCondn & " and billmast.BMC_IPOP ='O' "
                    End If
                End If
            End If
            If IsNothing(Request("Emergency")) = False Then
                If Request("Emergency").Trim.Length > 0 Then
                    If Request("Emergency").Trim = "Y" Then
                        SbCondn = SbCondn & " and testresult.TSC_URGENT='H' "
                    End If
                End If
            End If

            ' The three flags below are true only when their parameter is exactly "Y". A missing
            ' value or any other value leaves them false, and they go to GetResultVerification as
            ' they stand.
            Dim ProcessedResult As Boolean = False
            If IsNothing(Request("ProResult")) = False Then
                If Request("ProResult") = "Y" Then
                    ProcessedResult = True
                End If
            End If

            Dim DblVerification As Boolean = False
            If IsNothing(Request("DblVerification")) = False Then
                If Request("DblVerification") = "Y" Then
                    DblVerification = True
                End If
            End If
            Dim isAddendum As Boolean = False
            If IsNothing(Request("Addendum")) = False Then
                If Request("Addendum") = "Y" Then
                    isAddendum = True
                End If
            End If

            ' The three empty strings are passed positionally between the condition string and the
            ' flags, so the argument order must match the business method's signature.
            objdtResultVerify = ObjLR.GetResultVerification(ProcGroupCode, Session("LbCode").ToString.Trim, SbCondn, "", "", "", DblVerification, ProcessedResult, isAddendum)
            Dim dv As New DataView(objdtResultVerify)
            ' ToTable with distinct=True keeps one row per unique combination of the listed
            ' columns, which collapses the per-test rows of a bill into header rows. A bill whose
            ' tests differ in any listed column, for example TSC_URGENT, still yields one header
            ' per distinct value.
            Dim dtNewResultverify As DataTable = dv.ToTable(True, "BMC_SLNO", "pt_no", "ptc_name", "PTC_SEX", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "bmd_date", "DOC_NAME", "MHC_DESC", "BM_NO", "ttc_pttype", "TSC_URGENT", "BMC_IPOP", "InfectStatus", "insured", "BMC_MLC", "bmc_donor", "NsBed", "ip_no", "do_code")
            SBInpatientQuery.AppendLine("<div id='DivDashBoardIP' class='LGShadow Heightclass' >")
            Dim DblVerCount As Integer = 0
            ' This count is taken from the raw per-test rows, not from the distinct header rows.
            ' It therefore counts tests needing double verification, while the other counters
            ' count headers.
            DblVerCount = objdtResultVerify.Select("PDC_DOUBLEVERIFICATION='Y'").Count
            SBInpatientQuery.AppendLine("   	<div id='DivInPatListPending' class='InnerHeight' style='max-height: 450px;overflow: auto;'>")
            Dim VerificationCount As Integer = 0
            Dim VIPCount As Integer = 0
            Dim VVIPCount As Integer = 0
            Dim PriorityCount As Integer = 0
            Dim IPCount = 0
            Dim OPCount = 0
            ' VerificationCount numbers the headers from 1 upward, so each DivResultHead id is
            ' unique within the response.
            If dtNewResultverify.Rows.Count > 0 Then
                ' An empty filter with the sort "BM_NO asc" returns every distinct row ordered by
                ' bill number.
                For Each ReportRow As DataRow In dtNewResultverify.Select("", "BM_NO asc")
                    VerificationCount = VerificationCount + 1
                    SBInpatientQuery.AppendLine("<div style='width:100%;' class='LGShadow'>")
                    ' The bill number is placed both in the class list and in the data attributes,
                    ' together with the patient number and bill serial. This keeps every header
                    ' for the same bill identifiable in the markup.
                    SBInpatientQuery.AppendLine("<div  class='DivResultHead " & HtmlText(ReportRow("BM_NO")) & "' style='margin-top: 5px;' id='DivResultHead" & VerificationCount & "' data-ptno= '" & HtmlText(ReportRow("pt_no")) & "' data-BmcSlno='" & HtmlText(ReportRow("BMC_SLNO")) & "' data-BmNo='" & HtmlText(ReportRow("BM_NO")) & "' >")
                    SBInpatientQuery.Append("<table width='100%'  border='0' cellspacing='0' cellpadding='4' id='tblIpList' style='background-color: #f5f5f5;margin-bottom: 0px;border: 1px solid rgb(72, 166, 202);cursor: pointer;'>")
                    SBInpatientQuery.AppendLine("<tr>")
                    Dim InfectStatus As String = ""
                    ' An infection icon is produced only for "VL" (class Vulnerable) or "CN"
                    ' (classes Vulnerable and Contagious). Other codes and nulls leave it empty,
                    ' and the patient number goes into data-infdisptno, empty when PT_NO is null.
                    If IsDBNull(ReportRow("InfectStatus")) = False Then
                        Dim Ptno As String = ""
                        If IsDBNull(ReportRow("PT_NO")) = False Then
                            Ptno = ReportRow("PT_NO")
                        End If
                        If ReportRow("InfectStatus") = "VL" Then
                            InfectStatus = "<div class='InfectionFlag' data-infdisptno='" & HtmlText(Ptno) & "'><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' ></div>"
                        End If
                        If ReportRow("InfectStatus") = "CN" Then
                            InfectStatus = "<div class='InfectionFlag' data-infdisptno='" & HtmlText(Ptno) & "'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'></div>"
                        End If
                    End If

                    Dim VPatLbl As String = ""
                    ' The VIP and VVIP counters rise once per rendered header, and their totals
                    ' appear in both the summary panel and the legend bar.
                    If ReportRow("ttc_pttype") = "VIP" Then
                        VIPCount = VIPCount + 1
                        VPatLbl = "<img src='../Img/vip.png' style='float: right;' alt='VIP' title='VIP' /> "
                    ElseIf ReportRow("ttc_pttype") = "VVIP" Then
                        VVIPCount = VVIPCount + 1
                        VPatLbl = "<img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' />"
                    End If
                    Dim PriorityLbl As String = ""
                    If ReportRow("TSC_URGENT") = "H" Then
                        PriorityCount = PriorityCount + 1
                        PriorityLbl = "<div  class='Priority Legend ' title='High Priority Request' style='float:right;margin: -2px;' >"
                        PriorityLbl = PriorityLbl + "<b>HP</b></div>"
                    End If
                    Dim Iop = ""
                    ' Every BMC_IPOP value other than "O" is counted and labelled as IP. OPCount
                    ' plus IPCount therefore always equals the number of headers.
                    If ReportRow("BMC_IPOP") = "O" Then
                        OPCount = OPCount + 1
                        Iop = "<div  class='OP Legend '  style='float:right;'>OP</div>"
                    Else
                        IPCount = IPCount + 1
                        Iop = "<div  class='IP Legend ' style='float:right;'>IP</div>"
                    End If
                    SBInpatientQuery.AppendLine("<td class='EnableSelection' style='width:15%'>Bill # <span class='DispValue'>" & HtmlText(ReportRow("BM_NO")) & "</span>" & Iop & "</td>")


                    SBInpatientQuery.AppendLine("<td class='EnableSelection' >Patient ID <span class='DispValue'>" & HtmlText(ReportRow("pt_no")) & "" & PriorityLbl.Trim & "" & VPatLbl & "" & InfectStatus & "</span>")
                    Dim GenderAge As String = ""
                    If IsDBNull(ReportRow("PTC_SEX")) = False Then
                        Select Case ReportRow("PTC_SEX")
                            Case "M"
                                GenderAge = "Male"
                            Case "F"
                                GenderAge = "Female"
                            Case "T"
                                GenderAge = "Transgender"
                            Case "O"
                                GenderAge = "Other"
                        End Select
                    End If
                    ' The age text is built only when at least one of year, month or day is above
                    ' zero, and years are always printed. For example, M, 34, 2, 5 gives "Male, 34
                    ' Ys,2 Ms,5 Ds", and 0 years, 3 months, 0 days with no sex gives "0 Ys,3 Ms,".
                    If ReportRow("PTN_YEARAGE") > 0 Or ReportRow("PTN_MONTHAGE") > 0 Or ReportRow("PTN_DAYAGE") > 0 Then
                        If GenderAge.Length > 0 Then
                            GenderAge = GenderAge & ", " & ReportRow("PTN_YEARAGE") & " Ys" & If(ReportRow("PTN_MONTHAGE") > 0, "," & ReportRow("PTN_MONTHAGE") & " Ms,", "") & If(ReportRow("PTN_DAYAGE") > 0, ReportRow("PTN_DAYAGE") & " Ds", "")
                        Else
                            GenderAge = ReportRow("PTN_YEARAGE") & " Ys" & If(ReportRow("PTN_MONTHAGE") > 0, "," & ReportRow("PTN_MONTHAGE") & " Ms,", "") & If(ReportRow("PTN_DAYAGE") > 0, ReportRow("PTN_DAYAGE") & " Ds", "")
                        End If
                    End If


                    SBInpatientQuery.AppendLine("  Gender/Age : <span class='DispValue'>" & GenderAge & "</span>")

                    ' The NS/Bed line is left out entirely when the value is null, rather than
                    ' being shown empty.
                    If IsDBNull(ReportRow("NsBed")) = False Then
                        SBInpatientQuery.AppendLine("  NS/Bed : <span class='DispValue'>" & HtmlText(ReportRow("NsBed")) & "</span>")
                    End If


                    If ReportRow("BMC_MLC") = "Y" Then
                        SBInpatientQuery.AppendLine("<img src='../Img/Mlc.png' style='float:right;margin-right:5px'  title='MLC' />")
                    End If
                    If ReportRow("insured") = "Y" Then
                        SBInpatientQuery.AppendLine("<img src='../Img/umbrella.png' style='float:right;margin-right:5px'  title='Insured' />")
                    End If
                    SBInpatientQuery.AppendLine("</td>")

                    SBInpatientQuery.AppendLine("<td  style='width:30%'>Hospital : <span class='DispValue'>" & HtmlText(ReportRow("MHC_DESC")) & "</span></td>")

                    SBInpatientQuery.AppendLine("<td rowspan='2' align='center' style='background-color: rgb(192, 232, 247);width: 30px;'><div><img src='../Img/ArrowDown.png' title='View Result'></div></td>")
                    SBInpatientQuery.AppendLine("</tr>")

                    SBInpatientQuery.AppendLine("<tr>")
                    ' With the invariant culture, "dd MMM yyyy" renders the month as a
                    ' three-letter English abbreviation regardless of the server culture.
                    SBInpatientQuery.AppendLine("<td>Bill Date <span class='DispValue'>" & CDate(ReportRow("bmd_date")).ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</span></td>")
                    ' "--" stands in for a null patient name so that the proper-case conversion
                    ' below always receives text.
                    Dim ptName As String = "--"
                    If IsDBNull(ReportRow("ptc_name")) = False Then
                        ptName = ReportRow("ptc_name")
                    End If


                    ' The treatment summary icon is offered only when the row has a patient number
                    ' and the Rights table in ViewState contains the TREATMENT_SUMMARY menu entry.
                    Dim CheckTS As String = ""
                    If IsDBNull(ReportRow("PT_NO")) = False Then
                        Try
                            If CType(ViewState("Rights"), DataTable).Select("CMENU_UNIQUEID='TREATMENT_SUMMARY'").Count > 0 Then
                                ' The tooltip reads "Treatment Summary" for OP bills and "Progress
                                ' Note Summary" for all others. The data attributes carry patient,
                                ' IP/OP code, IP number and doctor code for the click handler.
                                CheckTS = "<img src='../img/TreatmentSum.png' id='btnTrSummary' alt='Treatment Summary' class='NewButton PToolClick' title='" & IIf(ReportRow("BMC_IPOP") = "O", "Treatment Summary", "Progress Note Summary") & "' "
                                CheckTS = CheckTS + "style='margin-top: -5px;margin-left: 10px;display: inline;float: right;height: 13px;' data-ptno='" & HtmlText(ReportRow("PT_NO")) & "' data-ipop='" & HtmlText(ReportRow("BMC_IPOP")) & "' "
                                CheckTS = CheckTS + "data-IPNo='" & HtmlText(ReportRow("ip_no")) & "' "
                                CheckTS = CheckTS + "data-docode='" & HtmlText(ReportRow("do_code")) & "' />"
                            Else
                                CheckTS = ""
                            End If

                        Catch ex As Exception
                            ' A failure here, such as Rights not being a DataTable in ViewState,
                            ' is caught per row. It is logged and a warning script is registered,
                            ' while CheckTS stays empty and the loop goes on with the next header.
                            ObjGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
                            ObjGen.RunScript(Me, "ShowError('Warning','Unable to confirm rights');", False)
                        End Try
                    Else
                        CheckTS = ""
                    End If


                    Dim Donor = ""
                    If ReportRow("bmc_donor") = "Y" Then
                        Donor = "<img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor' />"
                    End If
                    ' StrConv applies proper case before HTML encoding, so a stored name in upper
                    ' case is shown with only initial capitals.
                    SBInpatientQuery.AppendLine("<td>Name  <span class='DispValue'>" & HtmlText(StrConv(ptName, VbStrConv.ProperCase)) & "&nbsp;" & CheckTS & "</span>" & Donor & "</td>")

                    SBInpatientQuery.AppendLine("<td>Doctor <span class='DispValue'>" & HtmlText(StrConv(ReportRow("DOC_NAME"), VbStrConv.ProperCase)) & "</span>")
                    SBInpatientQuery.AppendLine("</td>")
                    SBInpatientQuery.AppendLine("</tr>")
                    SBInpatientQuery.AppendLine("</table></div>")

                    ' Every header is followed by an empty, hidden DivResult container inside the
                    ' same shadow block. The arrow cell with the title "View Result" sits beside
                    ' it.
                    SBInpatientQuery.AppendLine("<div style='display:none;position:relative:float:left;'  class='DivResult'>")

                    SBInpatientQuery.AppendLine("</div>")
                    SBInpatientQuery.AppendLine("</div>")

                Next
            Else
                ' When no distinct rows come back, a single "No Result Found" table replaces the
                ' list. The summary and legend are still written, with every counter at zero.
                SBInpatientQuery.Append("<table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                SBInpatientQuery.AppendLine("<tr><td colspan='12' style='text-align:center;'>")
                SBInpatientQuery.AppendLine(" No Result Found !")
                SBInpatientQuery.AppendLine("        </td></tr>")
                SBInpatientQuery.AppendLine("        </table>")
            End If
            SBInpatientQuery.AppendLine("<div style='height:15px;'></div>")
            SBInpatientQuery.AppendLine("    </div>")
            SBInpatientQuery.AppendLine(" </div>")
            ' The summary panel starts hidden. Its counts come from the loop above, and "Total
            ' Pending" uses the number of distinct header rows rather than the number of tests.
            SBInpatientQuery.AppendLine("         <div id='DivRightSummary' class='LGShadow Heightclass' style='display:none;' >                  ")
            SBInpatientQuery.AppendLine("<div id='DivSummaryCap' style='width: 15px;'><img id='imgSummExpand' src='../img/Expand.png' alt='' style='top: 312px; position: absolute; left: -3px;' title='Show Summary [Alt + X]' accesskey='X'></div>")
            SBInpatientQuery.AppendLine("  <img class='NewButton' id='btnRefreshVeri' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute;margin-top: 1px;right:2px'  /> 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            SBInpatientQuery.AppendLine("      <!-- Summary Values and Notes -->                               ")
            SBInpatientQuery.AppendLine("  <div style='overflow:auto;' class='divSummaryInner'>")
            SBInpatientQuery.AppendLine("     <div class='SummaryMain'>                                        ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount OPS'>" & OPCount & "</div>")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote OPS'>OP Pending</div>          ")
            SBInpatientQuery.AppendLine("     </div>")
            SBInpatientQuery.AppendLine("     <div class='SummaryMain'>                                        ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount IPS'>" & IPCount & "</div>")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote IPS'>IP Pending</div>        ")
            SBInpatientQuery.AppendLine("     </div>")
            SBInpatientQuery.AppendLine("      <div class='SummaryMain'>                                       ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount VVIPS'>" & VVIPCount & "</div> ")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote VVIPS'>VVIP Result</div>        ")
            SBInpatientQuery.AppendLine("     </div>  ")
            SBInpatientQuery.AppendLine("     <div class='SummaryMain'>                                        ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount VIPS'>" & VIPCount & "</div>")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote VIPS'>VIP Result</div>           ")
            SBInpatientQuery.AppendLine("     </div> ")

            SBInpatientQuery.AppendLine("     <div class='SummaryMain'>                                        ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount '>" & DblVerCount & "</div>")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote '>Double Verification</div>           ")
            SBInpatientQuery.AppendLine("     </div> ")

            SBInpatientQuery.AppendLine("     <div class='SummaryMain'>                                        ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount EMRS'>" & PriorityCount & "</div>")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote EMRS'>High Priority</div>           ")
            SBInpatientQuery.AppendLine("     </div> ")

            SBInpatientQuery.AppendLine("     <div class='SummaryMain'>                                        ")
            SBInpatientQuery.AppendLine("     	<div class='SummaryCount'>" & dtNewResultverify.Rows.Count & "</div>")
            SBInpatientQuery.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")
            SBInpatientQuery.AppendLine("     </div>")
            SBInpatientQuery.AppendLine("     </div>")
            SBInpatientQuery.AppendLine(" </div> ")

            ' The legend bar is static markup apart from the VIP, VVIP, OP, IP and High Priority
            ' counts, which repeat the summary panel values.
            SBInpatientQuery.AppendLine("<div id='DivLegendBar'>")

            SBInpatientQuery.AppendLine(" <div > <div id='Divdblver' title='Double Verification' class='DblVeri Legend' style='float: right;margin-left: -5px;'>D</div></div>")

            SBInpatientQuery.AppendLine("<div><div id='DivPanic'  title='Panic' class='Panic Legend' title='Panic' style='float: right;margin-left: -5px;' >P</div></div>")
            SBInpatientQuery.AppendLine("<div><div id='DivAbnormal'  title='Abnormal' class='Abnormal Legend' style='float: right;margin-left: -5px;' >A</div></div>")

            SBInpatientQuery.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>VIP</span><img src='../Img/vip.png'  alt='VIP' title='VIP' /><span style='cursor: pointer;margin-top: -8px;margin-left: -3px;font-weight: bold;' class='Datacount'>" & VIPCount & "</span></div>")
            SBInpatientQuery.AppendLine(" <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>VVIP</span><img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' /><span style='cursor: pointer; pointer;margin-top: -8px;margin-left: 17px;font-weight: bold;' class='Datacount'>" & VVIPCount & "</span></div>")
            SBInpatientQuery.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>OP</span> <div id='DivOP' title='OP Requests' class='OP Legend'>")
            SBInpatientQuery.AppendLine("        OP<span  ")
            SBInpatientQuery.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 9px;' class='Datacount'>" & OPCount & "</span></div></div>")

            SBInpatientQuery.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>IP</span> <div id='DivIP' title='IP Requests' style='    margin-left: 18px;            ' class='IP Legend'>")
            SBInpatientQuery.AppendLine("        IP<span  ")
            SBInpatientQuery.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IPCount & "</span></div></div>")
            SBInpatientQuery.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>High Priority</span> <div id='DivEmrgency'   class='Priority Legend' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            SBInpatientQuery.AppendLine("     <b>HP</b><span  ")
            SBInpatientQuery.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & PriorityCount & "</span></div></div>")

            SBInpatientQuery.AppendLine("      <div id='Div5'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Contagious</span>")
            SBInpatientQuery.AppendLine("      <div title='Contagious' style='float: right;margin-left: -3px;'>")
            SBInpatientQuery.AppendLine("          <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>")
            SBInpatientQuery.AppendLine("  </div>")
            SBInpatientQuery.AppendLine("      <div id='Div6'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Vulnerable</span>")
            SBInpatientQuery.AppendLine("      <div title='Vulnerable' style='float: right;margin-left: -3px;'>")
            SBInpatientQuery.AppendLine("          <img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div>")
            SBInpatientQuery.AppendLine("  </div>")

            SBInpatientQuery.AppendLine("      <div id='Div7'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -14px;'>Machine</span>")
            SBInpatientQuery.AppendLine("    <div id='DivMechineResult'  title='Machine Result' style=' cursor: pointer;  margin-top: 1px;width: 24px;  padding-right: 7px;' >")
            SBInpatientQuery.AppendLine("     <img src='Img/Mechine.png' style='float:right;margin-top: 4px;margin-left: 1px;width: 88%;'   /></div>")
            SBInpatientQuery.AppendLine("  </div>")
            SBInpatientQuery.AppendLine("<div id='Divproc'> <span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -14px;'>Procedure Remarks</span>")
            SBInpatientQuery.AppendLine("      <div title='Procedure Remarks' style='float: right;margin-top: 3px;'>")
            SBInpatientQuery.AppendLine("          <img id='imgproc' src='../img/Procedure.png' alt='Procedure Remark' ></div>")
            SBInpatientQuery.AppendLine("  </div>")

            SBInpatientQuery.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>MLC</span><img src='../Img/Mlc.png' style='float:left;padding: 2px 4px;' alt=''  title='MLC' /> <span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Insured</span><img  src='../Img/umbrella.png' style='float: left;margin-top: 3px;'  title='Insured' /></div>")
            SBInpatientQuery.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Donor</span><img style='float:right;background-color: rgba(0, 0, 0, 0.35);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor' /></div>")
            SBInpatientQuery.AppendLine("    <div  style='height: 10px;background-color: rgba(136, 63, 181, 0.30);padding: 4px;border: solid 1px;'>Not entered result</div>")
            SBInpatientQuery.AppendLine("    <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Outside Test</span></div><img src='../LabResult/Img/OutSideTest.png' style='margin-top:3px;' title='Outside Test'>")
            SBInpatientQuery.AppendLine("</div>")
            ' The response is written only here, so an exception at any earlier point discards the
            ' partly built markup.
            Response.Write(SBInpatientQuery.ToString())
        Catch ex As Exception
            ' On any failure the exception is logged with the method name and raw URL, and the
            ' client receives only a short failure line.
            Dim objGenericFunc As New GenFunction
            objGenericFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed To Load Verification Home! Please Check Error Log !")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing and DBNull both become an empty string, and every other value is converted with
    ''' Convert.ToString and HTML-encoded. For example, "A&amp;B" becomes "A&amp;amp;B" and 42
    ''' becomes "42".
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return System.Web.HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

End Class

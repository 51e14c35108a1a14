Imports System.IO
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Text

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Calls the LR_ method that Request("Action") names without its prefix (Action=GetDoctor calls
    ''' LR_GetDoctor), each argument from the request parameter named like the method's parameter;
    ''' a missing one takes the parameter's default. An unknown Action writes nothing.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' GetMethod matches on the name alone, and these flags include NonPublic, so Private
        ' methods such as LR_ResultEntryHomeLoad can be reached. A missing Action yields the name
        ' "LR_", which matches nothing, so the page exits without writing anything.
        Dim method As System.Reflection.MethodInfo = GetType(LRAjaxRequest).GetMethod("LR_" & Request("Action"), System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        If method Is Nothing Then Exit Sub
        ' The verification list reads ViewState("Rights"), which only LoadRights sets.
        If method.Name = "LR_ResultVerificationHomeLoad" Then LoadRights()
        ' Convert.ChangeType turns each request string into the parameter's type. For example, "7"
        ' becomes 7 for an Integer parameter, and a value that cannot be converted throws. A
        ' missing required parameter is passed as Nothing. Reflection wraps any exception from the
        ' invoked method in a TargetInvocationException. LR_ResultEntryHomeLoad has no parameters,
        ' so it receives an empty array and reads Request itself.
        method.Invoke(Me, method.GetParameters().Select(Function(p) If(Request(p.Name) Is Nothing, If(p.IsOptional, p.DefaultValue, Nothing), Convert.ChangeType(Request(p.Name), p.ParameterType))).ToArray())
    End Sub

    ''' <summary>
    ''' Builds one HTML fragment and writes it to the response. The fragment holds the results of
    ''' tests filtered by the request parameters and limited to the session's procedure groups and
    ''' lab outlet, a hidden summary panel of counts, and a legend bar. It can stop early with a
    ''' plain message when there are no procedure groups or when a date is invalid. Any exception is
    ''' logged and replaced with a fixed text message.
    ''' </summary>
    Private Sub LR_ResultEntryHomeLoad()

        Dim Tmpfun As New GenFunction
        Dim bll As New LabResultBLL()
        Dim dtResult As New DataTable
        Dim sb As New StringBuilder
        Dim setbln As New SettingsBLL()
        Dim smg As New HospitalSettingsDto
        Dim status As String = ""

        Try


            ' Runs before any Session value below is read.
            Tmpfun.CheckSession()
            smg = setbln.GetHospitalSettings
            Dim param As LABParameterSettingDTO

            Dim fDate As DateTime
            Dim tDate As DateTime



            Dim mainproc As String = ""

            ' Convert.ToString returns an empty string for a missing session value. VB treats
            ' Nothing as "" in string comparisons, so an empty pgCode matches neither branch below
            ' and ends in the "Procedure Group Not Found" output.
            Dim pgCode As String = Convert.ToString(Session("PgCode"))
            Dim temptab As New DataTable

            ' For "ALL", the code list is rebuilt from the groups returned for the request's
            ' Module and the session user. Rows A1 and B2 give "'A1','B2',", and the trailing
            ' comma is then stripped. If no rows come back, pgCode stays empty.
            If pgCode.Trim = "ALL" Then
                temptab = bll.GetProcedureGroups(Request("Module"), Session("UserCode"))
                pgCode = ""

                For Each dr As DataRow In temptab.Rows
                    pgCode = pgCode & "'" & dr("PG_CODE") & "',"

                Next
                ' VB converts the string "," to a Char here, so TrimEnd removes the trailing
                ' comma(s) left by the loop.
                pgCode = (pgCode.Trim).TrimEnd(",")
            ElseIf pgCode <> Nothing AndAlso pgCode <> "ALL" Then
                ' A stored list may start with "~", which is dropped before quoting. For example,
                ' "~A1,B2" becomes "A1,B2".
                If pgCode.StartsWith("~") Then
                    pgCode = pgCode.Remove(0, 1)
                End If

                ' Replacing each comma with "','" closes one code and opens the next: "A1,B2"
                ' becomes "A1','B2". The two Inserts then add the outer quotes, giving
                ' "'A1','B2'".
                pgCode = pgCode.Replace(",", "','").TrimStart
                pgCode = pgCode.Insert(0, "'")

                pgCode = pgCode.Insert(pgCode.Length, "'")

            End If
            ' With no group codes there is nothing to query, so a one-cell message table is
            ' written and the method returns before any result lookup.
            If pgCode.Trim = "" Then
                sb.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sb.AppendLine("<tr><td colspan='14'>")
                sb.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                sb.AppendLine("        </td></tr>")
                sb.AppendLine("        </table>")
                Response.Write(sb)
                Exit Sub
            End If

            ' foruse collects extra SQL conditions, each starting with " and ", and is passed
            ' trimmed to GetTestResult. Request values are wrapped in single quotes with any inner
            ' quote doubled, so O'Neil becomes 'O''Neil'.
            Dim foruse As String = ""

            ' NumType chooses which column NumWise is matched against, and an unknown NumType adds
            ' nothing. Whenever NumType is sent, NumWise must also be sent, because .Trim on a
            ' missing value throws and the catch then writes the failure message.
            If Not IsNothing(Request("NumType")) Then

                Select Case Request("NumType").Trim
                    Case "BW"
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim PayType As String = Request("PayType").Trim
                            ' Bill-number search keeps bills whose bm_no matches exactly, that
                            ' belong to the session outlet, and that still have at least one
                            ' result with TSC_ENTERED null or 'N'. A non-empty PayType also
                            ' restricts bmc_cacr, and PayType must be present in the request for
                            ' the .Trim call.
                            foruse = foruse & " and billmast.bmc_slno in (SELECT  (billmast.bmc_slno)  FROM billmast, testresult" _
                                        & " WHERE     billmast.bmc_slno = testresult.bmc_slno     " &
                                        "" & IIf(PayType.Trim.Length > 0, " AND billmast.bmc_cacr = '" & PayType.Replace("'", "''") & "'", "") & "" &
                                         "     AND testresult.laboutlet = '" & Session("LbCode").ToString.Trim & "'" &
                                         "   AND billmast.bm_no = '" & Request("NumWise").Trim.Replace("'", "''") & "'       AND NVL (testresult.tsc_entered, 'N') = 'N') "
                        End If
                    Case "PW"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The typed patient number goes through PatientNumberConvert before
                            ' the exact match on billmast.pt_no.
                            Dim patientno As String = New PatientBLL().PatientNumberConvert(Request("NumWise").Trim)
                            foruse = foruse & " and billmast.pt_no='" & patientno.Trim.Replace("'", "''") & "' "
                        End If
                    Case "SW"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' Sample number (SW) and worklist number (WW) are exact matches on
                            ' testresult columns.
                            foruse = foruse & " and testresult.smc_slno ='" & Request("NumWise").Trim.Replace("'", "''") & "' "
                        End If
                    Case "WW"
                        If Request("NumWise").Trim.Length > 0 Then
                            foruse = foruse & " and testresult.TSC_WORKLISTNO  ='" & Request("NumWise").Trim.Replace("'", "''") & "' "
                        End If
                    Case "SR"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' Service-number search is a case-insensitive substring match on the
                            ' patient's PTC_SERVNO, read through a correlated subquery. For
                            ' example, "ab" becomes LIKE '%AB%'.
                            foruse = foruse & " AND (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) " & "like '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If
                    Case "PN"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' Patient-name search upper-cases both sides and matches anywhere in
                            ' the name.
                            foruse = foruse & " AND UPPER(BILLMAST.PTC_NAME) LIKE '%" & Request("NumWise").ToString.ToUpper.Trim.Replace("'", "''") & "%' "
                        End If
                End Select
            End If

            ' "IP" means any BMC_IPOP other than 'O', while "OP" means exactly 'O'. Any other OPIP
            ' value adds no condition.
            If Not IsNothing(Request("OPIP")) AndAlso Request("OPIP").Trim.Length > 0 Then

                Select Case Request("OPIP").Trim
                    Case "IP"
                        foruse = foruse & " and billmast.BMC_IPOP <> 'O' "
                    Case "OP"
                        foruse = foruse & " and billmast.BMC_IPOP = 'O' "
                End Select
            End If

            If Not IsNothing(Request("PtType")) AndAlso Request("PtType").Trim.Length > 0 Then
                ' Patient type, doctor, customer, insurer, test, and policy are all exact matches,
                ' and each is added only when its parameter is non-empty.
                foruse = foruse & " and billmast.bmc_ptcode=  '" & Request("PtType").Trim.Replace("'", "''") & "' "
            End If

            If Not IsNothing(Request("PtName")) AndAlso Request("PtName").Trim.Length > 0 Then
                foruse = foruse & " and upper(billmast.PTC_NAME) like '%" & Request("PtName").ToString.ToUpper.Trim.Replace("'", "''") & "%' "
            End If

            If Not IsNothing(Request("Doctor")) AndAlso Request("Doctor").Trim.Length > 0 Then
                foruse = foruse & " and billmast.DO_CODE  ='" & Request("Doctor").Trim.Replace("'", "''") & "' "
            End If
            If Not IsNothing(Request("Cust")) AndAlso Request("Cust").Trim.Length > 0 Then
                foruse = foruse & " and billmast.CU_CODE  ='" & Request("Cust").Trim.Replace("'", "''") & "' "
            End If
            If Not IsNothing(Request("Insur")) AndAlso Request("Insur").Trim.Length > 0 Then
                foruse = foruse & " and patinsurance.IN_CODE  ='" & Request("Insur").Trim.Replace("'", "''") & "' "
            End If
            If Not IsNothing(Request("Test")) AndAlso Request("Test").Trim.Length > 0 Then
                foruse = foruse & " and testresult.PD_CODE  ='" & Request("Test").Trim.Replace("'", "''") & "' "
            End If
            ' Only the value "P" applies the pending filter, and NVL makes a null TSC_ENTERED
            ' count as not entered.
            If Not IsNothing(Request("Pending")) AndAlso Request("Pending").Trim = "P" Then
                foruse = foruse & " and nvl(testresult.TSC_ENTERED,'N')='N'  "
            End If
            If Not IsNothing(Request("Policy")) AndAlso Request("Policy").Trim.Length > 0 Then
                foruse = foruse & " and PATINSURANCE.INS_POLICYNO='" & Request("Policy").Trim.Replace("'", "''") & "' "
            End If

            ' IP and OP repeat the OPIP conditions. Because every condition is ANDed, OPIP=IP
            ' together with PatCat=OP returns no rows.
            If Not IsNothing(Request("PatCat")) AndAlso Request("PatCat").Trim.Length > 0 Then

                If Request("PatCat").Trim = "VV" Then
                    foruse = foruse & " and testresult.ttc_pttype='VV' "
                ElseIf Request("PatCat").Trim = "VI" Then
                    foruse = foruse & " and testresult.ttc_pttype='VI' "
                ElseIf Request("PatCat").Trim = "IP" Then
                    foruse = foruse & " and billmast.BMC_IPOP <> 'O' "
                ElseIf Request("PatCat").Trim = "OP" Then
                    foruse = foruse & " and billmast.BMC_IPOP ='O' "
                End If

            End If

            ' Only "Y" adds the high-priority condition (TSC_URGENT='H'). Other non-empty values
            ' are ignored.
            If Not IsNothing(Request("Emergency")) AndAlso Request("Emergency").Trim.Length > 0 Then

                If Request("Emergency").Trim = "Y" Then
                    foruse = foruse & " and testresult.TSC_URGENT='H' "
                End If


            End If
            ' Any non-empty Mech value, including "N", restricts the list to machine results.
            If Not IsNothing(Request("Mech")) AndAlso Request("Mech").Trim.Length > 0 Then

                foruse = foruse & " and testresult.tsc_machineresult='Y' "


            End If

            If Not IsNothing(Request("Clinic")) AndAlso Request("Clinic").Trim.Length > 0 Then
                ' Unlike the other filters, the Clinic value is used without Trim, so surrounding
                ' spaces take part in the match.
                foruse = foruse & " and billmast.mh_code='" & Request("Clinic").Replace("'", "''") & "' "

            End If

            ' The outlet condition is added on every path, so rows are always limited to the
            ' session's LbCode. A missing LbCode throws at ToString and ends in the catch.
            foruse = foruse & " and testresult.LABOUTLET='" & Session("LbCode").ToString.Trim & "' "

            Dim fromDate = Request("Fdate")
            Dim toDate = Request("Tdate")


            ' The date range is applied only when both dates are present and non-empty; a single
            ' date is ignored. Both dates must parse as dd/MM/yyyy, otherwise a plain-text message
            ' is written and the method stops.
            If Not IsNothing(fromDate) AndAlso Not IsNothing(toDate) AndAlso fromDate.Trim.Length > 0 AndAlso toDate.Trim.Length > 0 Then
                If Tmpfun.ConvertToDate(fromDate, fDate, "dd/MM/yyyy") = False Then
                    Response.Write("Invalid From Date")
                    Exit Sub
                End If
                If Tmpfun.ConvertToDate(toDate, tDate, "dd/MM/yyyy") = False Then
                    Response.Write("Invalid To Date")
                    Exit Sub
                End If
                ' InvariantCulture keeps the text in dd/MM/yyyy form whatever the server culture,
                ' so it matches the to_date mask. The range runs from 00:00:00 on Fdate to
                ' 23:59:59 on Tdate, so both days are included.
                foruse = foruse & " and billmast.BMD_DATE >=    to_date('" & fDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00' ,'dd/MM/yyyy hh24:mi:ss')" & "  and billmast.BMD_DATE <=    to_date('" & tDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss ') "
            End If
            ' WorkListRequired is checked both for the header and for each row. The two checks
            ' must stay in step, or the Work # cells would shift every later column.
            param = New LabResultBLL().GetLabParameter(Session("HoCode"), Session("LbCode"))
            ' The three empty strings fill positional arguments of GetTestResult. All filtering
            ' built above travels in the final argument.
            dtResult = bll.GetTestResult(pgCode, Session("LbCode"), Session("HoCode").ToString.Trim, "", "", "", foruse.Trim)

            sb.AppendLine("<div id='DivDashBoardIP' class='LGShadow Heightclass' >")
            sb.AppendLine("   	<div id='DivInPatListPending' class='InnerHeight' style='max-height: 450px;overflow: auto;'>")
            sb.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr>")
            sb.AppendLine("        <th align='center'>Sl#</th>")
            sb.AppendLine("        <th>OP/IP</th>")
            sb.AppendLine("        <th>Bill#</th>")
            sb.AppendLine("        <th>Bill Date</th>")
            sb.AppendLine("        <th>Patient ID</th>")
            sb.AppendLine("        <th >Patient Name</th>")
            sb.AppendLine("        <th >NS/Bed</th>")
            sb.AppendLine("        <th >Sample #</th>")
            If param.WorkListRequired = "Y" Then
                sb.AppendLine("        <th >Work #</th>")
            End If
            sb.AppendLine("        <th>Main Procedure</th>")
            sb.AppendLine("        <th>Test</th>")
            sb.AppendLine("        <th>Result Type</th>")
            sb.AppendLine("        <th>Clinic</th>")
            sb.AppendLine("        <th>&nbsp;</th>")
            sb.AppendLine("        <th>&nbsp;</th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("     </thead>")
            sb.AppendLine("     <tbody >")
            ' These counters grow once per matching row and feed both the summary panel and the
            ' legend bar written after the table.
            Dim testCount As Integer = 0
            Dim VipCount1 As Integer = 0
            Dim VvipCount1 As Integer = 0
            Dim EmrPen1 = 0
            Dim IpCount1 As Integer = 0
            Dim OpCnt1 As Integer = 0
            Dim MechineResult As Integer = 0

            If dtResult.Rows.Count > 0 Then


                ' Active procedures (PDC_STATUS='Y') are loaded once before the loop and searched
                ' in memory for each row, instead of being queried per row.
                Dim prDt As DataTable = bll.GetProcedure(Session("HoCode").ToString.Trim, " PD.PDC_STATUS='Y' ")
                For Each drResult As DataRow In dtResult.Rows
                    testCount = testCount + 1

                    Dim expArr() As DataRow


                    If drResult("PD_CODE").ToString.Trim.Length > 0 Then
                        ' The first matching procedure row supplies the Main Procedure text. A
                        ' blank PD_CODE skips the lookup and leaves that cell empty.
                        expArr = prDt.Select("[PD_CODE]='" & drResult("PD_CODE").ToString.Trim & "'")
                    Else
                        expArr = Nothing
                    End If

                    ' The outside-test remark goes into data-remark, HTML-encoded, so that it can
                    ' be read on the client from the row element.
                    sb.AppendLine("<tr class='btnresultEntry' data-remark='" & HttpUtility.HtmlEncode(drResult("TESTOUTSIDEREMARKS").ToString) & "'>")
                    sb.AppendLine("<td>" & testCount & "</td>")

                    ' Exactly one of OpCnt1 and IpCount1 is incremented per row, so together they
                    ' equal testCount.
                    If drResult("BMC_IPOP") = "O" Then
                        OpCnt1 = OpCnt1 + 1
                        sb.AppendLine("<td><div  class='OP Legend '>OP</div></td>")
                    Else
                        IpCount1 = IpCount1 + 1
                        sb.AppendLine("<td><div  class='IP Legend '>IP</div></td>")
                    End If


                    sb.AppendLine("<td class='EnableSelection'>" & HttpUtility.HtmlEncode(drResult("BM_NO").ToString) & "</td>")

                    ' The bill date is formatted with InvariantCulture so that the separator is
                    ' always "/".
                    sb.AppendLine("<td>" & (CDate(drResult("bmd_date"))).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")

                    sb.AppendLine("<td class='EnableSelection'>" & HttpUtility.HtmlEncode(drResult("PT_NO").ToString) & "</td>")
                    Dim ptCat As String = ""

                    ' Names longer than 15 characters, after trimming, are cut to 15, trimmed
                    ' again, and given "...". A 20-character name therefore shows its first 15
                    ' characters, and the full name stays in the title tooltip.
                    Dim fullName As String = drResult("ptc_name").ToString
                    Dim shortName As String = drResult("ptc_name").ToString
                    If shortName.Trim.Length > 15 Then
                        shortName = Left(shortName, 15).Trim + "..."
                    End If
                    sb.AppendLine("<td  class='EnableSelection'  title='" & HttpUtility.HtmlEncode(fullName) & "'>" & HttpUtility.HtmlEncode(shortName.Trim) & "")

                    ' Only the exact values "VIP" and "VVIP" add an icon and a count. ptCat
                    ' carries the same value to the row's button as data-ptType.
                    If drResult("ttc_pttype") = "VIP" Then
                        VipCount1 = VipCount1 + 1
                        sb.AppendLine("<img style='padding: 2px 4px;' src='../img/vip.png' alt='VIP' />")
                        ptCat = "VIP"
                    ElseIf drResult("ttc_pttype") = "VVIP" Then
                        VvipCount1 = VvipCount1 + 1
                        sb.AppendLine("<img style='padding: 2px 4px;' src='../img/vvip.png' alt='VVIP' />")
                        ptCat = "VVIP"
                    End If

                    If drResult("bmc_donor") = "Y" Then
                        sb.AppendLine("<img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' />")
                    End If


                    ' Nurse station/bed text uses the same 15-character cut, with the full value
                    ' kept in the tooltip.
                    Dim nsBed As String = drResult("NsBed").ToString
                    Dim shortNsBed As String = drResult("NsBed").ToString
                    If shortNsBed.Trim.Length > 15 Then
                        shortNsBed = Left(shortNsBed, 15).Trim + "..."
                    End If
                    sb.AppendLine("<td   title='" & HttpUtility.HtmlEncode(nsBed) & "'>" & HttpUtility.HtmlEncode(shortNsBed.Trim) & "")
                    sb.AppendLine("</td>")
                    ' A null sample number still writes an empty cell so that the columns stay
                    ' aligned with the header.
                    If IsDBNull(drResult("smc_slno")) = False Then
                        sb.AppendLine("<td  class='EnableSelection'>" & HttpUtility.HtmlEncode(drResult("smc_slno").ToString) & "</td>")
                    Else
                        sb.AppendLine("<td></td>")
                    End If
                    If param.WorkListRequired = "Y" Then

                        If IsDBNull(drResult("TSC_WORKLISTNO")) = False Then
                            sb.AppendLine("<td>" & HttpUtility.HtmlEncode(drResult("TSC_WORKLISTNO").ToString) & "</td>")
                        Else
                            sb.AppendLine("<td></td>")
                        End If

                    End If

                    Dim testRefundimg As String = ""
                    ' Any refund amount above zero marks the row. The icon is placed inside the
                    ' Main Procedure cell, so it appears only when a main procedure was found.
                    If CDbl(drResult("BDN_REFUNDAMT")) > 0 Then
                        testRefundimg = "<img src='../LabResult/img/PartialRefund.png' style='float:right;'  title='Partial Refund Indication' />"
                    End If

                    ' mainproc is reset to "" when there is no match. Without the reset, the
                    ' previous row's main procedure would be copied into this row's
                    ' data-namemainproc.
                    If Not IsNothing(expArr) AndAlso expArr.Length > 0 Then
                        mainproc = expArr(0)("PDC_DESC").ToString.Trim
                        If mainproc.Trim.Length > 15 Then
                            mainproc = Left(mainproc, 15).Trim + "..."
                        End If
                        sb.AppendLine("<td  title='" & HttpUtility.HtmlEncode(expArr(0)("PDC_DESC").ToString.Trim) & "'>" & HttpUtility.HtmlEncode(mainproc) & testRefundimg & "</td>")


                    Else
                        sb.AppendLine("<td ></td>")
                        mainproc = ""
                    End If

                    Dim testname1 As String = ""
                    ' The test name follows the same 15-character cut and keeps the full name in
                    ' the tooltip.
                    testname1 = drResult("PDC_DESC").ToString.Trim
                    If testname1.Trim.Length > 15 Then
                        testname1 = Left(testname1, 15).Trim + "..."
                    End If
                    sb.AppendLine("<td  class='EnableSelection' title='" & HttpUtility.HtmlEncode(drResult("PDC_DESC").ToString) & "'>" & HttpUtility.HtmlEncode(testname1) & "")

                    ' MLC, insured, and outside-test icons are appended inside the still-open Test
                    ' cell before it is closed below.
                    If drResult("BMC_MLC") = "Y" Then

                        sb.AppendLine("<img src='../Img/Mlc.png' style='float:right;padding: 2px 4px;'  title='MLC' />")
                    End If
                    If drResult("insured") = "Y" Then
                        sb.AppendLine("<img src='../Img/umbrella.png' style='float:right;'  title='Insured' />")
                    End If

                    If drResult("TESTOUTSIDE") = "Y" Then
                        ' The outside-test icon comes with a hidden dialog div whose label is
                        ' empty here; its text has to be filled in on the client.
                        sb.AppendLine("<img src='../LabResult/Img/OutSideTest.png' style='float:right;' id='outSideTest'   /> <div id='Dialogdiv'  style='position: absolute; z-index: 1; padding: 0.3em; left: 851px; float: right; height: 86px; width: 11%; border: 2px solid rgb(255, 170, 127); display: none; background: rgb(255, 255, 255);'><label id='lblRemarkText'></label></div>")

                    End If

                    sb.AppendLine("</td>")

                    Dim ReportType As String = ""
                    Dim ReportTypeText As String = ""
                    ' A null report type leaves both the code and the label empty. The raw code is
                    ' still sent as data-Type on the button.
                    If IsDBNull(drResult("PDC_REPTYPE")) = False Then
                        ReportType = drResult("PDC_REPTYPE").ToString.Trim.ToUpper
                    End If


                    ' Each single-letter code maps to a display label. An unlisted code shows no
                    ' label.
                    Select Case ReportType.Trim.ToUpper
                        Case "X"
                            ReportTypeText = "Fixed Head"

                        Case "I"
                            ReportTypeText = "Immunology"

                        Case "N"
                            ReportTypeText = "Normal Value"
                        Case "A"
                            ReportTypeText = "ABO Grouping"
                        Case "B"
                            ReportTypeText = "Blood Group"
                        Case "C"
                            ReportTypeText = "Serology"
                        Case "D"
                            ReportTypeText = "DC"
                        Case "F"
                            ReportTypeText = "Free Form"
                        Case "G"
                            ReportTypeText = "GTT"
                        Case "H"
                            ReportTypeText = "Histopathology"
                        Case "R"
                            ReportTypeText = "Formated Form"
                        Case "L"
                            ReportTypeText = "Culture"
                        Case "M"
                            ReportTypeText = "Microbiology"
                        Case "O"
                            ReportTypeText = "None"
                        Case "P"
                            ReportTypeText = "Microscopy"
                        Case "S"
                            ReportTypeText = "Stool"
                        Case "U"
                            ReportTypeText = "Urine Micro"
                        Case "Y"
                            ReportTypeText = "Type RH"
                        Case "E"
                            ReportTypeText = "Semen Analysis"
                        Case "T"
                            ReportTypeText = "Cytology"
                        Case "J"
                            ReportTypeText = "Cytology(Gynic)"
                        Case "K"
                            ReportTypeText = "Cytology(Non Gynic)"

                    End Select

                    Dim MechineResultImg As String = ""
                    ' Each machine-produced result adds to MechineResult and gets a badge in the
                    ' Result Type cell.
                    If drResult("tsc_machineresult") = "Y" Then
                        MechineResult = MechineResult + 1
                        MechineResultImg = "<div  title='Machine Result indication' style='background-color: rgb(92, 185, 242);    width: 25px;    padding-right: 0px;    border-radius: 3px;    border: 1px solid gray;height: 21px;float: right;margin-top: 1px;'><img src='Img/Mechine.png' style='float:right; width:88%;'  title='Machine Result indication' /></div>"
                    End If
                    Dim InfectWarning As String = ""

                    ' "VL" shows the vulnerable icon, and "CN" adds the Contagious class as well.
                    ' Since these assignments replace InfectWarning, at most one infection icon
                    ' appears per row.
                    If drResult("InfectStatus") = "VL" Then

                        InfectWarning = "<div class='InfectionFlag' ><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' ></div>"
                    End If
                    If drResult("InfectStatus") = "CN" Then

                        InfectWarning = "<div class='InfectionFlag'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'></div>"
                    End If
                    ' &= appends the remarks icon after any infection icon rather than replacing
                    ' it. The remark text travels HTML-encoded in data-value.
                    If drResult("BillRemarks").ToString <> "" Then

                        InfectWarning &= "<img src='../img/remarks.png' id='imgRemarks' data-value='" & HttpUtility.HtmlEncode(drResult("BillRemarks").ToString) & "' class='RemarksFlag' runat='server' style='float:right;' />"

                    End If
                    sb.AppendLine("<td>" & ReportTypeText & "" & MechineResultImg & "" & InfectWarning & "</td>")
                    ' The cell shows the clinic alias, and the full clinic description goes in the
                    ' tooltip.
                    sb.AppendLine("<td title='" & HttpUtility.HtmlEncode(drResult("MHC_DESC").ToString.Trim) & "'>" & HttpUtility.HtmlEncode(drResult("MHC_ALIAS").ToString) & "</td>")
                    ' Only TSC_URGENT 'H' counts as high priority; this is the same value the
                    ' Emergency filter selects.
                    If drResult("TSC_URGENT") = "H" Then
                        EmrPen1 = EmrPen1 + 1
                        sb.AppendLine("   <td>       <div  class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")

                        sb.AppendLine("     <b>HP</b></div></td>")
                    Else
                        sb.AppendLine("<td></td>")
                    End If

                    ' The button id joins BMC_SLNO and TSC_PDCODESUB, so "123" and "45" give
                    ' btnresultEntry_12345. The data-* attributes carry the bill, sample, test,
                    ' group, and report-type keys for the client's result-entry action. ptCat is
                    ' written without encoding because it can only be "", "VIP" or "VVIP".
                    sb.AppendLine("<td><input type='Button' id='btnresultEntry_" & HttpUtility.HtmlEncode(drResult("BMC_SLNO").ToString & drResult("TSC_PDCODESUB").ToString) & "' data-ptType='" & ptCat & "' data-PdCode='" & HttpUtility.HtmlEncode(drResult("PD_CODE").ToString.Trim) & "' data-BmcSlno='" & HttpUtility.HtmlEncode(drResult("BMC_SLNO").ToString.Trim) & "' data-SmcSlno='" & HttpUtility.HtmlEncode(drResult("smc_slno").ToString) & "' data-nametest='" & HttpUtility.HtmlEncode(drResult("PDC_DESC").ToString.Trim) & "' data-namemainproc='" & HttpUtility.HtmlEncode(mainproc) & "'  data-test='" & HttpUtility.HtmlEncode(drResult("TSC_PDCODESUB").ToString.Trim) & "' data-BmcCnt='" & HttpUtility.HtmlEncode(drResult("BMC_CNT").ToString.Trim) & "' data-Type='" & HttpUtility.HtmlEncode(ReportType.Trim) & "' data-pgcode='" & HttpUtility.HtmlEncode(drResult("PG_CODE").ToString.Trim) & "' class='NewButton' value='Result' style='margin-top: -1px;' /></td>")
                    sb.AppendLine("</tr>")
                Next
            End If
            ' The placeholder row is written when the query returned no rows. Its colspan of 19
            ' covers the table with or without the Work # column.
            If testCount = 0 Then
                sb.AppendLine("<tr>")
                sb.AppendLine("<td colspan='19' style='text-align:center'>No Results !</td>")
                sb.AppendLine("</tr>")
            End If
            sb.AppendLine("        </tbody></table>")
            sb.AppendLine("    </div>")
            sb.AppendLine(" </div>")
            'Total Right Side Values Are Here

            sb.AppendLine("         <div id='DivRightSummary' class='LGShadow Heightclass' style='display:none;' >                  ")
            ' The summary panel starts hidden (display:none), and the expand image with access key
            ' X is how it is shown.
            sb.AppendLine("<div id='DivSummaryCap' style='width: 15px;'><img id='imgSummExpand' src='../img/Expand.png' alt='' style='top: 312px; position: absolute; left: -3px;' title='Show Summary [Alt + X]' accesskey='X'></div>")
            sb.AppendLine("  <img class='NewButton' id='btnRefresh' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute; margin-left: 2%;margin-top: 1px;right:2px;'  /> 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sb.AppendLine("      <!-- Summary Values and Notes -->                               ")
            sb.AppendLine("  <div style='overflow:auto;' class='divSummaryInner'>")
            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            sb.AppendLine("     <div id='DivOP1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            ' The summary values come from the counters filled in the row loop, so they always
            ' describe the same rows as the table.
            sb.AppendLine("     	<div class='SummaryCount OPS'>" & OpCnt1 & "</div>")
            sb.AppendLine("         <div class='SummaryNote OPS'>OP Pending</div>          ")
            sb.AppendLine("     </div>")
            sb.AppendLine("     <div id='DivIP1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount IPS'>" & IpCount1 & "</div>")
            sb.AppendLine("         <div class='SummaryNote IPS'>IP Pending</div>        ")
            sb.AppendLine("     </div>")

            sb.AppendLine("      <div id='DivVvip1'  style='cursor: pointer;' class='SummaryMain'>                                       ")
            sb.AppendLine("     	<div class='SummaryCount VVIPS'>" & VvipCount1 & "</div> ")
            sb.AppendLine("         <div class='SummaryNote VVIPS'>VVIP Result</div>        ")
            sb.AppendLine("     </div>  ")
            sb.AppendLine("     <div id='DivVip1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount VIPS'>" & VipCount1 & "</div>")
            sb.AppendLine("         <div class='SummaryNote VIPS'>VIP Result</div>           ")
            sb.AppendLine("     </div> ")
            sb.AppendLine("     <div id='DivEmrgency1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount EMRS'>" & EmrPen1 & "</div>")
            sb.AppendLine("         <div class='SummaryNote EMRS'>High Priority</div>           ")
            sb.AppendLine("     </div> ")
            sb.AppendLine("     <div id='DivMechineResultCount'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            sb.AppendLine("     	<div class='SummaryCount Mech Mechine'>" & MechineResult & "</div>")
            sb.AppendLine("         <div class='SummaryNote Mech Mechine'>Machine Result</div>           ")
            sb.AppendLine("     </div> ")

            sb.AppendLine("     <div class='SummaryMain'>                                        ")
            ' Rows.Count equals testCount here, because the loop adds one to testCount for every
            ' row.
            sb.AppendLine("     	<div class='SummaryCount'>" & dtResult.Rows.Count & "</div>")
            sb.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")

            sb.AppendLine("     </div>")

            sb.AppendLine("     </div>")

            sb.AppendLine(" </div> ")

            ' The legend bar repeats the VIP, VVIP, OP, IP, high-priority, and machine counts in
            ' Datacount spans. It also explains each icon used in the table.
            sb.AppendLine("<div id='DivLegendBar'>")

            sb.AppendLine(" <div><img src='../Img/vip.png'  alt='VIP' title='VIP' /><span style='cursor: pointer;margin-top: -8px;margin-left: -3px;font-weight: bold;' class='Datacount'>" & VipCount1 & "</span></div>")

            sb.AppendLine("  <div><img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' /><span style='cursor: pointer; pointer;margin-top: -8px;margin-left: 17px;font-weight: bold;' class='Datacount'>" & VvipCount1 & "</span></div>")


            sb.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>OP</span>    <div id='DivOP' class='OP Legend '>")
            sb.AppendLine("        OP<span  ")
            sb.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 5px;' class='Datacount'>" & OpCnt1 & "</span></div></div>")

            sb.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>IP</span>     <div id='DivIP' style='    margin-left: 27px;            ' class='IP Legend '>")
            sb.AppendLine("        IP<span  ")
            sb.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IpCount1 & "</span></div></div>")


            sb.AppendLine(" <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>High Priority</span>      <div id='DivEmrgency' class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")

            sb.AppendLine("     <b>HP</b><span  ")
            sb.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & EmrPen1 & "</span></div></div>")
            sb.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Machine</span>       <div id='DivMechineResult' class='Mech'  title='Machine Result indication' style=' cursor: pointer;margin-top: -2px;margin-left: 17px;width: 24px;padding-right: 4px;border-radius: 3px;border: 1px solid gray;' >")
            sb.AppendLine("     <img src='Img/Mechine.png' style='float:right;padding: 2px;width: 88%;'   /><span  ")
            sb.AppendLine("style='cursor: pointer;margin-top: -7px;margin-left: 21px;' class='Datacount'>" & MechineResult & "</span></div></div>")

            sb.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;'>MLC</span><img src='../Img/Mlc.png' style='float: right; margin-top: 2px;'  title='MLC' /></div><div>")
            sb.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Insured</span><img src='../Img/umbrella.png' style='float: left;MARGIN-LEFT: 17px;'  title='Insured indication' /></div>")

            sb.AppendLine("<div id='Div5'><div class='Status'>          Contagious</div>      <div style='float: right;margin-left: -3px;'>          <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>  </div>")
            sb.AppendLine("  <div id='Div6'><div class='Status'>Vulnerable</div><div style='float: right;margin-left: -3px;'><img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div> </div>")
            sb.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -4px;'>Donor</span><img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' /></div>")
            sb.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Outside Test</span><img src='../LabResult/Img/OutSideTest.png' style='float:right;' title='Outside Test Indication' /></div>")
            sb.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Partial Refund</span><img src='../LabResult/Img/PartialRefund.png' style='float:right;' title='Partial Refund Indication' /></div>")
            sb.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Billing Remarks</span><img src='../Img/remarks.png' style='float:right;' title='Billing Remarks' /></div>")


            sb.AppendLine("</div>")

            ' The fragment is written only once it is complete, so an exception while building it
            ' sends only the catch message and no half-built table.
            Response.Write(sb.ToString())

        Catch ex As Exception
            Dim logfun As New GenFunction
            ' The log entry records the method name, the exception message, and the raw request
            ' URL, and the exception object is passed along as well.
            logfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The client receives this plain text in place of the HTML fragment, whichever step
            ' failed.
            Response.Write("Failed To Load Verification Home! Please Check Error Log !")
        End Try
    End Sub


End Class

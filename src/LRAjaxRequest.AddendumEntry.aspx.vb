#Region "Imports"

Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Text
Imports System.Web

#End Region


Partial Class LRAjaxRequest
  Inherits System.Web.UI.Page

#Region " Lab Result "
#Region "Addendum Entry"

  ''' <summary>
  ''' This Function Used to Load Addendum Entry Home IP Card View
  ''' </summary>
  Private Sub LR_AddendumEntryHome()
    Dim GF As New GenFunction
    Dim objLabResult As LabResultBLL = New LabResultBLL()
    Dim dtpendingtest As New DataTable
    Dim sbData As New StringBuilder
    Dim objSettingsBLL As SettingsBLL = New SettingsBLL()
    Dim objhossetDTO As HospitalSettingsDto = New HospitalSettingsDto()
    Dim strprocname As String = ""
    Dim dtProceduregrp As DataTable = New DataTable()
    Dim strwhere As String
    ' These are filled through ConvertToDate's ByRef argument and stay at their default unless
    ' both Fdate and Tdate are sent.
    Dim FDate, TDate As DateTime
    Dim pgCode As String, strprocgroup As String = ""

    Try
      ' This runs first so that a request with no signed-in user throws into the Catch below and
      ' gets the failure text instead of a list.
      GF.CheckSession()
      objhossetDTO = objSettingsBLL.GetHospitalSettings()
      Dim objlbparam As LABParameterSettingDTO

      '========================GET PROCEDURE GROUP

      pgCode = Convert.ToString(Session("PgCode"))

      If pgCode.Trim() = "ALL" Then
        ' ALL takes every group the signed-in user holds in the module named by the request's
        ' Module value.
        dtProceduregrp = objLabResult.GetProcedureGroups(Request.Item("Module"), Session("UserCode"))

        strprocgroup = ""
        For Each dsrow As DataRow In dtProceduregrp.Rows

          ' Each code is quoted and followed by a comma, building an SQL IN list.
          strprocgroup &= "'" & dsrow.Item("Pg_Code") & "',"

        Next

        ' This drops the trailing comma: groups H1 and H2 give 'H1','H2', and then 'H1','H2'. When
        ' the user holds no groups, the list stays empty.
        strprocgroup = strprocgroup.Trim.TrimEnd(",")

      ElseIf pgCode <> Nothing AndAlso pgCode <> "ALL" Then

        ' A leading ~ is stripped before the list is quoted.
        If pgCode.StartsWith("~") Then
          pgCode = pgCode.Remove(0, 1)
        End If

        ' Quoting works like this: ~H1,H2 becomes H1,H2, then H1','H2, and after the two inserts
        ' 'H1','H2'. TrimStart removes only leading spaces, so spaces after commas stay inside the
        ' quotes.
        strprocgroup = pgCode.Replace(",", "','").TrimStart
        strprocgroup = strprocgroup.Insert(0, "'")
        strprocgroup = strprocgroup.Insert(strprocgroup.Length, "'")

      End If

      ' An empty list would leave GetAddendumEntryData with IN (), so the page answers with a
      ' message row and stops before querying.
      If strprocgroup.Trim() = "" Then
        sbData.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
        sbData.AppendLine("<tr><td colspan='12'>")
        sbData.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
        sbData.AppendLine("</td></tr>")
        sbData.AppendLine("</table>")
        Response.Write(sbData)
        Exit Sub
      End If

      ' strwhere collects extra conditions, each starting with And, which GetTestResult appends
      ' after its own hospital condition.
      strwhere = ""
      'Display Based On Card View Filter Code

      If Not IsNothing(Request.Item("NumType")) Then
        ' NumType says what NumWise holds. BW is a bill number, PW a patient number, SW a sample
        ' number, WW a work-list number, SR part of a service number and PN part of a patient
        ' name. NumWise must then be present, or Trim raises an exception that the Catch handles.
        ' An empty NumWise adds nothing.
        Select Case Request.Item("NumType").Trim()
          Case "BW"
            If Request.Item("NumWise").Trim().Length > 0 Then
              Dim PayType As String = Request.Item("PayType").Trim()
              ' BW keeps bills that have that number, are in this lab outlet and have at least one
              ' entered test. When PayType is sent, they must also carry that Bmc_Cacr value.
              strwhere &= " And Billmast.Bmc_Slno In (Select (Billmast.Bmc_Slno) From Billmast,Testresult "
              ' Single quotes are doubled here and in the filters below, so each value stays
              ' inside its SQL string literal.
              strwhere &= " Where Billmast.Bmc_Slno = Testresult.Bmc_Slno " & IIf(PayType.Trim().Length > 0, " And Billmast.Bmc_Cacr = '" & PayType.Replace("'", "''") & "'", "")
              strwhere &= " And Testresult.Laboutlet = '" & Session("LbCode").ToString().Trim() & "' "
              strwhere &= " And Billmast.Bm_No = '" & Request.Item("NumWise").Trim().Replace("'", "''") & "' And Nvl(Testresult.Tsc_Entered,'N') = 'Y') "
            End If
          Case "PW"
            If Request.Item("NumWise").Trim().Length > 0 Then
              ' The typed patient number is resolved to the stored one first, so digits alone such
              ' as 42 can find PT000042.
              Dim Ptno As String = New PatientBLL().PatientNumberConvert(Request.Item("NumWise").Trim())
              strwhere &= " And Billmast.Pt_No = '" & Ptno.Trim().Replace("'", "''") & "' "
            End If
          Case "SW"
            If Request.Item("NumWise").Trim().Length > 0 Then
              strwhere &= " And Testresult.Smc_Slno = '" & Request.Item("NumWise").Trim().Replace("'", "''") & "' "
            End If
          Case "WW"
            If Request.Item("NumWise").Trim().Length > 0 Then
              strwhere &= " And Testresult.Tsc_Worklistno = '" & Request.Item("NumWise").Trim().Replace("'", "''") & "' "
            End If
          Case "SR"
            If Request.Item("NumWise").Trim().Length > 0 Then
              ' The service number matches as a case-insensitive substring, read from the patient
              ' through a correlated subquery.
              strwhere &= " And (Select Upper(Patient.Ptc_Servno) From Patient Where Patient.Pt_No = Billmast.Pt_No ) Like '%" & Request.Item("NumWise").ToUpper().Trim().Replace("'", "''") & "%' "
            End If
          Case "PN"
            If Request.Item("NumWise").Trim().Length > 0 Then
              ' The patient name matches anywhere, case-insensitively, through Like '%...%'.
              strwhere &= "And Upper(Billmast.Ptc_Name) Like '%" & Request.Item("NumWise").ToString().ToUpper().Trim().Replace("'", "''") & "%' "
            End If
        End Select
      End If

      'Display based on OP/IP


      If Not IsNothing(Request.Item("OPIP")) AndAlso Request.Item("OPIP").Trim().Length > 0 Then
        ' IP means any Bmc_Ipop other than O, so blank codes count as in-patient. Other OPIP
        ' values add nothing.
        Select Case Request.Item("OPIP").Trim()
          Case "IP"
            strwhere &= " And Billmast.Bmc_Ipop <> 'O' "
          Case "OP"
            strwhere &= " And Billmast.Bmc_Ipop = 'O' "
        End Select
      End If
      'Display based on PatientType

      If Not IsNothing(Request.Item("PtType")) AndAlso Request.Item("PtType").Trim().Length > 0 Then
        ' The patient type code is matched exactly against the bill's Bmc_Ptcode.
        strwhere &= " And Billmast.Bmc_Ptcode = '" & Request.Item("PtType").Trim().Replace("'", "''") & "' "
      End If

      'Display based on PatientName

      If Not IsNothing(Request.Item("PtName")) AndAlso Request.Item("PtName").Trim().Length > 0 Then
        strwhere &= " And Upper(Billmast.Ptc_Name) Like '%" & Request.Item("PtName").ToString().ToUpper().Trim().Replace("'", "''") & "%' "
      End If

      'Display based on Doctor

      If Not IsNothing(Request.Item("Doctor")) AndAlso Request.Item("Doctor").Trim().Length > 0 Then
        ' The Doctor, Cust and Test filters match codes exactly.
        strwhere &= " And Billmast.Do_Code = '" & Request.Item("Doctor").Trim().Replace("'", "''") & "' "
      End If

      'Display based on Cutomer

      If Not IsNothing(Request.Item("Cust")) AndAlso Request.Item("Cust").Trim().Length > 0 Then
        strwhere &= " And Billmast.Cu_Code = '" & Request.Item("Cust").Trim().Replace("'", "''") & "' "
      End If

      'Diplay based on Insurance

      If Not IsNothing(Request.Item("Insur")) AndAlso Request.Item("Insur").Trim().Length > 0 Then
        ' Patinsurance can be named here because the base query left-joins it on the bill's
        ' patient.
        strwhere &= " And Patinsurance.In_Code = '" & Request.Item("Insur").Trim().Replace("'", "''") & "' "
      End If

      'Display based on Test

      If Not IsNothing(Request.Item("Test")) AndAlso Request.Item("Test").Trim().Length > 0 Then
        ' Test filters on the main procedure code Pd_Code, not on the sub-test code.
        strwhere &= " And Testresult.Pd_Code = '" & Request.Item("Test").Trim().Replace("'", "''") & "' "
      End If

      'Display based on Pending

      If Not IsNothing(Request.Item("Pending")) AndAlso Request.Item("Pending").Trim() = "P" Then
        ' Pending P adds a condition on Tsc_Entered, read through Nvl so that NULL counts as N.
        strwhere &= " And Nvl(Testresult.Tsc_Entered,'N') = 'N' "
      End If

      'Display based on Policy

      If Not IsNothing(Request.Item("Policy")) AndAlso Request.Item("Policy").Trim().Length > 0 Then
        ' The policy number, like Insur, is matched on the left-joined Patinsurance row.
        strwhere &= " And Patinsurance.Ins_Policyno = '" & Request.Item("Policy").Trim().Replace("'", "''") & "' "
      End If

      'Display based on Patient Category

      If Not IsNothing(Request.Item("PatCat")) AndAlso Request.Item("PatCat").Trim().Length > 0 Then
        ' The WHERE clause sees the raw codes VV and VI; the mapping to VVIP and VIP in
        ' ResultSelect changes only the returned column. IP and OP add the same conditions as the
        ' OPIP filter.
        Select Case Request.Item("PatCat").Trim()
          Case "VV"
            strwhere &= " And Testresult.Ttc_Pttype = 'VV' "
          Case "VI"
            strwhere &= " And Testresult.Ttc_Pttype = 'VI' "
          Case "IP"
            strwhere &= " And Billmast.Bmc_Ipop <> 'O' "
          Case "OP"
            strwhere &= " And Billmast.Bmc_Ipop ='O' "
        End Select
      End If

      'Display based on Emergency

      If Not IsNothing(Request.Item("Emergency")) AndAlso Request.Item("Emergency").Trim().Length > 0 Then
        ' Only Y filters, keeping tests whose urgency is H. Any other value adds nothing.
        If Request.Item("Emergency").Trim() = "Y" Then
          strwhere &= " And Testresult.Tsc_Urgent = 'H' "
        End If
      End If

      'Display based on Mech
      If Not IsNothing(Request.Item("Mech")) AndAlso Request.Item("Mech").Trim().Length > 0 Then

        ' Any non-empty Mech value keeps only machine results.
        strwhere &= " And Testresult.Tsc_Machineresult = 'Y' "

      End If

      'Display based on Clinic

      If Not IsNothing(Request.Item("Clinic")) AndAlso Request.Item("Clinic").Trim().Length > 0 Then
        ' Unlike the other filters, the clinic code is not trimmed.
        strwhere &= " And Billmast.Mh_Code = '" & Request.Item("Clinic").Replace("'", "''") & "' "
      End If

      ' The lab outlet condition is added on every request, whatever filters were sent.
      strwhere &= " And Testresult.Laboutlet = '" & Session("LbCode").ToString().Trim() & "' "
      ' The date range applies only when both Fdate and Tdate are non-empty.
      If Not IsNothing(Request.Item("Fdate")) AndAlso Not IsNothing(Request.Item("Tdate")) AndAlso Request.Item("Fdate").Trim.Length > 0 AndAlso Request.Item("Tdate").Trim.Length > 0 Then
        If Not IsNothing(Request.Item("Fdate")) And Not IsNothing(Request.Item("Tdate")) Then
          ' Dates must be exactly dd/MM/yyyy. An unreadable From falls back to 15 days before now,
          ' and an unreadable To falls back to now.
          If (Not GF.ConvertToDate(Request.Item("Fdate").Trim(), FDate, "dd/MM/yyyy")) Then
            FDate = DateTime.Now.AddDays(-15)
          End If

          If (Not GF.ConvertToDate(Request.Item("Tdate").Trim(), TDate, "dd/MM/yyyy")) Then
            TDate = DateTime.Now
          End If
        End If

        ' The range covers whole days, from 00:00:00 on the From date through 23:59:59 on the To
        ' date.
        strwhere &= " And Billmast.Bmd_Date >= To_Date('" & FDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00' ,'dd/MM/yyyy hh24:mi:ss') "
        strwhere &= "And Billmast.Bmd_Date <= To_Date('" & TDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss ') "
      End If

      objlbparam = New LabResultBLL().GetLabParameter(Session("HoCode"), Session("LbCode"))
      ' GetAddendumEntryData adds the entered = Y condition before strwhere. The trimmed strwhere
      ' still starts with And, so it joins the SQL after the hospital condition. Rows come ordered
      ' by bill date, bill number and count.
      dtpendingtest = objLabResult.GetAddendumEntryData(strprocgroup, Session("LbCode"), Session("HoCode").ToString().Trim(), "", "", "", strwhere.Trim())


      ' The markup is built in a string and written only at the end, so a failure part way through
      ' sends only the failure text.
      sbData.AppendLine("<div id='DivDashBoardIP' class='LGShadow Heightclass' >")
      sbData.AppendLine("<div id='DivInPatListPending' class='InnerHeight' style='max-height: 450px;overflow: auto;'>")
      sbData.AppendLine("<table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")

      sbData.AppendLine("<thead>")
      sbData.AppendLine("<tr>")
      ' There are thirteen columns: serial, OP/IP, bill, date, patient ID, name, sample, main
      ' procedure, test, result type, clinic, priority and the Result button.
      sbData.AppendLine("<th align='center'>Sl#</th>")
      sbData.AppendLine("<th>OP/IP</th>")
      sbData.AppendLine("<th>Bill#</th>")
      sbData.AppendLine("<th>Bill Date</th>")
      sbData.AppendLine("<th>Patient ID</th>")
      sbData.AppendLine("<th >Patient Name</th>")
      sbData.AppendLine("<th >Sample #</th>")
      sbData.AppendLine("<th>Main Procedure</th>")
      sbData.AppendLine("<th>Test</th>")
      sbData.AppendLine("<th>Result Type</th>")
      sbData.AppendLine("<th>Clinic</th>")
      sbData.AppendLine("<th>&nbsp;</th>")
      sbData.AppendLine("<th>&nbsp;</th>")
      sbData.AppendLine("</tr>")
      sbData.AppendLine("</thead>")

      sbData.AppendLine("<tbody>")

      ' These counters feed the summary and legend panels and are raised as each row is written.
      Dim intSlNo As Integer = 0
      Dim vipcount As Integer
      Dim vvipCount As Integer
      Dim IPCount As Integer
      Dim OPcount As Integer
      Dim HosCount As Integer
      Dim Mechcount As Integer
      intSlNo = 0
      vipcount = 0
      vvipCount = 0
      HosCount = 0
      IPCount = 0
      OPcount = 0
      Mechcount = 0

      If dtpendingtest.Rows.Count > 0 Then
        ' Active procedures (Pdc_Status Y) are fetched once and looked up in memory for each row
        ' to show the main procedure's name.
        Dim dtProcedure As DataTable = objLabResult.GetProcedure(Session("HoCode").ToString().Trim(), " Pd.Pdc_Status = 'Y' ")
        Dim dr As DataRow()
        For Each dsrow As DataRow In dtpendingtest.Rows
          intSlNo += 1
          If dsrow.Item("Pd_Code").ToString().Trim().Length > 0 Then
            ' This finds the main procedure by the row's Pd_Code. An empty code gives Nothing,
            ' which leaves the Main Procedure cell blank.
            dr = dtProcedure.Select("[Pd_Code]='" & dsrow.Item("Pd_Code").ToString().Trim() & "'")
          Else
            dr = Nothing
          End If
          ' The outside-test remarks ride on the row, HTML-encoded, as data-remark.
          sbData.AppendLine("<tr class='btnresultEntry' data-remark='" & HttpUtility.HtmlEncode(dsrow.Item("TESTOUTSIDEREMARKS").ToString()) & "'>")
          sbData.AppendLine("<td>" & intSlNo & "</td>")
          Dim PatType As String = ""
          ' Bmc_Ipop comes back coalesced to '', so it is never NULL here, and everything but O
          ' counts as IP.
          If dsrow.Item("Bmc_Ipop") = "O" Then
            OPcount += 1
            sbData.AppendLine("<td><div  class='OP Legend '>OP</div></td>")
          Else
            IPCount += 1
            sbData.AppendLine("<td><div  class='IP Legend '>IP</div></td>")
          End If
          sbData.AppendLine("<td class='EnableSelection'>" & HttpUtility.HtmlEncode(dsrow.Item("Bm_No").ToString()) & "</td>")
          sbData.AppendLine("<td>" & CDate(dsrow.Item("Bmd_Date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
          sbData.AppendLine("<td class='EnableSelection'>" & HttpUtility.HtmlEncode(dsrow.Item("Pt_No").ToString()) & "</td>")
          Dim strPtcode As String = ""
          Dim toolpatientname As String = dsrow.Item("Ptc_Name").ToString()
          strPtcode = dsrow.Item("Ptc_Name").ToString()
          ' Names over 15 characters are cut to 15 plus ..., so ABCDEFGHIJKLMNOPQ becomes
          ' ABCDEFGHIJKLMNO..., with the full name kept in the title.
          If Len(strPtcode.Trim()) > 15 Then
            strPtcode = Left(strPtcode, 15).Trim + "..."
          End If

          sbData.AppendLine("<td  class='EnableSelection'  title='" & HttpUtility.HtmlEncode(toolpatientname) & "'>" & HttpUtility.HtmlEncode(strPtcode.Trim()) & "")

          ' ResultSelect has already turned VI and VV into VIP and VVIP. The badge goes into the
          ' name's cell, and PatType records the category for the Result button's data-ptType.
          If dsrow.Item("Ttc_Pttype") = "VIP" Then
            vipcount += 1
            sbData.AppendLine("<img style='padding: 2px 4px;' src='../img/vip.png' alt='VIP' />")
            PatType = "VIP"
          ElseIf dsrow.Item("Ttc_Pttype") = "VVIP" Then
            vvipCount += 1
            sbData.AppendLine("<img style='padding: 2px 4px;' src='../img/vvip.png' alt='VVIP' />")
            PatType = "VVIP"
          End If
          ' Smc_Slno is not coalesced, so a missing sample number gives an empty cell.
          If Not IsDBNull(dsrow.Item("Smc_Slno")) Then

            sbData.AppendLine("<td  class='EnableSelection'>" & HttpUtility.HtmlEncode(dsrow.Item("smc_slno").ToString()) & "</td>")
          Else
            sbData.AppendLine("<td></td>")
          End If


          ' strprocname is set for every row, blank when no procedure matched, and the Result
          ' button further down reads it again.
          If Not IsNothing(dr) AndAlso dr.Length > 0 Then
            strprocname = dr(0)("Pdc_Desc").ToString().Trim()
            If Len(strprocname.Trim()) > 15 Then
              strprocname = Left(strprocname, 15).Trim + "..."
            End If
            sbData.AppendLine("<td  title='" & HttpUtility.HtmlEncode(dr(0)("Pdc_Desc").ToString().Trim()) & "'>" & HttpUtility.HtmlEncode(strprocname) & "</td>")

          Else
            sbData.AppendLine("<td ></td>")
            strprocname = ""
          End If
          Dim strTestcode As String = ""
          ' The test description is cut the same way, with the full text kept in the title.
          strTestcode = dsrow.Item("Pdc_Desc").ToString().Trim()
          If Len(strTestcode.Trim()) > 15 Then
            strTestcode = Left(strTestcode, 15).Trim + "..."
          End If
          sbData.AppendLine("<td  class='EnableSelection' title='" & HttpUtility.HtmlEncode(dsrow.Item("PDC_DESC").ToString()) & "'>" & HttpUtility.HtmlEncode(strTestcode) & "")

          ' Bmc_Mlc, Insured and Tsc_Testoutside come back coalesced or computed to Y or N, so
          ' these comparisons never meet NULL.
          If dsrow.Item("Bmc_Mlc") = "Y" Then
            sbData.AppendLine("<img src='../Img/Mlc.png' style='float:right;padding: 2px 4px;'  title='MLC' />")
          End If

          If dsrow.Item("Insured") = "Y" Then
            sbData.AppendLine("<img src='../Img/umbrella.png' style='float:right;'  title='Insured' />")

          End If
          If dsrow.Item("Tsc_Testoutside") = "Y" Then
            ' The outside-test icon comes with a hidden box holding an empty label.
            sbData.AppendLine("<img src='../LabResult/Img/OutSideTest.png' style='float:right;' id='outSideTest'   /> <div id='Dialogdiv'  style='position: absolute; z-index: 1; padding: 0.3em; left: 851px; float: right; height: 86px; width: 11%; border: 2px solid rgb(255, 170, 127); display: none; background: rgb(255, 255, 255);'><label id='lblRemarkText'></label></div>")
          End If
          sbData.AppendLine("</td>")
          Dim Test As String = ""
          Dim putspanclass As String = ""
          ' Pdc_Reptype may be NULL. The report type letter drives both the Result Type label and
          ' the button's data-Type.
          If Not IsDBNull(dsrow.Item("Pdc_Reptype")) Then
            Test = dsrow("Pdc_Reptype").ToString().Trim().ToUpper()
          End If
          ' Each report type letter maps to its label, and a letter not listed leaves the label
          ' empty.
          Select Case Test.Trim().ToUpper()
            Case "X" :
              putspanclass = "Fixed Head"
            Case "I" :
              putspanclass = "Immunology"
            Case "N" :
              putspanclass = "Normal Value"
            Case "A" :
              putspanclass = "ABO Grouping"
            Case "B" :
              putspanclass = "Blood Group"
            Case "C" :
              putspanclass = "Serology"
            Case "D" :
              putspanclass = "DC"
            Case "F" :
              putspanclass = "Free Form"
            Case "G" :
              putspanclass = "GTT"
            Case "H" :
              putspanclass = "Histopathology"
            Case "R" :
              putspanclass = "Formated Form"
            Case "L" :
              putspanclass = "Culture"
            Case "M" :
              putspanclass = "Microbiology"
            Case "O" :
              putspanclass = "None"
            Case "P" :
              putspanclass = "Microscopy"
            Case "S" :
              putspanclass = "Stool"
            Case "U" :
              putspanclass = "Urine Micro"
            Case "Y" :
              putspanclass = "Type RH"
            Case "E" :
              putspanclass = "Semen Analysis"
            Case "T" :
              putspanclass = "Cytology"
            Case "J" :
              putspanclass = "Cytology(Gynic)"
            Case "K" :
              putspanclass = "Cytology(Non Gynic)"
          End Select

          Dim Mechflag As String = ""
          ' Tsc_Machineresult is coalesced to N, so only Y adds the machine badge and raises the
          ' count.
          If dsrow.Item("Tsc_Machineresult") = "Y" Then
            Mechcount += 1
            Mechflag = "<div  title='Machine Result indication' style='background-color: rgb(92, 185, 242);    width: 25px;    padding-right: 0px;    border-radius: 3px;    border: 1px solid gray;height: 21px;float: right;margin-top: 1px;'><img src='Img/Mechine.png' style='float:right; width:88%;'  title='Machine Result indication' /></div>"
          End If

          Dim StrInfectionFlag As String = ""
          ' Infectstatus is coalesced to ''. VL gives the vulnerable badge and CN the contagious
          ' one.
          If dsrow.Item("InfectStatus") = "VL" Then
            StrInfectionFlag = "<div class='InfectionFlag' ><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' ></div>"

          End If

          If dsrow.Item("InfectStatus") = "CN" Then
            StrInfectionFlag = "<div class='InfectionFlag'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'></div>"
          End If

          ' Bdc_Remarks may be NULL, which ToString turns into '', so no icon is shown. The icon's
          ' value reads the same column through its BillRemarks alias.
          If dsrow.Item("Bdc_Remarks").ToString() <> "" Then

            StrInfectionFlag &= "<img src='../img/remarks.png' id='imgRemarks' data-value='" & HttpUtility.HtmlEncode(dsrow.Item("BillRemarks").ToString()) & "' class='RemarksFlag' runat='server' style='float:right;' />"

          End If

          ' The label and badges are fixed markup, so they go in unencoded.
          sbData.AppendLine("<td>" & putspanclass & "" & Mechflag & "" & StrInfectionFlag & "</td>")

          ' Multihospital is left-joined, so a bill without a clinic shows an empty alias and
          ' title.
          sbData.AppendLine("<td title='" & HttpUtility.HtmlEncode(dsrow.Item("Mhc_Desc").ToString().Trim()) & "'>" & HttpUtility.HtmlEncode(dsrow.Item("Mhc_Alias").ToString()) & "</td>")

          ' Tsc_Urgent is coalesced to '', and only H marks high priority and raises the count.
          If dsrow.Item("Tsc_Urgent") = "H" Then
            HosCount += 1
            sbData.AppendLine("   <td>       <div  class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            sbData.AppendLine("     <b>HP</b></div></td>")
          Else
            sbData.AppendLine("<td></td>")
          End If
          ' The id joins Bmc_Slno and Tsc_Pdcodesub, giving one id per test of a bill. The data
          ' attributes carry the test's keys, names, report type and procedure group.
          sbData.AppendLine("<td><input type='Button' id='btnresultEntry_" & HttpUtility.HtmlEncode(dsrow.Item("Bmc_Slno").ToString() & dsrow.Item("Tsc_Pdcodesub").ToString()) & "' data-ptType='" & PatType & "' data-PdCode='" & HttpUtility.HtmlEncode(dsrow.Item("Pd_Code").ToString().Trim()) & "' data-BmcSlno='" & HttpUtility.HtmlEncode(dsrow.Item("Bmc_Slno").ToString().Trim()) & "' data-SmcSlno='" & HttpUtility.HtmlEncode(dsrow.Item("Smc_Slno").ToString()) & "' data-nametest='" & HttpUtility.HtmlEncode(dsrow.Item("Pdc_Desc").ToString().Trim()) & "' data-namemainproc='" & HttpUtility.HtmlEncode(strprocname) & "'  data-test='" & HttpUtility.HtmlEncode(dsrow.Item("Tsc_Pdcodesub").ToString().Trim()) & "' data-BmcCnt='" & HttpUtility.HtmlEncode(dsrow.Item("Bmc_Cnt").ToString().Trim()) & "' data-Type='" & HttpUtility.HtmlEncode(Test.Trim()) & "' data-pgcode='" & HttpUtility.HtmlEncode(dsrow.Item("Pg_Code").ToString().Trim()) & "' class='NewButton' value='Result' style='margin-top: -1px;' /></td>")

          sbData.AppendLine("</tr>")

        Next
      End If

      ' When no row was written, one spanning row says so.
      If intSlNo = 0 Then
        sbData.AppendLine("<tr>")
        sbData.AppendLine("<td colspan='19' style='text-align:center'>No Results !</td>")
        sbData.AppendLine("</tr>")
      End If

      sbData.AppendLine("</tbody></table>")
      sbData.AppendLine("    </div>")
      sbData.AppendLine(" </div>")




      ' The summary panel starts hidden. Its counts are those gathered in the loop, and Total is
      ' the row count of the result.
      sbData.AppendLine(" <div id='DivRightSummary' class='LGShadow Heightclass' style='display:none;' >  ")
      sbData.AppendLine("<div id='DivSummaryCap' style='width: 15px;'><img id='imgSummExpand' src='../img/Expand.png' alt='' style='top: 312px; position: absolute; left: -3px;' title='Show Summary [Alt + X]' accesskey='X'></div>")
      sbData.AppendLine("  <img class='NewButton' id='btnRefresh' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute; margin-left: 2%;margin-top: 1px;right:2px;'  /> " & vbTab & "<h1 style='margin-top: 0px;'>Summary Information</h1>     ")
      sbData.AppendLine("      <!-- Summary Values and Notes -->       ")
      sbData.AppendLine("  <div style='overflow:auto;' class='divSummaryInner'>")
      sbData.AppendLine("     <div class='SummaryMain'>")
      sbData.AppendLine("     <div id='DivOP1'  style='cursor: pointer;' class='SummaryMain'>")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount OPS'>" & OPcount & "</div>")
      sbData.AppendLine(" <div class='SummaryNote OPS'>OP Pending</div>  ")
      sbData.AppendLine("     </div>")
      sbData.AppendLine("     <div id='DivIP1'  style='cursor: pointer;' class='SummaryMain'>")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount IPS'>" & IPCount & "</div>")
      sbData.AppendLine(" <div class='SummaryNote IPS'>IP Pending</div>")
      sbData.AppendLine("     </div>")
      sbData.AppendLine("      <div id='DivVvip1'  style='cursor: pointer;' class='SummaryMain'>       ")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount VVIPS'>" & vvipCount & "</div> ")
      sbData.AppendLine(" <div class='SummaryNote VVIPS'>VVIP Result</div>")
      sbData.AppendLine("     </div>  ")
      sbData.AppendLine("     <div id='DivVip1'  style='cursor: pointer;' class='SummaryMain'>")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount VIPS'>" & vipcount & "</div>")
      sbData.AppendLine(" <div class='SummaryNote VIPS'>VIP Result</div>   ")
      sbData.AppendLine("     </div> ")
      sbData.AppendLine("     <div id='DivEmrgency1'  style='cursor: pointer;' class='SummaryMain'>")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount EMRS'>" & HosCount & "</div>")
      sbData.AppendLine(" <div class='SummaryNote EMRS'>High Priority</div>   ")
      sbData.AppendLine("     </div> ")

      sbData.AppendLine("     <div id='DivMechineResultCount'  style='cursor: pointer;' class='SummaryMain'>")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount Mech Mechine'>" & Mechcount & "</div>")
      sbData.AppendLine(" <div class='SummaryNote Mech Mechine'>Machine Result</div>   ")
      sbData.AppendLine("     </div> ")

      sbData.AppendLine("     <div class='SummaryMain'>")
      sbData.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & dtpendingtest.Rows.Count & "</div>")
      sbData.AppendLine(" <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")
      sbData.AppendLine("     </div>")
      sbData.AppendLine("     </div>")
      sbData.AppendLine(" </div> ")

      ' The legend repeats the counts next to each badge and explains the icons used in the rows.
      sbData.AppendLine("<div id='DivLegendBar'>")
      sbData.AppendLine(" <div><img src='../Img/vip.png'  alt='VIP' title='VIP' /><span style='cursor: pointer;margin-top: -8px;margin-left: -3px;font-weight: bold;' class='Datacount'>" & vipcount & "</span></div>")
      sbData.AppendLine("  <div><img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' /><span style='cursor: pointer; pointer;margin-top: -8px;margin-left: 17px;font-weight: bold;' class='Datacount'>" & vvipCount & "</span></div>")
      sbData.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>OP</span>    <div id='DivOP' class='OP Legend '>")
      sbData.AppendLine("OP<span  ")
      sbData.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 5px;' class='Datacount'>" & OPcount & "</span></div></div>")
      sbData.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>IP</span>     <div id='DivIP' style='    margin-left: 27px;    ' class='IP Legend '>")
      sbData.AppendLine("IP<span  ")
      sbData.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IPCount & "</span></div></div>")

      sbData.AppendLine(" <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>High Priority</span>      <div id='DivEmrgency' class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
      sbData.AppendLine("     <b>HP</b><span  ")
      sbData.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & HosCount & "</span></div></div>")

      sbData.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Machine</span>       <div id='DivMechineResult' class='Mech'  title='Machine Result indication' style=' cursor: pointer;margin-top: -2px;margin-left: 17px;width: 24px;padding-right: 4px;border-radius: 3px;border: 1px solid gray;' >")
      sbData.AppendLine("     <img src='Img/Mechine.png' style='float:right;padding: 2px;width: 88%;'   /><span  ")
      sbData.AppendLine("style='cursor: pointer;margin-top: -7px;margin-left: 21px;' class='Datacount'>" & Mechcount & "</span></div></div>")

      sbData.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;'>MLC</span><img src='../Img/Mlc.png' style='float: right; margin-top: 2px;'  title='MLC' /></div><div>")
      sbData.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Insured</span><img src='../Img/umbrella.png' style='float: left;MARGIN-LEFT: 17px;'  title='Insured indication' /></div>")

      sbData.AppendLine("<div id='Div5'><div class='Status'>  Contagious</div>      <div style='float: right;margin-left: -3px;'>  <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>  </div>")
      sbData.AppendLine("  <div id='Div6'><div class='Status'>Vulnerable</div><div style='float: right;margin-left: -3px;'><img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div> </div>")
      sbData.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -4px;'>Donor</span><img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' /></div>")
      sbData.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Outside Test</span><img src='../LabResult/Img/OutSideTest.png' style='float:right;' title='Outside Test Indication' /></div>")
      sbData.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Partial Refund</span><img src='../LabResult/Img/PartialRefund.png' style='float:right;' title='Partial Refund Indication' /></div>")
      sbData.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Billing Remarks</span><img src='../Img/remarks.png' style='float:right;' title='Billing Remarks' /></div>")

      sbData.AppendLine("</div>")

      ' The whole markup is sent in one write.
      Response.Write(sbData.ToString())

    Catch ex As Exception
      Dim gfMessage As New GenFunction
      ' This logs the method name, the message and the requested URL. An expired session reported
      ' by CheckSession also ends up here.
      gfMessage.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
      ' The caller gets this fixed text for any failure, including a missing session.
      Response.Write("Failed To Load Verification Home! Please Check Error Log !")
    End Try
  End Sub

#End Region
#End Region

End Class

''' <summary>
''' The lab's work lists: result entry test-wise and bill-wise, verification, addendum entry and
''' the print block lists, each read for the session's lab and procedure groups.
''' </summary>
Public Class WorkListTests

    ''' <summary>
    ''' Rows persist in the shared database, so each test uses its own lab code to see only its own
    ''' bills. Empty Fdate and Tdate still list bills that AddTest dates now.
    ''' </summary>
    Private Const TestWise As String = "Action=ResultEntryHomeLoad&Module=LR&Fdate=&Tdate="
    Private Const Verification As String = "Action=ResultVerificationHomeLoad&Module=LR"
    Private Const Addendum As String = "Action=AddendumEntryHome&Module=LR&Fdate=&Tdate="

    <Fact>
    Public Sub ResultEntryListsTheLabsTestsOfTheUsersGroups()
        ' This HB row carries MLC, urgent H and a machine result. Its three summary counts below
        ' read 1, because it is the only row listed.
        AddTest("LE1", "E1", "BE1", "HB", "bmc_ipop = 'O', bmc_mlc = 'Y'", "tsc_urgent = 'H', tsc_machineresult = 'Y'")
        AddTest("LE1", "E1", "BE1", "GLU")
        AddTest("LX1", "E2", "BE2", "WBC")
        ' BE2 lies in lab LX1 and GLU in group BIO, while Lab passes LbCode LE1 and PgCode HAE, so
        ' only HB is listed.
        Dim html As String = Lab("LE1", TestWise)
        ' The main procedure's name is cut short with "...", while the test's full name stays in
        ' its title.
        Assert.Contains(">COMPLETE BLOOD...", html)
        Assert.Contains("title='HAEMOGLOBIN'>HAEMOGLOBIN", html)
        Assert.DoesNotContain("GLUCOSE", html)
        Assert.DoesNotContain("BE2", html)
        Assert.Contains("<div class='SummaryCount'>1</div>", html)
        Assert.Contains("<div class='SummaryCount EMRS'>1</div>", html)
        Assert.Contains("<div class='SummaryCount Mech Mechine'>1</div>", html)
        ' The hospital column shows MH1's short name, with the full name as its tooltip.
        Assert.Contains("title='City Hospital'>CITY</td>", html)
    End Sub

    <Fact>
    Public Sub ResultEntryBillWiseShowsEachBillOnceAndCountsItsTests()
        AddTest("LE2", "E3", "BE3", "HB", "bmc_ipop = 'I', ptn_yearage = 40, bmc_donor = 'Y'", "ttc_pttype = 'VV'")
        AddTest("LE2", "E3", "BE3", "WBC", "bmc_ipop = 'I'", "ttc_pttype = 'VV'")
        Dim html As String = Lab("LE2", "Action=ResultEntryBillWiseHomeLoad&Module=LR")
        ' BE3 appears once though it has two tests, and the plain summary count of 2 counts those
        ' tests. The IP and VVIP counts of 1 count the bill.
        Assert.Equal(1, Count(html, "data-BmNo='BE3'"))
        Assert.Contains("Age/Sex : <span class='DispValue'>40/", html)
        Assert.Contains("<div class='SummaryCount IPS'>1</div>", html)
        Assert.Contains("<div class='SummaryCount VVIPS'>1</div>", html)
        Assert.Contains("<div class='SummaryCount'>2</div>", html)
        ' The stored "DR ANAND" is shown in proper case.
        Assert.Contains("Doctor <span class='DispValue'>Dr Anand</span>", html)
    End Sub

    <Fact>
    Public Sub ResultVerificationListsEnteredResultsNotYetVerified()
        AddTest("LE3", "E4", "BE4", "HB", testSet:="tsc_entered = 'Y'")
        AddTest("LE3", "E5", "BE5", "HB", testSet:="tsc_entered = 'J'")
        AddTest("LE3", "E6", "BE6", "HB")
        AddTest("LE3", "E7", "BE7", "HB", testSet:="tsc_entered = 'Y', tsc_verified = 'Y'")
        ' Tests entered as Y or J are listed. The default N (not entered) and the verified row are
        ' not, which gives a count of 2.
        Dim html As String = Lab("LE3", Verification)
        Assert.Contains("data-BmNo='BE4'", html)
        Assert.Contains("data-BmNo='BE5'", html)
        Assert.DoesNotContain("BE6", html)
        Assert.DoesNotContain("BE7", html)
        Assert.Contains("<div class='SummaryCount'>2</div>", html)
    End Sub

    <Fact>
    Public Sub AddendumEntryListsEnteredResults()
        AddTest("LE4", "E8", "BE8", "HB", testSet:="tsc_entered = 'Y', bdc_remarks = 'recheck'")
        AddTest("LE4", "E9", "BE9", "HB")
        Dim html As String = Lab("LE4", Addendum)
        Assert.Contains(">BE8</td>", html)
        Assert.DoesNotContain("BE9", html)
        ' The remarks set on the test row travel as the flag's data-value.
        Assert.Contains("data-value='recheck' class='RemarksFlag'", html)
    End Sub

    <Fact>
    Public Sub ResultPrintListsTestsToBlockAndTheBlockedOnes()
        ' The resultblock row blocks E10's WBC with a reason, the blocking user and a time.
        Sql("INSERT INTO users VALUES ('UB1', 'Block User');
            INSERT INTO resultblock VALUES ('E10', 'WBC', 'Haemolysed, don''t print', 'UB1', '2026-03-04 15:30')")
        AddTest("LE5", "E10", "BP10", "HB", "ptc_name = 'ANNE D''SOUZA'")
        AddTest("LE5", "E10", "BP10", "WBC", testSet:="tsc_printed = 'B'")
        ' Block lists the tests still open to blocking. WBC, already marked printed B, is absent.
        ' The apostrophe in the name is HTML-encoded both in the text and in the data attribute.
        Dim html As String = Lab("LE5", "Action=ResultPrint&ResultType=Block&BillNo=BP10")
        Assert.Contains("<div class='Trimchar'>HAEMOGLOBIN</div>", html)
        Assert.DoesNotContain("WBC COUNT", html)
        Assert.Contains("value='Block'", html)
        Assert.Contains("Name :<b> ANNE D&#39;SOUZA</b>", html)
        Assert.Contains("data-Ptname='ANNE D&#39;SOUZA' data-test='HB'", html)
        ' Blocked lists only WBC, with its reason, the user's name looked up from users, and the
        ' time on a 12-hour clock with AM/PM.
        html = Lab("LE5", "Action=ResultPrint&ResultType=Blocked&BillNo=BP10")
        Assert.Contains("<div class='Trimchar'>WBC COUNT</div></td>", html)
        Assert.Contains("<div class='Trimchar'>Haemolysed, don&#39;t print</div>", html)
        Assert.Contains("data-Ptname='ANNE D&#39;SOUZA' data-test='WBC'", html)
        Assert.Contains("<td>Block User</td>", html)
        Assert.Contains("04/03/2026 03:30 PM", html)
        Assert.DoesNotContain("HAEMOGLOBIN", html)
    End Sub

    <Fact>
    Public Sub ProcedureGroupsComeFromAllAListOrNone()
        AddTest("LG1", "G1", "BG1", "HB")
        AddTest("LG1", "G1", "BG1", "GLU")
        ' With ALL, GLU stays out while HB shows. U1 holds only HAE, and a "~" list names the
        ' groups outright.
        Dim html As String = Lab("LG1", TestWise, "ALL")
        Assert.Contains("HAEMOGLOBIN", html)
        Assert.DoesNotContain("GLUCOSE", html)
        html = Lab("LG1", TestWise, "~HAE,BIO")
        Assert.Contains("HAEMOGLOBIN", html)
        Assert.Contains("GLUCOSE", html)
        ' An empty PgCode gives the not-found message instead of a list.
        Assert.Contains("Procedure Group Not Found", Lab("LG1", TestWise, ""))
    End Sub

    <Fact>
    Public Sub NumTypeSearchesBillPatientSampleWorkServiceAndName()
        Sql("INSERT INTO patient VALUES ('PT000777', 'Meera', 'F', 'SRV-55', NULL)")
        AddTest("LN1", "N1", "BN1", "HB", "bmc_cacr = 'CR', pt_no = 'PT000777', ptc_name = 'MEERA'", "smc_slno = 'SMP1', tsc_worklistno = 'WK1'")
        AddTest("LN1", "N2", "BN2", "HB", "bmc_cacr = 'CA'", "smc_slno = 'SMP2', tsc_worklistno = 'WK2'")
        ' True only when BN1 is listed and BN2 is not.
        Dim only As Func(Of String, Boolean) = Function(query)
                                                   Dim html As String = Lab("LN1", TestWise & query)
                                                   Return html.Contains(">BN1</td>") AndAlso Not html.Contains("BN2")
                                               End Function
        ' An empty PayType accepts any. CR matches BN1's bmc_cacr, and CA leaves BN1 out.
        Assert.True(only("&NumType=BW&NumWise=BN1&PayType="))
        Assert.True(only("&NumType=BW&NumWise=BN1&PayType=CR"))
        Assert.DoesNotContain("BN1", Lab("LN1", TestWise & "&NumType=BW&NumWise=BN1&PayType=CA"))
        ' Patient, service and name searches match part of the value and ignore case: "777" finds
        ' PT000777, "srv-5" finds SRV-55 and "mee" finds MEERA.
        Assert.True(only("&NumType=PW&NumWise=777"))
        Assert.True(only("&NumType=SW&NumWise=SMP1"))
        Assert.True(only("&NumType=WW&NumWise=WK1"))
        Assert.True(only("&NumType=SR&NumWise=srv-5"))
        Assert.True(only("&NumType=PN&NumWise=mee"))
    End Sub

    <Fact>
    Public Sub ADateRangeTakesTheWholeToDay()
        AddTest("LD1", "D1", "BD1", "HB", "bmd_date = '2026-01-10 10:00'")
        AddTest("LD1", "D2", "BD2", "HB", "bmd_date = '2026-01-11 00:30'")
        AddTest("LD1", "D3", "BD3", "HB", "bmd_date = '2026-01-04 23:00'")
        ' Dates are read day/month/year, and the To day is taken whole. BD1, at ten in the morning
        ' on the To day, is listed. BD2, just after that midnight, and BD3, the night before the
        ' From day, are not.
        Dim html As String = Lab("LD1", "Action=ResultEntryHomeLoad&Module=LR&Fdate=05/01/2026&Tdate=10/01/2026")
        Assert.Contains(">BD1</td>", html)
        Assert.DoesNotContain("BD2", html)
        Assert.DoesNotContain("BD3", html)
        ' A day that does not exist in its month is answered with this message alone.
        Assert.Equal("Invalid From Date", Lab("LD1", "Action=ResultEntryHomeLoad&Module=LR&Fdate=31/02/2026&Tdate=10/01/2026"))
    End Sub

    <Fact>
    Public Sub PatientCategoryEmergencyAndPendingFilters()
        AddTest("LC1", "C1", "BC1", "HB", testSet:="ttc_pttype = 'VV', tsc_entered = 'N'")
        AddTest("LC1", "C2", "BC2", "HB", testSet:="ttc_pttype = 'VI', tsc_urgent = 'H', tsc_entered = 'Y'")
        ' PatCat picks rows by ttc_pttype and shows the matching category icon.
        Dim html As String = Lab("LC1", TestWise & "&PatCat=VV")
        Assert.Contains("alt='VVIP'", html)
        Assert.DoesNotContain("BC2", html)
        html = Lab("LC1", TestWise & "&PatCat=VI")
        Assert.Contains("alt='VIP'", html)
        Assert.DoesNotContain("BC1", html)
        ' Emergency=Y keeps the urgent row C2. Pending=P keeps only the row not yet entered.
        html = Lab("LC1", TestWise & "&Emergency=Y")
        Assert.Contains(">BC2</td>", html)
        Assert.DoesNotContain("BC1", html)
        html = Lab("LC1", TestWise & "&Pending=P")
        Assert.Contains(">BC1</td>", html)
        Assert.DoesNotContain("BC2", html)
    End Sub

    <Fact>
    Public Sub EntryAndAddendumRowsShowTheInfectionFlagBesideTheRemarks()
        ' AddTest stores pt_no as "P" plus slno, so slno F1 ties the bill to patient PF1. The last
        ' value CN gives the infection icon.
        Sql("INSERT INTO patient VALUES ('PF1', 'NAME F1', 'M', NULL, 'CN')")
        AddTest("LF1", "F1", "BF1", "HB", testSet:="tsc_entered = 'Y', bdc_remarks = 'recheck'")
        Const flags As String = "class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'></div><img src='../img/remarks.png' id='imgRemarks' data-value='recheck'"
        Assert.Contains(flags, Lab("LF1", TestWise))
        Assert.Contains(flags, Lab("LF1", Addendum))
    End Sub

    <Fact>
    Public Sub VerificationWithoutSignInAnswersItsFailureMessage()
        ' Without sign-in, verification answers a fixed failure text rather than an empty string.
        Assert.Equal("Failed To Load Verification Home! Please Check Error Log !", Page(Nothing, Verification))
    End Sub

    <Fact>
    Public Sub WorkNumberColumnOnlyWhereTheLabRequiresIt()
        ' The third value Y makes lab LW1 show the work number column. LW2 has no parameter row
        ' and shows none.
        Sql("INSERT INTO labparameter VALUES ('H1', 'LW1', 'Y', 'N')")
        AddTest("LW1", "W1", "BW1", "HB", testSet:="tsc_worklistno = 'WL-9'")
        AddTest("LW2", "W2", "BW2", "HB", testSet:="tsc_worklistno = 'WL-8'")
        Dim html As String = Lab("LW1", TestWise)
        Assert.Contains("<th >Work #</th>", html)
        Assert.Contains("<td>WL-9</td>", html)
        Assert.DoesNotContain("Work #", Lab("LW2", TestWise))
    End Sub

    <Fact>
    Public Sub VerificationTakesProcessedDoubleVerificationAndAddendum()
        AddTest("LV1", "V1", "BV1", "HB", testSet:="tsc_entered = 'Y'")
        AddTest("LV1", "V2", "BV2", "WBC", testSet:="tsc_entered = 'Y', tsc_addendum = 'note'")
        AddTest("LV1", "V3", "BV3", "WBC", testSet:="tsc_entered = 'Y', tsc_verified = 'Y'")
        ' ProResult=Y lists the verified row BV3. DblVerification=Y lists entered rows that are
        ' neither verified nor carry an addendum, so only BV1 is listed.
        Dim html As String = Lab("LV1", Verification & "&ProResult=Y")
        Assert.Contains("data-BmNo='BV3'", html)
        Assert.DoesNotContain("BV1", html)
        html = Lab("LV1", Verification & "&DblVerification=Y")
        Assert.Contains("data-BmNo='BV1'", html)
        Assert.DoesNotContain("BV2", html)
        Assert.Contains("<div class='SummaryCount '>1</div>", html)
        ' Addendum=Y lists only the row whose tsc_addendum is set.
        html = Lab("LV1", Verification & "&Addendum=Y")
        Assert.Contains("data-BmNo='BV2'", html)
        Assert.DoesNotContain("BV1", html)
    End Sub

    <Fact>
    Public Sub MachineEnteredResultsFoundByBillNumberUnlessTheLabAllowsEntryUsersOnly()
        ' With Y as its fourth value, LM1 does not find the J-entered result by bill number. LM2,
        ' with N, does.
        Sql("INSERT INTO labparameter VALUES ('H1', 'LM1', 'N', 'Y'), ('H1', 'LM2', 'N', 'N')")
        AddTest("LM1", "M1", "BM1", "HB", testSet:="tsc_entered = 'J'")
        AddTest("LM2", "M2", "BM2", "HB", testSet:="tsc_entered = 'J'")
        Assert.DoesNotContain("BM1", Lab("LM1", Verification & "&NumType=BW&NumWise=BM1&PayType="))
        Assert.Contains("data-BmNo='BM2'", Lab("LM2", Verification & "&NumType=BW&NumWise=BM2&PayType="))
    End Sub

    <Fact>
    Public Sub TreatmentSummaryIconForAUserHoldingTheRight()
        AddTest("LT1", "T1", "BT1", "HB", testSet:="tsc_entered = 'Y'")
        ' UT holds no procedure group, so the sign-in gives an explicit "~HAE" list. The icon
        ' appears only once the menuright row grants the right.
        Const signIn As String = "UserCode=UT&HoCode=H1&LbCode=LT1&PgCode=~HAE"
        Assert.DoesNotContain("btnTrSummary", Page(signIn, Verification))
        Sql("INSERT INTO menuright VALUES ('H1', 'UT', 'LR', 'TREATMENT_SUMMARY')")
        Assert.Contains("id='btnTrSummary' alt='Treatment Summary'", Page(signIn, Verification))
    End Sub

End Class

''' <summary>
''' The diagnosis and bill panels: a patient's diagnoses, a bill's main procedures and the tests
''' under one of them.
''' </summary>
Public Class PanelTests

    <Fact>
    Public Sub LoadDiagnosisWritesEachKindInItsTable()
        ' The fifth value is the diagnosis, the sixth its code, and the seventh gives 1 for
        ' Primary, 2 for Secondary and NULL for a blank cell. PD2's row and H2's row must stay
        ' out.
        Sql("INSERT INTO diagnosis VALUES ('PD1', 'IP', 'H1', 'D1', 'Typhoid', 'A01', 1, '2026-02-01'), ('PD1', 'IP', 'H1', 'D1', 'Anaemia', 'D64', 2, '2026-02-03'),
            ('PD1', 'OP', 'H1', 'D1', 'Cough', 'R05', 2, '2026-02-02'), ('PD1', 'OP', 'H2', 'D1', 'Elsewhere', 'Z00', 1, '2026-02-02'),
            ('PD1', 'DS', 'H1', 'D1', 'Recovered', 'Z09', NULL, '2026-02-05'), ('PD2', 'IP', 'H1', 'D1', 'Other patient', 'X1', 1, '2026-02-01')")
        ' Line breaks are dropped so the cell sequences can be matched whole. The answer is cut
        ' into its three tables at their headings, and each section runs to the next heading.
        Dim html As String = Lab("L1", "Action=LoadDiagnosis&PtNo=PD1").Replace(Environment.NewLine, "")
        Dim inPatient As String = html.Substring(0, html.IndexOf("OP Diagnosis Details"))
        Dim outPatient As String = html.Substring(html.IndexOf("OP Diagnosis Details"), html.IndexOf("Discharge Summary") - html.IndexOf("OP Diagnosis Details"))
        Dim summary As String = html.Substring(html.IndexOf("Discharge Summary"))
        ' The later-dated Anaemia, which is also the secondary one, comes first. This test does
        ' not tell which of the two columns sets the order.
        Assert.True(inPatient.IndexOf("Anaemia") < inPatient.IndexOf("Typhoid"))
        ' The stored year-month-day date is shown day/month/year.
        Assert.Contains("<td>Typhoid</td><td>A01</td><td>Primary</td><td>01/02/2026</td>", inPatient)
        ' The doctor's name comes from the seeded doctor D1 and is shown as stored.
        Assert.Contains("<td>DR ANAND</td><td>Anaemia</td><td>D64</td><td>Secondary</td>", inPatient)
        Assert.Contains("<td>Cough</td><td>R05</td><td>Secondary</td>", outPatient)
        Assert.DoesNotContain("Elsewhere", html)
        Assert.Contains("<td>Recovered</td><td>Z09</td><td></td><td>05/02/2026</td>", summary)
        Assert.DoesNotContain("Other patient", html)
    End Sub

    <Fact>
    Public Sub LoadProceduresListsEachMainProcedureOnceInProperCase()
        ' HB and WBC both hang under CBC in one bill, so the panel shows that main procedure once,
        ' in proper case, numbered 1 only.
        AddTest("LP1", "P1", "BP1", "HB")
        AddTest("LP1", "P1", "BP1", "WBC")
        Dim html As String = Lab("LP1", "Action=LoadProcedures&BillNo=BP1")
        Assert.Equal(1, Count(html, "Complete Blood Count"))
        Assert.Contains(">1.</td>", html)
        Assert.DoesNotContain(">2.", html)
    End Sub

    <Fact>
    Public Sub LoadSubProceduresListsTheTestsOfTheChosenMainProcedure()
        Sql("INSERT INTO userprocgroup VALUES ('UP', 'LR', 'HAE'), ('UP', 'LR', 'BIO')")
        AddTest("LP2", "P2", "BP2", "HB")
        AddTest("LP2", "P2", "BP2", "WBC")
        AddTest("LP2", "P2", "BP2", "GLU")
        ' UP holds both HAE and BIO, so GLU is left out here only because MainPdcode CBC limits
        ' the list to HB and WBC. Test names are shown in proper case, such as "Wbc Count".
        Dim html As String = Page("UserCode=UP&HoCode=H1", "Action=LoadSubProcedures&BillNo=BP2&MainPdcode=CBC")
        Assert.Contains(">Haemoglobin</td>", html)
        Assert.Contains(">Wbc Count</td>", html)
        Assert.DoesNotContain("Glucose", html)
    End Sub

    <Fact>
    Public Sub ABillOutsideTheUsersGroupsListsNothing()
        ' GLU belongs to BIO. Lab signs in as U1, who holds only HAE, and UNONE holds no group at
        ' all, so both answers are empty.
        AddTest("LP3", "P3", "BP3", "GLU")
        Assert.Equal("", Lab("LP3", "Action=LoadProcedures&BillNo=BP3"))
        Assert.Equal("", Page("UserCode=UNONE&HoCode=H1", "Action=LoadProcedures&BillNo=BP3"))
    End Sub

    <Fact>
    Public Sub LoadDiagnosisWithoutPatientSaysNoDataInEachTable()
        ' Without PtNo, each of the three tables shows the no-data line, giving three occurrences.
        Assert.Equal(3, Count(Lab("L1", "Action=LoadDiagnosis&IPNo=IP1"), "No Data Found !"))
    End Sub

End Class

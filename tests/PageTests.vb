''' <summary>
''' The page's own calls: patient types from the database, the fixed microbiology result list and
''' an unknown Action.
''' </summary>
Public Class PageTests

    <Fact>
    Public Sub PatientTypesListsTheMatchesWithTheSearchMarked()
        Sql("INSERT INTO patienttype VALUES ('PG1', 'Gentle Care'), ('PG2', 'Urgent'), ('PG3', 'Walk-in')")
        ' "gen" also matches inside Urgent, so the mark is placed wherever the text occurs, not
        ' only at the start.
        Dim html As String = Lab("L1", "Action=PatientTypes&Searchval=gen")
        Assert.Contains("InsertPatientTypes('Gentle Care','PG1');""><span style='color:red'>gen</span>tle Care</a>", html)
        Assert.Contains("Ur<span style='color:red'>gen</span>t", html)
        Assert.DoesNotContain("Walk-in", html)
        Assert.Contains("No Data Found", Lab("L1", "Action=PatientTypes&Searchval=nomatch"))
    End Sub

    <Fact>
    Public Sub MicrobiologyResultsListsTheThreeResultTypes()
        ' The three result types are fixed. The table name and both indexes are sent back, so the
        ' pick lands in one grid cell.
        Dim html As String = Lab("L1", "Action=MicrobiologyResults&Searchval=sens&CurTableName=tblAnti&rowIndex=2&cellIndex=3")
        Assert.Contains("InsertResultTypes('Sensitive','S','tblAnti','2','3');""><span style='color:red'>sens</span>itive", html)
        Assert.Contains("InsertResultTypes('Resistant','R','tblAnti','2','3');"">Resistant", html)
        ' "Moderatly" is matched as the page writes it.
        Assert.Contains("Moderatly <span style='color:red'>sens</span>itive", html)
    End Sub

    <Fact>
    Public Sub AnUnknownActionWritesNothing()
        ' An Action the page does not know gets an empty answer rather than an error text.
        Assert.Equal("", Lab("L1", "Action=NoSuchCall"))
    End Sub

End Class

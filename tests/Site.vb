Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the served site (LAB_URL, http://127.0.0.1:8080 unless set) and its database, as a lab
''' screen and its data would.
''' </summary>
Public Module Site

    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("LAB_URL"), "http://127.0.0.1:8080")
    Private ReadOnly Seeded As New Lazy(Of Boolean)(AddressOf Seed)

    ''' <summary>
    ''' Runs the statements on the site's database, after the rows that every test shares: the
    ''' hospital H1 with its clinic MH1 and doctor D1, the haematology (CBC with its tests HB and
    ''' WBC) and biochemistry (GLU) groups, and user U1 holding haematology in module LR.
    ''' </summary>
    Public Sub Sql(ByVal statements As String)
        Dim unused As Boolean = Seeded.Value
        Execute(statements)
    End Sub

    Private Function Seed() As Boolean
        Execute("INSERT INTO multihospital VALUES ('MH1', 'City Hospital', 'CITY');
            INSERT INTO doctor VALUES ('D1', 'DR ANAND', 'H1', 'CARD');
            INSERT INTO proceduregroup VALUES ('HAE', 'Haematology'), ('BIO', 'Biochemistry');
            INSERT INTO userprocgroup VALUES ('U1', 'LR', 'HAE');
            INSERT INTO procedures VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'HAE', 'H1', 'N', 'N', 'Y', 'N', 'N', 'N'),
                ('HB', 'HAEMOGLOBIN', 'HAE', 'H1', 'N', 'N', 'Y', 'Y', 'N', 'Y'), ('WBC', 'WBC COUNT', 'HAE', 'H1', 'X', 'C', 'Y', 'N', 'N', 'N'),
                ('GLU', 'GLUCOSE', 'BIO', 'H1', 'G', 'N', 'Y', 'N', 'N', 'N');")
        Return True
    End Function

    Private Sub Execute(ByVal statements As String)
        Using connection As New Npgsql.NpgsqlConnection(If(Environment.GetEnvironmentVariable("LAB_DB"), "Host=127.0.0.1;Database=lab;Username=lab;Password=lab"))
            connection.Open()
            Using command As New Npgsql.NpgsqlCommand(statements, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Adds a test (HB, WBC or GLU; CBC is the main procedure of the first two) done in the lab to
    ''' bill slno, with number billNo, of hospital H1 dated now, then applies the SET lists given for
    ''' the bill and the test.
    ''' </summary>
    Public Sub AddTest(ByVal lab As String, ByVal slno As String, ByVal billNo As String, ByVal test As String, Optional ByVal billSet As String = "bmc_ipop = 'O'", Optional ByVal testSet As String = "tsc_entered = 'N'")
        Sql(String.Format("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, ho_code, mh_code, pt_no, ptc_name, do_code) VALUES ('{0}', '{1}', now(), 'H1', 'MH1', 'P{0}', 'NAME {0}', 'D1') ON CONFLICT DO NOTHING;
            INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet) SELECT '{0}', count(*) + 1, '{2}', '{3}', '{6}' FROM testresult WHERE bmc_slno = '{0}';
            UPDATE billmast SET {4} WHERE bmc_slno = '{0}'; UPDATE testresult SET {5} WHERE bmc_slno = '{0}' AND tsc_pdcodesub = '{3}';",
            slno, billNo, If(test = "GLU", "GLU", "CBC"), test, billSet, testSet, lab))
    End Sub

    ''' <summary>
    ''' Signs in through /SignIn.ashx with the query (none when Nothing), then calls the page with
    ''' the query and returns its answer.
    ''' </summary>
    Public Function Page(ByVal signIn As String, ByVal query As String) As String
        Using client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
            If signIn IsNot Nothing Then client.GetStringAsync(Url & "/SignIn.ashx?" & signIn).Wait()
            Return client.GetStringAsync(Url & "/LabResult/LRAjaxRequest.aspx?" & query).Result
        End Using
    End Function

    ''' <summary>
    ''' The page, signed in as U1 of hospital H1 and outlet O1, in the lab with the procedure groups
    ''' given.
    ''' </summary>
    Public Function Lab(ByVal LbCode As String, ByVal query As String, Optional ByVal PgCode As String = "HAE") As String
        Return Page("UserCode=U1&UserName=Tester&HoCode=H1&OutletCode=O1&LbCode=" & LbCode & "&PgCode=" & PgCode, query)
    End Function

    Public Function Count(ByVal text As String, ByVal part As String) As Integer
        Return Regex.Matches(text, Regex.Escape(part)).Count
    End Function

    ''' <summary>
    ''' The site's error log (site/error.log, beside the tests' folder).
    ''' </summary>
    Public Function ErrorLog() As String
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "site", "error.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

End Module

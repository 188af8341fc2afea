' Runs dopu.exe and dropoff.exe under Mono as a user would, each test in a fresh copy of the built
' folder, against its own HealthVault platform stand-in and SQL Server stand-in.
Imports Microsoft.Data.Sqlite

''' <summary>
''' xUnit makes a new instance for every test, so each test gets its own folder, ports, HealthVault
''' server, database file and settings.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Expected back in the mail body in place of [APPID].
    ''' </summary>
    Private Const AppId As String = "11111111-2222-3333-4444-555555555555"
    ''' <summary>
    ''' Same value as ItemTypes.CCR.TypeId in the SDK stub; with this type the programs are expected
    ''' to send the file as an XML item and to reject a file that is not XML.
    ''' </summary>
    Private Const CcrType As String = "1e1ccbfc-a55d-4d91-8940-fa2fbf73c195"
    ''' <summary>
    ''' With this type the programs are expected to send the file's raw bytes as a file item of
    ''' content type application/octet-stream.
    ''' </summary>
    Private Const CodeFileType As String = "5bf4843d-653f-4fb9-bb36-3176ab9bc973"
    ''' <summary>
    ''' Four levels up from the test output lands on the program's Debug net48 build, so src must be
    ''' built before the tests run; only its top-level files are copied.
    ''' </summary>
    Private Shared ReadOnly Built As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48"))
    ''' <summary>
    ''' Script that builds the tables of each test's new database file.
    ''' </summary>
    Private Shared ReadOnly Schema As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/schema.sql"))

    ''' <summary>
    ''' Initialisers run in order before the constructor body, so Ccr below can already use Folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("dopu").FullName
    Private ReadOnly Url As String
    Private ReadOnly Ccr As String = Path.Combine(Folder, "ccr.xml")

    ''' <summary>
    ''' The schema must be applied before the setup row is inserted, and the settings file is
    ''' written after the copy so that it replaces any settings file copied from the build.
    ''' </summary>
    Public Sub New()
        For Each builtFile As String In Directory.GetFiles(Built)
            File.Copy(builtFile, Path.Combine(Folder, Path.GetFileName(builtFile)))
        Next
        Url = "http://127.0.0.1:" & FreePort() & "/"
        ' The HealthVault server keeps what it is sent under hv in the folder, which Stored reads
        ' back.
        HealthVaultServer.HealthVaultServer.Start(Url, Path.Combine(Folder, "hv"))
        Dim dbPort As Integer = FreePort()
        ' The database takes only the password that the settings file gives.
        Dim password As String = Guid.NewGuid.ToString
        ' Start applies the schema to db.sqlite and starts listening before it returns, so the
        ' insert below and the programs' logins find the tables and the port ready.
        SqlServer.SqlServerStandIn.Start(dbPort, Path.Combine(Folder, "db.sqlite"), Schema, password)
        ' The server is given as host,port; the database module never reads the name dopu and
        ' always works on db.sqlite.
        File.WriteAllText(Path.Combine(Folder, "privivo.exe.config"),
            <configuration><appSettings><add key="dbserver" value=<%= "127.0.0.1," & dbPort %>/><add key="dbname" value="dopu"/><add key="dbpassword" value=<%= password %>/></appSettings></configuration>.ToString)
        ' Holds the word Asthma that the package test looks for; tests that need a broken file
        ' overwrite it.
        File.WriteAllText(Ccr, "<ContinuityOfCareRecord xmlns=""urn:astm-org:CCR""><Body><Problems><Problem><Description><Text>Asthma</Text></Description></Problem></Problems></Body></ContinuityOfCareRecord>")
        ' Worked example of the template: with name=Clinic and AppId, the dopu test expects "Code
        ' <secret> at <pickup> from Clinic for 11111111-2222-3333-4444-555555555555"; logo_path
        ' points at logo.gif, which only the child test creates.
        Query("insert into mu_setup (health_vault_email, domain, logo_path, privacy_statement, terms_of_use) values ('Code [SECRET] at [PICKUP] from [SIGNATURE] for [APPID]', 'clinic.example.org', '" & Path.Combine(Folder, "logo.gif") & "', 'private', 'terms')")
    End Sub

    ''' <summary>
    ''' Port 0 lets the system pick an unused port; stopping the probe frees it for a server, and
    ''' tests also use it for a url where nothing listens.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Goes to the SQLite file directly, not through the database module, and returns each row as
    ''' its fields joined by "|", so "P7|D7|TIME|Y" is one row of four; a statement with no result
    ''' set gives an empty list and a NULL field an empty string.
    ''' </summary>
    Private Function Query(ByVal sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "db.sqlite")), cmd As SqliteCommand = db.CreateCommand()
            db.Open()
            cmd.CommandText = sql
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i).ToString)))
                End While
            End Using
        End Using
        Return rows
    End Function

    ' Runs one of the two executables under Mono; returns its exit code and standard output.
    Private Function Run(ByVal exe As String, ByVal ParamArray args As String()) As (Code As Integer, Output As String)
        Dim start As New ProcessStartInfo("mono") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        start.Environment("MONO_IOMAP") = "all"
        start.ArgumentList.Add(Path.Combine(Folder, exe))
        For Each arg As String In args
            start.ArgumentList.Add(arg)
        Next
        Using process As Process = Diagnostics.Process.Start(start)
            ' Standard output is read to its end before waiting, so a program that writes much
            ' cannot block on a full pipe while the test waits for it to exit.
            Dim output As String = process.StandardOutput.ReadToEnd()
            ' Two minutes at most; a program still running then fails the test.
            Assert.True(process.WaitForExit(120000), "timed out")
            Return (process.ExitCode, output)
        End Using
    End Function

    ''' <summary>
    ''' The seven arguments every run needs, appid first so that Skip(1) drops it; the answer rexrex
    ''' has six characters, while answer=short, with five, is expected to fail the length check.
    ''' </summary>
    Private Function BaseArgs(ByVal file As String, ByVal type As String) As String()
        Return {"appid=" & AppId, "name=Clinic", "url=" & Url, "question=Pet?", "answer=rexrex", "file=" & file, "type=" & type}
    End Function

    ''' <summary>
    ''' D7 and P7 come back in the patient_communication rows the dopu tests read.
    ''' </summary>
    Private Function DopuArgs(ByVal file As String) As String()
        Return BaseArgs(file, CcrType).Concat({"command=dopu", "dropoffid=D7", "patientid=P7", "to-addr=pat@example.org", "from-addr=clinic", "subject=Records", "pickup=http://pick.up/"}).ToArray
    End Function

    ''' <summary>
    ''' The HealthVault server creates a kind's folder only with its first stored request, so a
    ''' missing folder means nothing was sent and gives an empty array.
    ''' </summary>
    Private Function Stored(ByVal kind As String) As XElement()
        Dim folder As String = Path.Combine(Me.Folder, "hv", kind)
        If Not Directory.Exists(folder) Then Return {}
        Return Directory.GetFiles(folder).Select(Function(f) XElement.Load(f)).ToArray
    End Function

    <Fact>
    Public Sub MissingArgumentPrintsUsageAndExits1InBothPrograms()
        For Each exe As String In {"dopu.exe", "dropoff.exe"}
            ' Without the appid argument both programs are expected to print the same usage text
            ' and exit with 1.
            Dim result = Run(exe, BaseArgs(Ccr, CcrType).Skip(1).ToArray)
            Assert.Equal(1, result.Code)
            Assert.Contains("Usage: DOPU.EXE", result.Output)
        Next
    End Sub

    <Fact>
    Public Sub DebugNamesTheFailedCheck()
        ' Each case takes the good arguments and removes one or appends a second value for one
        ' key; an appended key is expected to win over the earlier one, as answer=short and
        ' dropoffid= show.
        Dim good As String() = DopuArgs(Ccr).Append("debug=on").ToArray
        Dim cases As New Dictionary(Of String, String()) From {
            {"failed missing parameter.", good.Where(Function(a) Not a.StartsWith("type=")).ToArray},
            {"failed answer length.", good.Append("answer=short").ToArray},
            {"failed to find ccr: " & Ccr & ".none", good.Append("file=" & Ccr & ".none").ToArray},
            {"drop-off ID not set.", good.Append("dropoffid=").ToArray},
            {"no patient ID found.", good.Where(Function(a) Not a.StartsWith("patientid=")).ToArray},
            {"failed email address.", good.Where(Function(a) Not a.StartsWith("subject=")).ToArray}}
        ' With debug=on the output is expected to begin with the name of the failed check.
        For Each check In cases
            Dim result = Run("dopu.exe", check.Value)
            Assert.Equal(1, result.Code)
            Assert.StartsWith(check.Key, result.Output)
        Next
    End Sub

    <Fact>
    Public Sub PlainDropOffStoresXmlItemAndPrintsOnlyTheSecret()
        Dim result = Run("dropoff.exe", BaseArgs(Ccr, CcrType))
        Assert.Equal(0, result.Code)
        ' The only output is the secret code, which the HealthVault server also used as the
        ' package's file name, so the trimmed output finds the stored package.
        Dim secret As String = result.Output.TrimEnd()
        Dim package As XElement = XElement.Load(Path.Combine(Folder, "hv", "packages", secret & ".xml"))
        Assert.Equal("Pet?", package.@question)
        Assert.Equal(CcrType, package.<item>.@type)
        Assert.Contains("Asthma", package.<item>.Value)
        ' Without mail arguments no message is expected.
        Assert.Empty(Stored("messages"))
    End Sub

    <Fact>
    Public Sub PlainDropOffMailsTheTemplateWithTokensReplaced()
        Dim template As String = Path.Combine(Folder, "mail.txt")
        File.WriteAllText(template, "Your code [SECRET], pick up at [PICKUP]")
        Dim result = Run("dropoff.exe", BaseArgs(Ccr, CcrType).Concat({"email=" & template, "to-addr=pat@example.org", "to-name=Pat", "from-addr=clinic", "subject=Records", "pickup=http://pick.up/"}).ToArray)
        Assert.Equal(0, result.Code)
        Dim message As XElement = Stored("messages").Single
        ' Both tokens are expected to be replaced: [SECRET] with the code printed on standard
        ' output and [PICKUP] with the pickup argument.
        Assert.Equal("Your code " & result.Output.TrimEnd() & ", pick up at http://pick.up/", message.<text>.Value)
        Assert.Equal("Pat", message.<to>.@name)
    End Sub

    <Fact>
    Public Sub PlainDropOffSendsTheCodesFileTypeAsBytes()
        Dim scan As String = Path.Combine(Folder, "scan.bin")
        File.WriteAllBytes(scan, {0, 1, 2, 255})
        Dim result = Run("dropoff.exe", BaseArgs(scan, CodeFileType))
        Assert.Equal(0, result.Code)
        ' Single checks both that one package was stored and that it holds exactly one file
        ' element.
        Dim sent As XElement = Stored("packages").Single.<file>.Single
        Assert.Equal("application/octet-stream", sent.@<content-type>)
        Assert.Equal({0, 1, 2, 255}, Convert.FromBase64String(sent.Value))
    End Sub

    <Fact>
    Public Sub PlainDropOffOfNonXmlForAnXmlTypeExits2AndStoresNothing()
        Dim template As String = Path.Combine(Folder, "mail.txt")
        File.WriteAllText(template, "[SECRET]")
        File.WriteAllText(Ccr, "not xml")
        Dim result = Run("dropoff.exe", BaseArgs(Ccr, CcrType).Concat({"email=" & template, "to-addr=pat@example.org", "from-addr=clinic", "subject=Records"}).ToArray)
        ' Exit code 2 here, and neither package nor mail: the failed package is expected to stop
        ' the mail as well.
        Assert.Equal(2, result.Code)
        Assert.Empty(Stored("packages"))
        Assert.Empty(Stored("messages"))
    End Sub

    <Fact>
    Public Sub DopuLogsYAndMailsTheStoredBody()
        Dim result = Run("dopu.exe", DopuArgs(Ccr))
        Assert.Equal(0, result.Code)
        ' One row for patient P7 and drop-off D7, with communication type TIME and success Y.
        Assert.Equal({"P7|D7|TIME|Y"}, Query("select patient_id, communication_id, communication_type, success from patient_communication"))
        ' The package's file name is its secret code, which the mail body is expected to carry in
        ' place of [SECRET].
        Dim secret As String = Path.GetFileNameWithoutExtension(Directory.GetFiles(Path.Combine(Folder, "hv", "packages")).Single)
        Assert.Equal("Code " & secret & " at http://pick.up/ from Clinic for " & AppId, Stored("messages").Single.<text>.Value)

        ' Without a setup row the body is empty, and the drop-off is still logged.
        Query("delete from mu_setup")
        Assert.Equal(0, Run("dopu.exe", DopuArgs(Ccr)).Code)
        Assert.Equal({"Y", "Y"}, Query("select success from patient_communication"))
    End Sub

    <Fact>
    Public Sub DopuLogsNAndExits1WhenTheDropOffFails()
        File.WriteAllText(Ccr, "not xml")
        Dim result = Run("dopu.exe", DopuArgs(Ccr))
        Assert.Equal(1, result.Code)
        ' Unlike dropoff.exe, which exits with 2 on the same file, dopu.exe exits with 1 and still
        ' logs the attempt with success N.
        Assert.Equal({"P7|D7|N"}, Query("select patient_id, communication_id, success from patient_communication"))
        Assert.Empty(Stored("messages"))
    End Sub

    <Fact>
    Public Sub ConfigWithoutDbServerExits1AndWritesNothing()
        File.WriteAllText(Path.Combine(Folder, "privivo.exe.config"), "<configuration><appSettings><add key=""dbname"" value=""dopu""/></appSettings></configuration>")
        Dim result = Run("dopu.exe", DopuArgs(Ccr).Append("debug=on").ToArray)
        Assert.Equal(1, result.Code)
        ' With debug=on the exception's name reaches the output; no row and no package show that
        ' the run stops before the drop-off.
        Assert.Contains("NullReferenceException", result.Output)
        Assert.Empty(Query("select * from patient_communication"))
        Assert.Empty(Stored("packages"))
    End Sub

    <Fact>
    Public Sub ChildRegistersTheApplicationAndStoresItsId()
        ' Written at the logo_path of the setup row, so the registration can send it.
        File.WriteAllBytes(Path.Combine(Folder, "logo.gif"), {71, 73, 70, 56})
        Dim result = Run("dopu.exe", BaseArgs(Ccr, CcrType).Append("command=child").ToArray)
        Assert.Equal(0, result.Code)
        Dim application As XElement = Stored("applications").Single
        ' The id the HealthVault server named the application file after must be the one stored in
        ' mu_setup.
        Assert.Equal({Path.GetFileNameWithoutExtension(Directory.GetFiles(Path.Combine(Folder, "hv", "applications")).Single)}, Query("select health_vault_id from mu_setup"))
        Assert.Equal("clinic.example.org", application.@domain)
        Assert.Equal({71, 73, 70, 56}, Convert.FromBase64String(application.<logo>.Value))
        Dim certificate = Security.Cryptography.X509Certificates.X509Certificate2.CreateFromPem(File.ReadAllText(Path.Combine(Folder, "privivo.cer")))
        ' The registered public key is expected to equal the raw bytes of privivo.cer, read here
        ' as PEM from the folder.
        Assert.Equal(certificate.RawData, Convert.FromBase64String(application.<public-key>.Value))
        ' The offline rule is expected to target the CCR type.
        Assert.Equal(CcrType, application.<rule>.<type-id>.Value)

        ' Without a setup row the application is still registered and its id update succeeds.
        Query("delete from mu_setup")
        Assert.Equal(0, Run("dopu.exe", BaseArgs(Ccr, CcrType).Append("command=child").ToArray).Code)
        ' A registration that fails exits with 1.
        Dim down As String() = BaseArgs(Ccr, CcrType).Append("command=child").Append("url=http://127.0.0.1:" & FreePort() & "/").ToArray
        Assert.Equal(1, Run("dopu.exe", down).Code)
    End Sub

    <Fact>
    Public Sub StatKeepsOneRowPerActivityInsideThePeriod()
        ' This row from an earlier period is expected to be gone after the report: the table is
        ' replaced, not added to.
        Query("insert into patient_vdt_activity values ('OLD', '2025-01-01', '2025-01-31', '2025-02-01')")
        Directory.CreateDirectory(Path.Combine(Folder, "hv"))
        ' Worked example for the period below: P1, a day before it, and P4, a day after it, fall
        ' outside; P2 on the first day and both P3 lines count, the one at 18:30 on the last day
        ' too, so the period's end is expected to cover that whole day.
        File.WriteAllLines(Path.Combine(Folder, "hv", "activity.txt"), {"P1,2025-12-31", "P2,2026-01-01", "P3,2026-01-31 18:30", "P3,2026-01-15", "P4,2026-02-01"})
        ' The period travels in to-addr as two dates joined by ~.
        Dim result = Run("dopu.exe", BaseArgs(Ccr, CcrType).Concat({"command=stat", "to-addr=01/01/2026~01/31/2026"}).ToArray)
        Assert.Equal(0, result.Code)
        ' Each row carries the period's bounds, not the activity's day, and P3 has one row per
        ' activity.
        Dim report As String() = {"P2|2026-01-01|2026-01-31", "P3|2026-01-01|2026-01-31", "P3|2026-01-01|2026-01-31"}
        Assert.Equal(report, Query("select patient_id, from_dt, to_dt from patient_vdt_activity order by patient_id"))

        ' A report call that fails exits with 1 and leaves the table as it was.
        Dim down As String() = BaseArgs(Ccr, CcrType).Concat({"command=stat", "to-addr=02/01/2026~02/28/2026", "url=http://127.0.0.1:" & FreePort() & "/"}).ToArray
        ' An unreachable url makes the report call fail.
        Assert.Equal(1, Run("dopu.exe", down).Code)
        ' A failed report leaves the rows of the earlier run untouched.
        Assert.Equal(report, Query("select patient_id, from_dt, to_dt from patient_vdt_activity order by patient_id"))
    End Sub
End Class

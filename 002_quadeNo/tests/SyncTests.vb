Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Whole sync passes, behind the licence check, between a fresh clinic database and the sync
''' service stand-in (stubs/SyncServer) seeded with stubs/SyncServer/seed.json.
''' </summary>
Public Class SyncTests
    Implements IDisposable

    Private Shared ReadOnly Root As String = FindRoot()
    Private ReadOnly server As Process
    Private ReadOnly url As String
    Private ReadOnly http As New HttpClient
    Private ReadOnly sync As SyncDb
    Private ReadOnly crypt As Type = GetType(SyncDb).GetNestedType("Crypt", Reflection.BindingFlags.NonPublic)
    ''' <summary>
    ''' Each test gets its own database, quadeno_sync, on the same server as quadeno_test.
    ''' </summary>
    Private ReadOnly dbConnection As String = ConnectionString.Replace("quadeno_test", "quadeno_sync")

    Private Shared Function FindRoot() As String
        Dim dir = Path.GetDirectoryName(GetType(SyncTests).Assembly.Location)
        ' If no parent folder holds stubs, GetDirectoryName reaches Nothing at the root and
        ' Path.Combine throws.
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a recreated database, a
    ''' fresh schema and its own server process.
    ''' </summary>
    Public Sub New()
        Using c As New NpgsqlConnection(ConnectionString)
            c.Open()
            ' WITH (FORCE) ends sessions still connected to the old database, such as the previous
            ' test's, which would otherwise block the drop.
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS quadeno_sync WITH (FORCE); CREATE DATABASE quadeno_sync", c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The pools may still hold connections to the dropped database. Clearing them keeps later
        ' opens from reusing one.
        NpgsqlConnection.ClearAllPools()
        Exec(File.ReadAllText(Path.Combine(Root, "stubs", "clinic-db", "schema.sql")))
        Dim port = FreePort()
        ' The server takes its port as its only argument. Reading its first output line blocks
        ' until it has written something, so the first request comes after that.
        server = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(Root, "stubs", "SyncServer", "bin", "Debug", "net10.0", "SyncServer.dll")}"" {port}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        url = $"http://127.0.0.1:{port}"
        ' Every request made by this HttpClient sends the same Authorization header, with an empty
        ' serial number.
        http.DefaultRequestHeaders.TryAddWithoutValidation("Authorization", "CxAuth serialnumber=, computerid=test, accesskey=x")
        sync = New SyncDb(New KeyValuePair(Of String, String)("quadeNo", "1.0"), dbConnection, url)
    End Sub

    ''' <summary>A port on 127.0.0.1 that nothing listens on.</summary>
    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port, and the listener stops at once so the server
        ' can bind that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit after Kill makes sure this server has ended before the next test starts its
        ' own.
        server.Kill()
        server.WaitForExit()
    End Sub

    ''' <summary>Runs SQL on this test's clinic database (ExecSql).</summary>
    Private Sub Exec(sql As String, ParamArray args() As Object)
        ExecSql(dbConnection, sql, args)
    End Sub

    ''' <summary>
    ''' Reads the row with that Fld1 over a new connection, as a column-name-to-value dictionary, or
    ''' Nothing when no row matches.
    ''' </summary>
    Private Function Local(table As String, syncId As String) As Dictionary(Of String, Object)
        Using c As New NpgsqlConnection(dbConnection)
            c.Open()
            Using cmd As New NpgsqlCommand($"SELECT * FROM ""{table}"" WHERE ""Fld1"" = @id", c)
                cmd.Parameters.AddWithValue("id", syncId)
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing
                    Return Enumerable.Range(0, r.FieldCount).ToDictionary(Function(i) r.GetName(i), Function(i) r.GetValue(i))
                End Using
            End Using
        End Using
    End Function

    Private Function History(table As String, syncId As String, counter As String) As String
        Dim row = Local(table, syncId)
        ' Decrypts Fld3 with the row's counter, taken from the column the caller names, and its
        ' sync ID, which gives the record's version history.
        Return CallPrivate(crypt, "GetGRDeCrypt", row("Fld3"), row(counter), syncId)
    End Function

    ''' <summary>The server's copy of a record, or Nothing with its status when it has none.</summary>
    Private Function Remote(table As String, syncId As String, Optional ByRef status As HttpStatusCode = 0) As JsonElement?
        ' Blocks on Result. A non-success status, such as Gone for a deleted record, returns
        ' Nothing and leaves the status in the ByRef argument.
        Dim res = http.GetAsync($"{url}/v1/record/{table}/{syncId}/full").Result
        status = res.StatusCode
        If Not res.IsSuccessStatusCode Then Return Nothing
        Return JsonDocument.Parse(res.Content.ReadAsStringAsync().Result).RootElement.GetProperty("record")
    End Function

    Private Shared Function Md5(text As String) As String
        Return CallPrivate(GetType(SyncDb).GetNestedType("Crypt", Reflection.BindingFlags.NonPublic), "GetMD5Hash", text)
    End Function

    ''' <summary>What another computer does: posts a newer history of a record.</summary>
    Private Sub RemoteEdit(table As String, syncId As String, oldVersion As String, newVersion As String, fields As String)
        ' Fld1 carries the sync ID and Fld3 the new version. fields is spliced in as raw JSON
        ' members, so it must be valid JSON text.
        Dim body As New StringContent("{""Fld1"":""" & syncId & """,""Fld3"":""" & newVersion & """," & fields & "}", Text.Encoding.UTF8, "application/json")
        ' The post must answer OK, with the MD5 of oldVersion sent as the hash.
        Assert.Equal(HttpStatusCode.OK, http.PostAsync($"{url}/v1/record/{table}/{syncId}/full?hash={Md5(oldVersion)}", body).Result.StatusCode)
    End Sub

    ''' <summary>A record that the clinic program adds: its history is stored through GR.</summary>
    Private Function AddLocal(table As String, counter As String, syncId As String, history As String, columns As String, ParamArray args() As Object) As Integer
        ' The sync ID goes last as @pN, after the column values. For example, two args give VALUES
        ' (@p2, @p0, @p1), with the sync ID bound to p2.
        Exec($"INSERT INTO ""{table}"" (""Fld1"", {columns}) VALUES (@p{args.Length}, {String.Join(", ", args.Select(Function(a, i) "@p" & i))})", args.Concat({syncId}).ToArray())
        Dim n As Integer = Local(table, syncId)(counter)
        ' GR encryption needs the counter, which exists only after the insert, so Fld3 is set by a
        ' second statement.
        Exec($"UPDATE ""{table}"" SET ""Fld3"" = @p0 WHERE ""Fld1"" = @p1", CallPrivate(crypt, "GetGRCrypt", history, n), syncId)
        Return n
    End Function

    ''' <summary>What SyncStart does once the licence check has passed.</summary>
    Private Async Function Pass() As Task
        GetPrivate(sync, "Rest").ResetClientInfo()
        Assert.True(Await GetPrivate(sync, "Db").Open())
        Await GetPrivate(sync, "HiDb").CheckDbStruct()
        Await CallPrivate(sync, "CheckSync")
        Await GetPrivate(sync, "Db").Close(False)
        ' SyncStatus is the assertion message, so a failed pass shows its reason.
        Assert.True(sync.SyncStatusNumber = 0, sync.SyncStatus)
    End Function

    <Fact>
    Public Async Function DownloadBringsTheAgendaWithLocalCounters() As Task
        ' The first pass on the new database downloads the seeded records.
        Await Pass()
        Dim comp = Local("Compromissos", "CO1")
        Assert.Equal("s1 s2", History("Compromissos", "CO1", "Comp_ln_Counter"))
        ' Links held by sync ID become local references: Comp_tx_Link becomes 'P' plus the
        ' patient's local counter, and status and agenda become counters.
        Assert.Equal("P" & Local("Pacientes", "PA1")("Paci_ln_Counter"), comp("Comp_tx_Link"))
        Assert.Equal(Local("Status", "ST1")("Stat_ln_Counter"), comp("Comp_ln_Status"))
        Assert.Equal(1, comp("Age_ln_Counter"))
        Assert.Equal(Date.Today.AddDays(1).AddHours(10), comp("Comp_dt_DataHora"))
        ' The child row points at its parent's local counter.
        Assert.Equal(comp("Comp_ln_Counter"), Local("CompromissosData", "CD1")("CompD_ln_Compromisso"))
        Assert.Equal(Local("Convenios", "CV1")("Conv_ln_Counter"), Local("Pacientes", "PA1")("Paci_ln_ConvenioPaciente"))
        Assert.NotNull(Local("Sch_Contact", "CT1"))
    End Function

    <Fact>
    Public Async Function UploadSendsAChangedRecordWithTheRecordsItLinksTo() As Task
        Await Pass()
        ' The clinic program adds a step to CO1's history (in Fld4) and a new patient with an appointment.
        Exec("UPDATE ""Compromissos"" SET ""Fld4"" = 's3' WHERE ""Fld1"" = 'CO1'")
        Dim patient = AddLocal("Pacientes", "Paci_ln_Counter", "PA9", "l1", """Paci_tx_Nome""", "João Lima")
        AddLocal("Compromissos", "Comp_ln_Counter", "CO9", "l1", """Age_ln_Counter"", ""Comp_dt_DataHora"", ""Comp_tx_Link""", 1, Date.Today.AddDays(2).AddHours(9), "P" & patient)
        ' The second pass uploads the pending step and both new records.
        Await Pass()
        Assert.Equal("s1 s2 s3", Remote("Compromissos", "CO1").Value.GetProperty("Version").GetString())
        ' Once uploaded, the Fld4 step is part of the history on both sides and Fld4 is emptied
        ' locally.
        Assert.Equal("", Local("Compromissos", "CO1")("Fld4"))
        Assert.Equal("s1 s2 s3", History("Compromissos", "CO1", "Comp_ln_Counter"))
        Dim co9 = Remote("Compromissos", "CO9").Value
        Assert.Equal("l1", co9.GetProperty("Version").GetString())
        ' On the way up, local references turn back into sync IDs: 'P' plus the counter becomes
        ' PA9, and agenda counter 1 becomes AGENDA1. The linked patient PA9 is uploaded too.
        Assert.Equal("PA9", co9.GetProperty("Comp_tx_Link").GetString())
        Assert.Equal("AGENDA1", co9.GetProperty("Age_ln_Counter").GetString())
        Assert.Equal("João Lima", Remote("Pacientes", "PA9").Value.GetProperty("Paci_tx_Nome").GetString())
    End Function

    <Fact>
    Public Async Function DeletionsGoBothWays() As Task
        Await Pass()
        ' Another computer deletes CT1; this one deletes CD1 and leaves its Ref entry.
        Assert.Equal(HttpStatusCode.OK, (Await http.DeleteAsync($"{url}/v1/record/Sch_Contact/CT1?hash={Md5("s1")}")).StatusCode)
        Exec("DELETE FROM ""CompromissosData"" WHERE ""Fld1"" = 'CD1'")
        ' A Ref row naming the table marks CD1 as deleted here. The pass then deletes it on the
        ' server, which afterwards answers Gone.
        Exec("INSERT INTO ""Ref"" (""Fld1"", ""Fld3"") VALUES ('CD1', 'CompromissosData')")
        Await Pass()
        Assert.Null(Local("Sch_Contact", "CT1"))
        Dim status As HttpStatusCode
        Assert.Null(Remote("CompromissosData", "CD1", status))
        Assert.Equal(HttpStatusCode.Gone, status)
        Assert.NotNull(Local("Sch_Extend", "EX1"))
    End Function

    <Fact>
    Public Async Function TheNewerSideWinsAndAConflictChangesNeither() As Task
        Await Pass()
        ' CO1 is newer on the server and unchanged locally, so the pass takes the server's
        ' history, description and link.
        RemoteEdit("Compromissos", "CO1", "s1 s2", "s1 s2 s4", """Age_ln_Counter"":""AGENDA1"",""Comp_tx_Link"":""PA1"",""Comp_tx_Descricao"":""Remarcado""")
        RemoteEdit("CompromissosData", "CD1", "s1", "s1 s5", """CompD_ln_Compromisso"":""CO1"",""CompD_tx_Texto"":""Jejum""")
        ' CD1 now changes on both sides: s1 s5 on the server and a pending s6 here. The asserts
        ' below expect both to stay as they are.
        Exec("UPDATE ""CompromissosData"" SET ""Fld4"" = 's6' WHERE ""Fld1"" = 'CD1'")
        Await Pass()
        Assert.Equal("s1 s2 s4", History("Compromissos", "CO1", "Comp_ln_Counter"))
        Assert.Equal("Remarcado", Local("Compromissos", "CO1")("Comp_tx_Descricao"))
        ' The downloaded link PA1 is saved as 'P' plus the patient's local counter.
        Assert.Equal("P" & Local("Pacientes", "PA1")("Paci_ln_Counter"), Local("Compromissos", "CO1")("Comp_tx_Link"))
        Assert.Equal("s6", Local("CompromissosData", "CD1")("Fld4"))
        Assert.Equal("s1", History("CompromissosData", "CD1", "CompD_ln_Counter"))
        Assert.Equal("s1 s5", Remote("CompromissosData", "CD1").Value.GetProperty("Version").GetString())
    End Function

    <Fact>
    Public Async Function ALastIdIsResetBeforeTheRecordIsSavedAndAStaleResetIsRefused() As Task
        ' Before any pass, the server's EX1 carries LastID M1.
        Assert.Equal("M1", Remote("Sch_Extend", "EX1").Value.GetProperty("LastID").GetString())
        Await Pass()
        Assert.NotNull(Local("Sch_Extend", "EX1"))
        ' After the pass the server's LastID is empty and EX1 exists locally.
        Assert.Equal("", Remote("Sch_Extend", "EX1").Value.GetProperty("LastID").GetString())
        Assert.True(Await GetPrivate(sync, "Db").Open())
        ' SyncResetLastID takes the MD5 of a version. The hash of s0 is refused, and that of the
        ' current s1 is accepted.
        Assert.False(Await CallPrivate(sync, "SyncResetLastID", "Sch_Extend", "EX1", Md5("s0")))
        Assert.True(Await CallPrivate(sync, "SyncResetLastID", "Sch_Extend", "EX1", Md5("s1")))
    End Function

    <Fact>
    Public Async Function AnAgendaHashedTwiceIntoOneDownloadMapIsMerged() As Task
        Assert.True(Await GetPrivate(sync, "Db").Open())
        Await GetPrivate(sync, "HiDb").CheckDbStruct()
        Dim download As New Dictionary(Of String, Dictionary(Of String, String))
        ' The agenda is given as its local counter 1 and its sync ID AGENDA1.
        Dim agenda As New KeyValuePair(Of Integer, String)(1, "AGENDA1")
        Await CallPrivate(sync, "SyncCheckSyncIDHash", agenda, download)
        ' A second hashing into the same map must not fail on entries already there, and the
        ' patient's entry holds the MD5 of s1.
        Await CallPrivate(sync, "SyncCheckSyncIDHash", agenda, download)
        Assert.True(sync.SyncStatusNumber = 0, sync.SyncStatus)
        Assert.Equal(Md5("s1"), download("Pacientes")("PA1"))
    End Function

    <Fact>
    Public Async Function ARetryOnTheNextAddressKeepsTheQuery() As Task
        ' As when LSYN_URL does not answer and the next address does.
        Dim failover As New SyncDb(New KeyValuePair(Of String, String)("quadeNo", "1.0"), dbConnection, $"http://127.0.0.1:{FreePort()}")
        ' The first address is a port that nothing listens on, and UrlAdd makes the running server
        ' the next address.
        GetPrivate(failover, "Rest").UrlAdd(url)
        Assert.True(Await GetPrivate(failover, "Db").Open())
        Dim res = Await GetPrivate(failover, "Rest").GetJson("/sync/agenda/AGENDA1/getCompromissoHash?start=0&end=7")
        Dim co1 As JsonElement
        ' The retried request still carries start and end, so the answer lists CO1 under
        ' Compromissos.
        Assert.True(res.Json.RootElement.GetProperty("tables").GetProperty("Compromissos").TryGetProperty("CO1", co1))
    End Function
End Class

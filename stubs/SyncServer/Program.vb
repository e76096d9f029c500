' Stand-in for the remote sync service that quadeNo's SyncDb talks to (stubs/): an HttpListener on
' 127.0.0.1 that keeps its records in memory, seeded from a JSON file, and answers the calls that
' SyncDb makes under /v1. A record's Version is its space-separated edit history; relation fields
' hold the linked record's SyncID. Usage: SyncServer PORT [seed.json]
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Module Program
    ReadOnly SyncTables As String() = {"Agendas", "Classificacoes", "Status", "Convenios", "Pacientes", "Compromissos", "CompromissosData", "Sch_Extend", "Sch_Contact"}
    ReadOnly Records As New Dictionary(Of String, Dictionary(Of String, JsonObject))
    ReadOnly Deleted As New HashSet(Of String)
    Dim client As New JsonObject
    Dim revision As Integer

    Sub Main(args As String())
        Dim seedFile = If(args.Length > 1, args(1), IO.Path.Combine(AppContext.BaseDirectory, "seed.json"))
        Dim seed = JsonNode.Parse(IO.File.ReadAllText(seedFile)).AsObject()
        If seed("client") IsNot Nothing Then client = seed("client").AsObject()
        For Each t In SyncTables
            Records(t) = New Dictionary(Of String, JsonObject)
            If seed("records")?(t) Is Nothing Then Continue For
            For Each r In seed("records")(t).AsArray()
                Dim rec = r.AsObject()
                For Each p In rec.ToList()
                    ' "today+N..." dates are N days from today, so the seed stays in the sync window.
                    Dim s = If(p.Value?.GetValueKind() = JsonValueKind.String, p.Value.GetValue(Of String)(), "")
                    If s.StartsWith("today+") Then
                        Dim k = s.IndexOf("T"c)
                        rec(p.Key) = Date.Today.AddDays(CInt(s.Substring(6, k - 6))).ToString("yyyy-MM-dd") & s.Substring(k)
                    End If
                Next
                If rec("LastID") Is Nothing Then rec("LastID") = ""
                Records(t)(rec("SyncID").GetValue(Of String)()) = rec
            Next
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"Sync service stand-in on http://127.0.0.1:{args(0)}")
        Do
            Dim ctx = listener.GetContext()
            Dim status As Integer = 200, body As JsonNode = Nothing
            Try
                SyncLock Records
                    status = Handle(ctx.Request, body)
                End SyncLock
            Catch ex As Exception
                status = 400
                body = New JsonObject From {{"error", ex.Message}}
            End Try
            Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery} -> {status}")
            ctx.Response.StatusCode = status
            If body IsNot Nothing Then
                Dim bytes = Encoding.UTF8.GetBytes(body.ToJsonString())
                ctx.Response.ContentType = "application/json"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            End If
            ctx.Response.Close()
        Loop
    End Sub

    Function Hash(version As String) As String
        Return Convert.ToHexStringLower(MD5.HashData(Encoding.ASCII.GetBytes(version)))
    End Function

    Function Version(rec As JsonObject) As String
        Return If(rec("Version")?.GetValue(Of String)(), "")
    End Function

    Function Field(rec As JsonObject, name As String) As String
        Dim v = rec(name)
        Return If(v Is Nothing, "", If(v.GetValueKind() = JsonValueKind.String, v.GetValue(Of String)(), v.ToJsonString()))
    End Function

    Function Handle(req As HttpListenerRequest, ByRef body As JsonNode) As Integer
        If req.Headers("Authorization") Is Nothing OrElse Not req.Headers("Authorization").StartsWith("CxAuth ") Then
            body = New JsonObject From {{"error", "no authorization"}}
            Return 401
        End If
        Dim path = req.Url.AbsolutePath.Split("/"c, StringSplitOptions.RemoveEmptyEntries)
        If path.Length < 2 OrElse path(0) <> "v1" Then Return 404
        Dim hashArg = If(req.QueryString("hash"), "")
        If req.HttpMethod = "POST" AndAlso path(1) = "check" Then Return Check(ReadBody(req), body)
        If req.HttpMethod = "GET" AndAlso path.Length = 5 AndAlso path(1) = "sync" AndAlso path(4) = "getCompromissoHash" Then
            Return AgendaHashes(path(3), CInt(req.QueryString("start")), CInt(req.QueryString("end")), body)
        End If
        If path.Length < 4 OrElse path(1) <> "record" OrElse Not Records.ContainsKey(path(2)) Then Return 404
        Dim table = path(2), syncId = path(3), rec As JsonObject = Nothing
        Dim known = Records(table).TryGetValue(syncId, rec)
        Dim gone = Deleted.Contains(table & "/" & syncId)
        Select Case req.HttpMethod & " " & If(path.Length > 4, path(4), "")
            Case "GET full"
                If gone Then Return 410
                If Not known Then Return 404
                body = New JsonObject From {{"record", rec.DeepClone()}}
                Return 200
            Case "POST full"
                Dim incoming = ReadBody(req).AsObject()
                Dim newVersion = Field(incoming, "Fld3")
                ' Stored when new, when the client's hash is the current one, or when a linked record
                ' (no hash) carries the current history forward; anything else is a conflict, which
                ' a linked record sent with ignore=1 is told it may ignore.
                If known AndAlso Not gone AndAlso hashArg <> Hash(Version(rec)) AndAlso
                        Not (hashArg = "" AndAlso newVersion.StartsWith(Version(rec))) Then
                    If req.QueryString("ignore") <> "1" Then Return Conflict(body)
                    body = New JsonObject From {{"ok", True}, {"ignored", True}}
                    Return 200
                End If
                Dim stored As New JsonObject From {{"SyncID", syncId}, {"Version", newVersion}, {"LastID", ""}}
                For Each p In incoming
                    If p.Key <> "Fld1" AndAlso p.Key <> "Fld3" AndAlso p.Key <> "Fld4" Then stored(p.Key) = p.Value?.DeepClone()
                Next
                Records(table)(syncId) = stored
                Deleted.Remove(table & "/" & syncId)
            Case "POST resetlastid"
                If Not known OrElse gone OrElse hashArg <> Hash(Version(rec)) Then Return Conflict(body)
                rec("LastID") = ""
            Case "DELETE "
                If Not known OrElse gone OrElse hashArg <> Hash(Version(rec)) Then Return Conflict(body)
                Deleted.Add(table & "/" & syncId)
            Case Else
                Return 404
        End Select
        revision += 1
        body = New JsonObject From {{"ok", True}, {"SyncID", syncId}}
        Return 200
    End Function

    Function Conflict(ByRef body As JsonNode) As Integer
        body = New JsonObject From {{"error", "hash does not match the server's version"}}
        Return 409
    End Function

    Function ReadBody(req As HttpListenerRequest) As JsonNode
        Using reader As New IO.StreamReader(req.InputStream, Encoding.UTF8)
            Return JsonNode.Parse(reader.ReadToEnd())
        End Using
    End Function

    ''' <summary>
    ''' Tells the client its protocol and whether to sync: when the records changed since the token
    ''' the client holds, or the client's local token differs from the one it sent last time (both
    ''' come back through checkParams).
    ''' </summary>
    Function Check(request As JsonNode, ByRef body As JsonNode) As Integer
        Dim token = "r" & revision
        Dim tokenLocal = Field(request.AsObject(), "tokenLocal")
        Dim changed = Field(request.AsObject(), "c_tokenProto") <> token OrElse Field(request.AsObject(), "c_lastTokenLocal") <> tokenLocal
        body = New JsonObject From {
            {"proto", New JsonObject From {{"token", token}, {"checkParams", "tokenProto,lastTokenLocal"}, {"tokenLocalTable", String.Join(",", SyncTables) & ",Deleted"}}},
            {"tocache", New JsonObject From {{"lastTokenLocal", tokenLocal}}},
            {"sync", If(changed, "true", "false")},
            {"client", client.DeepClone()}}
        Return 200
    End Function

    ''' <summary>
    ''' The hashes of one agenda's records: the agenda, its classifications and statuses, its
    ''' appointments from today+start to the end of today+end, their data, extensions, contacts,
    ''' patients and the patients' health plans. Deleted records are listed too, with no hash, so
    ''' that the client asks for them and learns that they are gone.
    ''' </summary>
    Function AgendaHashes(agenda As String, startDay As Integer, endDay As Integer, ByRef body As JsonNode) As Integer
        Dim first = Date.Today.AddDays(startDay), last = Date.Today.AddDays(endDay + 1).AddSeconds(-1)
        Dim picked As New Dictionary(Of String, IEnumerable(Of JsonObject))
        Dim byField = Function(t As String, f As String, values As IEnumerable(Of String)) Records(t).Values.Where(Function(r) values.Contains(Field(r, f))).ToList()
        picked("Agendas") = Records("Agendas").Values.Where(Function(r) Field(r, "SyncID") = agenda).ToList()
        picked("Classificacoes") = byField("Classificacoes", "Age_ln_Counter", {agenda})
        picked("Status") = byField("Status", "Age_ln_Counter", {agenda})
        Dim comps = byField("Compromissos", "Age_ln_Counter", {agenda}).Where(Function(r)
                                                                                   Dim d As Date
                                                                                   Return Date.TryParse(Field(r, "Comp_dt_DataHora"), d) AndAlso d >= first AndAlso d <= last
                                                                               End Function).ToList()
        picked("Compromissos") = comps
        Dim compIds = comps.Select(Function(r) Field(r, "SyncID")).ToList()
        picked("CompromissosData") = byField("CompromissosData", "CompD_ln_Compromisso", compIds)
        picked("Sch_Extend") = byField("Sch_Extend", "Ext_tx_RecID", compIds)
        picked("Sch_Contact") = byField("Sch_Contact", "Cont_tx_RecID", compIds)
        picked("Pacientes") = byField("Pacientes", "SyncID", comps.Select(Function(r) Field(r, "Comp_tx_Link")))
        picked("Convenios") = byField("Convenios", "SyncID", picked("Pacientes").Select(Function(r) Field(r, "Paci_ln_ConvenioPaciente")))
        Dim tables As New JsonObject
        For Each t In SyncTables
            Dim list As New JsonObject
            For Each r In picked(t)
                list(Field(r, "SyncID")) = If(Deleted.Contains(t & "/" & Field(r, "SyncID")), "", Hash(Version(r)))
            Next
            tables(t) = list
        Next
        body = New JsonObject From {{"start", first.ToString("yyyy-MM-ddTHH:mm:ss")}, {"end", last.ToString("yyyy-MM-ddTHH:mm:ss")}, {"tables", tables}}
        Return 200
    End Function
End Module

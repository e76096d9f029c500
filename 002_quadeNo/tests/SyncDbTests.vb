Imports System.Text.Json

''' <summary>
''' SyncDb against the clinic database stand-in. Past SyncStart, the tests begin behind the licence
''' check, calling into SyncDb as CheckSync and DoSync do.
''' </summary>
Public Class SyncDbTests
    Private Shared Function NewSyncDb() As SyncDb
        ' The SyncDb has a client name and version, the shared test database and a service
        ' address. No registration key is stored, so SyncStart stops at 501, as the first test
        ' shows.
        Return New SyncDb(New KeyValuePair(Of String, String)("quadeNo", "1.0"), ConnectionString, "http://127.0.0.1:9")
    End Function

    ''' <summary>A SyncDb with its connection open and the database structure loaded.</summary>
    Private Shared Async Function OpenSyncDb() As Task(Of SyncDb)
        Dim s = NewSyncDb()
        Assert.True(Await GetPrivate(s, "Db").Open())
        ' CheckDbStruct runs on the opened connection. The tests below rely on GetCounterName and
        ' DbStructFldCheck, which read what it loaded.
        Await GetPrivate(s, "HiDb").CheckDbStruct()
        Return s
    End Function

    <Fact>
    Public Async Function SyncStartEndsIn501WithoutARegistrationKey() As Task
        Dim s = NewSyncDb()
        Dim info = Await s.SyncStart()
        Assert.Equal(501, s.SyncStatusNumber)
        ' Without a key no sync data comes back, so the info has no dateLastOkSync entry.
        Assert.False(info.ContainsKey("dateLastOkSync"))
    End Function

    <Fact>
    Public Async Function AdvisoryLockIsTakenOnceAndGivenBack() As Task
        Dim a = NewPrivate(GetType(SyncDb), "DbManager", ConnectionString)
        ' Two DbManagers open two connections, so lock 7 held by a is refused to b until a gives
        ' it back.
        Dim b = NewPrivate(GetType(SyncDb), "DbManager", ConnectionString)
        Assert.True(Await a.Open())
        Assert.True(Await b.Open())
        Assert.True(Await a.LockCreate(7))
        Assert.False(Await b.LockCreate(7))
        Assert.True(Await a.LockRelease(7))
        ' Releasing a lock that is not held answers False rather than throwing.
        Assert.False(Await a.LockRelease(7))
        Assert.True(Await b.LockCreate(7))
        Await a.Close(False)
        Await b.Close(False)
    End Function

    <Fact>
    Public Async Function HiDbPropertiesRoundTripThroughUpdateAndInsert() As Task
        Dim s = Await OpenSyncDb()
        Dim hiDb = GetPrivate(s, "HiDb")
        ' sxVerMinor already exists, so this set takes the update path. The random CxTest name
        ' below does not exist, so its set inserts.
        Assert.True(Await hiDb.SetHiDbProperty("sxVerMinor", "3"))
        Assert.Equal("3", Await hiDb.GetHiDbProperty("sxVerMinor", False))
        Dim name = "CxTest" & Guid.NewGuid().ToString("N")
        ' With True as the second argument, a missing property reads as Nothing.
        Assert.Null(Await hiDb.GetHiDbProperty(name, True))
        Assert.True(Await hiDb.SetHiDbProperty(name, "x"))
        Assert.Equal("x", Await hiDb.GetHiDbProperty(name, True))
    End Function

    <Fact>
    Public Async Function CheckDbStructFindsCountersDatesAndNumbers() As Task
        Dim s = Await OpenSyncDb()
        Dim hiDb = GetPrivate(s, "HiDb")
        ' Each table maps to its own counter column name: Comp_ for Compromissos and Age_ for
        ' Agendas.
        Assert.Equal("Comp_ln_Counter", hiDb.GetCounterName("Compromissos"))
        Assert.Equal("Age_ln_Counter", hiDb.GetCounterName("Agendas"))
        Dim check As Dictionary(Of String, String) = GetPrivate(hiDb, "DbStructFldCheck")
        ' Keys read table.column. Date and number columns are listed, while a text column such as
        ' Comp_tx_Descricao is absent.
        Assert.Equal("date", check("Compromissos.Comp_dt_DataHora"))
        Assert.Equal("number", check("Compromissos.Comp_ln_Status"))
        Assert.False(check.ContainsKey("Compromissos.Comp_tx_Descricao"))
    End Function

    <Fact>
    Public Async Function SaveRecordInsertsUpdatesUnderItsHashAndDeleteRemoves() As Task
        Dim s = Await OpenSyncDb()
        Dim db = GetPrivate(s, "Db")
        Dim hiDb = GetPrivate(s, "HiDb")
        Dim syncId = "C" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' This is the JSON that a download hands to SaveRecord, and only Version changes between
        ' calls. Age_ln_Counter arrives as the agenda's sync ID and is saved as its local counter,
        ' 1.
        Dim record = Function(version As String) JsonDocument.Parse("{""SyncID"":""" & syncId & """,""Version"":""" & version & """,""LastID"":"""",""Age_ln_Counter"":""AGENDA1"",""Comp_dt_DataHora"":""2026-12-16T10:00:00"",""Comp_tx_Link"":"""",""Comp_ln_Status"":"""",""Comp_ln_Classificacao"":"""",""Comp_tx_Descricao"":""Consulta""}").RootElement
        ' sxCompromissos is read before and after each save, and a changed value shows that
        ' SaveRecord touched it.
        Dim marker = Await hiDb.GetHiDbProperty("sxCompromissos", False)

        ' An empty hash argument saves the record as new, which inserts it.
        Await CallPrivate(s, "SaveRecord", "Compromissos", record("a1 a2"), "")
        Dim row As Dictionary(Of String, Object) = Await db.ExecQueryDic(QueryBySyncId(db, syncId))
        Assert.Equal(1, row("Age_ln_Counter"))
        Assert.Equal("", row("Comp_tx_Link"))
        ' Fld3 holds the version encrypted with the row's counter and sync ID. The raw column
        ' therefore differs from it, and GR decryption gives "a1 a2" back.
        Assert.NotEqual("a1 a2", row("Fld3"))
        Dim crypt = GetType(SyncDb).GetNestedType("Crypt", Reflection.BindingFlags.NonPublic)
        Assert.Equal("a1 a2", CallPrivate(crypt, "GetGRDeCrypt", row("Fld3"), row("Comp_ln_Counter"), syncId))
        Dim marker2 = Await hiDb.GetHiDbProperty("sxCompromissos", False)
        Assert.NotEqual(marker, marker2)

        ' The hash is counter-skipped info-stored Fld3, as SyncCheckTableRecord builds it.
        Await CallPrivate(s, "SaveRecord", "Compromissos", record("a1 a2 a3"), row("Comp_ln_Counter") & "--" & row("Fld3"))
        Dim updated As Dictionary(Of String, Object) = Await db.ExecQueryDic(QueryBySyncId(db, syncId))
        ' The matching hash lets the update through, so Fld3 now holds the longer history.
        Assert.NotEqual(row("Fld3"), updated("Fld3"))
        Assert.NotEqual(marker2, Await hiDb.GetHiDbProperty("sxCompromissos", False))

        ' Deleting must change sxRef and remove the row, after which ExecQueryDic returns Nothing.
        Dim ref = Await hiDb.GetHiDbProperty("sxRef", False)
        Assert.True(Await CallPrivate(s, "DeleteLocalRecord", "Compromissos", syncId))
        Assert.Null(Await db.ExecQueryDic(QueryBySyncId(db, syncId)))
        Assert.NotEqual(ref, Await hiDb.GetHiDbProperty("sxRef", False))
    End Function

    <Fact>
    Public Async Function UpdateUnderAStaleHashChangesNothing() As Task
        Dim s = Await OpenSyncDb()
        Dim db = GetPrivate(s, "Db")
        Dim syncId = "C" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim record = Function(version As String) JsonDocument.Parse("{""SyncID"":""" & syncId & """,""Version"":""" & version & """,""Comp_tx_Descricao"":""" & version & """}").RootElement
        Await CallPrivate(s, "SaveRecord", "Compromissos", record("b1"), "")
        Dim row As Dictionary(Of String, Object) = Await db.ExecQueryDic(QueryBySyncId(db, syncId))
        ' The counter is right but the Fld3 part is wrong, so the hash does not match. Fld3 and
        ' the description both keep the first save's values.
        Await CallPrivate(s, "SaveRecord", "Compromissos", record("b1 b2"), row("Comp_ln_Counter") & "--stale")
        Dim after As Dictionary(Of String, Object) = Await db.ExecQueryDic(QueryBySyncId(db, syncId))
        Assert.Equal(row("Fld3"), after("Fld3"))
        Assert.Equal("b1", after("Comp_tx_Descricao"))
    End Function

    <Fact>
    Public Async Function AfterAVersionChangeTheStructureReloadsAndTimesAndNullDatesAreSaved() As Task
        Dim s = Await OpenSyncDb()
        Dim db = GetPrivate(s, "Db")
        Dim hiDb = GetPrivate(s, "HiDb")
        ' The clinic program adds a time and an interval column and raises the database version.
        Await db.ExecQueryUpdate(db.NewQuery("ALTER TABLE ""Compromissos"" ADD COLUMN IF NOT EXISTS ""Comp_hr_Hora"" time, ADD COLUMN IF NOT EXISTS ""Comp_hr_Duracao"" interval"))
        ' Raising sxVersionX by one marks the structure as changed, so CheckDbStruct reloads and
        ' picks up the new time and interval columns.
        Assert.True(Await hiDb.SetHiDbProperty("sxVersionX", CStr(Val(Await hiDb.GetHiDbProperty("sxVersionX", False)) + 1)))
        Await hiDb.CheckDbStruct()
        Assert.Equal(0, s.SyncStatusNumber)

        Dim syncId = "C" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' JSON null saves as DBNull, "10:30:00" saves as a time, and "1.02:00:00" saves as an
        ' interval of 1 day and 2 hours.
        Await CallPrivate(s, "SaveRecord", "Compromissos", JsonDocument.Parse("{""SyncID"":""" & syncId & """,""Version"":""t1"",""Comp_dt_DataHora"":null,""Comp_hr_Hora"":""10:30:00"",""Comp_hr_Duracao"":""1.02:00:00""}").RootElement, "")
        Dim row As Dictionary(Of String, Object) = Await db.ExecQueryDic(QueryBySyncId(db, syncId))
        Assert.Equal(DBNull.Value, row("Comp_dt_DataHora"))
        Assert.Equal(New TimeSpan(10, 30, 0), row("Comp_hr_Hora"))
        Assert.Equal(New TimeSpan(1, 2, 0, 0), row("Comp_hr_Duracao"))
    End Function

    Private Shared Function QueryBySyncId(db As Object, syncId As String) As Object
        ' Only builds the query for one Compromissos row by its Fld1 sync ID. ExecQueryDic gives
        ' Nothing when no row matches.
        Dim cmd = db.NewQuery("SELECT * FROM ""Compromissos"" WHERE ""Fld1"" = @syncid")
        cmd.Parameters.AddWithValue("syncid", syncId)
        Return cmd
    End Function
End Class

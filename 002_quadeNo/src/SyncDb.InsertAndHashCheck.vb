' Inserts local rows and checks one agenda's server hash list against the local database to plan
' the sync. InsertLocalRecord runs in a transaction: it inserts the row, reads the generated
' counter back into the caller's dictionary, rewrites Fld3 from that counter, and records a new
' sync ID for the table. SyncCheckSyncIDHash walks the server's per-table hash maps and fills the
' caller's download dictionary with sync IDs to fetch. It also builds a set of deleted IDs, then
' hands both to SyncCheckTableUp for each upload table. SyncStatusNumber, which decides whether
' deletions and downloads are allowed, is shared by both methods.
Imports Npgsql
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json

Partial Public Class SyncDb


    ''' <summary>
    ''' Returns True only when the insert, the Fld3 update and the property write all succeed, and
    ''' commits only then; on any failure the transaction is rolled back. The values dictionary is
    ''' changed in place: it gains the counter column's value.
    ''' </summary>
    Private Async Function InsertLocalRecord(ByVal table As String, ByVal values As Dictionary(Of String, Object)) As Task(Of Boolean)
        Dim trans As NpgsqlTransaction = Await Db.BeginTransaction
        Dim sql = $"INSERT INTO ""{table}"""
        Dim columnList = ""
        Dim paramList = ""
        For Each item In values
            columnList = columnList + $"""{item.Key}"", "
            paramList = paramList + $"@{item.Key}, "
        Next
        ' Mid with Len - 2 strips the trailing ", " from each list; for keys Fld1 and Fld3 the
        ' columns become "Fld1", "Fld3" and the parameters @Fld1, @Fld3. RETURNING gives back the
        ' table's counter column.
        Dim insertCmd = Db.NewQuery($"{sql} ({Mid(columnList, 1, Len(columnList) - 2)}) VALUES ({Mid(paramList, 1, Len(paramList) - 2)}) RETURNING ""{HiDb.GetCounterName(table)}""")
        For Each item In values
            insertCmd.Parameters.AddWithValue(item.Key, item.Value)
        Next
        ' The reader callback stores the returned counter in values under the counter column's
        ' name, which the next line needs to derive the version.
        If Await Db.ExecQueryOnce(insertCmd, Sub(r) values(HiDb.GetCounterName(table)) = r.GetInt64(0), False) Then
            Dim version = Crypt.GetGRCrypt(CStr(values("Fld3")), CInt(values(HiDb.GetCounterName(table))))
            'Grava do Fld3
            Dim com = Db.NewQuery($"UPDATE ""{table}"" SET ""Fld3"" = @version WHERE ""Fld1"" = @syncid and ""Fld3"" = @fld3 AND ""Fld4"" = ''")
            com.Parameters.AddWithValue("syncid", values("Fld1"))
            com.Parameters.AddWithValue("fld3", values("Fld3"))
            com.Parameters.AddWithValue("version", version)
            Dim result = Await Db.ExecQueryUpdate(com, False)
            If result > 0 Then
                ' A failed property write sets status 505 and rolls back the whole insert.
                If Await HiDb.SetHiDbProperty("sx" + table, SyncID.GenerateSyncID) Then
                    Await trans.CommitAsync
                    Return True
                End If
                Await trans.RollbackAsync
                SyncStatusNumber = 505
                Return False
            End If
            Await trans.RollbackAsync
            Return False
        Else
            Await trans.RollbackAsync
            Return False
        End If
    End Function


    ''' <summary>
    ''' Compares the server hashes for this agenda with local rows, collects sync IDs to download
    ''' per table, and collects deleted IDs in deletedIDs for the upload check.
    ''' </summary>
    Private Async Function SyncCheckSyncIDHash(ByVal agenda As KeyValuePair(Of Integer, String), ByVal download As Dictionary(Of String, Dictionary(Of String, String))) As Task
        ' When no JSON comes back, nothing is queued and the upload check below is skipped too.
        Dim response = Await Rest.GetJson($"/sync/agenda/{agenda.Value}/getCompromissoHash?start=0&end=7", False, True)
        'Verifica na lista de hashs
        If response.Json Is Nothing Then Exit Function
        ' Used as a set of sync IDs; the stored value is always 0.
        Dim deletedIDs As New Dictionary(Of String, Integer)
        With response.Json.RootElement
            Dim jtables As JsonElement
            If .TryGetProperty("tables", jtables) Then
                ' Tables are visited in this fixed order, and tables missing from the response are
                ' skipped.
                Dim syncTables = New String() {"Agendas", "Classificacoes", "Status", "Convenios", "Pacientes", "Compromissos", "CompromissosData", "Sch_Extend", "Sch_Contact"}
                For Each table In syncTables
                    RaiseEvent printLog(Me, table)
                    Dim jtable As JsonElement
                    If jtables.TryGetProperty(table, jtable) Then
                        Dim syncidT As New Dictionary(Of String, String)
                        For Each tableElem In jtable.EnumerateObject
                            Dim syncid As String = tableElem.Name
                            Dim value As String = tableElem.Value.GetString
                            RaiseEvent printLog(Me, syncid)
                            Dim com = Db.NewQuery($"SELECT ""Fld1"" FROM ""{table}"" WHERE ""Fld1"" = @syncid")
                            com.Parameters.AddWithValue("syncid", syncid)
                            ' A row that already exists locally is queued only when the table's
                            ' SyncTableUpdate flag is true. A missing row is looked up in Ref to
                            ' see whether it was deleted locally.
                            If Await Db.ExecQuery(com, CType(Nothing, DbManager.DBReaderFuncCallback), True) Then
                                If SyncTableUpdate.TryGetValue(table, Nothing) AndAlso SyncTableUpdate.Item(table) Then
                                    syncidT.Add(syncid, value)
                                End If
                                Continue For
                            Else
                                If SyncStatusNumber <= 299 Then
                                    'Só deletará se puder garantir que todos os dados estão no servidor, do contrário podem gerar erros
                                    com = Db.NewQuery($"SELECT ""Fld1"" FROM ""Ref"" WHERE ""Fld1"" = @syncid AND ""Fld3"" = @table")
                                    com.Parameters.AddWithValue("syncid", syncid)
                                    com.Parameters.AddWithValue("table", table)
                                    ' A Ref hit marks the ID as deleted so SyncCheckTableUp can
                                    ' use it, and it is never queued for download.
                                    If Await Db.ExecQuery(com, CType(Nothing, DbManager.DBReaderFuncCallback), True) Then
                                        deletedIDs.TryAdd(syncid, 0)
                                        If SyncTableDeleted.TryGetValue(table, Nothing) AndAlso SyncTableDeleted.Item(table) Then
                                            Await SyncDeleteRecord(table, syncid, value)
                                        End If
                                        Continue For
                                    End If
                                End If
                            End If
                            ' Rows that are neither local nor recorded in Ref are queued only
                            ' while SyncStatusNumber is at most 299.
                            If SyncStatusNumber <= 299 Then syncidT.Add(syncid, value)
                        Next
                        If syncidT.Count > 0 Then
                            Dim uptab As Dictionary(Of String, String) = Nothing
                            ' If the table already has a download entry, new IDs are merged into
                            ' it and IDs already present keep their earlier hash. Otherwise the
                            ' new dictionary is stored as the entry.
                            If download.TryGetValue(table, uptab) Then
                                For Each item In syncidT.ToList()
                                    uptab.TryAdd(item.Key, item.Value)
                                    syncidT.Remove(item.Key)
                                Next
                                syncidT.Clear()
                            Else
                                download.Add(table, syncidT)
                            End If
                        End If
                    End If
                Next
            End If
            'Verifica os registros para upload
            For Each table In SyncUploadSQL.Keys
                ' Each upload table's where clause is bound to the agenda key and to the start and
                ' end dates taken from the response.
                Await SyncCheckTableUp($"SELECT ""Fld1"", ""Fld3"", ""Fld4"", ""{HiDb.GetCounterName(table)}"" FROM ""{table}"" WHERE {SyncUploadSQL(table).Item("where")}",
                                        New Dictionary(Of String, Object) From {{"agenda", agenda.Key},
                                        {"start", .GetProperty("start").GetDateTime},
                                        {"end", .GetProperty("end").GetDateTime}},
                                       table, download, deletedIDs)
            Next
        End With
    End Function

End Class

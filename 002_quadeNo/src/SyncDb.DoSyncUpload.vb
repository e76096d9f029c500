' Uploads local records to a remote REST service, one agenda at a time. DoSync reads every agenda
' and fills a per-table map of sync IDs for it through SyncCheckSyncIDHash. It walks a fixed list
' of tables, where SyncCheckTableRecord collects the records needing upload, and then posts them.
' SyncUploadControl is shared by all upload calls in one run and is keyed "table.syncid", so a
' record reached again, directly or as a linked record, is not posted twice. Failures set
' forceSync instead of throwing.
Imports System.Data.Common
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Npgsql

Partial Public Class SyncDb


    Private Async Function DoSync() As Task


        ' A fresh control map for each run. The upload methods read and write it, so they only
        ' work while DoSync is running.
        SyncUploadControl = New Dictionary(Of String, Boolean)

        Dim agendas As New Dictionary(Of Integer, String)
        Dim cmd = Db.NewQuery($"SELECT ""Age_ln_Counter"", ""Fld1"" FROM ""Agendas""")

        ' Agendas are read into a dictionary keyed by counter before any syncing starts. A
        ' repeated counter would make Add throw.
        Await Db.ExecQuery(cmd, Sub(r)
                                    agendas.Add(r.GetInt32(0), r.GetString(1))
                                End Sub, False)


        For Each agenda In agendas
            Dim downloadTable As New Dictionary(Of String, Dictionary(Of String, String))
            Dim uploadTable As New Dictionary(Of String, Dictionary(Of String, String))

            Await SyncCheckSyncIDHash(agenda, downloadTable)

            RaiseEvent printLog(Me, "Download:")
            ' Tables are visited in this fixed order. A table with no entry in downloadTable is
            ' skipped.
            For Each table In {"Agendas", "Classificacoes", "Status", "Convenios", "Pacientes", "Compromissos", "CompromissosData", "Sch_Extend", "Sch_Contact"}
                RaiseEvent printLog(Me, table)
                Dim recDic As Dictionary(Of String, String) = Nothing
                If Not downloadTable.TryGetValue(table, recDic) Then Continue For
                Await SyncCheckTableRecord(table, recDic, uploadTable)
            Next
            RaiseEvent printLog(Me, "Upload:")
            ' Each uploadTable value maps a sync ID to its hash.
            For Each kvp In uploadTable
                RaiseEvent printLog(Me, kvp.Key)
                Await SyncUploadTableRecord(kvp.Key, kvp.Value)
            Next
        Next

        ' Cleared so that marks from this run are not reused by a later one.
        SyncUploadControl = Nothing

    End Function


    ''' <summary>
    ''' Wraps a single record in a one-entry dictionary. It returns True only when the loop removed
    ''' that entry, meaning the record was already marked in this run or was posted.
    ''' </summary>
    Private Async Function SyncUploadTableRecord(table As String, SyncID As String, Hash As String, Optional Ignore As Boolean = False) As Task(Of Boolean)
        Dim dic As New Dictionary(Of String, String)
        dic.Add(SyncID, Hash)
        Await SyncUploadTableRecord(table, dic, Ignore)
        Return If(dic.Count > 0, False, True)

    End Function

    ''' <summary>
    ''' Entries that are posted or already marked are removed from the caller's dictionary, so
    ''' whatever remains afterwards did not upload. The loop iterates over a snapshot because it
    ''' removes entries as it goes.
    ''' </summary>
    Private Async Function SyncUploadTableRecord(table As String, uploadTable As Dictionary(Of String, String), Optional Ignore As Boolean = False) As Task

        Dim recordSyncID As String
        Dim UpSync As Boolean


        For Each pending As KeyValuePair(Of String, String) In uploadTable.ToList()

            recordSyncID = pending.Key
            UpSync = False
            If Not SyncUploadControl.TryGetValue($"{table}.{recordSyncID}", UpSync) Then
                UpSync = False
            End If
            RaiseEvent printLog(Me, $"{recordSyncID} need upload? {Not UpSync}")
            If UpSync Then
                uploadTable.Remove(recordSyncID)
                Continue For
            End If

            Dim record As Dictionary(Of String, Object)

            ' The record is marked before any linked records are uploaded, so links that point
            ' back to it end the recursion. The mark stays even if this upload later fails.
            If Not SyncUploadControl.TryAdd($"{table}.{recordSyncID}", True) Then SyncUploadControl($"{table}.{recordSyncID}") = True
            UpSync = False

            Dim cmd = Db.NewQuery($"SELECT * FROM ""{table}"" WHERE ""Fld1"" = @syncid")
            cmd.Parameters.AddWithValue("syncid", recordSyncID)
            record = Await Db.ExecQueryDic(cmd, False)

            ' A sync ID with no local row sets forceSync and leaves the entry in place.
            If record Is Nothing Then
                forceSync = True
                Continue For
            Else
                If table = "Pacientes" Then
                    record("Entity") = "Paciente"
                    record("EntityID") = recordSyncID
                End If

                Dim value As String = ""
                If record.TryGetValue("Fld3", value) Then
                    ' Fld3 is decrypted using the table's counter value and the sync ID. A
                    ' non-blank Fld4 is appended to it after a space.
                    record("Fld3") = Crypt.GetGRDeCrypt(value, HiDb.GetCounterValue(table, record), recordSyncID)
                    Dim fld4Decrypt As String = ""
                    If record.TryGetValue("Fld4", fld4Decrypt) And Trim(fld4Decrypt) <> "" Then

                        record("Fld3") = record("Fld3") & " " & fld4Decrypt
                        record.Remove("Fld4")

                        ' The row is rewritten only if Fld4 still holds the value just read. When
                        ' no row is updated, UpSync stays False and the upload is skipped.
                        Dim cmdup = Db.NewQuery($"UPDATE ""{table}"" SET ""Fld4"" = '', ""Fld3"" = @version WHERE ""Fld1"" = @syncid and ""Fld4"" = @fld4")
                        cmdup.Parameters.AddWithValue("syncid", recordSyncID)
                        cmdup.Parameters.AddWithValue("version", Crypt.GetGRCrypt(record("Fld3"), HiDb.GetCounterValue(table, record)))
                        cmdup.Parameters.AddWithValue("fld4", fld4Decrypt)
                        Dim rowsUpdated As Integer = Await Db.ExecQueryUpdate(cmdup, False)
                        UpSync = rowsUpdated > 0
                    Else
                        UpSync = True
                    End If
                End If

            End If

            ' A record without Fld3 never reaches the upload and stays in uploadTable.
            If Not UpSync Then Continue For

            ' Each relation field is replaced by the sync ID of its linked row, and that row is
            ' uploaded first with Ignore set. For example, Comp_tx_Link "P42" gives counter 42 in
            ' Pacientes. A non-numeric value gives 0 and is skipped.
            For Each field As KeyValuePair(Of String, Object) In record.ToList()
                Dim linkedTable As String = DbHiDoctor.GetRelationField(table, field.Key)
                If linkedTable = "" Then Continue For
                Dim linkedCounter As Integer
                If field.Key = "Comp_tx_Link" And Mid(CStr(field.Value), 1, 1) = "P" Then
                    linkedCounter = Val(Mid(CStr(field.Value), 2))
                    linkedTable = "Pacientes"
                Else
                    linkedCounter = Val(field.Value)
                End If

                If linkedCounter > 0 Then

                    Dim cmd2 = Db.NewQuery($"SELECT ""Fld1"" FROM ""{linkedTable}"" WHERE ""{HiDb.GetCounterName(linkedTable)}"" = @counter")
                    cmd2.Parameters.AddWithValue("counter", linkedCounter)
                    If Await Db.ExecQuery(cmd2, Sub(rd)
                                                    record(field.Key) = rd.GetString(0)
                                                End Sub, False) Then
                        ' Each linked upload overwrites UpSync, so the result of the last link
                        ' decides whether this record is posted.
                        UpSync = Await SyncUploadTableRecord(linkedTable, record(field.Key), "", True)
                    End If
                End If
            Next


            'post sync

            If UpSync Then
                Dim res As RestClient.Response = Await Rest.PostJsonBody(Of Dictionary(Of String, Object))($"/record/{table}/{pending.Key}/full",
                   New String(,) {
                                       {"hash", pending.Value},
                                       {"ignore", IIf(Ignore, "1", "0")}},
                  record, True)

                ' With Ignore set, the entry is removed whatever the HTTP status is. Otherwise
                ' only a 200 OK response removes it.
                If Ignore OrElse res.Status = HttpStatusCode.OK Then
                    uploadTable.Remove(recordSyncID)
                Else
                    forceSync = True
                End If
            Else
                forceSync = True
            End If


        Next
    End Function

End Class

' Reconciles one table's server records with local rows by comparing version history strings.
' SyncCheckTableRecord fetches each listed record in full and compares it with the local row. The
' local history is built by decrypting the row and appending its Fld4 text. If the local history
' extends the server's, the key is queued for upload. If the server's history extends the local
' one, the server record is saved locally, after a LastID reset on the server when LastID is set.
' SyncResetLastID and SyncDeleteRecord report success only on a JSON body with status 200.
Imports System.Data.Common
Imports System.Net
Imports System.Net.Http.Json
Imports System.Text.Json
Imports System.Web
Imports Npgsql

Partial Public Class SyncDb

    ''' <summary>
    ''' downloadTable maps sync ids to hashes, where an empty hash means none is known. Keys that
    ''' the local side should push are added to upload under table.
    ''' </summary>
    Private Async Function SyncCheckTableRecord(table As String, downloadTable As Dictionary(Of String, String), upload As Dictionary(Of String, Dictionary(Of String, String))) As Task
        Dim keepOnServer As New Dictionary(Of String, String)

        For Each kvp As KeyValuePair(Of String, String) In downloadTable
            Dim response = Await Rest.GetJson("/record/" & table & "/" & kvp.Key & "/full", kvp.Value = "", False)

            If response.Json Is Nothing Then
                ' A shared status above 299 skips this key without deleting or queueing it.
                If SyncStatusNumber > 299 Then
                    Continue For
                End If
                ' Only a Gone response deletes the local row. Any other response without JSON
                ' queues the key for upload with an empty hash.
                If response.Status = HttpStatusCode.Gone Then
                    Await DeleteLocalRecord(table, kvp.Key)
                Else
                    keepOnServer.Add(kvp.Key, "")
                End If
                Continue For
            End If

            ' Result indexes are 0 for Fld1, 1 for Fld3, 2 for Fld4 and 3 for the table's counter
            ' column.
            Dim cmd = Db.NewQuery("SELECT ""Fld1"", ""Fld3"", ""Fld4"", """ & HiDb.GetCounterName(table) & """ FROM """ & table & """ WHERE ""Fld1"" = @syncid")
            cmd.Parameters.AddWithValue("syncid", kvp.Key)
            Dim localRecord = Await Db.ExecQueryList(cmd, True)
            If SyncStatusNumber > 299 Then
                Continue For
            End If

            Dim root = response.Json.RootElement

            Dim recordVersion = root.GetProperty("record")
            If localRecord IsNot Nothing Then
                ' tem registro local
                Dim clienthistory = Crypt.GetGRDeCrypt(localRecord(1), localRecord(3), localRecord(0))
                Dim skippedInfo = localRecord(2)
                If skippedInfo <> "" Then
                    clienthistory = clienthistory & " " & skippedInfo
                End If
                Dim serverhistory = recordVersion.GetProperty("Version").GetString
                Dim RecordHash = kvp.Value
                ' With no hash from the listing, the MD5 of the server history stands in.
                If RecordHash = "" Then
                    RecordHash = Crypt.GetMD5Hash(serverhistory)
                End If

                ' This is a prefix test. With client "a b c" and server "a b", the client is ahead
                ' and the key is kept for upload. With server "a b c" and client "a b", the server
                ' record is saved. Histories where neither is a prefix of the other are only
                ' logged.
                If Len(clienthistory) > Len(serverhistory) And
                        Mid(clienthistory, 1, Len(serverhistory)) = serverhistory Then
                    keepOnServer.Add(kvp.Key, RecordHash)
                ElseIf Len(serverhistory) > Len(clienthistory) And
                        Mid(serverhistory, 1, Len(clienthistory)) = clienthistory Then
                    ' força update
                    If recordVersion.GetProperty("LastID").GetString = "" Then
                        ' The third argument joins counter, Fld4 and Fld3 with hyphens.
                        Await SaveRecord(table, recordVersion, localRecord(3) & "-" & skippedInfo & "-" & localRecord(1))
                    Else
                        If Await SyncResetLastID(table, kvp.Key, RecordHash) Then
                            Await SaveRecord(table, recordVersion, localRecord(3) & "-" & skippedInfo & "-" & localRecord(1))
                        Else
                            ' When the reset fails, the record is not saved and forceSync is
                            ' raised.
                            forceSync = True
                        End If
                    End If

                Else
                    If serverhistory = clienthistory Then
                        RaiseEvent printLog(Me, "REGISTRO IGUAL - Não DEVERIA estar AQUI " & table & " - " & kvp.Key)
                    Else
                        RaiseEvent printLog(Me, "Conflito " & table & " - " & kvp.Key)
                    End If
                End If
            Else
                ' registro local não existe
                If recordVersion.GetProperty("LastID").GetString = "" Then
                    Await SaveRecord(table, recordVersion, "")
                Else
                    If Await SyncResetLastID(table, kvp.Key, kvp.Value) Then
                        Await SaveRecord(table, recordVersion, "")
                    Else
                        forceSync = True
                    End If
                End If
            End If
        Next
        If keepOnServer.Count > 0 Then
            Dim updata As Dictionary(Of String, String) = Nothing
            ' An existing upload entry for the table receives the keys, and a repeated key makes
            ' Add throw.
            If upload.TryGetValue(table, updata) Then
                For Each kvp In keepOnServer
                    updata.Add(kvp.Key, kvp.Value)
                    keepOnServer.Remove(kvp.Key)
                Next
                keepOnServer.Clear()
            Else
                upload.Add(table, keepOnServer)
            End If
        End If

    End Function

    Private Async Function SyncResetLastID(table As String, syncID As String, hash As String) As Task(Of Boolean)
        Dim result = Await Rest.PostJson("/record/" & table & "/" & syncID & "/resetlastid", {{"hash", hash}}, True)
        ' Both a parsed JSON body and 200 OK are needed for success.
        If result.Json Is Nothing OrElse result.Status <> HttpStatusCode.OK Then
            Return False
        End If

        Return True
    End Function

    Private Async Function SyncDeleteRecord(table As String, syncID As String, hash As String) As Task(Of Boolean)
        Dim result = Await Rest.DelJson("/record/" & table & "/" & syncID, {{"hash", hash}}, True)
        If result.Json Is Nothing OrElse result.Status <> HttpStatusCode.OK Then
            Return False
        End If

        Return True
    End Function

    Private Async Function SaveRecord(table As String, jsonValues As JsonDocument, hash As String) As Task
        ' Forwards the document's root element to the JsonElement overload.
        Await SaveRecord(table, jsonValues.RootElement, hash)
    End Function

End Class

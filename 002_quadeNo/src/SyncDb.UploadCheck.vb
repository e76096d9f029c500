' Finds local rows that still need uploading by comparing them with hashes held in a download map.
' SyncCheckTableUp queries one table and records each row's sync ID and counter. It decrypts and
' hashes each row, then edits that table's entry in the shared map in place. It then reads the
' table's child list from SyncUploadSQL and calls itself for each parent row, so tables are walked
' depth-first while printLog reports progress.
Imports System.Data.Common
Imports Npgsql
Imports System.Text.Json
Imports System.Text.Encoding
Imports System.Text.Json.Serialization
Imports System.Web.HttpUtility
Imports System.Text
Imports System.Net.Http.Json
Imports System.Net.Http
Imports System.Threading.Thread
Imports System.Threading.Tasks

Partial Public Class SyncDb

    ''' <summary>
    ''' Handlers receive the raising SyncDb and one log line, which is either a command text or a
    ''' table-syncID=hash line followed by the row.
    ''' </summary>
    Public Delegate Sub printLogEventHandler(ByVal sender As SyncDb, ByVal text As String)

    ''' <summary>
    ''' Walks the rows of the query, then each child table per row, recursively. In the table's
    ''' entry of download, a key left over means pending upload: a new sync ID is added with an
    ''' empty hash, a matching hash removes its key, and a changed hash keeps it.
    ''' </summary>
    Private Async Function SyncCheckTableUp(ByVal sql As String, ByVal params As Dictionary(Of String, Object), ByVal table As String, ByVal download As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal recList As Dictionary(Of String, Integer) = Nothing) As Task
        Dim branchDownloaded As Dictionary(Of String, String) = Nothing
        ' The map is shared by the whole recursion, so a missing table entry is created here and
        ' child calls write into the same object.
        If Not download.TryGetValue(table, branchDownloaded) Then
            branchDownloaded = New Dictionary(Of String, String)
            download.Add(table, branchDownloaded)
        End If
        ' Child calls pass no list, so each query level collects only the rows of its own query as
        ' parents.
        If recList Is Nothing Then
            recList = New Dictionary(Of String, Integer)
        End If
        Dim command As NpgsqlCommand = Me.Db.NewQuery(sql)
        For Each p In params
            command.Parameters.AddWithValue(p.Key, p.Value)
        Next
        Await command.PrepareAsync()
        RaiseEvent printLog(Me, command.CommandText)
        ' The query must return the sync ID, the stored row text, the extra text and the counter
        ' in columns 0 to 3, which is the shape the child SQL below selects.
        Await Me.Db.ExecQuery(command, Sub(reader As NpgsqlDataReader)
                                           Dim recordSyncID As String = reader.GetString(0)
                                           Dim recordCounter As Integer = reader.GetInt32(3)
                                           ' A sync ID returned twice makes Add throw.
                                           recList.Add(recordSyncID, recordCounter)
                                           ' A non-empty third column is appended after a space,
                                           ' so the hash covers both the decrypted row and that
                                           ' text.
                                           Dim row As String = Crypt.GetGRDeCrypt(reader.GetString(1), recordCounter, recordSyncID)
                                           If Not reader.GetString(2) = "" Then
                                               row &= " " & reader.GetString(2)
                                           End If
                                           If Not branchDownloaded.ContainsKey(recordSyncID) Then
                                               branchDownloaded.Add(recordSyncID, "")
                                           Else
                                               ' Case is ignored, so an upper-case local hash
                                               ' matches a lower-case downloaded one.
                                               If UCase(Crypt.GetMD5Hash(row)) = UCase(branchDownloaded.Item(recordSyncID)) Then
                                                   branchDownloaded.Remove(recordSyncID)
                                               End If
                                           End If
                                           RaiseEvent printLog(Me, table & "-" & recordSyncID & "=" & UCase(Crypt.GetMD5Hash(row)) & " - " & row)
                                       End Sub, False)
        Dim subTables As Dictionary(Of String, String) = Nothing
        Dim upload_children As String = ""
        ' Children are comma-separated entries of the form table;column=counter or
        ' table;column=syncid.
        If SyncUploadSQL.TryGetValue(table, subTables) AndAlso subTables.TryGetValue("children", upload_children) Then
            Dim children() As String = upload_children.Split(",")
            For Each child In children
                Dim childParts() As String = child.Split(";")
                Dim childSql As String = ""
                Dim joinByCounter As Boolean = False
                Dim joinBySyncID As Boolean = False
                Dim childParams As New Dictionary(Of String, Object)
                ' Mid is 1-based, so for ParentRef=counter (17 characters) it starts at 10 and
                ' reads the last 8 characters, leaving ParentRef as the column name.
                If Mid(childParts(1), Len(childParts(1)) - 7, 8) = "=counter" Then
                    childSql = "SELECT ""Fld1"", ""Fld3"", ""Fld4"", """ & Me.HiDb.GetCounterName(childParts(0)) & """ FROM """ + childParts(0) + """ WHERE """ & Mid(childParts(1), 1, Len(childParts(1)) - 8) & """ = @counter"
                    childParams.Add("counter", 0)
                    joinByCounter = True
                ElseIf Mid(childParts(1), Len(childParts(1)) - 6, 7) = "=syncid" Then
                    childSql = "SELECT ""Fld1"", ""Fld3"", ""Fld4"", """ & Me.HiDb.GetCounterName(childParts(0)) & """ FROM """ + childParts(0) + """ WHERE """ & Mid(childParts(1), 1, Len(childParts(1)) - 7) & """ = @syncid"
                    childParams.Add("syncid", 0)
                    joinBySyncID = True
                End If
                ' Each parent row of this level triggers one child query, and the same childParams
                ' entry is overwritten before each call.
                For Each parentSyncID In recList.Keys
                    Dim upload As Boolean = True
                    If joinByCounter Then
                        ' A counter of 0 converts to False, so that parent's children are not
                        ' queried.
                        upload = recList.Item(parentSyncID)
                        childParams.Item("counter") = recList.Item(parentSyncID)
                    ElseIf joinBySyncID Then
                        childParams.Item("syncid") = parentSyncID
                    End If
                    If upload = True Then
                        ' The awaited recursion finishes this parent's whole subtree before the
                        ' next parent is queried.
                        Await SyncCheckTableUp(childSql, childParams, childParts(0), download)
                    End If
                Next
            Next
        End If
    End Function

End Class

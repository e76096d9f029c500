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

    Public Delegate Sub printLogEventHandler(ByVal sender As SyncDb, ByVal text As String)

    ''' <summary>
    ''' Walks the rows of the query, then each child table per row, recursively. In the table's
    ''' entry of download, a key left over means pending upload: a new counter is added with an
    ''' empty hash, a matching hash removes its key, and a changed hash keeps it.
    ''' </summary>
    Private Async Function SyncCheckTableUp(ByVal sql As String, ByVal params As Dictionary(Of String, Object), ByVal table As String, ByVal download As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal recList As Dictionary(Of String, Integer) = Nothing) As Task
        Dim branchDownloaded As Dictionary(Of String, String) = Nothing
        ' The entry is created here and added to the caller's map, so the caller sees the results
        ' of every table and child table.
        If Not download.TryGetValue(table, branchDownloaded) Then
            branchDownloaded = New Dictionary(Of String, String)
            download.Add(table, branchDownloaded)
        End If
        If recList Is Nothing Then
            recList = New Dictionary(Of String, Integer)
        End If
        Dim command As NpgsqlCommand = Me.Db.NewQuery(sql)
        For Each p In params
            command.Parameters.AddWithValue(p.Key, p.Value)
        Next
        Await command.PrepareAsync()
        RaiseEvent printLog(Me, command.CommandText)
        Await Me.Db.ExecQuery(command, Sub(reader As NpgsqlDataReader)
                                           Dim counter As String = reader.GetString(0)
                                           Dim syncID As Integer = reader.GetInt32(3)
                                           ' A counter returned twice makes Add throw.
                                           recList.Add(counter, syncID)
                                           Dim row As String = Crypt.GetGRDeCrypt(reader.GetString(1), syncID, counter)
                                           ' The hash covers the decrypted row plus a non-empty
                                           ' third column, joined by a space.
                                           If Not reader.GetString(2) = "" Then
                                               row &= " " & reader.GetString(2)
                                           End If
                                           If Not branchDownloaded.ContainsKey(counter) Then
                                               branchDownloaded.Add(counter, "")
                                           Else
                                               ' Hashes are compared without regard to case.
                                               If UCase(Crypt.GetMD5Hash(row)) = UCase(branchDownloaded.Item(counter)) Then
                                                   branchDownloaded.Remove(counter)
                                               End If
                                           End If
                                           RaiseEvent printLog(Me, table & "-" & counter & "=" & UCase(Crypt.GetMD5Hash(row)) & " - " & row)
                                       End Sub, False)
        Dim subTables As Dictionary(Of String, String) = Nothing
        Dim upload_children As String = ""
        If SyncUploadSQL.TryGetValue(table, subTables) AndAlso subTables.TryGetValue("children", upload_children) Then
            ' Each item reads "table;column=counter" or "table;column=syncid". For example,
            ' "Child;ParentId=counter" gives WHERE "ParentId" = @counter.
            Dim parr() As String = upload_children.Split(",")
            For Each pitem In parr
                Dim pp() As String = pitem.Split(";")
                Dim ppsql As String = ""
                Dim upload_counter As Boolean = False
                Dim syncid As Boolean = False
                Dim syncidparams As New Dictionary(Of String, Object)
                If Mid(pp(1), Len(pp(1)) - 7, 8) = "=counter" Then
                    ppsql = "SELECT ""Fld1"", ""Fld3"", ""Fld4"", """ & Me.HiDb.GetCounterName(pp(0)) & """ FROM """ + pp(0) + """ WHERE """ & Mid(pp(1), 1, Len(pp(1)) - 8) & """ = @counter"
                    syncidparams.Add("counter", 0)
                    upload_counter = True
                ElseIf Mid(pp(1), Len(pp(1)) - 6, 7) = "=syncid" Then
                    ppsql = "SELECT ""Fld1"", ""Fld3"", ""Fld4"", """ & Me.HiDb.GetCounterName(pp(0)) & """ FROM """ + pp(0) + """ WHERE """ & Mid(pp(1), 1, Len(pp(1)) - 7) & """ = @syncid"
                    syncidparams.Add("syncid", 0)
                    syncid = True
                End If
                For Each r In recList.Keys
                    Dim upload As Boolean = True
                    If upload_counter Then
                        ' A syncID of 0 converts to False, so that parent's children are not
                        ' queried.
                        upload = recList.Item(r)
                        syncidparams.Item("counter") = recList.Item(r)
                    ElseIf syncid Then
                        syncidparams.Item("syncid") = r
                    End If
                    If upload = True Then
                        ' The child call starts its own recList but shares download.
                        Await SyncCheckTableUp(ppsql, syncidparams, pp(0), download)
                    End If
                Next
            Next
        End If
    End Function

End Class

' Runs prepared PostgreSQL commands through Npgsql and reports failures by raising OnError rather
' than throwing. Every query helper funnels into the ExecQuery overload that takes a function
' callback. That overload reads rows until the callback returns False, so the wrappers differ only
' in whether they keep reading after each row. The lock helpers use that path to take and release
' PostgreSQL advisory locks, keyed by resource ID and the current database's oid.
Imports Npgsql

Partial Public Class SyncDb
    Partial Private Class DbManager
        Public Async Function ExecQueryList(cmd As NpgsqlCommand, Optional debug As Boolean = False) As Task(Of List(Of Object))
            ' The list is created on the first row, so a query with no rows, or one that fails,
            ' returns Nothing instead of an empty list.
            Dim lst As Object = Nothing
            Await ExecQuery(cmd,
                Function(dbr As NpgsqlDataReader)
                    If lst Is Nothing Then lst = New List(Of Object)
                    ' Values from every column of every row go into one flat list, so two rows of
                    ' three columns give six entries.
                    For i = 0 To dbr.FieldCount - 1
                        lst.Add(dbr.GetValue(i))
                    Next
                    Return True
                End Function,
            debug)
            Return lst
        End Function
        Public Async Function ExecQueryOnce(cmd As NpgsqlCommand, callback As DBReaderCallback, Optional debug As Boolean = False) As Task(Of Boolean)
            Return Await ExecQuery(cmd,
                Function(dbr As NpgsqlDataReader)
                    ' Returning False after the callback makes ExecQuery stop after the first row;
                    ' the result is True only if a row existed.
                    callback(dbr)
                    Return False
                End Function,
            debug)
        End Function
        Public Async Function ExecQuery(cmd As NpgsqlCommand, callback As DBReaderCallback, Optional debug As Boolean = False) As Task(Of Boolean)
            Return Await ExecQuery(cmd,
                Function(dbr As NpgsqlDataReader)
                    callback(dbr)
                    Return True
                End Function,
            debug)
        End Function
        ''' <summary>
        ''' A False result can mean either no rows or an error; only the OnError event tells the two
        ''' apart.
        ''' </summary>
        Public Async Function ExecQuery(cmd As NpgsqlCommand, Optional callback As DBReaderFuncCallback = Nothing, Optional debug As Boolean = False) As Task(Of Boolean)
            Try
                Await cmd.PrepareAsync()
                If debug Then RaiseEvent PrintLog(Me, cmd.CommandText)
                Using dbr As NpgsqlDataReader = Await cmd.ExecuteReaderAsync()
                    Dim result As Boolean = False, r As Boolean
                    If callback Is Nothing Then
                        ' With no callback, only the first row is read, so the result just says
                        ' whether the query returned any rows.
                        result = Await dbr.ReadAsync()
                    Else
                        Do While Await dbr.ReadAsync()
                            result = True
                            r = callback(dbr)
                            If r = False Then
                                Exit Do
                            End If
                        Loop
                    End If
                    Await dbr.CloseAsync()
                    Return result
                End Using
            Catch ex As Exception
                RaiseEvent OnError(Me, ex.HResult & " - " & ex.Message)
                Return False
            End Try
        End Function
        Public Async Function ExecQueryUpdate(cmd As NpgsqlCommand, Optional debug As Boolean = False) As Task(Of Integer)
            Try
                Await cmd.PrepareAsync()
                If debug Then RaiseEvent PrintLog(Me, cmd.CommandText)
                ' Returns the row count from ExecuteNonQueryAsync, or -1 when an exception was
                ' caught and reported.
                Return Await cmd.ExecuteNonQueryAsync()
            Catch ex As Exception
                RaiseEvent OnError(Me, ex.HResult & " - " & ex.Message)
                Return -1
            End Try
        End Function
        Public Async Function LockCreate(resourceID As Long) As Task(Of Boolean)
            Dim _locked As Boolean = False
            ' The two-key form is used, with the database oid as the second key, so the same
            ' resource ID in another database is a different lock. A resourceID outside the
            ' integer range fails the cast, and the call then returns False.
            Dim cmd As NpgsqlCommand = NewQuery("SELECT pg_try_advisory_lock(CAST(@resourceid AS INTEGER), CAST(oid AS INTEGER)) AS locked, * FROM ( SELECT datname, oid FROM ""pg_database"" WHERE datname = current_database() ) T")
            cmd.Parameters.Add("resourceid", NpgsqlTypes.NpgsqlDbType.Bigint).Value = resourceID
            Await ExecQuery(cmd,
                Sub(reader As NpgsqlDataReader)
                    ' The flag stays False if the query fails, so a lock that was not acquired and
                    ' an error look the same to the caller.
                    _locked = reader.GetBoolean("locked")
                End Sub,
            False)
            Return _locked
        End Function
        Public Async Function LockRelease(resourceID As Long) As Task(Of Boolean)
            Dim _locked As Boolean = False
            ' pg_advisory_unlock returns True only if this session held the lock, so the returned
            ' flag means "released", not "locked".
            Dim cmd As NpgsqlCommand = NewQuery("SELECT pg_advisory_unlock(CAST(@resourceid AS INTEGER), CAST(oid AS INTEGER)) AS locked, * FROM ( SELECT datname, oid FROM ""pg_database"" WHERE datname = current_database() ) T")
            cmd.Parameters.Add("resourceid", NpgsqlTypes.NpgsqlDbType.Bigint).Value = resourceID
            Await ExecQuery(cmd,
                Sub(reader As NpgsqlDataReader)
                    _locked = reader.GetBoolean("locked")
                End Sub,
            False)
            Return _locked
        End Function

    End Class
End Class

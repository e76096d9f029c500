' Extends DbManager with delegate types for reader callbacks and for its error and log events. It
' also adds a way to open a transaction on its connection, and a query that reads the database
' server's current time converted to UTC.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading.Timer
Imports System.Net.Http.Json
Imports Npgsql


Partial Public Class SyncDb

    Partial Private Class DbManager
        Public Delegate Sub DBReaderCallback(reader As NpgsqlDataReader)
        Public Delegate Function DBReaderFuncCallback(reader As NpgsqlDataReader) As Boolean
        Public Delegate Sub OnErrorEventHandler(sender As DbManager, text As String)
        Public Delegate Sub PrintLogEventHandler(sender As DbManager, text As String)

        Public Async Function BeginTransaction() As Task(Of NpgsqlTransaction)
            Return Await Connection.BeginTransactionAsync()
        End Function

        Public Async Function GetServerDateTimeUTC() As Task(Of DateTime)
            Dim serverDatetime As DateTime

            Dim cmd = NewQuery("SELECT NOW() AT TIME ZONE 'UTC';")

            Await ExecQuery(cmd,
                Sub(reader)
                    ' The callback stores the first column in serverDatetime. If it never runs,
                    ' the function returns DateTime's default value.
                    serverDatetime = reader.GetDateTime(0)
                End Sub, False)

            Return serverDatetime
        End Function
    End Class

End Class

Imports System.Runtime.CompilerServices
Imports Npgsql

''' <summary>
''' Members that the sync code calls and that .NET Framework 4.8 (or Npgsql's netstandard2.0 build) lacks.
''' </summary>
Friend Module Net48Extensions
    <Extension()>
    Public Function TryAdd(Of TKey, TValue)(dic As Dictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        If dic.ContainsKey(key) Then Return False
        dic.Add(key, value)
        Return True
    End Function

    <Extension()>
    Public Function BeginTransactionAsync(connection As NpgsqlConnection) As Task(Of NpgsqlTransaction)
        Return Task.FromResult(connection.BeginTransaction())
    End Function

    <Extension()>
    Public Function GetBoolean(reader As NpgsqlDataReader, name As String) As Boolean
        Return reader.GetBoolean(reader.GetOrdinal(name))
    End Function
End Module

Imports System.IO

''' <summary>
''' A database that the program syncs, as listed in the settings file.
''' </summary>
Public Class DbConfig
    Public id As String
    Public description As String
    Public connectionString As String
    Public syncDbOBj As SyncDb
    ''' <summary>Seconds between two syncs of this database.</summary>
    Public syncTickDelay As Integer
    Public syncLastTick As DateTime
    Public syncLastSync As DateTime
End Class

''' <summary>
''' The program's settings: the plain file quadeNo.cfg beside quadeNo.exe. Each line is NAME=value;
''' a line DB=id|description|delay|connection string lists one database.
''' </summary>
Public Module Config
    Private Function ConfigFileName() As String
        Return Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "quadeNo.cfg")
    End Function

    Private Function ReadLines() As List(Of String)
        If Not File.Exists(ConfigFileName()) Then Return New List(Of String)
        Return File.ReadAllLines(ConfigFileName()).ToList()
    End Function

    Public Function GetConfigParam(name As String) As String
        For Each line In ReadLines()
            If line.StartsWith(name & "=") Then Return line.Substring(name.Length + 1)
        Next
        Return ""
    End Function

    Public Function SaveConfigParam(name As String, value As String) As Boolean
        Try
            Dim lines = ReadLines()
            Dim i = lines.FindIndex(Function(l) l.StartsWith(name & "="))
            If i < 0 Then
                lines.Add(name & "=" & value)
            Else
                lines(i) = name & "=" & value
            End If
            File.WriteAllLines(ConfigFileName(), lines)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetDatabases() As List(Of DbConfig)
        Dim list As New List(Of DbConfig)
        For Each line In ReadLines()
            If Not line.StartsWith("DB=") Then Continue For
            Dim f = line.Substring(3).Split({"|"c}, 4)
            list.Add(New DbConfig With {.id = f(0), .description = f(1), .syncTickDelay = Val(f(2)), .connectionString = f(3)})
        Next
        Return list
    End Function
End Module

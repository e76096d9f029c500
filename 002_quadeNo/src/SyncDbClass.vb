' Wraps a PostgreSQL connection manager, a HiDoctor database layer and a REST client, and funnels
' their log events into one printLog event and their errors into a single status code.
' SyncStatusNumber and SyncStatus together keep the first failure until the code is reset to 200.
' Static tables describe which tables take part in syncing and how upload rows and their child
' rows are selected. Nested helpers read a machine identifier and run crypt routines through
' native libraries, build base-36 sync IDs, and open connections and read rows as dictionaries.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Http
Imports System.Text.Json
Imports System.Data.Common
Imports System.Web
Imports System.Net.Http.Json
Imports System.Reflection
Imports System.IO
Imports Npgsql

Partial Public Class SyncDb
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to whichever instances the
    ''' constructor assigns.
    ''' </summary>
    Private WithEvents Db As DbManager
    Private WithEvents HiDb As DbHiDoctor
    Private WithEvents Rest As RestClient
    Private gClientInfo As KeyValuePair(Of String, String)
    Public Event printLog As printLogEventHandler
    Private CacheSyncInfo As New Dictionary(Of String, String)
    Private forceSync As Boolean = False
    Private gErrorNum As Integer
    Private gErrorMsgCustom As String
    Private SyncUploadControl As Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Only the part before the first dot is used, as the major version handed to RestClient.
    ''' </summary>
    Private Shared ReadOnly classVersion As String = "1.0.78"

    ''' <summary>
    ''' Code 599 has no fixed text here; its message lives in gErrorMsgCustom.
    ''' </summary>
    Private Shared ReadOnly gErrorMsg As New Dictionary(Of Integer, String) From {
        {200, "ok"},
        {202, "db locking"},
        {203, "skip tick"},
        {204, "db locking medsync"},
        {501, "serial is empty"},
        {503, "dbid is empty"},
        {504, "auth fail"},
        {505, "updating table id fail"},
        {599, "custom erro"}
    }

    Private Shared ReadOnly SyncTableDeleted As New Dictionary(Of String, Boolean) From {
        {"Compromissos", True},
        {"CompromissosData", True},
        {"Sch_Extend", True},
        {"Sch_Contact", True}
    }

    Private Shared ReadOnly SyncTableUpdate As New Dictionary(Of String, Boolean) From {
        {"Compromissos", True},
        {"CompromissosData", True},
        {"Sch_Extend", True},
        {"Sch_Contact", True}
    }

    Private Shared ReadOnly SyncUploadSQL As New Dictionary(Of String, Dictionary(Of String, String)) From {
        {"Compromissos", New Dictionary(Of String, String) From {
            {"where", """Age_ln_Counter"" = @agenda and ""Comp_dt_DataHora"" >= @start and ""Comp_dt_DataHora"" <= @end"},
            {"children", "CompromissosData;CompD_ln_Compromisso=counter,Sch_Extend;Ext_tx_RecID=syncid,Sch_Contact;Cont_tx_RecID=syncid"}
        }}
    }

    Public Property SyncStatusNumber As Integer
        Get
            Return gErrorNum
        End Get
        Private Set(value As Integer)
            ' A new code is accepted only when it is 200 or the current code is 200, so the first
            ' failure sticks. Example: 200 then 504 gives 504, a later 505 is ignored, and 200
            ' resets it. Since gErrorNum starts at 0, every code other than 200 is ignored until
            ' 200 has been set once.
            If value = 200 Or gErrorNum = 200 Then
                gErrorNum = value
            End If
        End Set
    End Property

    Public Property SyncStatus As String
        Get
            Dim msg As String
            Dim e As String = ""
            ' Codes missing from the table, including the initial 0, read as "unknown error".
            If gErrorNum = 599 Then
                msg = gErrorMsgCustom
            ElseIf gErrorMsg.TryGetValue(gErrorNum, e) Then
                msg = e
            Else
                msg = "unknown error"
            End If
            Return msg
        End Get
        Private Set(value As String)
            ' Only the first custom message is kept, and it replaces any code, 200 included.
            ' Further messages are ignored until SyncStatusNumber is set back to 200.
            If gErrorNum <> 599 Then
                gErrorNum = 599
                gErrorMsgCustom = value
            End If
        End Set
    End Property

    Public Sub New(clientInfo As KeyValuePair(Of String, String), connectionString As String, Optional url As String = "")
        gClientInfo = clientInfo
        If classVersion = "X.X.X" Then
            Rest = New RestClient(1, AddressOf ProcessRequest)
        Else
            ' For "1.0.78", v(0) is "1", so RestClient gets 1. A non-numeric first part would make
            ' CInt throw.
            Dim v() As String = Split(classVersion, ".")
            Rest = New RestClient(CInt(v(0)), AddressOf ProcessRequest)
        End If
        If url <> "" Then
            Rest.UrlAdd(url, True)
        End If
        Db = New DbManager(connectionString)
        ' HiDb is built on the same DbManager, so it uses whatever connection Db currently holds.
        HiDb = New DbHiDoctor(Db)
    End Sub

    ''' <summary>
    ''' A database error becomes code 599 with this text, unless a custom message is already
    ''' recorded.
    ''' </summary>
    Private Sub Db_onError(sender As DbManager, text As String) Handles Db.OnError
        SyncStatus = text
    End Sub

    Private Sub Db_printLog(sender As DbManager, text As String) Handles Db.PrintLog
        RaiseEvent printLog(Me, text)
    End Sub

    ''' <summary>
    ''' Takes effect only while the status is still 200, so an earlier failure is not overwritten.
    ''' </summary>
    Private Sub Rest_AuthFail(sender As RestClient) Handles Rest.AuthFail
        SyncStatusNumber = 504
    End Sub

    Private Sub Rest_PrintLog(sender As RestClient, text As String) Handles Rest.PrintLog
        RaiseEvent printLog(Me, text)
    End Sub

    Private Sub Rest_OnError(sender As RestClient, text As String) Handles Rest.OnError
        SyncStatus = text
    End Sub

    Private Sub HiDb_PrintLog(sender As DbHiDoctor, text As String) Handles HiDb.PrintLog
        RaiseEvent printLog(Me, text)
    End Sub

    Private Class EnvInfo

        Public Sub New()
        End Sub

        Private Declare Ansi Sub cxSetPath Lib "CXSUPPORT.DLL" Alias "SetPath" (ByVal APath As String)

        Private Shared Sub SetPath(ByVal APath As String)
            cxSetPath(APath)
        End Sub

        Const itAll As Integer = 0
        Const itHardware As Integer = 1
        Const itWifi As Integer = 2
        Const itLan As Integer = 3
        Const itSockets As Integer = 4
        Const itDrives As Integer = 5
        Const itVariables As Integer = 6

        Const cmdSetModeRaw As Integer = 1000
        Const cmdSetModeXML As Integer = 1001
        Const cmdSelectInfoID As Integer = 2001
        Const cmdGatherInfoIDBag As Integer = 2002

        Private Shared gComputerID As String

        Private Declare Ansi Function cxExecute Lib "CXSUPPORT.DLL" Alias "Execute" (ByVal ACmd As Integer) As Integer

        Private Declare Ansi Function cxReadBuffer Lib "CXSUPPORT.DLL" Alias "ReadBuffer" (ByVal Buffer As String, ByVal BufferLen As Integer) As Integer

        ''' <summary>
        ''' The native calls follow a length-then-read pattern: Execute returns the result length, a
        ''' string of that many spaces is allocated, and ReadBuffer fills it. A length of 0 yields
        ''' "".
        ''' </summary>
        Private Shared Function GetEnvironmentInformation(Optional ByVal InfoType As Integer = itAll, Optional ByVal AsXML As Boolean = False) As String
            If AsXML Then
                cxExecute(cmdSetModeXML)
            End If
            Dim L As Integer
            L = cxExecute(InfoType)
            Dim ret As String
            If L = 0 Then
                ret = ""
            Else
                ret = Space(L)
                cxReadBuffer(ret, L)
            End If
            Return ret
        End Function


        ''' <summary>
        ''' Works in two steps: the gathered info is read into Info (ByRef), then cmdSelectInfoID
        ''' returns the ID length. If either step returns 0, the result is "".
        ''' </summary>
        Private Shared Function GetEnvironmentInformationID(Optional ByRef Info As String = "", Optional ByVal AsXML As Boolean = False, Optional ByVal FullInfo As Boolean = True) As String
            Dim L As Integer
            Dim ret As String = ""
            If AsXML Then
                cxExecute(cmdSetModeXML)
            End If

            ' gather Client Info
            L = cxExecute(IIf(FullInfo, itAll, cmdGatherInfoIDBag))
            If L > 0 Then
                Info = Space(L)
                cxReadBuffer(Info, L)
                L = cxExecute(cmdSelectInfoID)
                If L > 0 Then
                    ret = Space(L)
                    cxReadBuffer(ret, L)
                End If
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Caches the result in a shared field. Nothing compares equal to "" in VB, so the first
        ''' call, and any call after an empty result, queries the native library again.
        ''' </summary>
        Public Shared Function GetComputerID() As String
            If gComputerID = "" Then
                ' The native library is told to use the folder of the executing assembly, with a
                ' trailing backslash, before any info is gathered.
                SetPath(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & "\")
                Dim Info As String = ""
                gComputerID = GetEnvironmentInformationID(Info, False, False)
            End If
            GetComputerID = gComputerID
        End Function

    End Class

    Private Class Crypt

        Const grCrypt As Integer = 1
        Const grDeCrypt As Integer = 2

        Const grNoTrash As Integer = 0
        Const grTrash As Integer = 1

        Const grBufferLength As Integer = 1204

        Private Declare Ansi Sub GR Lib "hdmd.drv" (ByVal R As Integer, ByVal I As Integer, ByVal T As Integer, ByVal p3 As String, ByVal B As String)

        ''' <summary>
        ''' Hashes the ASCII bytes, so characters outside ASCII are encoded as '?'. Returns 32
        ''' lowercase hex characters.
        ''' </summary>
        Public Shared Function GetMD5Hash(ByVal strToHash As String) As String
            Dim strResult As String = ""
            Using md5Obj As MD5 = MD5.Create()
                md5Obj.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strToHash))
                For Each b As Byte In md5Obj.Hash
                    strResult += b.ToString("x2")
                Next
            End Using
            Return strResult
        End Function

        Public Shared Function GetSHA1Hash(ByVal strToHash As String) As String
            Dim strResult As String = ""
            Using sha1Obj As SHA1 = SHA1.Create()
                sha1Obj.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strToHash))
                For Each b As Byte In sha1Obj.Hash
                    strResult += b.ToString("x2")
                Next
            End Using
            Return strResult
        End Function

        Public Shared Function GetGRCrypt(ByVal Version As String, ByVal Counter As Integer) As String

            ' The output buffer is the length of Version plus 1204 spaces, which the native
            ' routine writes into in place.
            Dim r As String = Space(Len(Version) + grBufferLength)
            GR(grCrypt, Counter, grTrash, Version, r)
            ' InStr returns 0 when there is no null character, giving l = -1. That case, and a
            ' null in the first position, both return "".
            Dim l As Long = InStr(r, vbNullChar) - 1
            If l > 0 Then
                r = Left(r, l)
            Else
                r = ""
            End If

            Return r

        End Function

        Public Shared Function GetGRDeCrypt(ByVal Version As String, ByVal Counter As Integer, ByVal SyncID As String) As String

            Dim decrypted As String = Space(Len(Version) + grBufferLength)
            Dim l As Long
            GR(grDeCrypt, Counter, grTrash, Version, decrypted)
            l = InStr(decrypted, vbNullChar) - 1
            If l > 0 Then
                decrypted = Left(decrypted, l)
            Else
                ' If the native call leaves no usable text, the SyncID passed in is returned
                ' instead.
                decrypted = SyncID
            End If

            Return decrypted

        End Function
    End Class

    Private Class SyncID
        Private Shared lastSerialSyncID As Integer

        Public Shared Function GenerateSyncID() As String
            ' The shared counter runs 1..35 and then 0, giving IDs made within the same second a
            ' distinct last digit for up to 36 calls.
            lastSerialSyncID = (lastSerialSyncID + 1) Mod 36
            ' Seconds since 1 Jan 2000 in base 36, followed by one base-36 counter digit.
            GenerateSyncID = MakeBase36(DateDiff("s", #1/1/2000#, Now)) & MakeBase36(lastSerialSyncID)
        End Function

        Private Shared Function MakeBase36(ByVal pValue As Double) As String
            Dim lReste As Double
            Dim ret As String = ""
            Dim v As String

            While pValue >= 36
                lReste = Int(pValue / 36)
                lReste = pValue - lReste * 36
                ' Digits 10 to 35 map to Chr(55 + n), i.e. 'A' to 'Z'. Example: 100 gives
                ' remainder 28, which is 'S', then quotient 2, so the result is "2S".
                If lReste <= 9 Then v = CStr(lReste) Else v = Chr(55 + lReste)
                ret = v & ret
                pValue = Int(pValue / 36)
            End While

            If pValue <= 9 Then v = CStr(pValue) Else v = Chr(55 + pValue)
            MakeBase36 = v & ret
        End Function
    End Class

    Partial Private Class DbManager
        Public Event PrintLog As PrintLogEventHandler
        Public Event OnError As OnErrorEventHandler

        ''' <summary>
        ''' Replaced on every Open and set to Nothing by Close.
        ''' </summary>
        Public Connection As NpgsqlConnection

        Private ReadOnly gConnectionString As Object = ""

        Public Sub New(connectionString As String)
            Me.gConnectionString = connectionString
        End Sub
        ''' <summary>
        ''' Binds to the current Connection, so it must be called after Open and before Close.
        ''' </summary>
        Public Function NewQuery(sql As String) As NpgsqlCommand
            Return New NpgsqlCommand(sql, Connection)
        End Function
        Public Async Function Open() As Task(Of Boolean)
            Me.Connection = New NpgsqlConnection(Me.gConnectionString)
            Try
                Await Me.Connection.OpenAsync()
                Return True
            Catch e As Exception
                ' A failure is reported through OnError as "HResult - message" and returns False
                ' instead of throwing.
                RaiseEvent OnError(Me, e.HResult & " - " & e.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Exceptions from closing are discarded, and the Finally block always clears Connection.
        ''' clearPool also empties the Npgsql pool for this connection string.
        ''' </summary>
        Public Async Function Close(clearPool As Boolean) As Task
            Try
                Await Me.Connection.CloseAsync()
                If clearPool Then
                    NpgsqlConnection.ClearPool(Me.Connection)
                End If
            Catch e As Exception
            Finally
                Me.Connection = Nothing
            End Try
        End Function

        Public Async Function ExecQueryDic(cmd As NpgsqlCommand, Optional debug As Boolean = False) As Task(Of Dictionary(Of String, Object))
            Dim r As Object = Nothing
            ' The lambda passes the captured r ByRef, so the row written by ReadOneRowDic is
            ' visible here afterwards. If the callback never runs, r stays Nothing.
            Await Me.ExecQuery(cmd, Function(reader)
                                        Return ReadOneRowDic(r, reader)
                                    End Function, debug)

            Return r
        End Function

        ''' <summary>
        ''' Puts the current row into r, keyed by column name; False stops the read after this row.
        ''' </summary>
        Private Shared Function ReadOneRowDic(ByRef r As Object, reader As NpgsqlDataReader) As Boolean
            Dim row As New Dictionary(Of String, Object)
            For i = 0 To reader.FieldCount - 1
                ' Null columns come back as DBNull.Value. If two columns share a name, the later
                ' one overwrites the earlier.
                row(reader.GetName(i)) = reader.GetValue(i)
            Next
            r = row
            Return False
        End Function


    End Class
End Class

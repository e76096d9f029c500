' Authenticates HTTP requests and runs a check round with a sync server to decide whether a full
' sync should start. ProcessRequest stamps a request with an hourly access key and version product
' tokens. CheckSync posts cached check values plus a freshly built local token to
' "/check/compromissos", then feeds the reply's "proto", "tocache" and "sync" fields back into
' CacheSyncInfo. ChangeProtocol and GetSyncLocalToken keep the cached token entries in step, so
' values stored in one round shape the next request.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Text.Json
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Net.Http.Headers
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System
Imports System.Runtime.InteropServices.RuntimeInformation
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Partial Public Class SyncDb
    ''' <summary>
    ''' Returns False with SyncStatusNumber set to 503 when sxDBID is empty, leaving the request
    ''' without headers; otherwise it adds them and returns True.
    ''' </summary>
    Private Async Function ProcessRequest(request As HttpRequestMessage) As Task(Of Boolean)
        Dim serial As String = EnvInfo.GetComputerID()
        Dim sxDBID As String = Await HiDb.GetHiDbProperty("sxDBID", True)
        If sxDBID = "" Then
            SyncStatusNumber = 503
            Return False
        End If

        ' The key depends on the UTC time only down to the hour, so 14:00 and 14:59 UTC give the
        ' same key and it changes when the hour rolls over.
        Dim DataUTC As DateTime = DateTime.UtcNow

        Dim SerialNumber As String = Await HiDb.GetSerialNumber()

        RaiseEvent printLog(Me, "Auth " & DataUTC.ToString("yyyyMMddHH"))
        ' SHA1 over serial number, computer ID, sxDBID and hour, joined by hyphens, sent as
        ' accesskey next to the two IDs it was built from.
        Dim AccessKey As String = Crypt.GetSHA1Hash(SerialNumber & "-" & serial & "-" & sxDBID & "-" & DataUTC.ToString("yyyyMMddHH"))

        '---sxVersionX---
        Dim MedSync_Version As String = Await HiDb.GetHiDbProperty("MedSync_Version", True)
        Dim MedSync_Rev As String = Await HiDb.GetHiDbProperty("sxVerMajor", True) & "." & Await HiDb.GetHiDbProperty("sxVerMinor", True) & "." & Await HiDb.GetHiDbProperty("sxVerRevision", True)

        request.Headers.Authorization = New AuthenticationHeaderValue("CxAuth", "serialnumber=" & SerialNumber & ", computerid=" & serial & ", accesskey=" & AccessKey)
        request.Headers.UserAgent.Add(New ProductInfoHeaderValue("SyncDb", classVersion))
        ' Drops the first nine characters of MedSync_Version and turns hyphens into dots; a value
        ' shorter than nine characters makes Substring throw.
        request.Headers.UserAgent.Add(New ProductInfoHeaderValue("MedSync", MedSync_Version.Substring(9).Replace("-", ".")))

        request.Headers.UserAgent.Add(New ProductInfoHeaderValue("HiDbX", Await HiDb.GetHiDbProperty("sxVersionX", True)))

        request.Headers.UserAgent.Add(New ProductInfoHeaderValue("HiDoctor", MedSync_Rev))

        ' An extra product token is added only when gClientInfo has a non-empty key.
        If gClientInfo.Key <> "" Then
            request.Headers.UserAgent.Add(New ProductInfoHeaderValue(gClientInfo.Key, gClientInfo.Value))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps the comma-separated tokenLocalTable list to table IDs joined by dots, e.g. "a,b" gives
    ''' "&lt;id of a&gt;.&lt;id of b&gt;"; returns "" when no list is cached.
    ''' </summary>
    Private Async Function GetSyncLocalToken() As Task(Of String)
        Dim TokenList As String()
        Dim retStr As String = ""
        Dim result As String = ""
        If CacheSyncInfo.TryGetValue("tokenLocalTable", retStr) Then
            TokenList = retStr.Split(",")
            For Each TargetTable As String In TokenList
                result = result & Await GetTableID(TargetTable) & "."
            Next
            If result <> "" Then
                result = result.Substring(0, result.Length - 1)
            End If
        End If
        Return result
    End Function

    Private Async Function ChangeProtocol(proto As JsonElement) As Task
        ' TryAdd followed by assignment works as an upsert: the key is added, or its existing
        ' value is overwritten.
        If CacheSyncInfo.TryAdd("tokenProto", proto.GetProperty("token").GetString()) = False Then
            CacheSyncInfo("tokenProto") = proto.GetProperty("token").GetString()
        End If
        Dim checkParamsValue As JsonElement
        If proto.TryGetProperty("checkParams", checkParamsValue) Then
            If CacheSyncInfo.TryAdd("checkParams", checkParamsValue.GetString()) = False Then CacheSyncInfo("checkParams") = checkParamsValue.GetString()
        End If

        Dim tokenLocalTableValue As JsonElement
        If proto.TryGetProperty("tokenLocalTable", tokenLocalTableValue) Then
            ' A new key is stored by TryAdd and short-circuits OrElse; the local token is
            ' recomputed and cached only when the table list is new or changed.
            If CacheSyncInfo.TryAdd("tokenLocalTable", tokenLocalTableValue.GetString()) OrElse CacheSyncInfo("tokenLocalTable") <> tokenLocalTableValue.GetString() Then
                CacheSyncInfo("tokenLocalTable") = tokenLocalTableValue.GetString()
                Dim tokenLocal As String = Await GetSyncLocalToken()
                If CacheSyncInfo.TryAdd("tokenLocal", tokenLocal) = False Then CacheSyncInfo("tokenLocal") = tokenLocal
            End If
        End If

    End Function

    Private Async Function CheckSync() As Task
        Dim checkParams As New Dictionary(Of String, String)
        Dim cp As String = ""
        ' Each name listed in checkParams is looked up in the cache and sent with a "c_" prefix;
        ' names with no cached value are skipped, and a repeated name makes Add throw.
        If CacheSyncInfo.TryGetValue("checkParams", cp) Then
            Dim cpList As String() = cp.Split(",")
            For Each cpn As String In cpList
                Dim cpv As String = ""
                If CacheSyncInfo.TryGetValue(cpn, cpv) Then
                    checkParams.Add("c_" & cpn, cpv)
                End If
            Next
        End If
        Dim checkpass As Boolean = False

        ' Built fresh from the current table list rather than read from the cached tokenLocal.
        checkParams.Add("tokenLocal", Await GetSyncLocalToken())

        Dim ret As RestClient.Response = Await Rest.PostJsonBody(Of Dictionary(Of String, String))("/check/compromissos", checkParams, True)
        If ret.Json IsNot Nothing Then
            Dim protoValue As JsonElement
            Dim toCacheValue As JsonElement
            Dim syncValue As JsonElement
            With ret.Json.RootElement
                ' The proto change is applied before the tocache entries, so a tocache key such as
                ' checkParams overwrites what proto just set.
                If .TryGetProperty("proto", protoValue) Then
                    Await ChangeProtocol(protoValue)
                End If
            End With

            With ret.Json.RootElement
                If .TryGetProperty("tocache", toCacheValue) Then
                    For Each cacheEntry As JsonProperty In toCacheValue.EnumerateObject
                        If CacheSyncInfo.TryAdd(cacheEntry.Name, cacheEntry.Value.GetString) = False Then
                            CacheSyncInfo(cacheEntry.Name) = cacheEntry.Value.GetString()
                        End If
                    Next
                End If
            End With

            With ret.Json.RootElement
                ' Only the exact string "true" passes; a missing field or a reply with no JSON
                ' leaves checkpass False.
                If .TryGetProperty("sync", syncValue) Then checkpass = syncValue.GetString() = "true"
            End With
        End If
        RaiseEvent printLog(Me, "Sync? " & checkpass)

        ' forceSync is cleared before DoSync runs, so a forced sync happens once.
        If forceSync Or checkpass Then
            forceSync = False
            Await DoSync()
        End If

    End Function


End Class

' Runs one sync cycle. It opens the database, builds the endpoint list from the stored server
' numbers, decides from the last successful sync time and the stored delay whether a sync is due,
' and then calls CheckSync under a database lock. SyncStatusNumber carries the outcome and decides
' whether the last-success time is saved. The delay and URLs from Rest's client info are stored
' for the next call.
Partial Public Class SyncDb

  Partial Private Class DbHiDoctor

    Public Delegate Sub OnErrorEventHandler(sender As DbHiDoctor, text As String)
    Public Delegate Sub PrintLogEventHandler(sender As DbHiDoctor, text As String)

  End Class

  Public Async Function SyncStart() As Task(Of Dictionary(Of String, String))

    Dim LastSyncOk As String = ""
    Dim Delay As String = ""
    Rest.ResetClientInfo()
    If Await Db.Open() Then SyncStatusNumber = 200
    If SyncStatusNumber = 200 Then
      HiDb.CacheClear()
      Await HiDb.CheckDbStruct()
      Dim ServerNumbers As String = Await HiDb.GetHiDbProperty("CxSyncUrls", True)
      Dim devs = Await HiDb.GetHiDbProperty("CxSyncDev", True)

      ' An empty or missing property falls back to server number "99".
      If ServerNumbers Is Nothing OrElse ServerNumbers = "" Then ServerNumbers = "99"
      Rest.UrlClear()
      If devs = "1" Then
        Dim numbers = ServerNumbers.Split(",")
        For Each number In numbers
          ' PadLeft makes "5" into "05" and leaves "123" as it is.
          Rest.UrlAdd($"https://sync{number.PadLeft(2, "0"c)}.sync-host.example/dev/sync/", False)
        Next
      Else
        Dim numbers = ServerNumbers.Split(",")
        For Each number In numbers
          Rest.UrlAdd($"https://sync{number.PadLeft(2, "0"c)}.sync-host.example/sync/", False)
        Next
      End If
      Dim SyncDue As Boolean = True

      LastSyncOk = Await HiDb.GetHiDbProperty("CxSyncLastSyncOk", True)
      Dim ServerNow = Await Db.GetServerDateTimeUTC()

      If LastSyncOk IsNot Nothing Then
        Delay = Await HiDb.GetHiDbProperty("CxSyncDelay", True)
        ' The format must match what is written below, or ParseExact throws.
        Dim ts As TimeSpan = ServerNow - DateTime.ParseExact(LastSyncOk, "yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        ' If a delay is stored and exceeded, a sync is due, and the one-hour limit still applies.
        ' With Delay "7200" and 4000 s elapsed, a sync is due through the 3600 check. With no
        ' stored delay and 1800 s elapsed, it is not.
        SyncDue = If(Delay IsNot Nothing AndAlso ts.TotalSeconds > CDbl(Delay), True, If(ts.TotalSeconds > 3600, True, False))
      End If
      If SyncDue Then
        Dim Serial = Await HiDb.GetSerialNumber
        If Serial <> "" Then
          If Await Db.LockCreate(1) Then
            Try
              Await CheckSync()
            Catch ex As Exception
              CacheSyncInfo.Clear()
              SyncStatus = ex.HResult & " - " & ex.Message
            End Try
            ' This runs whether or not CheckSync threw, because the catch absorbs the exception.
            Await Db.LockRelease(1)
          Else
            ' When the lock is held, status is 204 if another session whose application_name
            ' starts with "msy" is connected, and 202 otherwise.
            Dim cmd = Db.NewQuery("SELECT datid FROM pg_stat_activity WHERE datname = current_database() and application_name like 'msy%' and client_port > 0 LIMIT 1")
            Dim Found As Boolean = False
            Await Db.ExecQuery(cmd, Sub(reader)
                                      Found = True
                                    End Sub, False)
            If Found Then
              SyncStatusNumber = 204
            Else
              SyncStatusNumber = 202
            End If
          End If
        Else
          SyncStatusNumber = 501
        End If
      Else
        SyncStatusNumber = 203
      End If

    End If
    Dim ClientInfo = Rest.GetClientInfo
    If SyncStatusNumber = 200 Then
      ' The timestamp is refreshed only while the status is still 200. Otherwise the earlier value
      ' is returned unchanged.
      LastSyncOk = Format(Await Db.GetServerDateTimeUTC(), "yyyy-MM-ddTHH:mm:ss")
      Await HiDb.SetHiDbProperty("CxSyncLastSyncOk", LastSyncOk)
      ClientInfo.Add("dateLastOkSync", LastSyncOk)
    Else
      If LastSyncOk IsNot Nothing Then ClientInfo.Add("dateLastOkSync", LastSyncOk)
    End If

    Dim serverDelay As String = ""
    If ClientInfo.TryGetValue("delay", serverDelay) Then
      Await HiDb.SetHiDbProperty("CxSyncDelay", serverDelay)
    Else
      If Delay IsNot Nothing Then ClientInfo.TryAdd("delay", Delay)
    End If

    Dim urls As String = ""
    ' The URLs are stored for the next call and removed from the returned dictionary.
    If ClientInfo.TryGetValue("urls", urls) AndAlso urls <> "" Then
      Await HiDb.SetHiDbProperty("CxSyncUrls", urls)
      ClientInfo.Remove("urls")
    End If

    Await Db.Close(True)
    Return ClientInfo

  End Function

  Private Async Function GetTableID(Table As String) As Task(Of String)

    Dim id As String = ""
    If Table = "Deleted" Then
      ' "Deleted" reads sxRef. Any other table reads "sx" plus its name.
      id = Await HiDb.GetHiDbProperty("sxRef", True)
    Else
      id = Await HiDb.GetHiDbProperty($"sx{Table}", True)
    End If
    RaiseEvent printLog(Me, $"TableID: {Table} {id}")
    Return id

  End Function

End Class

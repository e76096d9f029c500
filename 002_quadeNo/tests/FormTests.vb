Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' frmMain as the program starts it: shown, its Load and start timer run by the message pump.
''' Needs a display (the test command runs under Xvfb when there is none).
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' Pumps the message queue every 20 ms so that timers, Load and continuations on the UI thread
    ''' can run, until the condition holds or the time is up. The final assert turns a timeout into
    ''' a failed test instead of letting it go on.
    ''' </summary>
    Private Shared Sub PumpUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do Until condition() OrElse DateTime.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(condition())
    End Sub

    ''' <summary>
    ''' Returns the form only after its start-up has run, so the caller's clicks and lookups of
    ''' private controls act on a fully started form.
    ''' </summary>
    Private Shared Function Start() As Form
        Dim f As New frmMain
        f.Show()
        ' The start timer has run once the form has its working size.
        PumpUntil(Function() f.Height = 95)
        Return f
    End Function

    ''' <summary>Disposes the form and gives its single-instance mutex back, so that the next test can start.</summary>
    Private Shared Sub Quit(f As Form)
        ' ReleaseMutex throws unless the calling thread owns the mutex, so Quit must run on the
        ' same test thread that started the form.
        f.Dispose()
        GetPrivate(f, "gMutex").ReleaseMutex()
        GetPrivate(f, "gMutex").Dispose()
    End Sub

    <Fact>
    Public Sub NoDatabasePanelThenRetryPicksUpANewDatabase()
        ' With no DB line the form must show its no-database panel, with an image.
        File.WriteAllText(ConfigFile, "LSYN_LG=1" & vbLf)
        Dim f = Start()
        Dim panel As Panel = GetPrivate(f, "panNoDatabase")
        PumpUntil(Function() panel.Visible)
        Assert.NotNull(CType(GetPrivate(f, "picNoDatabase"), PictureBox).Image)
        ' The form must sit in the bottom-right corner of the primary screen's working area, flush
        ' with both edges.
        Dim screen = Windows.Forms.Screen.PrimaryScreen.WorkingArea
        Assert.Equal(New Drawing.Point(screen.Width - f.Width, screen.Height - f.Height), f.Location)

        ' The new line and a click on Retry must be picked up without restarting the form.
        File.AppendAllText(ConfigFile, "DB=7|Clinica|60|" & ConnectionString & vbLf)
        CType(GetPrivate(f, "btnRetry"), Button).PerformClick()
        Dim grid As DataGridView = GetPrivate(f, "grdDatabases")
        ' The database is found, but the pass still ends in an error. The tooltip carries the
        ' message, and the log records the empty configuration and status 501.
        PumpUntil(Function() grid.Rows.Count = 1 AndAlso CStr(grid.Rows(0).Cells(2).Value) = "Erro ao sincronizar")
        Assert.False(panel.Visible)
        Assert.StartsWith("A base de dados não está registrada.", grid.Rows(0).Cells(3).ToolTipText)

        Dim logName As String = GetPrivate(f, "logFileName")
        Dim log = File.ReadAllText(logName)
        Assert.Contains("** Empty config **", log)
        Assert.Contains("Status: 501", log)
        Quit(f)
    End Sub

    <Fact>
    Public Sub OptionsAreSavedAndShownCheckedAtTheNextStart()
        ' Start must write LSYN_NOTIFY=1 into the emptied file, so the default is saved, not only
        ' shown.
        File.WriteAllText(ConfigFile, "")
        Dim f = Start()
        Assert.Equal("1", GetConfigParam("LSYN_NOTIFY"))
        Assert.True(CType(GetPrivate(f, "menuOptionsNotifyOnError"), ToolStripMenuItem).Checked)
        ' Each click toggles one option and saves it at once. The reads below show topmost and
        ' startup going to 1 and notify going from 1 to 0.
        CType(GetPrivate(f, "menuOptionsTopMost"), ToolStripMenuItem).PerformClick()
        CType(GetPrivate(f, "menuOptionsWindowsStartup"), ToolStripMenuItem).PerformClick()
        CType(GetPrivate(f, "menuOptionsNotifyOnError"), ToolStripMenuItem).PerformClick()
        Assert.True(f.TopMost)
        Assert.Equal("1", GetConfigParam("LSYN_ALWAYSONTOP"))
        Assert.Equal("1", GetConfigParam("LSYN_STARTUP"))
        Assert.Equal("0", GetConfigParam("LSYN_NOTIFY"))
        ' After Hide, choosing Open from the menu must show the form again.
        f.Hide()
        CType(GetPrivate(f, "menuOpen"), ToolStripMenuItem).PerformClick()
        Assert.True(f.Visible)
        Quit(f)

        ' A second form needs the mutex that Quit handed back. It must restore all three options
        ' from the settings file.
        f = Start()
        Assert.True(f.TopMost)
        Assert.True(CType(GetPrivate(f, "menuOptionsTopMost"), ToolStripMenuItem).Checked)
        Assert.True(CType(GetPrivate(f, "menuOptionsWindowsStartup"), ToolStripMenuItem).Checked)
        Assert.False(CType(GetPrivate(f, "menuOptionsNotifyOnError"), ToolStripMenuItem).Checked)
        Quit(f)
    End Sub

    <Fact>
    Public Sub QuitWindowMessageDisposesTheForm()
        File.WriteAllText(ConfigFile, "")
        Dim f = Start()
        ' A registered window message is numbered from &HC000 to &HFFFF. Sent straight to WndProc,
        ' that id must dispose the form.
        Dim id As Integer = GetPrivate(f, "myQuitWindowsMessage")
        Assert.InRange(id, &HC000, &HFFFF)
        Dim msg = Message.Create(f.Handle, id, IntPtr.Zero, IntPtr.Zero)
        CallPrivate(f, "WndProc", msg)
        Assert.True(f.IsDisposed)
        ' Quit still runs on the disposed form, to give the mutex back for the next test.
        Quit(f)
    End Sub

    <Fact>
    Public Sub SincronizarRunsAPassWhenAutomaticSyncIsOff()
        ' With LSYN_AUTOFF=1 no pass runs by itself. The button appears and the status cell stays
        ' empty until the click.
        File.WriteAllText(ConfigFile, "LSYN_AUTOFF=1" & vbLf & "DB=8|Clinica|60|" & ConnectionString & vbLf)
        Dim f = Start()
        Dim button As Button = GetPrivate(f, "btnSync")
        Dim grid As DataGridView = GetPrivate(f, "grdDatabases")
        PumpUntil(Function() button.Visible AndAlso grid.Rows.Count = 1)
        Assert.Equal("", CStr(grid.Rows(0).Cells(2).Value))
        button.PerformClick()
        PumpUntil(Function() CStr(grid.Rows(0).Cells(2).Value) = "Erro ao sincronizar")
        Quit(f)
    End Sub

    <Fact>
    Public Sub ASettingThatFailsToConvertEndsThePassButNotTheSyncLoop()
        ' A pass that is not due yet (203) hands back the stored delay, here one too large for the database's delay.
        ExecSql(ConnectionString, "INSERT INTO ""HiDbProperties"" (""PropertyName"", ""PropertyValue"") VALUES ('CxSyncLastSyncOk', @p0), ('CxSyncDelay', @p1)", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss"), "3000000000")
        Try
            File.WriteAllText(ConfigFile, "LSYN_LG=1" & vbLf & "LSYN_DELAY=1" & vbLf & "DB=9|Clinica|60|" & ConnectionString & vbLf)
            Dim f = Start()
            Dim logName As String = GetPrivate(f, "logFileName")
            ' A second 'Base: Clinica' entry means another pass started after the first one
            ' failed. Status 203 shows that the pass reached the not-yet-due branch.
            PumpUntil(Function() File.Exists(logName) AndAlso Text.RegularExpressions.Regex.Matches(File.ReadAllText(logName), "Base: Clinica").Count >= 2)
            Assert.Contains("Status: 203", File.ReadAllText(logName))
            Quit(f)
        Finally
            ' Finally removes both properties even when an assert fails, because other test
            ' classes use this same database.
            ExecSql(ConnectionString, "DELETE FROM ""HiDbProperties"" WHERE ""PropertyName"" IN ('CxSyncLastSyncOk', 'CxSyncDelay')")
        End Try
    End Sub
End Class

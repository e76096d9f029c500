' Runs a tray-resident window that keeps a list of configured databases synchronized through one
' SyncDb object per database and shows each database's state in a grid. On load, a named mutex
' allows a single instance, the stored options are read, and a one-shot timer calls Start. Start
' builds the SyncDb objects and then loops forever, calling DoSync whenever automatic sync is on
' and waiting between passes. DoSync walks the databases in order, updates their grid rows, and
' blinks the tray icon while it runs. The syncing flag is shared by the loop and the manual sync
' button so that passes never overlap.
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Public Class frmMain

#Region "vars"
    ''' <summary>
    ''' Set when "/silentstart" is on the command line: a duplicate instance then exits without a
    ''' message, and the first timer tick hides the window.
    ''' </summary>
    Dim silentStart As Boolean
    Dim configURL As String
    ''' <summary>
    ''' These option fields hold the Val of stored strings, where 1 means on; a missing key gives
    ''' Val("") = 0, so it means off.
    ''' </summary>
    Dim configLog As Byte
    ''' <summary>
    ''' Seconds between passes; 0 means each database's own syncTickDelay decides.
    ''' </summary>
    Dim configDelay As Integer
    ''' <summary>
    ''' When 1, the loop only shows btnSync instead of syncing by itself; a server response can
    ''' change it.
    ''' </summary>
    Dim configDisableAuto As Byte
    Dim configWindowsStartup As Byte
    Dim configNotifyOnError As Byte
    Dim configTopMost As Byte
    Dim localDbConfig As List(Of DbConfig)
    Dim logFileName As String
    ''' <summary>
    ''' Only index 0, the syncing animation, is used; every syncing row's status cell shows this
    ''' same Bitmap.
    ''' </summary>
    Private ReadOnly animatedImages As New List(Of Bitmap)
    ''' <summary>
    ''' Kept as one delegate instance so that ImageAnimator.StopAnimate receives the same handler
    ''' that was given to Animate.
    ''' </summary>
    Dim evHandler As EventHandler
    ''' <summary>
    ''' Held in a field so the mutex stays referenced while the form lives.
    ''' </summary>
    Dim gMutex As Mutex
    ' Icon Blink vars
    Dim trayIconID As Byte
    Dim trayIconAnimationActive As Boolean
    ''' <summary>
    ''' True while DoSync runs; it guards both the loop and btnSync against a second, overlapping
    ''' pass.
    ''' </summary>
    Dim syncing As Boolean

    ' message id for our own window message
    Private myQuitWindowsMessage As Integer

    ''' <summary>
    ''' Every process that registers the same string gets the same message ID, so a message with
    ''' this ID sent to this window ends the instance.
    ''' </summary>
    Private Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Integer
    Protected Overrides Sub WndProc(ByRef recWinMessage As System.Windows.Forms.Message)
        ' Check to see if our own custom window message is being processed, if so terminate this instance
        If recWinMessage.Msg = myQuitWindowsMessage Then
            ' The message is consumed here and not passed to the base procedure.
            Me.Dispose()
            Exit Sub
        End If
        ' Let the system handle any other all other window messages
        MyBase.WndProc(recWinMessage)
    End Sub

    ''' <summary>
    ''' Maps SyncDb status numbers to the text shown to the user. Code 599 is empty because DoSync
    ''' builds that text from SyncStatus instead. Code 999 is the fallback for any number not listed
    ''' here.
    ''' </summary>
    Private Shared ReadOnly gErrorMsgUser As New Dictionary(Of Integer, String) From {
    {200, "Base de dados sincronizada com sucesso."},
    {501, "A base de dados não está registrada." & vbCrLf & vbCrLf & "Abra o HiDoctor, registre a base e tente novamente."},
    {202, "No momento, a base de dados está sendo sincronizada em outro computador."},
    {203, "Base de dados sincronizada com sucesso."},
    {204, "Aguarde enquanto a base está sendo sincronizada pelo MedSync."},
    {503, "A base de dados ainda não foi sincronizada." & vbCrLf & vbCrLf & "Sincronize a base pelo MedSync e tente novamente."},
    {504, "Este computador não está autorizado para sincronizar a base de dados." & vbCrLf & vbCrLf & "Sincronize a base pelo MedSync neste computador e tente novamente."},
    {599, ""},
    {999, "Não foi possível sincronizar a base de dados." & vbCrLf & vbCrLf & "Ocorreu um erro desconhecido."}
    }

#End Region

#Region "init"
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim createdNew As Boolean

        ' Registered first so the quit message is recognized for the whole life of the form.
        myQuitWindowsMessage = RegisterWindowMessage("quadeNoQuitNow")

        ' Array.Find returns Nothing when there is no match, and Nothing = "" is True in VB, so
        ' silentStart is False unless the argument is present.
        Me.silentStart = Not (Array.Find(Environment.GetCommandLineArgs, Function(x) x.ToString() = "/silentstart") = "")

        ' Check and save single instance info (mutex)
        gMutex = New Mutex(True, System.Reflection.Assembly.GetExecutingAssembly().GetName().Name, createdNew)

        ' The mutex is named after the assembly; createdNew is False when another process already
        ' owns it, and then this instance disposes itself.
        If createdNew Then
            ' Configuration is loaded before the timer is enabled, so Start always sees the URL,
            ' delay and auto-sync setting.
            LoadConfig()

            ConfigFrm()

            ' Start
            StartTimer.Enabled = True
        Else
            If Not silentStart Then
                MsgBox("O aplicativo já está sendo executado.", MsgBoxStyle.Critical)
            End If
            ' Dispose
            Me.Dispose()
            Exit Sub
        End If

    End Sub

    Private Sub LoadConfig()

        Me.configURL = GetConfigParam("LSYN_URL")

        Me.configLog = Val(GetConfigParam("LSYN_LG"))
        If Me.configLog = 1 Then
            ' One log file per run, named with the start time down to the second. It is only set
            ' here, so SaveLog writes nothing unless LSYN_LG is 1.
            Me.logFileName = IO.Path.Combine(FileIO.SpecialDirectories.MyDocuments, "Vallemex\" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & "\log\" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & "-" & Format(Now, "yyyyMMddHHmmss") & ".txt")
        End If

        Me.configDelay = Val(GetConfigParam("LSYN_DELAY"))

        Me.configDisableAuto = Val(GetConfigParam("LSYN_AUTOFF"))

        Me.configWindowsStartup = Val(GetConfigParam("LSYN_STARTUP"))
        menuOptionsWindowsStartup.Checked = (Me.configWindowsStartup = 1)

        Dim str = GetConfigParam("LSYN_NOTIFY")
        ' An absent notify key defaults to on and is written back, so later runs read "1".
        If str = "" Then
            Me.configNotifyOnError = 1
            SaveConfigParam("LSYN_NOTIFY", Me.configNotifyOnError.ToString)
        Else
            Me.configNotifyOnError = Val(str)
        End If
        menuOptionsNotifyOnError.Checked = (Me.configNotifyOnError = 1)

        Me.configTopMost = Val(GetConfigParam("LSYN_ALWAYSONTOP"))
        menuOptionsTopMost.Checked = (Me.configTopMost = 1)
        ' Applied to the window right away, not only to the menu check.
        Me.TopMost = (Me.configTopMost = 1)

    End Sub

    Private Sub ConfigFrm()

        ' Config forms
        Me.ShowInTaskbar = False
        Me.Icon = My.Resources.Resource1.MainIcon
        ' Config Tray icon
        TrayNotifyIcon.Icon = Me.Icon
        TrayNotifyIcon.Text = Application.ProductName
        ' Config animated size: the smallest size the form allows (Windows clamps 0 to it; Mono fails
        ' drawing a zero-size window)
        Me.Width = Me.MinimumSize.Width
        Me.Height = Me.MinimumSize.Height

        ' Preload animations
        ' Load varius animated gifs into a List(of ...)
        Me.evHandler = New EventHandler(AddressOf Me.OnFrameChanged)
        ' The only animation in the list, and the one UpdateGrid refers to as index 0.
        Me.animatedImages.Add(My.Resources.Resource1.Syncing)

        ' The grid is repainted on every animation frame, so double buffering limits flicker.
        EnableDoubleBuffered(grdDatabases)

    End Sub

    ''' <summary>
    ''' ImageAnimator raises this on each frame change; invalidating the grid makes its Paint
    ''' handler call UpdateFrames, which advances the GIF in the status cells.
    ''' </summary>
    Private Sub OnFrameChanged(o As Object, e As EventArgs)
        Me.grdDatabases.Invalidate()
    End Sub

    Private Sub TrayNotifyIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles TrayNotifyIcon.MouseClick
        If e.Button = MouseButtons.Left Then
            Me.ShowFormFromTray()
        End If
    End Sub

    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a user close is turned into a hide to the tray; closes for other reasons go ahead.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Finds the row whose Tag equals dbID, or adds one. Column 0 holds the description, 1 the last
    ''' date, 2 the message, and 3 the status image with the error as its tooltip. A syncLastDate of
    ''' Nothing leaves the date cell unchanged on update. syncStatus 1 means syncing, 0 success, 3
    ''' blank, and any other value error.
    ''' </summary>
    Private Sub UpdateGrid(dbID As String, dbDescription As String, syncLastDate As String, syncMsg As String, syncStatus As Byte, syncErrorMsg As String)

        Dim rowIndex As Integer = -1

        ' Check if exists
        For Each Row As DataGridViewRow In Me.grdDatabases.Rows
            If Row.Tag = dbID Then
                rowIndex = Row.Index
                Exit For
            End If
        Next

        If rowIndex = -1 Then
            ' Add
            rowIndex = Me.grdDatabases.Rows.Add(dbDescription, syncLastDate, syncMsg)
            Me.grdDatabases.Rows(rowIndex).Tag = dbID
            ' Each row after the first grows the form by the row height plus 1, keeping it
            ' anchored bottom-right; for example 95 + 22 + 1 = 118. Growth stops once it would
            ' reach the working-area height.
            If Me.grdDatabases.Rows.Count > 1 Then
                If Me.Height + Me.grdDatabases.Rows(rowIndex).Height + 1 < Screen.PrimaryScreen.WorkingArea.Height Then
                    Me.Height = Me.Height + Me.grdDatabases.Rows(rowIndex).Height + 1
                    Me.Location = New Point(Screen.PrimaryScreen.WorkingArea.Width - Me.Width, Screen.PrimaryScreen.WorkingArea.Height - Me.Height)
                End If
            End If
        Else
            ' Update
            If syncLastDate IsNot Nothing Then Me.grdDatabases.Rows(rowIndex).Cells(1).Value = syncLastDate
            Me.grdDatabases.Rows(rowIndex).Cells(2).Value = syncMsg
        End If

        If syncStatus = 1 Then
            ' DoSync handles one database at a time, so at most one row is syncing and stopping
            ' the shared animation below cannot affect another row.
            ImageAnimator.Animate(Me.animatedImages(0), Me.evHandler)
            Me.grdDatabases.Rows(rowIndex).Cells(3).Value = Me.animatedImages(0)
        Else
            ImageAnimator.StopAnimate(Me.animatedImages(0), Me.evHandler)
            If syncStatus = 0 Then
                Me.grdDatabases.Rows(rowIndex).Cells(3).Value = My.Resources.Resource1.SyncSuccess
            ElseIf syncStatus = 3 Then
                Me.grdDatabases.Rows(rowIndex).Cells(3).Value = My.Resources.Resource1.Empty
            Else
                Me.grdDatabases.Rows(rowIndex).Cells(3).Value = My.Resources.Resource1.SyncError
            End If
        End If
        Me.grdDatabases.Rows(rowIndex).Cells(3).ToolTipText = syncErrorMsg

        ' Refresh repaints immediately so the new state is visible before the next await.
        Me.grdDatabases.Refresh()

    End Sub

#End Region

#Region "animations"
    Private Sub GrdDatabases_Paint(sender As Object, e As PaintEventArgs) Handles grdDatabases.Paint
        ' Advances the frame of each animated image that ImageAnimator has flagged as changed.
        ImageAnimator.UpdateFrames()
    End Sub

    Public Shared Sub EnableDoubleBuffered(ByVal dgv As DataGridView)
        ' Set the value of the double-buffered property to true for the DataGridView   
        Dim dgvType As Type = dgv.[GetType]()
        ' DoubleBuffered is a protected property, so it is reached through reflection.
        Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        pi.SetValue(dgv, True, Nothing)
    End Sub
#End Region

#Region "syncdbobject"
    ''' <summary>
    ''' Handler for each SyncDb's printLog event; any nonzero configLog counts as on.
    ''' </summary>
    Private Sub PrintLog(sender As SyncDb, text As String)
        If Me.configLog Then
            SaveLog(text)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Appends a timestamp, a tab and the text to the run's log file, creating the folder if
    ''' needed. Any exception is swallowed, so a logging failure cannot interrupt a sync pass.
    ''' </summary>
    Private Sub SaveLog(text As String)
        Try
            If Me.logFileName <> "" Then
                If Not FileIO.FileSystem.DirectoryExists(FileIO.FileSystem.GetParentPath(Me.logFileName)) Then
                    FileIO.FileSystem.CreateDirectory(FileIO.FileSystem.GetParentPath(Me.logFileName))
                End If
                FileIO.FileSystem.WriteAllText(Me.logFileName, Now & vbTab & text & vbCrLf, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ShowFormFromTray()
        Me.Show()
        ' Showing alone may leave the window behind others; UpdateZOrder and Activate bring it to
        ' the front.
        Me.UpdateZOrder()
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Only clears the flag; the blink loop notices it after its current 500 ms delay and then
    ''' restores the normal icon.
    ''' </summary>
    Private Sub TrayIconAnimateFinish()
        Me.trayIconAnimationActive = False
    End Sub

#Region "frmevents"
    Private Sub TrayNotifyIcon_BalloonTipClicked(sender As Object, e As EventArgs) Handles TrayNotifyIcon.BalloonTipClicked
        ShowFormFromTray()
    End Sub

    Private Sub menuOpen_Click(sender As Object, e As EventArgs) Handles menuOpen.Click
        ShowFormFromTray()
    End Sub

    Private Sub menuClose_Click(sender As Object, e As EventArgs) Handles menuClose.Click
        ' No is the default button, and only Yes hides and disposes the form.
        If MsgBox("Você deseja realmente sair e interromper a sincronização dos dados?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question, Me.Text) = MsgBoxResult.Yes Then
            Me.Hide()
            Me.Dispose()
        End If
    End Sub

    Private Sub menuOptionsNotifyOnError_Click(sender As Object, e As EventArgs) Handles menuOptionsNotifyOnError.Click
        ' As read here, Checked already holds the toggled state when Click runs; if saving fails,
        ' the check is put back.
        Dim newVal As Boolean = menuOptionsNotifyOnError.Checked
        If SaveConfigParam("LSYN_NOTIFY", IIf(newVal, "1", "0")) Then
            configNotifyOnError = IIf(newVal, 1, 0)
        Else
            menuOptionsNotifyOnError.Checked = Not newVal
        End If
    End Sub
    Private Sub menuOptionsWindowsStartup_Click(sender As Object, e As EventArgs) Handles menuOptionsWindowsStartup.Click
        Dim newVal As Boolean = menuOptionsWindowsStartup.Checked
        If SaveConfigParam("LSYN_STARTUP", IIf(newVal, "1", "0")) Then
            configWindowsStartup = IIf(newVal, 1, 0)
        End If
        ' The check is re-synced from the stored field whether or not the save succeeded.
        menuOptionsWindowsStartup.Checked = (configWindowsStartup = 1)
    End Sub
    Private Sub menuOptionsTopMost_Click(sender As Object, e As EventArgs) Handles menuOptionsTopMost.Click
        Dim newVal As Boolean = menuOptionsTopMost.Checked
        If SaveConfigParam("LSYN_ALWAYSONTOP", IIf(newVal, "1", "0")) Then
            configTopMost = IIf(newVal, 1, 0)
            Me.TopMost = newVal
        Else
            menuOptionsTopMost.Checked = Not newVal
        End If
    End Sub

    Private Sub grdDatabases_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdDatabases.CellMouseClick
        If e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
            ' Only the message and status columns react, and only when the row has error text in
            ' its tooltip.
            If (e.ColumnIndex = 2 Or e.ColumnIndex = 3) And grdDatabases.Item(3, e.RowIndex).ToolTipText <> "" Then
                ' The message box runs on a thread-pool thread, so the grid keeps updating while
                ' it is open.
                Task.Run(Function() MsgBox(grdDatabases(0, e.RowIndex).Value & vbCrLf & vbCrLf & grdDatabases(3, e.RowIndex).ToolTipText, MsgBoxStyle.Critical, Me.Text))
            End If
        End If
    End Sub

#End Region

#Region "clockevent"
    Private Async Sub StartTimer_Tick(sender As Object, e As EventArgs) Handles StartTimer.Tick

        ' Disabled first, making the timer one-shot; Start does not return while its loop runs.
        Me.StartTimer.Enabled = False

        If Me.silentStart Then
            Me.Hide()
        End If

        ' Fixed starting size, placed at the bottom-right corner of the primary screen's working
        ' area.
        Me.Width = 576
        Me.Height = 95
        Me.Location = New Point(Screen.PrimaryScreen.WorkingArea.Width - Me.Width, Screen.PrimaryScreen.WorkingArea.Height - Me.Height)

        Await Start()

    End Sub
#End Region

    ''' <summary>
    ''' Runs Start again, which reloads the database list and, if it is not empty, enters its own
    ''' loop.
    ''' </summary>
    Private Async Sub BtnRetry_Click(sender As Object, e As EventArgs) Handles btnRetry.Click
        Await Start()
    End Sub

#Region "Blink"
    ''' <summary>
    ''' Alternates between the blink icon and the main icon every 500 ms, with trayIconID recording
    ''' which one is showing. A second call while a blink is already running returns at once.
    ''' </summary>
    Private Async Function TrayIconAnimateStart() As Task

        ' Check if animation is active
        If Me.trayIconAnimationActive Then Exit Function
        Me.trayIconAnimationActive = True

        While Me.trayIconAnimationActive
            ' Check if current icon is not 1 (blink single time)
            If Me.trayIconID = 0 Then
                Me.TrayNotifyIcon.Icon = My.Resources.Resource1.MainIconBlink
                Me.trayIconID = 1
            Else
                Me.TrayNotifyIcon.Icon = Me.Icon
                Me.trayIconID = 0
            End If

            Await Task.Delay(500)
        End While

        ' Finished animation: set default icon
        Me.TrayNotifyIcon.Icon = Me.Icon
        Me.trayIconID = 0

    End Function
#End Region

#Region "serverevent"

    Private Async Sub btnSync_Click(sender As Object, e As EventArgs) Handles btnSync.Click
        ' The button is hidden before the guard, and the loop shows it again on its next idle pass
        ' while auto sync is off.
        Me.btnSync.Visible = False

        If Me.syncing Then Exit Sub
        Await DoSync()
    End Sub

#End Region

#Region "Server Call"

    ''' <summary>
    ''' Loads the databases, gives each one a SyncDb built from the assembly name and version, its
    ''' connection string and the server URL, and adds a blank row (status 3). It then loops
    ''' forever. An exception ends the loop; it is logged, and no further passes run.
    ''' </summary>
    Private Async Function Start() As Task

        Try

            Me.localDbConfig = GetDatabases()
            If Me.localDbConfig.Count > 0 Then
                Me.panNoDatabase.Visible = False

                For Each dbEl In Me.localDbConfig
                    ' A new SyncDb is created on every call to Start, which replaces any earlier
                    ' object on the same entry.
                    dbEl.syncDbOBj = New SyncDb(New KeyValuePair(Of String, String)(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name, Application.ProductVersion), dbEl.connectionString, Me.configURL)
                    AddHandler dbEl.syncDbOBj.printLog, AddressOf PrintLog
                    UpdateGrid(dbEl.id, dbEl.description, Nothing, "", 3, "")
                Next

                Do While True

                    If Not Me.syncing Then

                        ' The manual button is shown only while automatic sync is disabled and no
                        ' pass is running.
                        Me.btnSync.Visible = Me.configDisableAuto = 1

                        If Me.configDisableAuto = 0 And Not Me.syncing Then
                            Await DoSync()
                        End If

                    End If

                    Dim myDelay As Integer
                    ' A nonzero global delay overrides the per-database ones. Otherwise the
                    ' smallest delay is used: for 60, 30 and 120 the loop picks 30. If every delay
                    ' is 0, the wait is 0.
                    If Me.configDelay Then
                        myDelay = Me.configDelay
                    Else
                        myDelay = 0
                        For i = 0 To Me.localDbConfig.Count - 1
                            If myDelay = 0 Or (Me.localDbConfig.Item(i).syncTickDelay < myDelay) Then

                                myDelay = Me.localDbConfig.Item(i).syncTickDelay
                            End If
                        Next
                    End If

                    SaveLog("Aguardando " & myDelay & " segundo(s) ...")
                    SaveLog("")

                    ' The delay is in seconds; Task.Delay takes milliseconds.
                    Await Task.Delay(myDelay * 1000)

                Loop
            Else
                ' Load No database panel
                Me.picNoDatabase.Image = My.Resources.Resource1.SyncError
                Me.panNoDatabase.Visible = True
                Me.panNoDatabase.BringToFront()
                ShowFormFromTray() ' Show form
                SaveLog("** Empty config **")
            End If

        Catch ex As Exception
            SaveLog("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets syncing and starts the blink without awaiting it. It then processes the databases one
    ''' after another, skipping any whose interval has not yet elapsed. Finally it stops the blink
    ''' and clears syncing, even when the pass ended early with an error.
    ''' </summary>
    Private Async Function DoSync() As Task

        Dim SyncResults As New Dictionary(Of String, String)
        Dim SyncSucceeded As Boolean
        Dim ErrorText As String
        Me.syncing = True
        ' The blink runs alongside the sync without being awaited. It stops when
        ' TrayIconAnimateFinish clears its flag, which it has set before this call returns; it runs
        ' on this (the UI) thread.
        Dim blink = Me.TrayIconAnimateStart()

        Try
            For Each CurrentDb In Me.localDbConfig

                SaveLog("Base: " & CurrentDb.description)

                ' Skips a database until its last tick plus its delay has passed. For example,
                ' with a 60 s delay and a last tick at 10:00:00, a pass at 10:00:30 skips it
                ' because 10:01:00 is still ahead. After each attempt, successful or not, the tick
                ' is set to Now.
                If Not (DateAdd(DateInterval.Second, IIf(Me.configDelay = 0, CurrentDb.syncTickDelay, Me.configDelay), CurrentDb.syncLastTick) > Now) Then

                    Try
                        Me.UpdateGrid(CurrentDb.id, CurrentDb.description, Nothing, "Sincronizando agendas...", 1, "")

                        ' The returned dictionary carries optional server values; the status
                        ' number is read from the SyncDb object afterward.
                        SyncResults = Await CurrentDb.syncDbOBj.SyncStart

                        SyncSucceeded = False

                        Select Case CurrentDb.syncDbOBj.SyncStatusNumber
                            ' 202, the message for "being synced on another computer", is also
                            ' treated as success.
                            Case 200, 202, 203
                                SyncSucceeded = True
                                ErrorText = ""
                            Case 204, 501, 503, 504
                                ' Every code in this branch is a key in gErrorMsgUser, so the
                                ' lookup cannot miss.
                                ErrorText = gErrorMsgUser(CurrentDb.syncDbOBj.SyncStatusNumber)
                            Case 599
                                ' Code 599 shows SyncDb's own status text instead of a fixed
                                ' message.
                                ErrorText = "Erro: " & vbCrLf & CurrentDb.syncDbOBj.SyncStatus
                            Case Else
                                ErrorText = gErrorMsgUser(999)
                        End Select

                        SaveLog("Status: " & CurrentDb.syncDbOBj.SyncStatusNumber)
                        SaveLog("Success: " & SyncSucceeded)
                        If Not SyncSucceeded Then SaveLog("Error: " & ErrorText)
                    Catch ex As Exception
                        SaveLog("Error: " & ex.Message)
                        SyncSucceeded = False
                        ErrorText = "Erro: " & vbCrLf & ex.Message
                    End Try

                    ' Keeps the row in its syncing state for one more second before the result is
                    ' shown.
                    Await Task.Delay(1000)

                    If SyncSucceeded Then
                        ' Update DB
                        CurrentDb.syncLastSync = New DateTime(1000, 1, 1)
                        If SyncResults.ContainsKey("dateLastOkSync") Then
                            If IsDate(SyncResults.Item("dateLastOkSync")) Then
                                Dim LastSync As DateTime = Convert.ToDateTime(SyncResults.Item("dateLastOkSync"))
                                LastSync = DateTime.SpecifyKind(LastSync, DateTimeKind.Utc)
                                CurrentDb.syncLastSync = LastSync.ToLocalTime()
                            End If
                        End If
                        If SyncResults.ContainsKey("delay") Then
                            ' The server can change a database's interval with any nonzero value
                            ' that differs from the current one, for example "120" over 60. A
                            ' nonzero configDelay still takes precedence.
                            If Val(SyncResults.Item("delay")) <> CurrentDb.syncTickDelay And Val(SyncResults.Item("delay")) <> 0 Then
                                CurrentDb.syncTickDelay = SyncResults.Item("delay")
                            End If
                        End If
                        If SyncResults.ContainsKey("disableauto") Then
                            ' A server-sent disableauto value is saved and takes effect in memory
                            ' only if the save succeeded; the loop shows or hides btnSync on its
                            ' next pass.
                            If Val(SyncResults.Item("disableauto")) <> Me.configDisableAuto Then
                                If SaveConfigParam("LSYN_AUTOFF", SyncResults.Item("disableauto")) Then
                                    Me.configDisableAuto = SyncResults.Item("disableauto")
                                End If
                            End If
                        End If

                        Me.UpdateGrid(CurrentDb.id, CurrentDb.description, IIf(CurrentDb.syncLastSync = New DateTime(1000, 1, 1), Nothing, FormatDateTime(CurrentDb.syncLastSync)), "Agendas sincronizadas", 0, "")
                    Else
                        ' Status 2 shows the error icon, and the error text becomes its tooltip,
                        ' which the click handler displays.
                        Me.UpdateGrid(CurrentDb.id, CurrentDb.description, Nothing, "Erro ao sincronizar", 2, ErrorText)

                        ' A balloon is shown only when notification is on and the window is
                        ' hidden; clicking it opens the window.
                        If Me.configNotifyOnError And (Not Me.Visible) Then
                            TrayNotifyIcon.ShowBalloonTip(20, CurrentDb.description, ErrorText, ToolTipIcon.Error)
                        End If
                    End If
                    ' Update Tick
                    CurrentDb.syncLastTick = Now

                Else
                    SaveLog("Tick skip")
                End If

                SaveLog("")
            Next
        Catch ex As Exception
            ' An error past a database's own Try ends this pass, not the sync loop.
            SaveLog("Error: " & ex.Message)
        End Try

        ' The blink stops before syncing is cleared, once every database in the list has been
        ' handled.
        Me.TrayIconAnimateFinish()
        Me.syncing = False

    End Function

#End Region

End Class

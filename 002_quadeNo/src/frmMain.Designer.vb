<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.grdDatabases = New System.Windows.Forms.DataGridView()
        Me.colDatabase = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastSync = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewImageColumn1 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.TrayNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.menuTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuOptionsNotifyOnError = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuOptionsWindowsStartup = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuOptionsTopMost = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.StartTimer = New System.Windows.Forms.Timer(Me.components)
        Me.panNoDatabase = New System.Windows.Forms.Panel()
        Me.picNoDatabase = New System.Windows.Forms.PictureBox()
        Me.lblNoDatabase = New System.Windows.Forms.Label()
        Me.btnRetry = New System.Windows.Forms.Button()
        Me.btnSync = New System.Windows.Forms.Button()
        CType(Me.grdDatabases, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menuTray.SuspendLayout()
        Me.panNoDatabase.SuspendLayout()
        CType(Me.picNoDatabase, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdDatabases
        '
        Me.grdDatabases.AllowUserToAddRows = False
        Me.grdDatabases.AllowUserToDeleteRows = False
        Me.grdDatabases.AllowUserToResizeColumns = False
        Me.grdDatabases.AllowUserToResizeRows = False
        Me.grdDatabases.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdDatabases.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdDatabases.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.grdDatabases.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdDatabases.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.grdDatabases.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(178, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(208, Byte), Integer))
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(178, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(208, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdDatabases.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdDatabases.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdDatabases.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colDatabase, Me.colLastSync, Me.colStatus, Me.DataGridViewImageColumn1})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDatabases.DefaultCellStyle = DataGridViewCellStyle5
        Me.grdDatabases.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdDatabases.EnableHeadersVisualStyles = False
        Me.grdDatabases.Location = New System.Drawing.Point(5, 5)
        Me.grdDatabases.MultiSelect = False
        Me.grdDatabases.Name = "grdDatabases"
        Me.grdDatabases.ReadOnly = True
        Me.grdDatabases.RowHeadersVisible = False
        Me.grdDatabases.RowTemplate.Height = 25
        Me.grdDatabases.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDatabases.Size = New System.Drawing.Size(550, 87)
        Me.grdDatabases.TabIndex = 2
        '
        'colDatabase
        '
        Me.colDatabase.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDatabase.FillWeight = 10.15228!
        Me.colDatabase.HeaderText = "Base de dados"
        Me.colDatabase.Name = "colDatabase"
        Me.colDatabase.ReadOnly = True
        Me.colDatabase.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colDatabase.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colLastSync
        '
        Me.colLastSync.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colLastSync.FillWeight = 10.15228!
        Me.colLastSync.HeaderText = "Última sincronização"
        Me.colLastSync.Name = "colLastSync"
        Me.colLastSync.ReadOnly = True
        Me.colLastSync.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colLastSync.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colLastSync.Width = 135
        '
        'colStatus
        '
        Me.colStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colStatus.FillWeight = 10.15228!
        Me.colStatus.HeaderText = "Status"
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        Me.colStatus.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colStatus.Width = 150
        '
        'DataGridViewImageColumn1
        '
        Me.DataGridViewImageColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewImageColumn1.FillWeight = 369.5432!
        Me.DataGridViewImageColumn1.HeaderText = ""
        Me.DataGridViewImageColumn1.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.DataGridViewImageColumn1.Name = "DataGridViewImageColumn1"
        Me.DataGridViewImageColumn1.ReadOnly = True
        Me.DataGridViewImageColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewImageColumn1.Width = 50
        '
        'TrayNotifyIcon
        '
        Me.TrayNotifyIcon.ContextMenuStrip = Me.menuTray
        Me.TrayNotifyIcon.Text = "NotifyIcon1"
        Me.TrayNotifyIcon.Visible = True
        '
        'menuTray
        '
        Me.menuTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuOpen, Me.menuOptions, Me.menuSeparator1, Me.menuClose})
        Me.menuTray.Name = "TrayMenu"
        Me.menuTray.Size = New System.Drawing.Size(115, 76)
        '
        'menuOpen
        '
        Me.menuOpen.Name = "menuOpen"
        Me.menuOpen.Size = New System.Drawing.Size(114, 22)
        Me.menuOpen.Text = "&Abrir"
        '
        'menuOptions
        '
        Me.menuOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuOptionsNotifyOnError, Me.menuOptionsWindowsStartup, Me.menuOptionsTopMost})
        Me.menuOptions.Name = "menuOptions"
        Me.menuOptions.Size = New System.Drawing.Size(114, 22)
        Me.menuOptions.Text = "&Opções"
        '
        'menuOptionsNotifyOnError
        '
        Me.menuOptionsNotifyOnError.CheckOnClick = True
        Me.menuOptionsNotifyOnError.Name = "menuOptionsNotifyOnError"
        Me.menuOptionsNotifyOnError.Size = New System.Drawing.Size(259, 22)
        Me.menuOptionsNotifyOnError.Text = "Notificar erros quando minimizado"
        '
        'menuOptionsWindowsStartup
        '
        Me.menuOptionsWindowsStartup.CheckOnClick = True
        Me.menuOptionsWindowsStartup.Name = "menuOptionsWindowsStartup"
        Me.menuOptionsWindowsStartup.Size = New System.Drawing.Size(259, 22)
        Me.menuOptionsWindowsStartup.Text = "Iniciar com o Windows"
        '
        'menuOptionsTopMost
        '
        Me.menuOptionsTopMost.CheckOnClick = True
        Me.menuOptionsTopMost.Name = "menuOptionsTopMost"
        Me.menuOptionsTopMost.Size = New System.Drawing.Size(259, 22)
        Me.menuOptionsTopMost.Text = "Sempre visível"
        '
        'menuSeparator1
        '
        Me.menuSeparator1.Name = "menuSeparator1"
        Me.menuSeparator1.Size = New System.Drawing.Size(111, 6)
        '
        'menuClose
        '
        Me.menuClose.Name = "menuClose"
        Me.menuClose.Size = New System.Drawing.Size(114, 22)
        Me.menuClose.Text = "&Sair"
        '
        'panNoDatabase
        '
        Me.panNoDatabase.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panNoDatabase.Controls.Add(Me.picNoDatabase)
        Me.panNoDatabase.Controls.Add(Me.lblNoDatabase)
        Me.panNoDatabase.Controls.Add(Me.btnRetry)
        Me.panNoDatabase.Location = New System.Drawing.Point(0, 0)
        Me.panNoDatabase.Name = "panNoDatabase"
        Me.panNoDatabase.Size = New System.Drawing.Size(560, 97)
        Me.panNoDatabase.TabIndex = 6
        Me.panNoDatabase.Visible = False
        '
        'picNoDatabase
        '
        Me.picNoDatabase.Location = New System.Drawing.Point(23, 13)
        Me.picNoDatabase.Name = "picNoDatabase"
        Me.picNoDatabase.Size = New System.Drawing.Size(32, 32)
        Me.picNoDatabase.TabIndex = 2
        Me.picNoDatabase.TabStop = False
        '
        'lblNoDatabase
        '
        Me.lblNoDatabase.AutoSize = True
        Me.lblNoDatabase.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lblNoDatabase.Location = New System.Drawing.Point(62, 19)
        Me.lblNoDatabase.Name = "lblNoDatabase"
        Me.lblNoDatabase.Size = New System.Drawing.Size(302, 17)
        Me.lblNoDatabase.TabIndex = 1
        Me.lblNoDatabase.Text = "Não há base de dados configurada no HiDoctor"
        '
        'btnRetry
        '
        Me.btnRetry.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRetry.BackColor = System.Drawing.Color.FromArgb(CType(CType(178, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(208, Byte), Integer))
        Me.btnRetry.Location = New System.Drawing.Point(408, 13)
        Me.btnRetry.Name = "btnRetry"
        Me.btnRetry.Size = New System.Drawing.Size(130, 33)
        Me.btnRetry.TabIndex = 0
        Me.btnRetry.Text = "Tentar novamente"
        Me.btnRetry.UseVisualStyleBackColor = False
        '
        'btnSync
        '
        Me.btnSync.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSync.BackColor = System.Drawing.Color.White
        Me.btnSync.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.btnSync.Location = New System.Drawing.Point(471, 6)
        Me.btnSync.Name = "btnSync"
        Me.btnSync.Size = New System.Drawing.Size(83, 20)
        Me.btnSync.TabIndex = 8
        Me.btnSync.Text = "Sincronizar"
        Me.btnSync.UseVisualStyleBackColor = False
        Me.btnSync.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(223, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(560, 97)
        Me.Controls.Add(Me.btnSync)
        Me.Controls.Add(Me.panNoDatabase)
        Me.Controls.Add(Me.grdDatabases)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(576, 95)
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "HiDoctor® QuariRix"
        CType(Me.grdDatabases, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menuTray.ResumeLayout(False)
        Me.panNoDatabase.ResumeLayout(False)
        Me.panNoDatabase.PerformLayout()
        CType(Me.picNoDatabase, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grdDatabases As DataGridView
    Friend WithEvents TrayNotifyIcon As NotifyIcon
    Friend WithEvents StartTimer As Timer
    Friend WithEvents colDatabase As DataGridViewTextBoxColumn
    Friend WithEvents colLastSync As DataGridViewTextBoxColumn
    Friend WithEvents colStatus As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewImageColumn1 As DataGridViewImageColumn
    Friend WithEvents panNoDatabase As Panel
    Friend WithEvents btnRetry As Button
    Friend WithEvents lblNoDatabase As Label
    Friend WithEvents picNoDatabase As PictureBox
    Friend WithEvents menuTray As ContextMenuStrip
    Friend WithEvents menuOpen As ToolStripMenuItem
    Friend WithEvents menuOptions As ToolStripMenuItem
    Friend WithEvents menuOptionsNotifyOnError As ToolStripMenuItem
    Friend WithEvents menuSeparator1 As ToolStripSeparator
    Friend WithEvents menuClose As ToolStripMenuItem
    Friend WithEvents menuOptionsWindowsStartup As ToolStripMenuItem
    Friend WithEvents menuOptionsTopMost As ToolStripMenuItem
    Friend WithEvents btnSync As Button
End Class

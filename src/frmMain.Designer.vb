Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lvwBackup As System.Windows.Forms.ListView
    Friend WithEvents BackupName As System.Windows.Forms.ColumnHeader
    Friend WithEvents BackupDateTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdBackup As System.Windows.Forms.Button
    Friend WithEvents cmdRestore As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteBackup As System.Windows.Forms.Button
    Friend WithEvents pbrBackupRestore As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdBackupLocation As System.Windows.Forms.Button
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblBackupLocation As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lvwBackup = New System.Windows.Forms.ListView
        Me.BackupName = New System.Windows.Forms.ColumnHeader
        Me.BackupDateTime = New System.Windows.Forms.ColumnHeader
        Me.cmdBackup = New System.Windows.Forms.Button
        Me.cmdRestore = New System.Windows.Forms.Button
        Me.cmdDeleteBackup = New System.Windows.Forms.Button
        Me.pbrBackupRestore = New System.Windows.Forms.ProgressBar
        Me.cmdBackupLocation = New System.Windows.Forms.Button
        Me.lblVersion = New System.Windows.Forms.Label
        Me.cmdRefresh = New System.Windows.Forms.Button
        Me.lblBackupLocation = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lvwBackup
        '
        Me.lvwBackup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwBackup.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.BackupName, Me.BackupDateTime})
        Me.lvwBackup.FullRowSelect = True
        Me.lvwBackup.Location = New System.Drawing.Point(0, 0)
        Me.lvwBackup.MultiSelect = False
        Me.lvwBackup.Name = "lvwBackup"
        Me.lvwBackup.Size = New System.Drawing.Size(689, 314)
        Me.lvwBackup.TabIndex = 0
        Me.lvwBackup.UseCompatibleStateImageBehavior = False
        Me.lvwBackup.View = System.Windows.Forms.View.Details
        '
        'BackupName
        '
        Me.BackupName.Text = "Backup Name"
        Me.BackupName.Width = 400
        '
        'BackupDateTime
        '
        Me.BackupDateTime.Text = "Date/Time"
        Me.BackupDateTime.Width = 120
        '
        'cmdBackup
        '
        Me.cmdBackup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBackup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdBackup.Location = New System.Drawing.Point(585, 322)
        Me.cmdBackup.Name = "cmdBackup"
        Me.cmdBackup.Size = New System.Drawing.Size(100, 23)
        Me.cmdBackup.TabIndex = 1
        Me.cmdBackup.Text = "Backup"
        '
        'cmdRestore
        '
        Me.cmdRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRestore.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdRestore.Location = New System.Drawing.Point(477, 322)
        Me.cmdRestore.Name = "cmdRestore"
        Me.cmdRestore.Size = New System.Drawing.Size(100, 23)
        Me.cmdRestore.TabIndex = 2
        Me.cmdRestore.Text = "Restore"
        '
        'cmdDeleteBackup
        '
        Me.cmdDeleteBackup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteBackup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdDeleteBackup.Location = New System.Drawing.Point(8, 322)
        Me.cmdDeleteBackup.Name = "cmdDeleteBackup"
        Me.cmdDeleteBackup.Size = New System.Drawing.Size(100, 23)
        Me.cmdDeleteBackup.TabIndex = 3
        Me.cmdDeleteBackup.Text = "Delete Backup"
        '
        'pbrBackupRestore
        '
        Me.pbrBackupRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbrBackupRestore.Location = New System.Drawing.Point(4, 298)
        Me.pbrBackupRestore.Name = "pbrBackupRestore"
        Me.pbrBackupRestore.Size = New System.Drawing.Size(681, 13)
        Me.pbrBackupRestore.TabIndex = 6
        '
        'cmdBackupLocation
        '
        Me.cmdBackupLocation.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdBackupLocation.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdBackupLocation.Location = New System.Drawing.Point(112, 322)
        Me.cmdBackupLocation.Name = "cmdBackupLocation"
        Me.cmdBackupLocation.Size = New System.Drawing.Size(100, 23)
        Me.cmdBackupLocation.TabIndex = 7
        Me.cmdBackupLocation.Text = "Backup Location"
        '
        'lblVersion
        '
        Me.lblVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblVersion.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblVersion.Location = New System.Drawing.Point(427, 354)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(258, 20)
        Me.lblVersion.TabIndex = 8
        Me.lblVersion.Text = "Version"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRefresh.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdRefresh.Location = New System.Drawing.Point(216, 322)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(100, 23)
        Me.cmdRefresh.TabIndex = 9
        Me.cmdRefresh.Text = "Refresh"
        '
        'lblBackupLocation
        '
        Me.lblBackupLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBackupLocation.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblBackupLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBackupLocation.Location = New System.Drawing.Point(1, 354)
        Me.lblBackupLocation.Name = "lblBackupLocation"
        Me.lblBackupLocation.Size = New System.Drawing.Size(450, 19)
        Me.lblBackupLocation.TabIndex = 10
        Me.lblBackupLocation.Text = "Backup Location:"
        Me.lblBackupLocation.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(346, 320)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(105, 25)
        Me.cmdClose.TabIndex = 11
        Me.cmdClose.Text = "OK"
        Me.cmdClose.UseVisualStyleBackColor = True
        Me.cmdClose.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(689, 376)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblBackupLocation)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.cmdBackupLocation)
        Me.Controls.Add(Me.pbrBackupRestore)
        Me.Controls.Add(Me.cmdDeleteBackup)
        Me.Controls.Add(Me.cmdRestore)
        Me.Controls.Add(Me.cmdBackup)
        Me.Controls.Add(Me.lvwBackup)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "SoilMate Database Utility"
        Me.ResumeLayout(False)

    End Sub

End Class

' Lists, creates, deletes and restores zipped database backups kept in a user-chosen folder. On
' load the folder comes from saved user settings (defaulting to the program directory) and the
' connection values come from the config file; the folder is then scanned for .smb archives. Each
' archive carries an XML-serialized BackupDetail entry, which is extracted to a temporary file,
' deserialized and attached to a list view item as its Tag. Backup serializes a new BackupDetail
' in memory and zips it with the database file, while restore passes the selected archive path and
' the shared zip object to DatabaseHelper.RestoreDatabase, whose progress event drives the
' progress bar. A single C1ZipFile instance serves scanning, backup and restore, so each use opens
' or creates an archive and closes it again.
Imports System.Reflection
Imports System.Configuration
Imports System.IO
Imports System.Xml.Serialization
Imports SQLDMO
Imports C1.C1Zip
Imports System.Data.SqlClient
Partial Class frmMain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Name of the detail entry inside each archive, and also of the temporary file it is extracted
    ''' to in the backup folder.
    ''' </summary>
    Private Const SoilMateBackupDetail As String = "SoilMateBackupDetail.txt"
    Private Const SoilMateSQLBackupFile As String = "SoilMateBackup"

    ''' <summary>
    ''' Set by openDatabase and closed on form closing; Nothing whenever no connection is held,
    ''' including after a failed connect.
    ''' </summary>
    Private m_dmoSQLServer As SQLServer
    ''' <summary>
    ''' Shared by loadBackupDetail, doBackup and doRestore; only one archive can be open on it at a
    ''' time.
    ''' </summary>
    Private m_c1ZipFile As C1ZipFile
    ''' <summary>
    ''' Rebuilt from scratch by every scan, so it only reflects the archives found in the last
    ''' successful scan.
    ''' </summary>
    Private m_backupDetailCollection As List(Of DatabaseHelper.BackupDetail)
    Private WithEvents m_dmoBackup As Backup
    Private WithEvents m_dmoRestore As Restore

    ''' <summary>
    ''' An empty value makes openDatabase fall back to the local computer name.
    ''' </summary>
    Private m_server As String = ""
    Private m_instance As String
    Private m_catalog As String
    Private m_user As String
    Private m_password As String
    ''' <summary>
    ''' Set by openDatabase to "MSSQL", or to "MSSQL$" followed by the instance when an instance
    ''' number is configured.
    ''' </summary>
    Private m_databaseDir As String

    Private m_appPath As String
    ''' <summary>
    ''' Kept ending in a backslash so file names can be concatenated directly, e.g. "C:\Backups\"
    ''' &amp; "SoilMateBackupDetail.txt".
    ''' </summary>
    Private m_backupPath As String

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Cursor.Current = Cursors.WaitCursor
        m_appPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        If Not m_appPath.EndsWith("\") Then m_appPath += "\"
        ' GetSetting reads the per-user VB settings store; on first run there is no entry and the
        ' program directory is used.
        m_backupPath = GetSetting(System.Windows.Forms.Application.ProductName, "System", "BackupPath", m_appPath)
        If Not m_backupPath.EndsWith("\") Then m_backupPath += "\"

        ' AppSettings returns Nothing for any key missing from the config file.
        m_server = ConfigurationManager.AppSettings("Server")
        m_instance = ConfigurationManager.AppSettings("Instance")
        m_catalog = ConfigurationManager.AppSettings("Catalog")
        m_user = ConfigurationManager.AppSettings("User")
        m_password = ConfigurationManager.AppSettings("Password")

        ' The zip object must exist before loadBackupDetail, which opens each archive with it.
        m_c1ZipFile = New C1ZipFile()
        loadBackupDetail()

        cmdBackup.Enabled = True
        cmdRestore.Enabled = True
        lblVersion.Text = System.Windows.Forms.Application.ProductVersion
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If m_dmoSQLServer IsNot Nothing Then
            m_dmoSQLServer.Close()
            m_dmoSQLServer = Nothing
        End If
    End Sub

    Private Sub cmdBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBackup.Click
        ' checkBackupLocation may prompt for a new folder and returns False if the user cancels,
        ' which aborts the backup.
        If Not checkBackupLocation() Then Exit Sub

        Dim dlg As New frmBackupName(m_backupPath)
        Dim result As System.Windows.Forms.DialogResult = dlg.ShowDialog()
        ' Both names are read before the dialog is disposed, even when the user cancels.
        Dim backupName As String = dlg.BackupName
        Dim backupFullName As String = dlg.BackupFullName
        dlg.Dispose()
        dlg = Nothing
        If result = System.Windows.Forms.DialogResult.OK Then
            Cursor.Current = Cursors.WaitCursor
            ' Repaints the list before the long-running backup blocks the UI thread.
            lvwBackup.Update()
            Try
                ' doBackup reports its own errors, so this handler only sees exceptions that
                ' escape its error handling.
                doBackup(backupName, backupFullName)
            Catch ex As Exception
                MsgBox("Unhandled Backup Error - " & ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical)
            End Try
            Cursor.Current = Cursors.Default

        End If

    End Sub

    Private Sub cmdRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRestore.Click
        If Not checkBackupLocation() Then Exit Sub

        Cursor.Current = Cursors.WaitCursor
        Try
            doRestore()
        Catch ex As Exception
            MsgBox("Unhandled Backup Error - " & ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical)
        End Try
        Cursor.Current = Cursors.Default

    End Sub

    Private Sub cmdDeleteBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteBackup.Click
        If lvwBackup.SelectedItems.Count = 0 Then
            MsgBox("Select backup to restore", MsgBoxStyle.Information)
            Exit Sub
        End If

        ' The Tag is the BackupDetail object attached by addItem.
        Dim backupDetail As DatabaseHelper.BackupDetail = lvwBackup.SelectedItems(0).Tag

        If MsgBox("Are you sure you wish to delete SoilMate backup '" & backupDetail.description & "'?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub

        ' deleteFile swallows every error, so success is judged by checking afterwards whether the
        ' file still exists.
        deleteFile(backupDetail.filename)
        If File.Exists(backupDetail.filename) Then
            MsgBox("Unable to delete SoilMate backup '" & backupDetail.description & "'", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Only the list item is removed; m_backupDetailCollection keeps the entry until the next
        ' scan.
        lvwBackup.Items.Remove(lvwBackup.SelectedItems(0))
        lvwBackup.SelectedItems.Clear()
    End Sub

    'Open SQL Server
    Private Sub openDatabase()
        ' Four connection attempts run in order, and each later one runs only if all earlier ones
        ' failed: start with Windows login, start with SQL login, connect with Windows login,
        ' connect with SQL login. msg keeps the last error.
        Dim connected As Boolean = False
        Dim msg As String = ""

        'Initialise server object
        If m_server = "" Then m_server = SystemInformation.ComputerName()
        m_databaseDir = "MSSQL"
        ' When DatabaseHelper.Instance08 is above zero it replaces the server name and is appended
        ' to the directory name.
        If DatabaseHelper.Instance08 > 0 Then
            m_server = DatabaseHelper.Instance08
            m_databaseDir = m_databaseDir + "$" + DatabaseHelper.Instance08
        End If

        Try
            m_dmoSQLServer = New SQLServerClass
            m_dmoSQLServer.LoginTimeout = 30
        Catch ex1 As Exception
            msg = "Error initialising SQLDMO - " & ex1.Message
            m_dmoSQLServer = Nothing
        End Try

        If Not m_dmoSQLServer Is Nothing Then

            'Attempt to start and connect with Win NT Login from current user
            Try
                m_dmoSQLServer.LoginSecure = True
                ' Start(True, ...) starts the server service if needed and then connects.
                m_dmoSQLServer.Start(True, m_server)
                connected = True
            Catch ex2 As Exception
                msg = "Secure SQL Connection Error: " & ex2.Message
            End Try

            'Attempt to start and connect with SQL Login if not already connected
            If Not connected Then
                Try
                    m_dmoSQLServer.LoginSecure = False
                    m_dmoSQLServer.Start(True, m_server, m_user, m_password)
                    connected = True
                Catch ex2a As Exception
                    msg = "SQL Connection Error: " & ex2a.Message
                End Try
            End If

            'Attempt to connect with Win NT Login from current user if not connected
            If Not connected Then
                Try
                    m_dmoSQLServer.LoginSecure = True
                    m_dmoSQLServer.Connect(m_server)
                    connected = True
                Catch ex3 As Exception
                    msg = "Secure SQL Connection Error: " & ex3.Message
                End Try
            End If

            'Attempt to connect with SQL Login if not connected
            If Not connected Then
                Try
                    m_dmoSQLServer.LoginSecure = False
                    m_dmoSQLServer.Connect(m_server, m_user, m_password)
                    connected = True
                Catch ex4 As Exception
                    msg = "SQL Connection Error: " & ex4.Message
                End Try
            End If

            ' Looking up the catalog confirms that the database exists; the reference is dropped
            ' at once, and a failed lookup counts as a failed connection.
            If connected Then
                Dim SoilMateDB As SQLDMO.Database = Nothing
                Try
                    SoilMateDB = m_dmoSQLServer.Databases.Item(m_catalog)
                Catch ex As Exception
                    msg = "SoilMate Database Error: " & ex.Message
                    connected = False
                Finally
                    SoilMateDB = Nothing
                End Try
            End If

        End If
        ' On any failure the message shows the server and user, and the DMO object is released so
        ' later code sees Nothing.
        If Not connected Then
            MsgBox("Error connecting to SoilMate database." & ControlChars.NewLine & _
                   "Error: " & msg & ControlChars.NewLine & _
                   m_server & ", " & m_user)
            If Not m_dmoSQLServer Is Nothing Then
                m_dmoSQLServer.Close()
                m_dmoSQLServer = Nothing
            End If
        End If
    End Sub

    Private Sub loadBackupDetail()
        lblBackupLocation.Text = "Backup Location: " & m_backupPath
        ' The list view is cleared only after a scan gets through both folder checks, so an early
        ' exit leaves the previous items showing.
        m_backupDetailCollection = New List(Of DatabaseHelper.BackupDetail)
        Dim backupDetail As DatabaseHelper.BackupDetail
        Dim dirInfo As DirectoryInfo = Nothing
        ' A missing folder and a path that cannot be parsed both produce the same warning.
        Try
            dirInfo = New DirectoryInfo(m_backupPath)
            If Not dirInfo.Exists Then dirInfo = Nothing
        Catch ex2 As Exception
            dirInfo = Nothing
        End Try
        If dirInfo Is Nothing Then
            MessageBox.Show("The Backup Location of """ & m_backupPath & """ appears to be invalid - please set Backup Location button", _
                            "Backup Location", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        backupDetail = Nothing

        Dim fileInfos As System.IO.FileInfo() = Nothing
        Try
            ' Only *.smb files directly in the folder are read; subfolders are not searched.
            fileInfos = dirInfo.GetFiles("*.smb")
        Catch ex As Exception
            fileInfos = Nothing
        End Try
        If fileInfos Is Nothing Then
            MessageBox.Show("The Backup Location of """ & m_backupPath & """ appears to be invalid or you have no access - please set Backup Location button", _
                            "Backup Location", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        For Each fileInfo As FileInfo In fileInfos
            Dim ok As Boolean = True
            backupDetail = Nothing

            Try
                ' Files that cannot be opened as zip archives are skipped without a message.
                m_c1ZipFile.Open(fileInfo.FullName)
            Catch
                ok = False
            End Try

            Dim detailTextFilePath As String = m_backupPath & SoilMateBackupDetail
            Dim fs As FileStream = Nothing
            If ok Then
                Try
                    ' Any leftover temporary file is removed first, because extraction writes to a
                    ' fixed name in the backup folder and so needs write access there.
                    deleteFile(detailTextFilePath)
                    m_c1ZipFile.Entries.Extract(SoilMateBackupDetail, detailTextFilePath)
                    fs = New FileStream(detailTextFilePath, FileMode.Open)
                Catch
                    fs = Nothing
                    ok = False
                End Try
            End If

            If Not fs Is Nothing Then
                Try
                    Dim serializer As New XmlSerializer(GetType(DatabaseHelper.BackupDetail))
                    ' An archive whose detail entry is missing or fails to deserialize is left out
                    ' of the list.
                    backupDetail = serializer.Deserialize(fs)
                Catch ex As Exception
                    backupDetail = Nothing
                    ok = False
                End Try
                ' The stream is closed before the temporary file is deleted, since an open handle
                ' would block the delete.
                fs.Close()
                deleteFile(detailTextFilePath)
            End If

            If backupDetail IsNot Nothing Then
                ' filename comes from the archive's actual path rather than from the XML, so a
                ' renamed archive still resolves.
                backupDetail.filename = fileInfo.FullName
                m_backupDetailCollection.Add(backupDetail)
            End If

            ' Close errors are ignored so that one bad archive cannot stop the scan of the rest.
            Try
                m_c1ZipFile.Close()
            Catch
            End Try
        Next
        dirInfo = Nothing

        lvwBackup.Items.Clear()
        For Each backupDetailToAdd As DatabaseHelper.BackupDetail In m_backupDetailCollection
            addItem(backupDetailToAdd)
        Next
    End Sub

    Private Sub addItem(ByVal _backupDetail As DatabaseHelper.BackupDetail)
        ' The item text is the description, and a second column shows the backup date and time.
        Dim lvwItem As ListViewItem = lvwBackup.Items.Add(_backupDetail.description)
        lvwItem.SubItems.Add(_backupDetail.backupDateTime)
        lvwItem.Tag = _backupDetail
    End Sub

    Private Sub m_dmoRestore_PercentComplete(ByVal Message As String, ByVal Percent As Integer)
        pbrBackupRestore.Value = Percent
    End Sub

    Private Sub m_dmoBackup_PercentComplete(ByVal Message As String, ByVal Percent As Integer)
        ' Backup progress fills only half the bar; Percent / 2 is a Double converted with banker's
        ' rounding, so 51 gives 25.5, which becomes 26.
        pbrBackupRestore.Value = Percent / 2
    End Sub

    Private Sub doBackup(ByVal backupName As String, ByVal _backupFullName As String)
        Try
            ' clear SQL pooling first as prevents error
            SqlConnection.ClearAllPools()
            System.Windows.Forms.Application.DoEvents()

            ' Progress is not reported during zipping: the bar jumps to 100 once both entries are
            ' added and is reset to 0 after Close.
            pbrBackupRestore.Value = 0

            'Create backupDetail text file
            Dim backupDetail As New DatabaseHelper.BackupDetail
            backupDetail.description = backupName
            backupDetail.backupDateTime = Now
            ' Every backup is stamped with version 1.
            backupDetail.version = 1

            Dim serializer As New XmlSerializer(GetType(DatabaseHelper.BackupDetail))
            Dim ms As New MemoryStream()
            serializer.Serialize(ms, backupDetail)
            ' Rewinds the stream so the zip entry is read from the beginning of the serialized
            ' XML.
            ms.Seek(0, SeekOrigin.Begin)

            'Zip up mdf file and backupDetail text file
            Me.Cursor = Cursors.WaitCursor
            ' Starts a new archive at the full path chosen in frmBackupName.
            m_c1ZipFile.Create(_backupFullName)
            m_c1ZipFile.Entries.Add(DatabaseHelper.DatabaseFile)
            ' The detail is stored under the fixed entry name that loadBackupDetail extracts.
            m_c1ZipFile.Entries.Add(ms, SoilMateBackupDetail)
            pbrBackupRestore.Value = 100
            m_c1ZipFile.Close()
            pbrBackupRestore.Value = 0
            Me.Cursor = Cursors.Default

            'Load list of backups
            loadBackupDetail()

            ' Reached only after the archive is closed and the list has been rescanned to include
            ' the new backup.
            MessageBox.Show("SoilMate database backup succeeded.", "Fieldstone SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Releases the archive when an entry could not be added.
            Try
                m_c1ZipFile.Close()
            Catch
            End Try
            MessageBox.Show("Unhandled Backup Error - " & ex.ToString, "Fieldstone SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub doRestore()
        If lvwBackup.SelectedItems.Count = 0 Then
            MessageBox.Show("Select backup from list to Restore from", "Fieldstone SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The Tag supplies the archive path recorded during the scan.
        Dim backupDetail As DatabaseHelper.BackupDetail = lvwBackup.SelectedItems(0).Tag

        If MessageBox.Show("Are you sure you wish to restore """ & backupDetail.description & """?", "Fieldstone SoilMate", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        pbrBackupRestore.Visible = True
        pbrBackupRestore.Value = 0
        Dim dbHelper As New DatabaseHelper
        ' A new helper is created on each restore, so the handler is attached to that helper
        ' instance only.
        AddHandler dbHelper.RestorePercentageComplete, AddressOf RestorePercentageComplete
        ' RestoreDatabase receives this form, the archive path and the shared zip object; the
        ' progress bar is hidden only when it returns True and otherwise stays visible.
        If dbHelper.RestoreDatabase(Me, backupDetail.filename, m_c1ZipFile) Then
            MessageBox.Show("SoilMate database restore succeeded.", "Fieldstone SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Information)
            pbrBackupRestore.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Every error is swallowed, and deleting a file that does not exist does nothing, so callers
    ''' must check the result themselves if it matters.
    ''' </summary>
    Private Sub deleteFile(ByVal fileToDelete As String)
        Dim fi As FileInfo
        Try
            fi = New FileInfo(fileToDelete)
            fi.Delete()
        Catch
            fi = Nothing
        End Try
    End Sub


    Private Sub cmdBackupLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBackupLocation.Click
        setBackupLocation()
    End Sub

    ''' <summary>
    ''' Returns True when the folder exists; otherwise warns and returns whether the user picked a
    ''' new folder.
    ''' </summary>
    Private Function checkBackupLocation() As Boolean
        If Not System.IO.Directory.Exists(m_backupPath) Then
            MsgBox("Backup Location is invalid (" & m_backupPath & ")- please select a new Backup Location", MsgBoxStyle.Exclamation)
            Return setBackupLocation()
        End If
        Return True
    End Function


    ''' <summary>
    ''' Returns True only when the user confirms a folder. The choice is normalized to end in a
    ''' backslash, saved under the same setting read at load and rescanned immediately.
    ''' </summary>
    Private Function setBackupLocation() As Boolean
        Dim fbdBrowser As New FolderBrowserDialog()
        With fbdBrowser
            .Description = "Change Backup Directory from " & m_backupPath
            .RootFolder = Environment.SpecialFolder.MyComputer
            .SelectedPath = m_backupPath
            .ShowNewFolderButton = True

            'Get The User's Choice
            Dim dlgResult As DialogResult = .ShowDialog()
            ' SelectedPath is read before the dialog is disposed.
            Dim folderPath As String = .SelectedPath
            .Dispose()
            fbdBrowser = Nothing
            'Check What The User Chose
            If dlgResult = DialogResult.OK Then
                If Not folderPath.EndsWith("\") Then folderPath += "\"
                'Reflect The User's Choice
                m_backupPath = folderPath
                SaveSetting(System.Windows.Forms.Application.ProductName, "System", "BackupPath", m_backupPath)
                loadBackupDetail()
                Return True
            End If
        End With
        Return False
    End Function

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        loadBackupDetail()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Refresh and DoEvents make the bar repaint and process pending messages each time the helper
    ''' reports progress.
    ''' </summary>
    Private Sub RestorePercentageComplete(ByVal Percentage As Integer)
        pbrBackupRestore.Value = Percentage
        pbrBackupRestore.Refresh()
        Windows.Forms.Application.DoEvents()
    End Sub

End Class

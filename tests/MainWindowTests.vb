Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Xml.Serialization
Imports C1.C1Zip

' Runs under MONO_IOMAP=all, as the program does: the database file C:\SoilMate\Database\SoilMate.mdf
' then lies below the current directory, which each test points at a folder of its own.
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder, named by a GUID in "N" form (hex digits without dashes),
    ''' so tests never share files; Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), "soilmate-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_backupFolder As String = Path.Combine(m_folder, "backups")
    ''' <summary>
    ''' Path.Combine keeps "C:/..." as a relative part when it is not a root, so the file lies below
    ''' m_folder where the program finds it once the current directory is m_folder.
    ''' </summary>
    Private ReadOnly m_databaseFile As String = Path.Combine(m_folder, "C:/SoilMate/Database/SoilMate.mdf")
    ''' <summary>
    ''' Captured before the constructor changes the current directory, so Dispose can put it back.
    ''' </summary>
    Private ReadOnly m_oldDirectory As String = Environment.CurrentDirectory
    Private ReadOnly m_forms As New List(Of Form)
    ' frmMain keeps its folder under its own product name; the one saved before the test is put back after it.
    Private ReadOnly m_product As String = GetType(frmMain).Assembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product
    ''' <summary>
    ''' Read before the constructor overwrites the setting; GetSetting gives "" when none exists,
    ''' which Dispose treats as a setting to delete rather than restore.
    ''' </summary>
    Private ReadOnly m_savedBackupPath As String = GetSetting(m_product, "System", "BackupPath")

    ''' <summary>
    ''' Folders and the three-byte database file must exist before any frmMain opens. The bytes {1,
    ''' 2, 3} are what a backup must copy and what tests that change nothing expect to find
    ''' afterwards.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_backupFolder)
        Directory.CreateDirectory(Path.GetDirectoryName(m_databaseFile))
        File.WriteAllBytes(m_databaseFile, New Byte() {1, 2, 3})
        Environment.CurrentDirectory = m_folder
        SaveSetting(m_product, "System", "BackupPath", m_backupFolder)
    End Sub

    ''' <summary>
    ''' Forms go first so none holds files when the folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In m_forms
            form.Dispose()
        Next
        Environment.CurrentDirectory = m_oldDirectory
        If m_savedBackupPath = "" Then
            DeleteSetting(m_product, "System", "BackupPath")
        Else
            SaveSetting(m_product, "System", "BackupPath", m_savedBackupPath)
        End If
        Directory.Delete(m_folder, True)
    End Sub

    ''' <summary>Writes an archive as a backup of the program would hold it; no detail entry when description is Nothing.</summary>
    Private Function WriteArchive(ByVal name As String, ByVal description As String, ByVal version As Integer, ByVal entryName As String, ByVal content As Byte()) As String
        ' Archives are built with ZipArchive directly rather than through the program, so a test
        ' can set any version, entry name or content and can leave out the detail.
        Dim fileName As String = Path.Combine(m_backupFolder, name & ".smb")
        ' The archive's central directory is written only when this Using ends, so the file is
        ' readable as a zip only after it.
        Using archive As New ZipArchive(New FileStream(fileName, FileMode.Create), ZipArchiveMode.Create)
            If description IsNot Nothing Then
                Using detailStream As Stream = archive.CreateEntry(DatabaseHelper.SoilMateBackupDetail).Open()
                    ' As the tests use it, version 1 holds the database file itself, version 0 an
                    ' SQL backup restored through the server, and version 2 is refused.
                    Dim detail As New DatabaseHelper.BackupDetail With {.description = description, .version = version, .backupDateTime = Now}
                    Dim serializer As New XmlSerializer(GetType(DatabaseHelper.BackupDetail))
                    serializer.Serialize(detailStream, detail)
                End Using
            End If
            Using entryStream As Stream = archive.CreateEntry(entryName).Open()
                entryStream.Write(content, 0, content.Length)
            End Using
        End Using
        Return fileName
    End Function

    Private Function OpenMain() As frmMain
        ' The form is recorded for disposal. DoEvents runs the queued start-up messages so the
        ' backup list is filled before the test reads it.
        Dim main As New frmMain()
        m_forms.Add(main)
        main.Show()
        Application.DoEvents()
        Return main
    End Function

    Private Shared Function Listed(ByVal main As frmMain) As String()
        ' Row texts are the descriptions from the archives' details, not file names.
        Return main.lvwBackup.Items.Cast(Of ListViewItem)().Select(Function(item) item.Text).ToArray()
    End Function

    ''' <summary>
    ''' Clicks the button and answers each dialog it opens, in turn, as a user would: a message box by
    ''' the button of that text, the name dialog by typing the answer and pressing OK (or Cancel), the
    ''' folder dialog by choosing the answer's folder and pressing OK. Returns each dialog's text: the
    ''' message, or the name the name dialog offered.
    ''' </summary>
    Private Shared Function ClickAnswering(ByVal button As Button, ByVal ParamArray answers As String()) As List(Of String)
        Dim seen As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        Dim lastAnswered As Form = Nothing
        ' PerformClick blocks inside each modal dialog's loop, but that loop still dispatches this
        ' UI-thread timer's ticks, so the handler can answer dialogs while the click is in
        ' progress.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                ' The newest visible form other than the button's own form is taken as the open
                ' dialog.
                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f IsNot button.FindForm())
                ' A dialog still closing is not answered twice. A later dialog of the same kind is
                ' a new instance, so it is answered.
                If dialog Is Nothing OrElse dialog Is lastAnswered Then Exit Sub
                lastAnswered = dialog
                ' Dialogs beyond the given answers get "Cancel", so the click still returns;
                ' Assert.Empty below fails when answers are left over.
                Dim answer As String = If(pending.Count > 0, pending.Dequeue(), "Cancel")
                Dim buttons = dialog.Controls.OfType(Of Button)()
                ' The & mnemonic marker is stripped, so "&Yes" matches "Yes".
                Dim press As Button = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                ' Dialog kinds are told apart by private fields of the framework's dialog forms. A
                ' dialog with neither field and no text box is only pressed or closed.
                Dim messageField As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim nameBox As TextBox = dialog.Controls.OfType(Of TextBox)().FirstOrDefault()
                Dim folderDialog As FieldInfo = dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)
                If messageField IsNot Nothing Then
                    seen.Add(CStr(messageField.GetValue(dialog)))
                ElseIf nameBox IsNot Nothing Then
                    ' The name is recorded before any typing, so seen holds the name the dialog
                    ' offered, such as "SoilMate backup on ...".
                    seen.Add(nameBox.Text)
                    ' An answer that names no button is typed in and OK is pressed below. An
                    ' answer such as "Cancel" presses that button and leaves the text alone.
                    If press Is Nothing Then nameBox.Text = answer
                ElseIf folderDialog IsNot Nothing Then
                    ' The answer is a folder path set on the owning FolderBrowserDialog before OK
                    ' is pressed.
                    CType(folderDialog.GetValue(dialog), FolderBrowserDialog).SelectedPath = answer
                End If
                If press Is Nothing Then press = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = "OK")
                If press Is Nothing Then
                    ' BeginInvoke posts the close or click so it runs in the dialog's own loop
                    ' after this tick returns, not nested inside Tick.
                    dialog.BeginInvoke(New MethodInvoker(AddressOf dialog.Close))
                Else
                    dialog.BeginInvoke(New MethodInvoker(AddressOf press.PerformClick))
                End If
            End Sub
        timer.Start()
        button.PerformClick()
        timer.Stop()
        timer.Dispose()
        Assert.Empty(pending)
        Return seen
    End Function

    <Fact>
    Public Sub StartListsEveryBackupArchiveAndLeavesOutOthers()
        ' Sorting in the assert makes the check independent of the order files are listed; the
        ' archive without detail and the non-zip file must be absent.
        WriteArchive("one", "first backup", 1, "SoilMate.mdf", New Byte() {1})
        WriteArchive("two", "second backup", 1, "SoilMate.mdf", New Byte() {2})
        WriteArchive("nodetail", Nothing, 1, "SoilMate.mdf", New Byte() {3})
        File.WriteAllText(Path.Combine(m_backupFolder, "notazip.smb"), "not a zip")

        Dim main As frmMain = OpenMain()

        Assert.Equal({"first backup", "second backup"}, Listed(main).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub BackupWritesTheDatabaseFileAndItsDetailAndListsIt()
        Dim main As frmMain = OpenMain()

        ' Dialogs in turn: the name dialog (typed "Weekly", OK), then the success message (OK).
        ' seen(0) is the offered default name.
        Dim seen = ClickAnswering(main.cmdBackup, "Weekly", "OK")

        Assert.StartsWith("SoilMate backup on ", seen(0))
        Assert.Equal("SoilMate database backup succeeded.", seen(1))
        Dim archive As String = Path.Combine(m_backupFolder, "Weekly.smb")
        Assert.Equal(New Byte() {1, 2, 3}, ReadEntry(archive, "SoilMate.mdf"))
        Dim detail As DatabaseHelper.BackupDetail = New XmlSerializer(GetType(DatabaseHelper.BackupDetail)).Deserialize(New MemoryStream(ReadEntry(archive, DatabaseHelper.SoilMateBackupDetail)))
        Assert.Equal(1, detail.version)
        Assert.Equal("Weekly", detail.description)
        Assert.Equal({"Weekly"}, Listed(main))
    End Sub

    <Fact>
    Public Sub RestoreOfVersionOneWritesTheDatabaseFileBack()
        WriteArchive("saved", "saved", 1, "SoilMate.mdf", New Byte() {7, 8, 9})
        ' The database file is overwritten first, so finding {7, 8, 9} afterwards proves the
        ' restore wrote it.
        File.WriteAllBytes(m_databaseFile, New Byte() {0})
        Dim main As frmMain = OpenMain()
        ' The folder holds one archive, so row 0 is "saved".
        main.lvwBackup.Items(0).Selected = True

        Dim seen = ClickAnswering(main.cmdRestore, "Yes", "OK")

        Assert.Equal({"Are you sure you wish to restore ""saved""?", "SoilMate database restore succeeded."}, seen)
        Assert.Equal(New Byte() {7, 8, 9}, File.ReadAllBytes(m_databaseFile))
    End Sub

    <Fact>
    Public Sub RestoreOfVersionZeroRestoresThroughTheServer()
        ' 1000 bytes cycling 0 to 255. The server restore writes the data file in tenths of 100
        ' bytes each (1000 * 10 \ 100), so the whole content must come back in order and the
        ' progress bar must end at 100.
        Dim sqlBackup As Byte() = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 256)).ToArray()
        WriteArchive("sql", "sql backup", 0, DatabaseHelper.SoilMateSQLBackupFile, sqlBackup)
        Dim main As frmMain = OpenMain()
        main.lvwBackup.Items(0).Selected = True

        Dim seen = ClickAnswering(main.cmdRestore, "Yes", "OK")

        Assert.Equal("SoilMate database restore succeeded.", seen(1))
        Assert.Equal(sqlBackup, File.ReadAllBytes(m_databaseFile))
        ' The restore also creates the log file next to the data file.
        Assert.True(File.Exists(Path.Combine(m_folder, "C:/SoilMate/Database/SoilMate_Log.ldf")))
        Assert.Equal(100, main.pbrBackupRestore.Value)
        ' No copy of the SQL backup file may remain in the application folder after the restore.
        Assert.False(File.Exists(DatabaseHelper.ApplicationPath() & DatabaseHelper.SoilMateSQLBackupFile))
    End Sub

    <Fact>
    Public Sub DeleteBackupRemovesTheArchiveAndItsRow()
        Dim archive As String = WriteArchive("old", "old", 1, "SoilMate.mdf", New Byte() {1})
        Dim main As frmMain = OpenMain()
        main.lvwBackup.Items(0).Selected = True

        Dim seen = ClickAnswering(main.cmdDeleteBackup, "Yes")

        Assert.Equal({"Are you sure you wish to delete SoilMate backup 'old'?"}, seen)
        Assert.False(File.Exists(archive))
        Assert.Empty(Listed(main))
    End Sub

    <Fact>
    Public Sub BackupLocationListsTheChosenFolderRefreshFindsNewArchivesAndTheNextStartKeepsIt()
        Dim main As frmMain = OpenMain()
        ' The archive is written to the old folder and then moved, so it can only be listed once
        ' the chosen folder is in use.
        WriteArchive("moved", "moved", 1, "SoilMate.mdf", New Byte() {1})
        Dim chosen As String = Path.Combine(m_folder, "chosen")
        Directory.CreateDirectory(chosen)
        File.Move(Path.Combine(m_backupFolder, "moved.smb"), Path.Combine(chosen, "moved.smb"))

        ClickAnswering(main.cmdBackupLocation, chosen)
        Assert.Equal({"moved"}, Listed(main))

        ' The copy has the same description, "moved", so the count is checked rather than the
        ' names.
        File.Copy(Path.Combine(chosen, "moved.smb"), Path.Combine(chosen, "copied.smb"))
        ClickAnswering(main.cmdRefresh)
        Assert.Equal(2, Listed(main).Length)

        ' A new form reads the saved backup path and must list the chosen folder's two archives.
        Assert.Equal(2, Listed(OpenMain()).Length)
    End Sub

    <Fact>
    Public Sub NameDialogRefusesBlankAndPathNamesAndAsksBeforeOverwriting()
        Dim existing As String = WriteArchive("Weekly", "Weekly", 1, "SoilMate.mdf", New Byte() {5})
        Dim main As frmMain = OpenMain()

        ' Seven dialogs: name " " then OK on the blank-name message; name "a/b" then OK on the
        ' bad-character message; name "Weekly" then No on the overwrite question; finally Cancel
        ' on the name dialog. The even indexes are the offered names.
        Dim seen = ClickAnswering(main.cmdBackup, " ", "OK", "a/b", "OK", "Weekly", "No", "Cancel")

        Assert.Equal("A Backup Name must be entered", seen(1))
        Assert.StartsWith("Invalid backup name - Name cannot contain any of the following characters", seen(3))
        Assert.Equal("Backup file already exists.  Do you wish to overwrite the existing backup file?", seen(5))
        Assert.Equal(7, seen.Count)
        ' Answering No must leave the existing archive's content unchanged.
        Assert.Equal(New Byte() {5}, ReadEntry(existing, "SoilMate.mdf"))
    End Sub

    <Fact>
    Public Sub RestoreAndDeleteWithNothingSelectedShowTheirMessagesAndChangeNothing()
        Dim archive As String = WriteArchive("kept", "kept", 1, "SoilMate.mdf", New Byte() {9})
        Dim main As frmMain = OpenMain()

        ' No row is selected, so each button shows only its message.
        Assert.Equal({"Select backup from list to Restore from"}, ClickAnswering(main.cmdRestore, "OK"))
        Assert.Equal({"Select backup to restore"}, ClickAnswering(main.cmdDeleteBackup, "OK"))

        Assert.True(File.Exists(archive))
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(m_databaseFile))
        Assert.Equal({"kept"}, Listed(main))
    End Sub

    <Fact>
    Public Sub RestoreDatabaseAndGetBackupDetailRefuseArchivesTheyCannotUse()
        Dim helper As New DatabaseHelper()
        Dim notZip As String = Path.Combine(m_backupFolder, "notazip.smb")
        File.WriteAllText(notZip, "not a zip")

        ' RestoreDatabase is called directly with Nothing as its first argument. A missing
        ' archive, one without a detail and one of version 2 must each return False.
        Assert.False(helper.RestoreDatabase(Nothing, Path.Combine(m_backupFolder, "missing.smb"), New C1ZipFile()))
        Assert.False(helper.RestoreDatabase(Nothing, WriteArchive("nodetail", Nothing, 1, "SoilMate.mdf", New Byte() {4}), New C1ZipFile()))
        Assert.False(helper.RestoreDatabase(Nothing, WriteArchive("future", "future", 2, "SoilMate.mdf", New Byte() {4}), New C1ZipFile()))
        Assert.Null(DatabaseHelper.GetBackupDetail(notZip))
        ' None of those failed restores may touch the database file.
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(m_databaseFile))
    End Sub

    Private Shared Function ReadEntry(ByVal archiveFile As String, ByVal entryName As String) As Byte()
        ' The Using blocks dispose in reverse order after data.ToArray has been taken, so the
        ' returned bytes outlive the streams.
        Using archive As New ZipArchive(File.OpenRead(archiveFile)), data As New MemoryStream(), entry As Stream = archive.GetEntry(entryName).Open()
            entry.CopyTo(data)
            Return data.ToArray()
        End Using
    End Function

End Class

' Restores the application's SQL Server database from a zip backup, plus shared helpers for
' deleting files, locating the backup folder and reading a backup's description. RestoreDatabase
' first reads the backup's XML detail entry through GetBackupDetail, then branches on its version.
' Version 0 extracts a SQL Server backup and restores it through SMO, relocating the files to the
' fixed data and log paths. Version 1 extracts the data file itself and attaches it. Both paths
' detach the database at the end, so the restored files stay on disk unattached, and version 0
' progress is forwarded through RestorePercentageComplete.
Imports System.Reflection
Imports System
Imports System.IO
Imports System.Configuration
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports C1.C1Zip

Public Class DatabaseHelper
  ''' <summary>
  ''' Name of the zip entry holding the XML-serialized BackupDetail; a zip without it is not
  ''' accepted as a backup.
  ''' </summary>
  Public Const SoilMateBackupDetail As String = "SoilMateBackupDetail.txt"
  ''' <summary>
  ''' Serves both as the zip entry name of a version 0 SQL backup and as the name it is extracted to
  ''' under ApplicationPath.
  ''' </summary>
  Public Const SoilMateSQLBackupFile As String = "SoilMateBackup"
  ''' <summary>
  ''' Version 0 relocates the restored data file here; version 1 extracts the data file straight to
  ''' this path.
  ''' </summary>
  Public Const DatabaseFile As String = "C:\SoilMate\Database\SoilMate.mdf"
  Public Const DatabaseLogFile As String = "C:\SoilMate\Database\SoilMate_Log.ldf"

  ''' <summary>
  ''' Clears attributes first so a read-only file can still be deleted. Every exception from either
  ''' step is swallowed, so callers cannot tell whether the file is gone; a missing file is a no-op.
  ''' </summary>
  Public Shared Sub DeleteFile(ByVal FileToDelete As String)
    If File.Exists(FileToDelete) Then
      Try
        File.SetAttributes(FileToDelete, FileAttributes.Normal)
      Catch exp As System.Exception
      End Try

      Try
        File.Delete(FileToDelete)
      Catch exp As System.Exception
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Kept in the per-user settings used by VB's GetSetting/SaveSetting. The result always ends with
  ''' a backslash, and an empty or unset value falls back to the executable's folder, e.g.
  ''' "D:\Backups" becomes "D:\Backups\".
  ''' </summary>
  Public Shared Property BackupLocation() As String
    Get
      Dim backupPath As String

      backupPath = GetSetting("Back Paddock SoilMate", "System", "BackupPath", "") & ""
      If backupPath = "" Then
        backupPath = ApplicationPath()
      End If

      If Not backupPath.EndsWith("\") Then
        backupPath &= "\"
      End If

      Return backupPath
    End Get
    Set(ByVal value As String)
      ' Stored exactly as given; the trailing backslash is only added on read.
      SaveSetting("Back Paddock SoilMate", "System", "BackupPath", value)
    End Set
  End Property

  ''' <summary>
  ''' XmlSerializer maps these public fields to XML elements; version picks the restore path (0 SQL
  ''' backup, 1 raw data file, anything else rejected).
  ''' </summary>
  Public Class BackupDetail
    Public description As String
    Public backupDateTime As DateTime
    Public filename As String
    Public version As Integer
  End Class

  ''' <summary>
  ''' Returns Nothing instead of throwing when the file is missing, is not a readable zip, lacks the
  ''' detail entry or holds XML that will not deserialize. The outer Finally closes the zip on every
  ''' path, including the early returns.
  ''' </summary>
  Public Shared Function GetBackupDetail(ByVal BackupFileName As String) As BackupDetail

    Dim backupZipFile As New C1ZipFile
    Dim backupDetailSerializer As XmlSerializer
    Dim backupDetailResult As BackupDetail
    Dim backupDetailEntry As C1ZipEntry

    Try

      If Not File.Exists(BackupFileName) Then
        Return Nothing
      End If

      Try
        backupZipFile.Open(BackupFileName)
      Catch
        Return Nothing
      End Try

      If Not backupZipFile.Entries.Contains(SoilMateBackupDetail) Then
        Return Nothing
      End If

      backupDetailEntry = backupZipFile.Entries(SoilMateBackupDetail)

      Try
        backupDetailSerializer = New XmlSerializer(GetType(BackupDetail))
        Using reader As Stream = backupDetailEntry.OpenReader
          backupDetailResult = CType(backupDetailSerializer.Deserialize(reader), BackupDetail)
        End Using

      Catch exp As System.Exception

        Return Nothing
      End Try
      Return backupDetailResult

    Finally
      backupZipFile.Close()
    End Try
  End Function

  ''' <summary>
  ''' Folder of the executing assembly with a trailing backslash; it is the default backup folder
  ''' and the scratch location for the extracted SQL backup.
  ''' </summary>
  Public Shared Function ApplicationPath() As String
    Dim PathName As String = ""

    Dim ourAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
    PathName = IO.Path.GetDirectoryName(ourAssembly.Location)
    If Not PathName.EndsWith("\") Then
      PathName &= "\"
    End If
    ourAssembly = Nothing

    Return PathName
  End Function

  ''' <summary>
  ''' Appending "" turns a missing setting into an empty string rather than Nothing.
  ''' </summary>
  Public Shared ReadOnly Property Instance08() As String
    Get
      Return ConfigurationManager.AppSettings("Instance08") & ""
    End Get
  End Property

  Public Shared ReadOnly Property Catalog() As String
    Get
      Return ConfigurationManager.AppSettings("Catalog") & ""
    End Get
  End Property

  ''' <summary>
  ''' Raised only during a version 0 restore, and only for handlers attached to the instance whose
  ''' RestoreDatabase is running.
  ''' </summary>
  Public Event RestorePercentageComplete(ByVal Percentage As Int32)

  Private Sub RestorePercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
    RaiseEvent RestorePercentageComplete(e.Percent)
  End Sub

  ''' <summary>
  ''' Opens and closes the caller's C1ZipFile itself, and owner parents any error box. Returns False
  ''' when the backup is missing, its detail is unreadable or its version is unknown.
  ''' </summary>
  Public Function RestoreDatabase(ByVal owner As IWin32Window, ByVal BackupFileName As String, ByVal C1ZipFile As C1ZipFile) As Boolean
    Dim databaseBackupFileName As String

    databaseBackupFileName = ApplicationPath() & SoilMateSQLBackupFile
    ' Removes a stale extracted copy first so a leftover file is never restored.
    DeleteFile(databaseBackupFileName)

    If Not File.Exists(BackupFileName) Then
      Return False
    End If

    Dim detail As BackupDetail
    detail = GetBackupDetail(BackupFileName)

    If detail Is Nothing Then
      Return False
    End If

    Select Case detail.version
      Case 0
        Try
          C1ZipFile.Open(BackupFileName)
          C1ZipFile.Entries.Extract(SoilMateSQLBackupFile, databaseBackupFileName)
          C1ZipFile.Close()

        Catch exp As System.Exception
          Try
            C1ZipFile.Close()
          Catch
          End Try
          MessageBox.Show(owner, "Unable to extract SoilMate backup file from backup." & ControlChars.CrLf & "Error: " & exp.Message, "Fernhill SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          Return False
        End Try

        ' Old data and log files are removed so the restore can create them at the fixed paths.
        DeleteFile(DatabaseFile)
        DeleteFile(DatabaseLogFile)

        Dim smoServer As Server = Nothing

        Try
          Dim servCon As New ServerConnection
          servCon.LoginSecure = False
          servCon.Login = "sa"
          servCon.Password = "<sa-password>"
          servCon.ServerInstance = Instance08

          smoServer = New Server(servCon)
          smoServer.ConnectionContext.Connect()

          ' A "Restore" database left by an earlier run is detached so the name is free.
          If smoServer.Databases("Restore") Is Nothing = False Then
            smoServer.DetachDatabase("Restore", True, True)
          End If

          ' Drops are best effort; the database may be attached under its file path or by name,
          ' and a failure such as absence is ignored.
          Try
            smoServer.Databases("[C:\SOILMATE\DATABASE\SOILMATE.MDF]").Drop()
          Catch exp As System.Exception

          End Try

          Try
            smoServer.Databases("SOILMATE").Drop()
          Catch exp As System.Exception

          End Try

          Dim restoreDB As Microsoft.SqlServer.Management.Smo.Restore
          restoreDB = New Microsoft.SqlServer.Management.Smo.Restore
          AddHandler restoreDB.PercentComplete, AddressOf RestorePercentComplete

          restoreDB.Devices.AddDevice(databaseBackupFileName, DeviceType.File)
          restoreDB.Database = "Restore"
          restoreDB.Action = RestoreActionType.Database

          'Restoring to a different PC with different drive letters.
          restoreDB.RelocateFiles.Add(New RelocateFile(Catalog & "_Data", DatabaseFile))
          ' Logical names come from Catalog, e.g. "X" gives "X_Data" and "X_Log", and must match
          ' those inside the backup for the relocation to apply.
          restoreDB.RelocateFiles.Add(New RelocateFile(Catalog & "_Log", DatabaseLogFile))

          restoreDB.SqlRestore(smoServer)
          ' Refreshed so the check below sees the newly restored database.
          smoServer.Databases.Refresh()

          ' If the database is not found, control falls through to the final Return False.
          If smoServer.Databases("Restore") Is Nothing = False Then
            smoServer.DetachDatabase("Restore", True, True)
            Return True
          End If

        Catch e As System.Exception
          MessageBox.Show(owner, "Restore Failed " & e.ToString, "Fernhill SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Finally
          If smoServer Is Nothing = False AndAlso smoServer.ConnectionContext.IsOpen Then
            smoServer.ConnectionContext.Disconnect()
          End If
          smoServer = Nothing

          ' The extracted backup is removed whether the restore succeeded or failed.
          DeleteFile(databaseBackupFileName)
        End Try

      Case 1
        Dim smoServer As Server = Nothing
        Try
          C1ZipFile.Open(BackupFileName)
          C1ZipFile.Entries.Extract("SoilMate.mdf", DatabaseFile)
          C1ZipFile.Close()
          ' The attach below lists only the data file, so the old log is removed first.
          DeleteFile(DatabaseLogFile)

          Dim servCon As New ServerConnection
          servCon.LoginSecure = False
          servCon.Login = "sa"
          servCon.Password = "<sa-password>"
          servCon.ServerInstance = Instance08

          smoServer = New Server(servCon)
          smoServer.ConnectionContext.Connect()

          Dim files As New System.Collections.Specialized.StringCollection()
          files.Add(DatabaseFile)
          ' Attaching then detaching leaves the file detached, as after a version 0 restore; any
          ' attach failure lands in the Catch.
          smoServer.AttachDatabase("SoilMate", files)

          smoServer.Databases.Refresh()
          If smoServer.Databases("SoilMate") Is Nothing = False Then
            smoServer.DetachDatabase("SoilMate", True, True)
            Return True
          End If

          Return True
        Catch exp As System.Exception
          Try
            C1ZipFile.Close()
          Catch
          End Try
          MessageBox.Show(owner, "Unable to extract SoilMate backup file from backup." & vbNewLine & "Error: " & exp.Message, "Fernhill SoilMate", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          Return False
        Finally
          If smoServer Is Nothing = False AndAlso smoServer.ConnectionContext.IsOpen Then
            smoServer.ConnectionContext.Disconnect()
          End If
        End Try
      ' Unknown versions are rejected without touching the database files.
      Case Else
        Return False
    End Select

    Return False
  End Function

End Class

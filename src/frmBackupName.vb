' Asks the user for a backup name, prefilling a timestamped default and rejecting blank names or
' names containing path or invalid file-name characters. It builds the full path as the backup
' folder plus the name plus ".smb", and asks before overwriting an existing file. Only a confirmed
' OK fills BackupName and BackupFullName; otherwise both stay empty.
Option Explicit On 

Imports System.IO

Public Class frmBackupName

    Private m_backupName As String = ""
    Private m_backupFullName As String = ""
    ''' <summary>
    ''' The folder is joined to the name with no separator added, so it must already end with one.
    ''' </summary>
    Private m_backupPath As String
    ''' <summary>
    ''' This is filled in the Load handler, which must run before cmdOK_Click checks names against
    ''' it.
    ''' </summary>
    Private m_invalidChars As String

    Public Sub New(ByVal BackupPath As String)

        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_backupPath = BackupPath

    End Sub

    Public ReadOnly Property BackupName() As String
        Get
            Return m_backupName
        End Get
    End Property

    Public ReadOnly Property BackupFullName() As String
        Get
            Return m_backupFullName
        End Get
    End Property

    '-----------------------------------------------------------------------
    Private Sub frmBackupName_Load(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles MyBase.Load
        '-----------------------------------------------------------------------
        Dim anInvalidChar As Char

        ' The time parts are separated by spaces rather than colons, so the default name passes
        ' the character check.
        txtBackupName.Text = "SoilMate backup on " & Format(Now, "d MMMM yyyy HH mm ss")

        ' Get invalid file name characters
        ' Add in the possible path characters
        m_invalidChars = Path.AltDirectorySeparatorChar & _
                         Path.DirectorySeparatorChar & _
                         Path.PathSeparator & _
                         Path.VolumeSeparatorChar
        For Each anInvalidChar In Path.GetInvalidFileNameChars()
            m_invalidChars &= anInvalidChar
        Next

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim backupFullName As String
        Dim BackupName As String = txtBackupName.Text

        If BackupName.Trim.Length = 0 Then
            MsgBox("A Backup Name must be entered", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        'CHECK IF BackupName CONTAINS ANY OF m_invalidChars
        ' GetFileName() returns filename instead if full backupname provided
        If BackupName.IndexOfAny(m_invalidChars.ToCharArray()) >= 0 OrElse BackupName <> Path.GetFileName(BackupName) Then
            MsgBox("Invalid backup name - Name cannot contain any of the following characters " & _
                   Me.m_invalidChars, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        backupFullName = m_backupPath & BackupName & ".smb"
        If File.Exists(backupFullName) Then
            ' No is the default button; answering No leaves the dialog open with nothing stored.
            If MsgBox("Backup file already exists.  Do you wish to overwrite the existing backup file?", _
                       MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If
        m_backupName = BackupName
        m_backupFullName = backupFullName
        ' Setting DialogResult on a modal form closes it and returns OK to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class

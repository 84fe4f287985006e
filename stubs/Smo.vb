' Stand-in for SQL Server Management Objects (SMO) and the SQL Server behind them, which can't run
' here. It has only what DatabaseHelper.RestoreDatabase calls. The stand-in server keeps the
' databases it holds (name and files) for the life of the process and does the file work for real.
Imports System.Collections.Specialized

Namespace Microsoft.SqlServer.Management.Common

    Public Class ServerConnection
        Public Property LoginSecure As Boolean = True
        Public Property Login As String
        Public Property Password As String
        Public Property ServerInstance As String
        Private m_isOpen As Boolean

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return m_isOpen
            End Get
        End Property

        Public Sub Connect()
            m_isOpen = True
        End Sub

        Public Sub Disconnect()
            m_isOpen = False
        End Sub
    End Class

End Namespace

Namespace Microsoft.SqlServer.Management.Smo

    Public Class Server
        ' The databases the stand-in server holds, by name compared without case.
        Friend Shared ReadOnly Held As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property ConnectionContext As Common.ServerConnection
        Public ReadOnly Property Databases As New DatabaseCollection()

        Public Sub New(ByVal connection As Common.ServerConnection)
            ConnectionContext = connection
        End Sub

        ''' <summary>Lets go of the database and leaves its files.</summary>
        Public Sub DetachDatabase(ByVal name As String, ByVal updateStatistics As Boolean, ByVal removeFulltextIndexFile As Boolean)
            Held.Remove(name)
        End Sub

        ''' <summary>Holds the database made of files; fails when one of them can't be opened.</summary>
        Public Sub AttachDatabase(ByVal name As String, ByVal files As StringCollection)
            For Each file As String In files
                Using New FileStream(file, FileMode.Open, FileAccess.Read)
                End Using
            Next
            Held(name) = New Database(name, files.Cast(Of String)())
        End Sub
    End Class

    Public Class DatabaseCollection
        ''' <summary>The held database of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Database
            Get
                Dim found As Database = Nothing
                Server.Held.TryGetValue(name, found)
                Return found
            End Get
        End Property

        ''' <summary>The collection reads the server's databases directly, so there is nothing to reload.</summary>
        Public Sub Refresh()
        End Sub
    End Class

    Public Class Database
        Private ReadOnly m_name As String
        Private ReadOnly m_files As List(Of String)

        Friend Sub New(ByVal name As String, ByVal files As IEnumerable(Of String))
            m_name = name
            m_files = New List(Of String)(files)
        End Sub

        ''' <summary>Lets go of the database and deletes its files.</summary>
        Public Sub Drop()
            Server.Held.Remove(m_name)
            For Each file As String In m_files
                IO.File.Delete(file)
            Next
        End Sub
    End Class

    Public Enum DeviceType
        File
    End Enum

    Public Enum RestoreActionType
        Database
    End Enum

    Public Class BackupDeviceList
        Inherits List(Of String)

        Public Sub AddDevice(ByVal name As String, ByVal type As DeviceType)
            Add(name)
        End Sub
    End Class

    Public Class RelocateFile
        Public ReadOnly LogicalFileName As String
        Public ReadOnly PhysicalFileName As String

        Public Sub New(ByVal logicalFileName As String, ByVal physicalFileName As String)
            Me.LogicalFileName = logicalFileName
            Me.PhysicalFileName = physicalFileName
        End Sub
    End Class

    Public Class PercentCompleteEventArgs
        Inherits EventArgs
        Public ReadOnly Percent As Integer

        Public Sub New(ByVal percent As Integer)
            Me.Percent = percent
        End Sub
    End Class

    Public Class Restore
        Public ReadOnly Property Devices As New BackupDeviceList()
        Public ReadOnly Property RelocateFiles As New List(Of RelocateFile)()
        Public Property Database As String
        Public Property Action As RestoreActionType

        Public Event PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)

        ''' <summary>
        ''' Fails when the backup device can't be read. Writes each relocated data file from the
        ''' device's content in tenths, reporting each, and each relocated log file (logical name
        ''' ending in _Log) empty, then holds the database under the name Database.
        ''' </summary>
        Public Sub SqlRestore(ByVal srv As Server)
            Dim content As Byte() = File.ReadAllBytes(Devices(0))
            Dim files As New List(Of String)
            For Each relocate As RelocateFile In RelocateFiles
                Using target As New FileStream(relocate.PhysicalFileName, FileMode.Create)
                    If Not relocate.LogicalFileName.EndsWith("_Log", StringComparison.OrdinalIgnoreCase) Then
                        For percent As Integer = 10 To 100 Step 10
                            Dim start As Integer = content.Length * (percent - 10) \ 100
                            target.Write(content, start, content.Length * percent \ 100 - start)
                            RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(percent))
                        Next
                    End If
                End Using
                files.Add(relocate.PhysicalFileName)
            Next
            Server.Held(Database) = New Database(Database, files)
        End Sub
    End Class

End Namespace

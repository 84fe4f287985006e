' Stand-in for the C1.C1Zip zip library, which no registry serves here. Only the members the
' program calls; the work is handed on to the framework's System.IO.Compression, so the archives
' it writes and reads are ordinary zip files.
Imports System.IO.Compression

Namespace C1.C1Zip

    Public Class C1ZipFile
        Private m_archive As ZipArchive

        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return New C1ZipEntryCollection(m_archive)
            End Get
        End Property

        ''' <summary>Opens an existing archive; throws for a missing file or one that is not a zip.</summary>
        Public Sub Open(ByVal fileName As String)
            Close()
            OpenStream(New FileStream(fileName, FileMode.Open, FileAccess.Read), ZipArchiveMode.Read)
        End Sub

        ''' <summary>Creates a new empty archive, replacing any file of that name.</summary>
        Public Sub Create(ByVal fileName As String)
            Close()
            OpenStream(New FileStream(fileName, FileMode.Create, FileAccess.ReadWrite), ZipArchiveMode.Create)
        End Sub

        Private Sub OpenStream(ByVal stream As FileStream, ByVal mode As ZipArchiveMode)
            Try
                m_archive = New ZipArchive(stream, mode)
            Catch
                stream.Dispose()
                Throw
            End Try
        End Sub

        ''' <summary>Writes and releases the open archive and its file; does nothing when none is open.</summary>
        Public Sub Close()
            If m_archive IsNot Nothing Then m_archive.Dispose()
            m_archive = Nothing
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Private ReadOnly m_archive As ZipArchive

        Friend Sub New(ByVal archive As ZipArchive)
            m_archive = archive
        End Sub

        Public Function Contains(ByVal name As String) As Boolean
            Return m_archive.GetEntry(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As C1ZipEntry
            Get
                Dim entry As ZipArchiveEntry = m_archive.GetEntry(name)
                If entry Is Nothing Then Return Nothing
                Return New C1ZipEntry(entry)
            End Get
        End Property

        ''' <summary>Writes the entry's content to destinationFile, overwriting it.</summary>
        Public Sub Extract(ByVal entryName As String, ByVal destinationFile As String)
            Dim entry As ZipArchiveEntry = m_archive.GetEntry(entryName)
            If entry Is Nothing Then Throw New ArgumentException("The archive has no entry " & entryName, "entryName")
            Using source As Stream = entry.Open(), target As New FileStream(destinationFile, FileMode.Create)
                source.CopyTo(target)
            End Using
        End Sub

        ''' <summary>Adds a file under its own name, without its folder.</summary>
        Public Sub Add(ByVal fileName As String)
            Dim entryName As String = fileName.Substring(fileName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
            Using source As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Add(source, entryName)
            End Using
        End Sub

        ''' <summary>Adds the stream's content from its current position.</summary>
        Public Sub Add(ByVal source As Stream, ByVal entryName As String)
            Using target As Stream = m_archive.CreateEntry(entryName).Open()
                source.CopyTo(target)
            End Using
        End Sub
    End Class

    Public Class C1ZipEntry
        Private ReadOnly m_entry As ZipArchiveEntry

        Friend Sub New(ByVal entry As ZipArchiveEntry)
            m_entry = entry
        End Sub

        Public Function OpenReader() As Stream
            Return m_entry.Open()
        End Function
    End Class

End Namespace

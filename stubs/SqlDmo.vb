' Stand-in for the SQL-DMO COM library (there is no COM here): only the members frmMain names.
' Start and Connect open a connection to the named server, Databases.Item gives a Database of
' that name and Close ends the connection.
Namespace SQLDMO

    Public Class SQLServer
        Public Property LoginTimeout As Integer
        Public Property LoginSecure As Boolean
        Public ReadOnly Property Databases As New Databases()
        Private m_server As String

        Public Sub Start(ByVal startMode As Boolean, ByVal server As String, Optional ByVal login As String = Nothing, Optional ByVal password As String = Nothing)
            Connect(server, login, password)
        End Sub

        Public Sub Connect(ByVal server As String, Optional ByVal login As String = Nothing, Optional ByVal password As String = Nothing)
            m_server = server
        End Sub

        Public Sub Close()
            m_server = Nothing
        End Sub
    End Class

    Public Class SQLServerClass
        Inherits SQLServer
    End Class

    Public Class Databases
        Public Function Item(ByVal name As String) As Database
            Return New Database(name)
        End Function
    End Class

    Public Class Database
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Backup
    End Class

    Public Class Restore
    End Class

End Namespace

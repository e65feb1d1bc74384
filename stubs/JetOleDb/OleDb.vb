' Stand-in for System.Data.OleDb with the Jet 4.0 provider, which do not run under Mono: it hands the SQL on
' to SQLite (Mono.Data.Sqlite), on the file that the connection string's Data Source names.
' src/VBNetSoftphone.vbproj points the code's "OleDb." at this namespace.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace JetOleDb
    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        ' Data Source is a Windows path; like Jet, a database file that is not there is an error.
        Public Sub New(connectionString As String)
            Dim source = New DbConnectionStringBuilder() With {.ConnectionString = connectionString}("Data Source").ToString()
            Sqlite = New SqliteConnection("Data Source=" & source.Replace("\"c, Path.DirectorySeparatorChar) & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly command As New SqliteCommand()

        Public Property Connection As OleDbConnection

        Public Property CommandText As String
            Get
                Return command.CommandText
            End Get
            Set(value As String)
                command.CommandText = value
            End Set
        End Property

        ' Values for the "?" of the SQL, in order.
        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return command.Parameters
            End Get
        End Property

        ' Then lets go of its SQLite statements, which would keep the file open past the connection's Close.
        Public Function ExecuteNonQuery() As Integer
            command.Connection = Connection.Sqlite
            ExecuteNonQuery = command.ExecuteNonQuery()
            command.Connection = Nothing
        End Function
    End Class
End Namespace

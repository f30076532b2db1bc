' Stand-in for System.Data.OleDb, which Mono does not implement: only the members that ClassPrinter calls.
' The connection string's Provider part is dropped and the rest (Data Source=FILE) goes to SQLite
' through Mono.Data.Sqlite. Compiled with the library only where $(OS) isn't Windows_NT.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            builder.Remove("Provider")
            connection = New SqliteConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            connection.Open()
        End Sub

        Public Sub Close()
            connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly command As SqliteCommand

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            command = New SqliteCommand(sql, connection.connection)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(command.ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return reader(index)
            End Get
        End Property

        Public Sub Close()
            reader.Close()
        End Sub
    End Class

End Namespace

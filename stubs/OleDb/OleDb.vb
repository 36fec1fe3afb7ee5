' Stand-in for System.Data.OleDb, which Mono does not implement (any use throws
' NotImplementedException). It holds only the members that 002's clsUtils and QueryProcessor
' call and hands the work on to SQLite through Mono.Data.Sqlite: the connection string is
' SQLite's ("Data Source=<file>"), parameters fill the ? marks in the order they are added, as
' in OLE DB, and a reader closes its connection when it is closed.
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Connection = New SqliteConnection(connectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Command As SqliteCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Command = New SqliteCommand(cmdText, connection.Connection)
            Parameters = New OleDbParameterCollection(Command.Parameters)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader(CommandBehavior.CloseConnection))
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly Parameters As SqliteParameterCollection

        Friend Sub New(ByVal parameters As SqliteParameterCollection)
            Me.Parameters = parameters
        End Sub

        ' OLE DB binds by position, so the name is not passed on.
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Parameters.AddWithValue(Nothing, value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Me.Reader = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Close()
            Reader.Close()
        End Sub
    End Class

End Namespace

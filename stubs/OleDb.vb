' Stand-in for the Access OLE DB provider (Microsoft.Jet.OLEDB.4.0), which can't be had off Windows,
' where Mono's System.Data.OleDb is not implemented. It holds only the members the program calls and
' hands each call on to SQLite through Mono.Data.Sqlite, on the file named by Data Source.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Sqlite As Global.Mono.Data.Sqlite.SqliteConnection

        Public Sub New(connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Sqlite = New Global.Mono.Data.Sqlite.SqliteConnection("Data Source=" & builder("Data Source").ToString)
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Sqlite As New Global.Mono.Data.Sqlite.SqliteCommand
        Public ReadOnly Parameters As New OleDbParameterCollection(Sqlite)

        Public Sub New(sql As String, connection As OleDbConnection)
            Sqlite.CommandText = sql
            Sqlite.Connection = connection.Sqlite
        End Sub

        Public Function ExecuteScalar() As Object
            Return Sqlite.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Sqlite.ExecuteReader())
        End Function
    End Class

    ' OLE DB binds ? parameters by position, so the values are passed on in order, without names.
    Public Class OleDbParameterCollection
        Private ReadOnly command As Global.Mono.Data.Sqlite.SqliteCommand

        Friend Sub New(command As Global.Mono.Data.Sqlite.SqliteCommand)
            Me.command = command
        End Sub

        Public Sub AddWithValue(parameterName As String, value As Object)
            command.Parameters.Add(New Global.Mono.Data.Sqlite.SqliteParameter With {.Value = value})
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As Global.Mono.Data.Sqlite.SqliteDataReader

        Friend Sub New(reader As Global.Mono.Data.Sqlite.SqliteDataReader)
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Sub Close()
            reader.Close()
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return reader(index)
            End Get
        End Property
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly adapter As Global.Mono.Data.Sqlite.SqliteDataAdapter

        Public Sub New(sql As String, connection As OleDbConnection)
            adapter = New Global.Mono.Data.Sqlite.SqliteDataAdapter(sql, connection.Sqlite)
        End Sub

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Return adapter.Fill(dataSet, srcTable)
        End Function
    End Class

End Namespace

' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0), a Windows component that can't be
' had here; Mono's own System.Data.OleDb throws from every member. It declares only the members that
' Mdb.vb calls, and a type declared in the program wins over Mono's of the same name, so Mdb.vb
' stays as it is. The work is handed on to SQLite through Mono.Data.Sqlite: under this stand-in, a
' meet database (.mdb) is an SQLite database file.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend db As SqliteConnection

        ''' <summary>
        ''' "Provider=…;Data Source=&lt;path&gt;;", the path bare or quoted.
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' Fails, as Jet does, for a file that does not exist (creating none) or that is no database.
        ''' </summary>
        Public Sub Open()
            If db IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            ' Jet takes Windows paths; SQLite gets the path with this system's separator.
            Dim path As String = CStr(builder("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not File.Exists(path) Then Throw New FileNotFoundException("Could not find file.", path)
            db = New SqliteConnection("Data Source=" & path & ";FailIfMissing=True")
            Try
                db.Open()
                ' SQLite reads the file only at the first statement: this one refuses a file that is
                ' no database here, as Jet does on opening it.
                Using check As New SqliteCommand("SELECT COUNT(*) FROM sqlite_master", db)
                    check.ExecuteScalar()
                End Using
            Catch
                Close()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Closing leaves the object ready to open again, with a new ConnectionString.
        ''' </summary>
        Public Sub Close()
            If db IsNot Nothing Then
                db.Dispose()
                db = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function

        ''' <summary>
        ''' "Tables": the user tables, one row each, in a TABLE_NAME column.
        ''' </summary>
        Public Function GetSchema(ByVal collectionName As String) As DataTable
            If collectionName <> "Tables" Then Throw New NotSupportedException(collectionName)
            Dim tables As New DataTable
            Using command As New SqliteCommand("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\'", db), reader As SqliteDataReader = command.ExecuteReader()
                tables.Load(reader)
            End Using
            Return tables
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Friend Connection As OleDbConnection

        ''' <summary>
        ''' Run as it is; empty text throws, as OleDb does.
        ''' </summary>
        Public Property CommandText As String

        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = Prepare()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = Prepare()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepare())
        End Function

        Private Function Prepare() As SqliteCommand
            If String.IsNullOrEmpty(CommandText) Then Throw New InvalidOperationException("The CommandText property has not been initialized.")
            If Connection.db Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Return New SqliteCommand(CommandText, Connection.db)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly command As SqliteCommand
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand)
            Me.command = command
            reader = command.ExecuteReader()
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return reader.FieldCount
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Sub Close()
            reader.Dispose()
            command.Dispose()
        End Sub

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return reader.GetValue(ordinal)
            End Get
        End Property
    End Class

End Namespace

' Stand-in for Oracle.ManagedDataAccess (no Oracle server here): the members that thePublisher
' calls, handed on to SQLite through Mono.Data.Sqlite. A data source names <source>.db in the
' folder that TNS_ADMIN names, else in the working folder; with no such file the connection
' fails as an unreachable server would. SQLite is given Oracle's NVL function.
Imports System.Data
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Oracle.ManagedDataAccess.Client

    Public Class OracleConnectionStringBuilder
        Public Property DataSource As String
        Public Property UserID As String
        Public Property Password As String
        Public Property Pooling As Boolean

        Public ReadOnly Property ConnectionString As String
            Get
                Dim builder As New DbConnectionStringBuilder()
                builder("Data Source") = DataSource
                builder("User Id") = UserID
                builder("Password") = Password
                builder("Pooling") = Pooling
                Return builder.ConnectionString
            End Get
        End Property
    End Class

    Public Class OracleConnection
        Implements IDisposable

        Friend ReadOnly Connection As New SqliteConnection()
        Private ReadOnly dataSource As String

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(Nvl))
        End Sub

        Public Sub New(connectionString As String)
            ' Only Data Source is read from the string; the user, password and pooling that the
            ' real provider uses to log in and pool connections are ignored here.
            dataSource = New DbConnectionStringBuilder() With {.ConnectionString = connectionString}("Data Source")
        End Sub

        Public Sub Open()
            Dim file = Path.Combine(If(Environment.GetEnvironmentVariable("TNS_ADMIN"), ""), dataSource & ".db")
            ' The real provider reports a failed connection with OracleException, not
            ' DataException.
            If Not IO.File.Exists(file) Then Throw New DataException($"No se pudo conectar con el origen de datos {dataSource}")
            Connection.ConnectionString = "Data Source=" & file
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OracleCommand
        Implements IDisposable

        Friend ReadOnly Command As SqliteCommand

        Public Sub New(sql As String, connection As OracleConnection)
            Command = New SqliteCommand(sql, connection.Connection)
        End Sub

        Public ReadOnly Property Parameters As New OracleParameterCollection(Me)

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OracleParameterCollection
        Private ReadOnly owner As OracleCommand

        Friend Sub New(owner As OracleCommand)
            Me.owner = owner
        End Sub

        Public Sub Add(name As String, value As Object)
            ' Parameters bind by name through SQLite, while ODP.NET binds by position unless
            ' BindByName is set on the command.
            owner.Command.Parameters.AddWithValue(name, value)
        End Sub
    End Class

    Public Class OracleDataAdapter
        Implements IDisposable

        Private ReadOnly adapter As SqliteDataAdapter

        Public Sub New(command As OracleCommand)
            adapter = New SqliteDataAdapter(command.Command)
        End Sub

        Public Function Fill(table As DataTable) As Integer
            Return adapter.Fill(table)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            adapter.Dispose()
        End Sub
    End Class

    <SqliteFunction(Name:="NVL", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class Nvl
        Inherits SqliteFunction

        Public Overrides Function Invoke(args As Object()) As Object
            Return If(TypeOf args(0) Is DBNull, args(1), args(0))
        End Function
    End Class

End Namespace

' Stand-in for SQL Server: the Enterprise Library Database of the first commit's callers, over a
' SQLite file through Microsoft.Data.Sqlite. A connection string name resolves through the
' program's configuration file (connectionStrings) to a SQLite connection string.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class Database
    Private ReadOnly _connectionString As String

    Public Sub New(ByVal connectionStringName As String)
        Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(connectionStringName)
        If setting Is Nothing Then
            Throw New ConfigurationErrorsException(String.Format("Connection string '{0}' is not configured.", connectionStringName))
        End If
        _connectionString = setting.ConnectionString
    End Sub

    Public Function CreateConnection() As DbConnection
        Return New SqlServerConnection(_connectionString)
    End Function

    Public Function ExecuteScalar(ByVal commandType As CommandType, ByVal commandText As String) As Object
        Return Execute(commandType, commandText, Function(command) command.ExecuteScalar())
    End Function

    Public Function ExecuteDataSet(ByVal commandType As CommandType, ByVal commandText As String) As DataSet
        Return Execute(commandType, commandText,
            Function(command)
                Dim result As New DataSet
                Using reader As DbDataReader = command.ExecuteReader()
                    Dim table As New DataTable
                    table.Load(reader)
                    result.Tables.Add(table)
                End Using
                Return result
            End Function)
    End Function

    Private Function Execute(Of TResult)(ByVal commandType As CommandType, ByVal commandText As String, ByVal work As Func(Of DbCommand, TResult)) As TResult
        Using connection As DbConnection = CreateConnection()
            connection.Open()
            Using command As DbCommand = connection.CreateCommand()
                command.CommandType = commandType
                command.CommandText = commandText
                Return work(command)
            End Using
        End Using
    End Function
End Class

''' <summary>
''' A SQLite connection that accepts the T-SQL the callers send: isnull(a, b), SCOPE_IDENTITY()
''' and 'MM-dd-yyyy' date literals. The file runs in WAL mode and transactions begin deferred, so a
''' second connection reads committed data while a transaction is open.
''' </summary>
Public Class SqlServerConnection
    Inherits SqliteConnection

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Overrides Sub Open()
        MyBase.Open()
        Using command As SqliteCommand = CreateCommand()
            command.CommandText = "PRAGMA journal_mode=WAL"
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Overrides Function CreateCommand() As SqliteCommand
        Return New SqlServerCommand With {.Connection = Me, .Transaction = Transaction}
    End Function

    Public Overrides Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As SqliteTransaction
        Return BeginTransaction(isolationLevel, True)
    End Function
End Class

Public Class SqlServerCommand
    Inherits SqliteCommand

    Public Overrides Property CommandText As String
        Get
            Return MyBase.CommandText
        End Get
        Set(ByVal value As String)
            value = Regex.Replace(value, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            value = Regex.Replace(value, "\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
            value = Regex.Replace(value, "'(\d{2})-(\d{2})-(\d{4})'", "'$3-$1-$2 00:00:00'")
            MyBase.CommandText = value
        End Set
    End Property
End Class

' Stand-in for SQL Server, which runs on no machine here: an ADO.NET provider that hands the program's SQL
' and its schema queries on to SQLite (Mono.Data.Sqlite), changing only the (MAX) lengths that SQLite cannot
' parse. app.config registers it by invariant name.

Public Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlServerStandInConnection
    End Function
End Class

Public Class SqlServerStandInConnection
    Inherits DbConnection

    Friend moSqlite As SqliteConnection

    Public Overrides Property ConnectionString As String
    Public Overrides ReadOnly Property Database As String = "main"
    Public Overrides ReadOnly Property DataSource As String = ""
    Public Overrides ReadOnly Property ServerVersion As String = ""

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return If(moSqlite Is Nothing, ConnectionState.Closed, moSqlite.State)
        End Get
    End Property

    Public Overrides Sub Open()
        moSqlite = New SqliteConnection(ConnectionString)
        moSqlite.Open()
    End Sub

    Public Overrides Sub Close()
        If moSqlite IsNot Nothing Then moSqlite.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(ByVal pstrDatabase As String)
        moSqlite.ChangeDatabase(pstrDatabase)
    End Sub

    Public Overrides Function GetSchema(ByVal pstrCollection As String, ByVal pstrRestrictions() As String) As DataTable
        Return moSqlite.GetSchema(pstrCollection, pstrRestrictions)
    End Function

    Protected Overrides Function BeginDbTransaction(ByVal peIsolationLevel As IsolationLevel) As DbTransaction
        Return moSqlite.BeginTransaction(peIsolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlServerStandInCommand With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(ByVal pblnDisposing As Boolean)
        If pblnDisposing AndAlso moSqlite IsNot Nothing Then moSqlite.Dispose()
        MyBase.Dispose(pblnDisposing)
    End Sub
End Class

Public Class SqlServerStandInCommand
    Inherits DbCommand

    Public Overrides Property CommandText As String
    Public Overrides Property CommandTimeout As Integer
    Public Overrides Property CommandType As CommandType
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
    Protected Overrides Property DbTransaction As DbTransaction
    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection = New SqliteCommand().Parameters

    ' The same SQL for SQLite, less the (MAX) lengths.
    Private Function ToSqlite() As SqliteCommand
        ' Parameters added to this command land in a separate SqliteCommand, and the new command
        ' built here gets none of them or the command's transaction, unlike SqlCommand, which
        ' sends both.
        Return New SqliteCommand(CommandText.Replace("(MAX)", ""), CType(DbConnection, SqlServerStandInConnection).moSqlite)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Using oCommand As SqliteCommand = ToSqlite()
            Return oCommand.ExecuteNonQuery
        End Using
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Using oCommand As SqliteCommand = ToSqlite()
            Return oCommand.ExecuteScalar
        End Using
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal peBehavior As CommandBehavior) As DbDataReader
        Return ToSqlite().ExecuteReader(peBehavior)
    End Function

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqliteParameter
    End Function

    ''' <summary>
    ''' Cancel does nothing here, unlike SqlCommand, which tries to stop the running command.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub
End Class

' The databases, through the ADO.NET provider and connection string of the settings file.
Public Class clsDataAccess
    Public Enum enumDatabaseRef
        DBMain
    End Enum

    Public Enum SQLExecutionType
        ExecuteNonQuery
    End Enum

    ''' <summary>
    ''' The provider's invariant name comes from the [database] Provider key, and the connection
    ''' string from the key named after the enum member, such as "DBMain". The caller disposes the
    ''' open connection.
    ''' </summary>
    Private Shared Function OpenConnection(ByVal peDatabase As enumDatabaseRef) As DbConnection
        Dim moConnection As DbConnection = DbProviderFactories.GetFactory(ReadIniValue("database", "Provider", "", "")).CreateConnection
        moConnection.ConnectionString = ReadIniValue("database", peDatabase.ToString, "", "")
        moConnection.Open()
        Return moConnection
    End Function

    Public Shared Function DoesTblExist(ByVal peDatabase As enumDatabaseRef, ByVal pstrTable As String) As Boolean
        Using moConnection As DbConnection = OpenConnection(peDatabase)
            ' The table exists if the Tables schema returns any row for the name restriction.
            Return moConnection.GetSchema("Tables", New String() {Nothing, Nothing, pstrTable, Nothing}).Rows.Count > 0
        End Using
    End Function

    ' plngTimeout -1 keeps the provider's time-out. A failure is logged when pblnLogError is set, and thrown.
    Public Shared Function SQLExecCmd(ByVal peDatabase As enumDatabaseRef, ByVal pstrSQL As String, ByVal peType As SQLExecutionType, ByVal plngTimeout As Integer, ByVal pblnLogError As Boolean, ByVal pblnShowError As Boolean) As Object
        Try
            Using moConnection As DbConnection = OpenConnection(peDatabase), moCommand As DbCommand = moConnection.CreateCommand
                moCommand.CommandText = pstrSQL
                If plngTimeout >= 0 Then moCommand.CommandTimeout = plngTimeout
                ' Returns the affected-row count as a boxed Integer.
                Return moCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            If pblnLogError Then clsErrorLog.WriteErrorLog(ex, pblnShowError, 0, pstrSQL, "")
            ' After the optional logging, the exception is rethrown with its stack intact.
            Throw
        End Try
    End Function
End Class

Imports System.Data.Odbc
Imports System.Data.SqlClient

''' <summary>
''' Makes the provider objects for the manager's engine: SqlClient for MSSQL, ODBC for Oracle.
''' </summary>
Public Class DBCentinel

    ''' <summary>
    ''' Engine and connection string are read from the manager on every call, so a change there
    ''' applies to the next object made.
    ''' </summary>
    Private ReadOnly Manager As DBManager

    Friend Sub New(ByVal manager As DBManager)
        Me.Manager = manager
    End Sub

    Public Function GetConnection() As IDbConnection
        ' Every engine other than MSSQL, Oracle included, gets ODBC, so the connection string has
        ' to suit the engine set.
        If Manager.DatabaseEngine = DatabaseEngine.MSSQL Then Return New SqlConnection(Manager.ConnectionString)
        Return New OdbcConnection(Manager.ConnectionString)
    End Function

    Public Function GetCommand() As IDbCommand
        If Manager.DatabaseEngine = DatabaseEngine.MSSQL Then Return New SqlCommand()
        Return New OdbcCommand()
    End Function

    ''' <summary>
    ''' The command gets a connection but no transaction; callers attach one if they need it.
    ''' </summary>
    Public Function GetCommand(ByVal qry As String, ByVal conn As IDbConnection) As IDbCommand
        Dim cmd As IDbCommand = GetCommand()
        cmd.CommandText = qry
        cmd.Connection = conn
        Return cmd
    End Function

    Public Function GetDataAdapter(ByVal qry As String, ByVal conn As IDbConnection) As IDbDataAdapter
        ' conn must be the provider type of the current engine, or the cast throws
        ' InvalidCastException.
        If Manager.DatabaseEngine = DatabaseEngine.MSSQL Then Return New SqlDataAdapter(qry, CType(conn, SqlConnection))
        Return New OdbcDataAdapter(qry, CType(conn, OdbcConnection))
    End Function

    ''' <summary>
    ''' The builder derives insert, update and delete commands from the adapter's select, so the
    ''' adapter must come from GetDataAdapter on the same engine.
    ''' </summary>
    Public Function GetCommandBuilder(ByVal adapter As IDbDataAdapter) As Common.DbCommandBuilder
        If Manager.DatabaseEngine = DatabaseEngine.MSSQL Then Return New SqlCommandBuilder(CType(adapter, SqlDataAdapter))
        Return New OdbcCommandBuilder(CType(adapter, OdbcDataAdapter))
    End Function

    Public Function GetSQLDialect() As Dialects.IDialect
        ' A new dialect object is made on each call.
        If Manager.DatabaseEngine = DatabaseEngine.MSSQL Then Return New Dialects.MSSQL()
        Return New Dialects.Oracle()
    End Function

End Class

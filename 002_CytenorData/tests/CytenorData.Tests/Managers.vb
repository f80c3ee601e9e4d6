Imports System.Data.Odbc

' Managers of both engines as the programs that use the library derive them. The Oracle one
' reaches the MariaDB stand-in through ODBC (env ESFA_ODBC overrides the connection string).
Public Class OracleManager
    Inherits DBManager

    ''' <summary>
    ''' Shared ReadOnly, so the variable is read once per process, and later changes to it have no
    ''' effect.
    ''' </summary>
    Public Shared ReadOnly Odbc As String = If(Environment.GetEnvironmentVariable("ESFA_ODBC"),
        "Server=127.0.0.1;Driver={MariaDB Unicode};Database=esfa;Port=3306;User=esfa;Password=esfa;Option=67108867")

    ''' <summary>
    ''' Every OracleManager, and the shared Run below, connects with the same Odbc string.
    ''' </summary>
    Protected Overrides ReadOnly Property ConnectionString As String
        Get
            Return Odbc
        End Get
    End Property

    ''' <summary>
    ''' Oracle selects the Oracle dialect for functions, tokens and literals, such as NVL and
    ''' TO_DATE in SqlTextTests.
    ''' </summary>
    Public Overrides ReadOnly Property DatabaseEngine As DatabaseEngine
        Get
            Return DatabaseEngine.Oracle
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceTableName As String
        Get
            Return "T_SEQUENCE"
        End Get
    End Property

    ''' <summary>
    ''' Gives tests a way to run raw SQL through the base class's GetDatatable.
    ''' </summary>
    Public Function GetDatatableOf(ByVal sql As String) As DataTable
        Return GetDatatable(sql)
    End Function

    Public Function GetDatasetOf(ByVal sql As String, ByRef adapter As IDbDataAdapter) As DataSet
        ' The adapter is returned through the ByRef parameter, so the caller can call Update on it
        ' after editing the data set.
        Return GetDataset(sql, True, adapter, -1)
    End Function

    ' Runs DDL and test set-up straight on the stand-in.
    Public Shared Sub Run(ParamArray sqls As String())
        ' Run uses its own connection outside any manager transaction; statements run in order,
        ' and the first one that fails throws and leaves the rest unrun.
        Using conn As New OdbcConnection(Odbc)
            conn.Open()
            For Each sql As String In sqls
                Using cmd As New OdbcCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Class

Public Class MssqlManager
    Inherits DBManager

    Protected Overrides ReadOnly Property ConnectionString As String
        Get
            ' The tests use this manager only to build SQL text and never open this connection.
            Return "Server=127.0.0.1;Database=none"
        End Get
    End Property

    Public Overrides ReadOnly Property DatabaseEngine As DatabaseEngine
        Get
            Return DatabaseEngine.MSSQL
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceTableName As String
        Get
            Return "T_SEQUENCE"
        End Get
    End Property
End Class

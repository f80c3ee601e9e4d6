Imports System.Configuration

Namespace Global.Cytenor.Application.eSFA.Data

    ''' <summary>
    ''' The program's database manager: connection and engine come from the app settings, and each
    ''' statement it runs is kept in Cytenor.Helper.LastQuery.
    ''' </summary>
    Public Class DBManager
        Inherits Cytenor.Data.DBManager

        ''' <summary>
        ''' The connection text is read from the ConnectionString app setting on every access, so a
        ''' changed setting takes effect on the next read.
        ''' </summary>
        Protected Overrides ReadOnly Property ConnectionString() As String
            Get
                Return ConfigurationManager.AppSettings("ConnectionString")
            End Get
        End Property

        Public Overrides ReadOnly Property DatabaseEngine() As Cytenor.Data.DatabaseEngine
            Get
                ' ToUpper is called on the DatabaseEngine setting, so the key must be present.
                ' Case is ignored, so "mssql" selects MSSQL, and any other value, such as "Oracle"
                ' or "PG", selects Oracle.
                If ConfigurationManager.AppSettings("DatabaseEngine").ToUpper() = "MSSQL" Then Return Cytenor.Data.DatabaseEngine.MSSQL
                Return Cytenor.Data.DatabaseEngine.Oracle
            End Get
        End Property

        Public Overrides ReadOnly Property SequenceTableName() As String
            Get
                Return "T_SEQUENCE"
            End Get
        End Property

        Public Overloads Function ExecuteNonQuery(ByVal sql As String, ByVal intIdTransaccion As Integer) As Long
            ' The statement is stored before it runs, so LastQuery still names it when
            ' ExecuteSQLString throws.
            Cytenor.Helper.LastQuery = sql
            Return ExecuteSQLString(sql, intIdTransaccion)
        End Function

        ''' <summary>
        ''' Inserts and updates take the same path as ExecuteNonQuery, so they also record
        ''' LastQuery.
        ''' </summary>
        Public Function ExecuteInsert(ByVal sql As String, ByVal intIdTransaccion As Integer) As Long
            Return ExecuteNonQuery(sql, intIdTransaccion)
        End Function

        Public Function ExecuteUpdate(ByVal sql As String, ByVal intIdTransaccion As Integer) As Long
            Return ExecuteNonQuery(sql, intIdTransaccion)
        End Function

        ''' <summary>
        ''' Every caller asks for the dialect's #tokens# to be replaced, which the base always does.
        ''' </summary>
        Public Overloads Function GetDatatable(ByVal sql As String, ByVal blnTransformar As Boolean, ByVal tableName As String, ByVal intIdTransaccion As Integer) As DataTable
            ' blnTransformar is not read here; the statement goes to the base GetDatatable with
            ' only the transaction id.
            Cytenor.Helper.LastQuery = sql
            Dim dt As DataTable = GetDatatable(sql, intIdTransaccion)
            ' The caller's name replaces whatever name the base gave the table; the test helper
            ' Filas, for example, names it "filas".
            dt.TableName = tableName
            Return dt
        End Function

        ''' <summary>
        ''' The database user (schema) that holds the company's stock movement tables.
        ''' </summary>
        Public Function GetUserDB(ByVal systemCompanyId As String, ByVal intIdTransaccion As Integer) As String
            ' If the indexer gives Nothing for the id, the If operator falls back to a new
            ' connection from Factory.
            Dim conn As IDbConnection = If(Me(intIdTransaccion), Factory.GetConnection())
            Try
                ' An id of -1 means the caller holds no transaction, so only then does this method
                ' open the connection, and only then does it dispose it in the Finally block; a
                ' transaction's connection is left open for its owner.
                If intIdTransaccion = -1 Then conn.Open()
                Using cmd As IDbCommand = Comando("select db_user from t_system_company where system_company_id = ?", conn, intIdTransaccion, systemCompanyId)
                    ' Convert.ToString turns Nothing (no matching company) and DBNull into an
                    ' empty string, so the caller never gets Nothing.
                    Return Convert.ToString(cmd.ExecuteScalar())
                End Using
            Finally
                If intIdTransaccion = -1 Then conn.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' A command whose values stand as ? in the text; SqlClient gets them named @p0, @p1...
        ''' </summary>
        Friend Function Comando(ByVal sql As String, ByVal conn As IDbConnection, ByVal intIdTransaccion As Integer, ByVal ParamArray valores As Object()) As IDbCommand
            ' Splitting on ? gives one part more than there are markers. For example, "a = ? and b
            ' = ?" splits into "a = ", " and b = " and "", and SqlClient's text is rebuilt as "a =
            ' @p0 and b = @p1". Any other engine keeps the ? text unchanged.
            Dim partes As String() = sql.Split("?"c)
            If DatabaseEngine = Cytenor.Data.DatabaseEngine.MSSQL Then
                sql = partes(0)
                For i As Integer = 1 To partes.Length - 1
                    sql &= "@p" & (i - 1) & partes(i)
                Next
            End If
            ' LastQuery holds the rewritten text, so for MSSQL it shows the @p names.
            Cytenor.Helper.LastQuery = sql
            Dim cmd As IDbCommand = Factory.GetCommand(sql, conn)
            cmd.Transaction = Transaction.DarTransaccion(intIdTransaccion)
            ' Parameters are added in the order of valores, and each is named @p plus its index,
            ' so the nth value must belong to the nth ?.
            For i As Integer = 0 To valores.Length - 1
                Dim param As IDbDataParameter = cmd.CreateParameter()
                param.ParameterName = "@p" & i
                ' Nothing is sent as DBNull.Value, the ADO.NET form of SQL NULL.
                param.Value = If(valores(i), DBNull.Value)
                cmd.Parameters.Add(param)
            Next
            Return cmd
        End Function

    End Class

End Namespace

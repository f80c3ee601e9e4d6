#Region " Namespaces "

Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Data.Common
Imports System.Web
Imports System.Globalization
Imports System.Threading
Imports CarlosAg.ExcelXmlWriter

#End Region


''' <summary>
''' Gives subclasses a shared data-access layer: a subclass supplies the connection string, engine
''' and sequence table, and the constructor wires a query builder, factory, transaction registry,
''' SQL dialect and formatter to this instance. Every query passes through the dialect's Transform
''' and runs either on a connection the method opens and disposes itself or, when the default
''' property returns one for the given transaction id, on that caller-owned connection with the
''' registry's transaction attached. Sequence numbers come from a counter table with an optimistic
''' update on MSSQL, or from a native sequence on Oracle. import_file reads the first sheet of a
''' workbook and inserts, updates or deletes table rows keyed by the table's primary key, writing
''' them back through a command-built adapter.
''' </summary>
Public MustInherit Class DBManager

    ''' <summary>
    ''' Highest value this instance has taken per sequence name; GetSequenceValue only hands out a
    ''' value above the one stored here.
    ''' </summary>
    Private lsSecuencias As New SortedList(Of String, Long)

    Protected Friend MustOverride ReadOnly Property ConnectionString() As String

    Public MustOverride ReadOnly Property DatabaseEngine() As DatabaseEngine

    Public MustOverride ReadOnly Property SequenceTableName() As String

#Region " Atributos Privados "

    Private _Query As QueryBuilder
    Private _Factory As DBCentinel
    Private _Transaction As DBTransaction
    ''' <summary>
    ''' Connection returned by Me(-1); when it is set, calls made with no transaction id run on it
    ''' and leave it undisposed.
    ''' </summary>
    Friend _ActiveConnection As IDbConnection = Nothing

    ''' <summary>
    ''' Every query is passed through this dialect's Transform before it runs, and it also supplies
    ''' the date and time formats.
    ''' </summary>
    Friend SQLDialect As Dialects.IDialect

#End Region

    Friend _DBFormatter As DBFormatter

    Public Sub New()
        Me._Query = New QueryBuilder(Me)
        Me._Factory = New DBCentinel(Me)
        Me._Transaction = New DBTransaction(Me)
        ' The dialect is obtained from the factory, so this step must come after the factory is
        ' built.
        Me.SQLDialect = Factory.GetSQLDialect()
        Me._DBFormatter = New DBFormatter(Me)
    End Sub

#Region " Propiedades Públicas "

    Public ReadOnly Property Transaction() As DBTransaction
        Get
            Return _Transaction
        End Get
    End Property


    Public ReadOnly Property Query() As QueryBuilder
        Get
            Return _Query
        End Get
    End Property


    Public ReadOnly Property Factory() As DBCentinel
        Get
            Return _Factory
        End Get
    End Property


    Public ReadOnly Property Formatter() As DBFormatter
        Get
            Return _DBFormatter
        End Get
    End Property

#End Region

#Region " Propiedades Protegidas"


    Protected Friend ReadOnly Property DateSystemFormat() As String
        Get
            Return SQLDialect.DateSystemFormat
        End Get
    End Property


    Protected Friend ReadOnly Property TimeSystemFormat() As String
        Get
            Return SQLDialect.TimeSystemFormat
        End Get
    End Property

#End Region

#Region " Funciones Públicas "

    ''' <summary>
    ''' Returns the next number for sequenceName as text, or Nothing for an engine other than MSSQL
    ''' and Oracle.
    ''' </summary>
    Public Function GetSequenceValue(ByVal sequenceName As String) As String

        Select Case Me.DatabaseEngine
            Case DatabaseEngine.MSSQL

#Region " Identity.Increment "

                Dim strQry As New System.Text.StringBuilder
                Dim newvalue As Long

                Dim conn As IDbConnection = Factory.GetConnection()
                conn.Open()

                Try
                    ' The candidate is the stored counter plus one; the name's quotes are doubled
                    ' so it stays a single string literal.
                    strQry.Append("SELECT value+1 FROM ")
                    strQry.Append(SequenceTableName)
                    strQry.Append(" WHERE name = '")
                    strQry.Append(Replace(sequenceName, "'", "''"))
                    strQry.Append("'")

                    ' A name with no row makes the scalar Nothing, which ends in an error here;
                    ' the connection is then closed and the error rethrown.
                    newvalue = Convert.ToInt64(Me.GetStringWithoutTransaction(strQry.ToString(), conn))

                Catch ex As Exception
                    conn.Close()
                    conn.Dispose()
                    Throw
                End Try

                Try
                    ' A candidate not above the value already taken by this instance is discarded,
                    ' and the method calls itself again on a fresh connection.
                    If lsSecuencias.ContainsKey(sequenceName) Then
                        If newvalue > lsSecuencias.Item(sequenceName) Then
                            lsSecuencias.Item(sequenceName) = newvalue
                        Else
                            conn.Close()
                            conn.Dispose()
                            Return GetSequenceValue(sequenceName)
                        End If
                    Else
                        Try
                            If lsSecuencias.ContainsKey(sequenceName) = False Then
                                lsSecuencias.Add(sequenceName, newvalue)
                            End If
                        Catch exErr As Exception
                            conn.Close()
                            conn.Dispose()
                            Return GetSequenceValue(sequenceName)
                        End Try
                    End If
                Catch ex As Exception
                    conn.Close()
                    conn.Dispose()
                    Return GetSequenceValue(sequenceName)
                End Try

                ' The update only succeeds if the counter still holds the value read. For example,
                ' reading value 41 yields 42, and the update then matches only WHERE value = 41;
                ' if another process already moved it to 42, no row changes and the method
                ' retries, reading 43.
                strQry.Length = 0
                strQry.Append("UPDATE ")
                strQry.Append(SequenceTableName)
                strQry.Append(" SET value = value+1  WHERE name = '")
                strQry.Append(Replace(sequenceName, "'", "''"))
                strQry.Append("' AND value = @value")

                ' The update takes the value only if no other process took it since the read.
                Dim tomado As Boolean
                Try
                    Using cmd As IDbCommand = Factory.GetCommand(strQry.ToString(), conn)
                        Dim valor As IDbDataParameter = cmd.CreateParameter()
                        valor.ParameterName = "@value"
                        ' The parameter carries the value originally read, which is the candidate
                        ' minus one.
                        valor.Value = newvalue - 1
                        cmd.Parameters.Add(valor)
                        tomado = cmd.ExecuteNonQuery() = 1
                    End Using
                Finally
                    conn.Close()
                    conn.Dispose()
                End Try
                If Not tomado Then Return GetSequenceValue(sequenceName)

                Return newvalue.ToString


#End Region

            Case DatabaseEngine.Oracle

#Region " Sequence.NextVal "

                Dim strQry As String
                Dim icm As System.Data.IDbCommand
                Dim dtr As IDataReader

                ' The name is placed straight into the SQL as the sequence object; the result is
                ' "" if the reader returns no row.
                strQry = "Select " & sequenceName & ".nextval from dual"

                icm = Factory.GetCommand()
                icm.Connection = Factory.GetConnection()
                Dim sequenceNo As String = ""
                Try

                    icm.Connection.Open()
                    icm.CommandText = strQry
                    dtr = icm.ExecuteReader
                    If dtr.Read Then
                        sequenceNo = dtr.GetValue(0).ToString()
                    End If
                    dtr.Close()
                    dtr.Dispose()

                Finally
                    icm.Connection.Close()
                End Try

                Return (sequenceNo)

#End Region

        End Select

        ' Reached only for engines other than MSSQL and Oracle.
        Return Nothing

    End Function


    Public Function GetDataset(Optional ByVal intIdTransaccion As Integer = -1) As DataSet
        Return GetDataset(Query.GetQueryString, intIdTransaccion)
    End Function


    Public Function GetDatatable(Optional ByVal intIdTransaccion As Integer = -1) As DataTable
        Return GetDatatable(Query.GetQueryString, intIdTransaccion)
    End Function

    Public Function GetString(Optional ByVal intIdTransaccion As Integer = -1) As String
        Return GetString(Me.Query.GetQueryString(), intIdTransaccion)
    End Function


    ''' <summary>
    ''' Appends the table and an always-false condition to the shared query builder, so the fill
    ''' returns the table's columns with no rows.
    ''' </summary>
    Public Function GetTableSchema(ByVal tableName As String, Optional ByVal intIdTransaccion As Integer = -1) As DataTable

        Query.From(tableName)
        Query.Where("1", QueryBuilder.RelOps.Equals, "0")
        Return GetDatatable(intIdTransaccion)

    End Function

    Public Function ExecuteNonQuery(Optional ByVal intIdTransaccion As Integer = -1) As Long
        Return ExecuteSQLString(Query.GetQueryString, intIdTransaccion)
    End Function

#End Region

#Region " Funciones Protegidas "

    ''' <summary>
    ''' Sets the calling thread's culture to es-GT, and it stays set after the call; the table comes
    ''' from GetDatatable.
    ''' </summary>
    Protected Function GetDataset(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")
        Dim ds As New DataSet()
        ds.Tables.Add(GetDatatable(qry, intIdTransaccion))
        Return ds
    End Function

    ''' <summary>
    ''' Fills one table from qry and detaches it from its temporary DataSet, so a caller can add it
    ''' to another set.
    ''' </summary>
    Protected Function GetDatatable(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As DataTable

        Dim AdapterObject As IDbDataAdapter = Nothing
        Dim ConnectionObject As IDbConnection = Nothing

        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")

        Try

            qry = SQLDialect.Transform(qry)

            ' An id with no registered connection means this method owns a new connection and
            ' disposes it in Finally; otherwise the registry's connection is reused and left open.
            If Me(intIdTransaccion) Is Nothing Then
                ConnectionObject = Factory.GetConnection()
            Else
                ConnectionObject = Me(intIdTransaccion)
            End If

            AdapterObject = Factory.GetDataAdapter(qry, ConnectionObject)
            ' The select command may run for up to 120 seconds.
            AdapterObject.SelectCommand.CommandTimeout = 120
            AdapterObject.SelectCommand.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)

            Dim ds As New DataSet()

            AdapterObject.MissingSchemaAction = MissingSchemaAction.Add
            ' The connection is not opened here, because the adapter's Fill opens a closed
            ' connection and closes it again.
            AdapterObject.Fill(ds)

            Dim dt As DataTable = ds.Tables(0)
            ' A DataTable can belong to only one DataSet, so it is removed before being returned.
            ds.Tables.Remove(ds.Tables(0))

            Return dt

        Catch ex As Exception
            ' Re-raises the failure through Err, keeping the number and message and naming
            ' GetDataTable as the source.
            Err.Raise(Err.Number, "GetDataTable", ex.Message)
        Finally

            If Me(intIdTransaccion) Is Nothing Then
                ConnectionObject.Dispose()
            End If
            AdapterObject = Nothing

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same fill as the command-building GetDataset, but the connection is handed back ByRef and
    ''' never disposed here, so the caller must dispose it after using the adapter.
    ''' </summary>
    Protected Function GetDatasetParaImportXML(ByVal qry As String, ByVal blnCrearComandos As Boolean, ByRef adap As IDbDataAdapter, ByVal intIdTransaccion As Integer, ByRef connection As IDbConnection, ByVal tableName As String) As DataSet

        adap = Nothing

        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")

        Try

            qry = SQLDialect.Transform(qry)

            If Me(intIdTransaccion) Is Nothing Then
                connection = Factory.GetConnection()
            Else
                connection = Me(intIdTransaccion)
            End If

            adap = Factory.GetDataAdapter(qry, connection)

            ' Maps the adapter's default source table "Table" onto tableName, so both Fill and a
            ' later Update work on the table with that name.
            adap.TableMappings.Add("Table", tableName)

            Dim builder As Common.DbCommandBuilder = Factory.GetCommandBuilder(adap)

            Dim ds As New DataSet()

            adap.MissingSchemaAction = MissingSchemaAction.Add
            adap.Fill(ds)

            ' Update, insert and delete commands are generated from the select, which must return
            ' the table's key for the builder to produce them.
            If blnCrearComandos Then
                adap.UpdateCommand = builder.GetUpdateCommand
                adap.InsertCommand = builder.GetInsertCommand
                adap.DeleteCommand = builder.GetDeleteCommand
            End If

            Return ds

        Catch ex As Exception
            Err.Raise(Err.Number, "GetDataTable", ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Fills a DataSet and, when blnCrearComandos is set, returns through adap an adapter with
    ''' generated write commands.
    ''' </summary>
    Protected Function GetDataset(ByVal qry As String, ByVal blnCrearComandos As Boolean, ByRef adap As IDbDataAdapter, ByVal intIdTransaccion As Integer) As DataSet

        Dim connection As IDbConnection = Nothing
        adap = Nothing

        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")

        Try

            qry = SQLDialect.Transform(qry)

            If Me(intIdTransaccion) Is Nothing Then
                connection = Factory.GetConnection()
            Else
                connection = Me(intIdTransaccion)
            End If

            adap = Factory.GetDataAdapter(qry, connection)

            Dim builder As Common.DbCommandBuilder = Factory.GetCommandBuilder(adap)

            Dim ds As New DataSet()

            adap.MissingSchemaAction = MissingSchemaAction.Add
            adap.Fill(ds)

            If blnCrearComandos Then
                adap.UpdateCommand = builder.GetUpdateCommand
                adap.InsertCommand = builder.GetInsertCommand
                adap.DeleteCommand = builder.GetDeleteCommand
            End If

            Return ds

        Catch ex As Exception
            Err.Raise(Err.Number, "GetDataTable", ex.Message)
        Finally

            ' With commands asked for, the adapter goes back to the caller with its connection,
            ' to write the data set's changes.
            If Not blnCrearComandos Then
                If Me(intIdTransaccion) Is Nothing Then
                    connection.Dispose()
                End If
                adap = Nothing
            End If

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Runs qry as a scalar; a NULL or missing value becomes "", and any other value is turned to
    ''' text by Convert.ToString.
    ''' </summary>
    Protected Function GetString(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As String

        Dim CommandObject As IDbCommand = Nothing
        Dim ConnectionObject As IDbConnection = Nothing

        Try

            qry = SQLDialect.Transform(qry)

            If Me(intIdTransaccion) Is Nothing Then
                ConnectionObject = Factory.GetConnection()
                ConnectionObject.Open()
            Else
                ConnectionObject = Me(intIdTransaccion)
            End If

            CommandObject = Factory.GetCommand(qry, ConnectionObject)
            CommandObject.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)

            Dim dbvScalar As Object = CommandObject.ExecuteScalar()

            If dbvScalar Is DBNull.Value OrElse dbvScalar Is Nothing Then
                Return ""
            End If

            Return System.Convert.ToString(dbvScalar)

        Catch ex As Exception
            Err.Raise(Err.Number, "GetString", ex.Message)
        Finally

            If Me(intIdTransaccion) Is Nothing Then
                If Not ConnectionObject Is Nothing Then
                    ConnectionObject.Close()
                    ConnectionObject.Dispose()
                End If
            End If
            If Not CommandObject Is Nothing Then CommandObject.Dispose()

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Runs a scalar on conn, which the caller must already have opened and keeps; conn is never
    ''' closed here.
    ''' </summary>
    Protected Function GetStringWithoutTransaction(ByVal qry As String, ByVal conn As IDbConnection) As String

        Dim CommandObject As IDbCommand = Nothing


        Try

            qry = SQLDialect.Transform(qry)

            CommandObject = Factory.GetCommand(qry, conn)

            Dim dbvScalar As Object = CommandObject.ExecuteScalar()

            ' Only DBNull maps to ""; a query returning no rows yields Nothing, and the ToString
            ' below then fails.
            If dbvScalar Is DBNull.Value Then
                Return ""
            End If

            Return dbvScalar.ToString()

        Catch ex As Exception
            Err.Raise(Err.Number, "GetString", ex.Message)
        Finally
            CommandObject.Dispose()
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Runs a statement on the caller's open connection with no transaction and returns the
    ''' affected row count; the connection is left open.
    ''' </summary>
    Protected Function ExecuteWithoutTransaction(ByVal qry As String, ByVal conn As IDbConnection) As Long

        Dim CommandObject As IDbCommand = Nothing

        Try

            qry = SQLDialect.Transform(qry)

            CommandObject = Me.Factory.GetCommand(qry, conn)
            Return CommandObject.ExecuteNonQuery()

        Catch ex As Exception
            Err.Raise(Err.Number, "ExecuteSQLString", ex.Message)
        Finally
            CommandObject.Dispose()
        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Returns the number of rows affected, on a connection chosen the same way as in GetDatatable.
    ''' </summary>
    Protected Function ExecuteSQLString(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As Long

        Dim CommandObject As IDbCommand = Nothing
        Dim ConnectionObject As IDbConnection = Nothing

        Try

            qry = SQLDialect.Transform(qry)

            If Me(intIdTransaccion) Is Nothing Then
                ConnectionObject = Factory.GetConnection()
                ConnectionObject.Open()
            Else
                ConnectionObject = Me(intIdTransaccion)
            End If

            CommandObject = Factory.GetCommand(qry, ConnectionObject)
            CommandObject.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)

            Return CommandObject.ExecuteNonQuery()

        Catch ex As Exception
            Err.Raise(Err.Number, "ExecuteSQLString", ex.Message)
        Finally

            If Me(intIdTransaccion) Is Nothing AndAlso ConnectionObject IsNot Nothing Then
                ConnectionObject.Close()
                ConnectionObject.Dispose()
            End If
            If CommandObject IsNot Nothing Then CommandObject.Dispose()

        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Writes the pending changes of dt to the table behind selectQuery and returns the number of
    ''' rows written.
    ''' </summary>
    Public Function Update(ByVal selectQuery As String, ByVal dt As DataTable, Optional ByVal intIdTransaccion As Integer = -1) As Integer

        Dim AdapterObject As IDbDataAdapter = Nothing
        Dim CommandBuilder As Common.DbCommandBuilder = Nothing
        Dim ConnectionObject As IDbConnection = Nothing
        Dim i_tot As Integer

        Try

            selectQuery = SQLDialect.Transform(selectQuery)
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")

            If Me(intIdTransaccion) Is Nothing Then
                ConnectionObject = Factory.GetConnection()
            Else
                ConnectionObject = Me(intIdTransaccion)
            End If

            AdapterObject = Factory.GetDataAdapter(selectQuery, ConnectionObject)
            AdapterObject.SelectCommand.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)
            ' The delete, insert and update commands are derived from the select, and each is
            ' enrolled in the same transaction as the select.
            CommandBuilder = Factory.GetCommandBuilder(AdapterObject)

            AdapterObject.DeleteCommand = CommandBuilder.GetDeleteCommand
            AdapterObject.DeleteCommand.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)
            AdapterObject.InsertCommand = CommandBuilder.GetInsertCommand
            AdapterObject.InsertCommand.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)
            AdapterObject.UpdateCommand = CommandBuilder.GetUpdateCommand
            AdapterObject.UpdateCommand.Transaction = Me.Transaction.DarTransaccion(intIdTransaccion)

            Dim ds As New DataSet
            ' dt must not already belong to another DataSet, since Tables.Add refuses a table that
            ' has one.
            ds.Tables.Add(dt)
            Dim str_tblname As String = dt.TableName
            ' Update(DataSet) with no table mappings writes the table named "Table", so dt is
            ' renamed for the call.
            dt.TableName = "Table"
            i_tot = AdapterObject.Update(ds)

            ' On success the original name is restored and dt is detached, so the caller gets its
            ' table back unchanged.
            dt.TableName = str_tblname
            ds.Tables.Remove(dt)

        Catch ex As Exception
            Err.Raise(Err.Number, "Update", ex.Message)
        Finally

            If Me(intIdTransaccion) Is Nothing Then
                ConnectionObject.Dispose()
            End If
            AdapterObject = Nothing
            CommandBuilder.Dispose()

        End Try

        Return i_tot

    End Function

#End Region

#Region " Funciones Privadas "

    ''' <summary>
    ''' Returns one row per column of the table (name, data type and the other reader schema
    ''' fields), plus two text flag columns.
    ''' </summary>
    Private Function get_schema_table(ByVal str_table_name As String) As DataTable

        Dim cmd As IDbCommand = Factory.GetCommand()
        cmd.Connection = Me._Factory.GetConnection()
        cmd.Connection.Open()
        Dim dt As DataTable
        Try
            ' The condition 1=2 returns no rows, so only the schema is read.
            cmd.CommandText = "Select * from " & str_table_name & " where 1=2 "
            Using dtr As IDataReader = cmd.ExecuteReader()
                dt = dtr.GetSchemaTable()
            End Using
        Finally
            cmd.Connection.Close()
            cmd.Dispose()
        End Try

        ' Rows already in the schema table take the default "0"; get_table_rows later sets the
        ' flags to "1".
        Dim dcnew As New DataColumn("PrimaryKey", Type.GetType("System.String"))
        dcnew.AllowDBNull = False
        dcnew.DefaultValue = "0"
        dt.Columns.Add(dcnew)

        dcnew = New DataColumn("NotNull", Type.GetType("System.String"))
        dcnew.AllowDBNull = False
        dcnew.DefaultValue = "0"
        dt.Columns.Add(dcnew)

        Return dt

    End Function

    ''' <summary>
    ''' Returns the schema rows of the table with PrimaryKey and NotNull filled in, in column order.
    ''' </summary>
    Private Function get_table_rows(ByVal str_table_name As String, ByVal intIdTransaccion As Integer) As DataRow()

        Dim conn As IDbConnection
        Dim dr As DataRow
        Dim dc As DataColumn

        Dim ds As DataSet, adapter As IDbDataAdapter, dt As DataTable
        ds = New DataSet(str_table_name)

        If Me(intIdTransaccion) Is Nothing Then
            conn = Factory.GetConnection()
        Else
            conn = Me(intIdTransaccion)
        End If

        adapter = Factory.GetDataAdapter(" Select * from " & str_table_name & " where 1=2 ", conn)
        dt = Me.get_schema_table(str_table_name)

        conn.Open()
        ' FillSchema with SchemaType.Source loads the table's primary key into the filled table.
        adapter.FillSchema(ds, SchemaType.Source)
        adapter.Fill(ds)

        ' Flags each schema row whose column name matches a key column.
        For Each dc In ds.Tables(0).PrimaryKey

            For Each dr In dt.Rows
                If dr("ColumnName").ToString() = dc.ColumnName Then
                    dr("PrimaryKey") = "1"
                End If
            Next

        Next

        ' Relies on the filled table's columns and the schema rows sharing the same order, since
        ' row index and column position advance together.
        Dim index As Integer = 0
        For Each dc In ds.Tables(0).Columns
            ' NotNull is "1" for a column that rejects nulls, or for one that allows them but has
            ' a default value other than DBNull.
            If dc.AllowDBNull Then
                If IsDBNull(dc.DefaultValue) = True Then
                    dt.Rows(index)("NotNull") = "0"
                Else
                    dt.Rows(index)("NotNull") = "1"
                End If

            Else : dt.Rows(index)("NotNull") = "1"
            End If
            index += 1
        Next

        conn.Close()

        ' Select() with no filter returns all rows as an array, in table order.
        Return dt.Select()

    End Function

    ''' <summary>
    ''' Always answers "0", so import_file fills every new row's columns from the sheet rather than
    ''' from a sequence.
    ''' </summary>
    Private Function AutoInc(ByVal str_colum_name As String, ByVal str_table_name As String) As String
        Return "0"
    End Function

    ''' <summary>
    ''' Returns "MSG|Proceso Exitoso" on success or "ERR|" plus a shortened message on failure;
    ''' cells are read by position, so the sheet's columns must follow the table's column order.
    ''' </summary>
    Public Overridable Function import_file(ByVal strFileName As String, ByVal strTableName As String) As String

        Dim dsAttachInfo As DataSet
        Dim dr As DataRow
        Dim aAttachInfoRows As DataRow()

        Dim adapter As IDbDataAdapter
        Dim detAttachInfoRows As DataRow()
        Dim wsRow As WorksheetRow
        Dim wso As Workbook = New Workbook
        Dim strCadena As String = ""

        Dim i As Integer = 0
        Dim strqry As String = " where ( 1=1 "
        Dim j As Integer = 0
        Dim conn As IDbConnection = Nothing


        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")
            wso.Load(strFileName)


            Dim strQueries As String()
            aAttachInfoRows = get_table_rows(strTableName, -1)
            ' One filter per sheet row; index 0 belongs to the header row and stays empty.
            ReDim strQueries(wso.Worksheets(0).Table.Rows.Count)

            For Each wsRow In wso.Worksheets(0).Table.Rows

                ' The first sheet row is treated as a header and adds no conditions.
                If j > 0 Then

                    strqry = strqry & " or ( "
                    For Each dr In aAttachInfoRows

                        If dr("PrimaryKey").ToString = "1" Then
                            Select Case DirectCast(dr("DataType"), Type).Name
                                Case "Decimal"

                                    ' The text is only checked to be a number; it goes into the
                                    ' SQL unchanged.
                                    Dim strNumero As String = numeric_cell_text(wsRow.Cells(i).Data.Text)
                                    strqry = strqry & strCadena & Formatter.FormatNumeric(dr("ColumnName").ToString()) & "=" & Formatter.FormatNumeric(strNumero)
                                    strQueries(j) += strCadena & dr("ColumnName").ToString() & " = " & strNumero

                                Case "DateTime"

                                    Dim strFecha As String = date_cell_text(wsRow.Cells(i).Data.Text)
                                    strqry = strqry & strCadena & Formatter.FormatDate(dr("ColumnName").ToString()) & "=" & Formatter.FormatDate(strFecha)
                                    strQueries(j) += strCadena & dr("ColumnName").ToString() & " = '" & strFecha & "'"

                                Case Else

                                    ' Other key types are compared as quoted strings with quotes
                                    ' doubled.
                                    strqry = strqry & strCadena & dr("ColumnName").ToString() & " = '" & Replace(wsRow.Cells(i).Data.Text, "'", "''") & "'"
                                    strQueries(j) += strCadena & dr("ColumnName").ToString() & " = '" & Replace(wsRow.Cells(i).Data.Text, "'", "''") & "'"

                            End Select

                            strCadena = " and "
                        End If

                        ' The cell index advances for every column, key or not, so the key cells
                        ' are found at their column positions.
                        i = i + 1
                    Next
                End If

                j = j + 1
                i = 0
                ' With string key CODE and rows "A" and "B'x", the text becomes " where ( 1=1  )
                ' or ( CODE = 'A' )  or ( CODE = 'B''x' ) ", and strQueries(1) = "CODE = 'A'".
                strqry = strqry & " ) "
                strCadena = ""
            Next

            adapter = Nothing
            ' Fetches the rows through an adapter with generated write commands; conn comes back
            ' ByRef and is released in Finally.
            dsAttachInfo = GetDatasetParaImportXML("Select * " & _
                                                   " from " & strTableName & strqry, _
                                                   True, _
                                                   adapter, _
                                                   -1, conn, strTableName)

            dsAttachInfo.Tables(0).TableName = strTableName

            Dim inc_f As Integer = 0
            Dim ic As Integer = 0
            Dim iColCount As Integer = dsAttachInfo.Tables(0).Columns.Count
            For Each wsRow In wso.Worksheets(0).Table.Rows

                If inc_f > 0 Then

                    ' The row's key filter, applied locally, finds whether the row already exists;
                    ' no match means a new row.
                    detAttachInfoRows = dsAttachInfo.Tables(0).Select(strQueries(inc_f))
                    Dim oRow As DataRow = dsAttachInfo.Tables(0).NewRow()
                    Dim bnewrow As Boolean = (detAttachInfoRows.Length = 0)

                    For Each dr In aAttachInfoRows

                        ' For a column named password in any case, the cell text is replaced in
                        ' the sheet by cls_helper.Encrypt's result before use.
                        If CStr(dr("ColumnName")).ToUpper() = "PASSWORD" Then
                            wsRow.Cells(ic).Data.Text = cls_helper.Encrypt(wsRow.Cells(ic).Data.Text, cls_helper.encrypt_key)
                        End If

                        If bnewrow Then
                            If Me.AutoInc(dr("ColumnName").ToString(), strTableName) = "1" Then
                                oRow(dr("ColumnName").ToString()) = GetSequenceValue("S_" & strTableName.Substring(2))
                            Else
                                oRow(dr("ColumnName").ToString()) = convert_dbvalue(wsRow.Cells(ic).Data.Text)
                            End If
                        Else

                            ' For an existing row, the cell at the position of the fetched table's
                            ' last column acts as a flag: "0" updates the first match column by
                            ' column, and any other value deletes it and skips the rest of this
                            ' row.
                            If wsRow.Cells(iColCount - 1).Data.Text = "0" Then
                                detAttachInfoRows(0)(dr("ColumnName").ToString()) = convert_dbvalue(wsRow.Cells(ic).Data.Text)
                            Else
                                detAttachInfoRows(0).Delete()
                                Exit For
                            End If
                        End If

                        ic = ic + 1
                    Next

                    If bnewrow Then
                        dsAttachInfo.Tables(0).Rows.Add(oRow)
                    End If

                End If

                ic = 0
                inc_f = inc_f + 1
            Next

            ' The single Update writes all inserts, updates and deletions, with no transaction
            ' attached to the generated commands.
            adapter.Update(dsAttachInfo)
            dsAttachInfo.Tables(0).AcceptChanges()

            Return "MSG|Proceso Exitoso"

        Catch ex As Exception
            ' Pauses two seconds, then returns at most 16 characters of the message with colons
            ' removed.
            System.Threading.Thread.Sleep(2000)
            Return "ERR|" & Left(ex.Message.Replace(":", ""), 16)
        Finally

            If Me(-1) Is Nothing AndAlso conn IsNot Nothing Then
                conn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Accepts the text if it parses as a decimal in the current culture or the invariant one, and
    ''' returns it unchanged; otherwise it throws, which import_file turns into an "ERR|" result.
    ''' </summary>
    Private Function numeric_cell_text(ByVal str_value As String) As String

        Dim decValue As Decimal
        Dim styles As NumberStyles = NumberStyles.Float Or NumberStyles.AllowThousands
        If str_value Is Nothing OrElse Not (Decimal.TryParse(str_value, styles, CultureInfo.CurrentCulture, decValue) OrElse _
                                            Decimal.TryParse(str_value, styles, CultureInfo.InvariantCulture, decValue)) Then
            Throw New FormatException("Valor numerico no valido")
        End If
        Return str_value

    End Function

    ''' <summary>
    ''' Accepts the text if it parses as a date in the current culture or the invariant one, and
    ''' returns it unchanged; otherwise it throws.
    ''' </summary>
    Private Function date_cell_text(ByVal str_value As String) As String

        Dim dtValue As DateTime
        If str_value Is Nothing OrElse Not (DateTime.TryParse(str_value, CultureInfo.CurrentCulture, DateTimeStyles.None, dtValue) OrElse _
                                            DateTime.TryParse(str_value, CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue)) Then
            Throw New FormatException("Fecha no valida")
        End If
        Return str_value

    End Function

    ''' <summary>
    ''' Nothing, or text equal to "NULL" after trimming (case-sensitive), becomes DBNull; any other
    ''' text is returned as is.
    ''' </summary>
    Private Function convert_dbvalue(ByRef str_value As String) As Object

        If str_value Is Nothing Then Return DBNull.Value
        If str_value.Trim().Equals("NULL") = True Then
            Return DBNull.Value
        Else
            Return str_value
        End If

    End Function

#End Region

#Region " Miembros Sobrecargados "

    ''' <summary>
    ''' Id -1 gives the connection set on _ActiveConnection; any other id asks the transaction
    ''' registry. Callers treat a Nothing result as a sign that they must open and dispose their own
    ''' connection.
    ''' </summary>
    Default Public ReadOnly Property ActiveConnection(ByVal intIdTransaccion As Integer) As IDbConnection
        Get
            If intIdTransaccion = -1 Then
                Return Me._ActiveConnection
            Else
                Return Me.Transaction.DarConexion(intIdTransaccion)
            End If
        End Get
    End Property
#End Region


End Class

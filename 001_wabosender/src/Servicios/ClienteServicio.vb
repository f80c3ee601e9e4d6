' Writes one synced customer DataSet from a file into the database inside a single transaction.
' SendCustomers is the only public entry point. It begins the transaction, then walks the known
' tables of the DataSet in a fixed order and turns each row into an insert or update. Some
' statements are hand-built SQL strings from the GetSql helpers; others are set up on
' Manager.Query and then run through ExecuteNonQuery. New-customer rows get their final id first,
' and that id is written into the related address and contact rows of the same DataSet, so that
' step must run before those tables are processed. Afterwards the handled tables are dropped, the
' rest is saved with SaveTempFile, and the transaction commits only if that save succeeds; any
' failure rolls back and raises OcurrioUnError.
Imports wa_bo_sender.Util
Imports System.Text
Imports System.Linq

Namespace Servicios
    ''' <summary>
    ''' Holds no data of its own beyond TempPath. All database work goes through Manager, and every
    ''' statement of one SendCustomers call shares the transaction id that call began.
    ''' </summary>
    Public Class ClienteServicio : Inherits Util.Common

        ''' <summary>
        ''' SendCustomers never lets an exception escape, so subscribers learn of failures only
        ''' through this event. Its message starts with the file name, and it is always raised
        ''' together with blnErrorInFile being set to True.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)

        Public Sub New(fileInfo As System.IO.FileInfo, manager As Cytenor.Application.eSFA.Data.DBManager, tpath As String)
            MyBase.New(fileInfo, manager)

            ' TempPath is assigned after MyBase.New returns, so the base constructor cannot see
            ' the value passed in tpath.
            TempPath = tpath
        End Sub
        ''' <summary>
        ''' Clears the caller's builder and reuses it, so each call overwrites whatever the previous
        ''' statement left there. The returned string is a separate copy. The values must follow the
        ''' column list one for one, and esfa_status is always written as the literal '0'.
        ''' </summary>
        Private Function GetSqlSaleDisplayAdversitingInsert(ByVal builder As StringBuilder, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append(" insert into t_display_adversiting (")
            builder.Append(" date_,")
            builder.Append(" system_company_id,")
            builder.Append(" route_id,")
            builder.Append(" customer_id,")
            builder.Append(" day_2,")
            builder.Append(" week,")
            builder.Append(" status_2,")
            builder.Append(" esfa_status,")
            builder.Append(" slp_code)")
            builder.Append(" values (")
            ' Only date_ uses the Date format; every other column of this insert goes through the
            ' String format, with NULL passed as FormatD's third argument.
            builder.Append(FormatD(row("date_"), Common.Format.Date, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("system_company_id"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_id"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("customer_id"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("day_2"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("week"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("status_2"), Common.Format.String, "NULL"))
            builder.Append(",'0'")
            builder.Append(",")
            builder.Append(FormatD(row("slp_code"), Common.Format.String, "NULL"))
            builder.Append(")")

            Return builder.ToString
        End Function
        ''' <summary>
        ''' Besides building the SQL, this has side effects on ds: it decides the customer's final
        ''' id and writes it into the related address and contact rows. For example, row id TMP1
        ''' with no series column might draw 1500 from the sequence; every t_address_x_customer and
        ''' t_contact_updates row whose customer_id is TMP1 becomes 1500 before SendCustomers
        ''' inserts them. The userId argument ends up in SLP_CODE.
        ''' </summary>
        Private Function GetSqlNewCustomerInsert(ByVal builder As StringBuilder, row As DataRow, userId As String, ds As DataSet) As String
            Dim customerNum As String
            ' When the source table has a series column, the id sent with the row is kept,
            ' trimmed. Otherwise every call draws a fresh value from s_new_customer, so calling
            ' this twice for one row consumes two sequence values.
            If row.Table.Columns.Contains("series") Then
                customerNum = row("customer_id").ToString().Trim
            Else
                customerNum = Manager.GetSequenceValue("s_new_customer")
            End If

            If ds.Tables.Contains("t_address_x_customer") Then
                ' The filter matches on the row's untrimmed customer_id text, so related rows are
                ' found only if their id is exactly equal, including spaces.
                Dim relatedRows() As DataRow = ds.Tables("t_address_x_customer").Select("customer_id ='" + row("customer_id").ToString + "'")
                For Each relatedRow As DataRow In relatedRows
                    relatedRow("customer_id") = customerNum
                Next
            End If
            ' DataSet table lookups by name ignore case when only one table has that name, so this
            ' reaches the same table that SendCustomers later reads as T_CONTACT_UPDATES.
            If ds.Tables.Contains("t_contact_updates") Then
                Dim relatedRows() As DataRow = ds.Tables("t_contact_updates").Select("customer_id ='" + row("customer_id").ToString + "'")
                For Each relatedRow As DataRow In relatedRows
                    relatedRow("customer_id") = customerNum
                Next
            End If
            builder.Length = 0
            builder.Append(" insert into t_new_customer (")
            builder.Append(" customer_id, ")
            builder.Append(" route_id, ")
            builder.Append(" system_company_id, ")
            builder.Append(" nit, ")
            builder.Append(" trade_name, ")
            builder.Append(" address2, ")
            builder.Append(" address, ")
            ' For rows flagged new = 'U' the phone column is named phones, otherwise TELEPHONE. In
            ' both cases the value comes from row("phones"), as the values section shows.
            If (row.Table.Columns.Contains("new")) AndAlso (row("new").ToString.Equals("U")) Then
                builder.Append(" phones, ")
            Else
                builder.Append(" TELEPHONE, ")
            End If
            builder.Append(" SLP_CODE, ")
            ' GROUP_ID and LEVEL_ID are added as a pair, and the values block checks the same
            ' GROUP_ID column, so the column and value counts stay equal.
            If row.Table.Columns.Contains("GROUP_ID") Then
                builder.Append(" GROUP_ID, ")
                builder.Append(" LEVEL_ID, ")
            End If
            builder.Append(" esfa_status")
            ' This extended column list must keep the same order as the values appended under the
            ' identical test further down; a reordering here shifts every following value into the
            ' wrong column.
            If row.Table.Columns.Contains("new") AndAlso row("new").ToString.Equals("U") Then
                builder.Append(" ,day_,")
                builder.Append(" week,")
                builder.Append(" priority,")
                builder.Append(" create_date ,")
                builder.Append(" business_type_id,")
                builder.Append(" name,")
                builder.Append(" company_name,")
                builder.Append(" zone,")
                builder.Append(" colony,")
                builder.Append(" village,")
                builder.Append(" small_village,")
                builder.Append(" canton,")
                builder.Append(" channel_id,")
                builder.Append(" credit_line,")
                builder.Append(" e_mail,")
                builder.Append(" mail_address,")
                builder.Append(" new,")
                builder.Append(" birthday,")
                builder.Append(" anniversary,")
                builder.Append(" comments,")
                builder.Append(" cellular,")
                builder.Append(" latitude,")
                builder.Append(" longitude,")
                builder.Append(" id_viaje,")
                builder.Append(" date_created")
            End If
            ' series, serie_type and cust_num appear only when the series column exists, which is
            ' the same test that decided to keep the row's own customer_id.
            If row.Table.Columns.Contains("series") Then
                builder.Append(", series ")
                builder.Append(", serie_type")
                builder.Append(", cust_num ")
            End If

            builder.Append(" ) ")
            builder.Append(" values ( ")

            ' With no new, GROUP_ID or series columns, the statement has ten columns (customer_id
            ' through esfa_status) and ten values (customerNum through the '0' status). Each
            ' optional block adds the same number of columns and values.
            builder.Append(FormatD(customerNum, Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_id"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("system_company_id"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("nit"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("trade_name"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("address2"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("address"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("phones"), Common.Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(userId, Common.Format.String, "NULL"))
            If row.Table.Columns.Contains("GROUP_ID") Then
                builder.Append(",")
                builder.Append(FormatD(row("group_id"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("level_id"), Common.Format.String, "NULL"))
            End If
            builder.Append(",")
            ' esfa_status starts at '0', like the other inserts in this class.
            builder.Append(FormatD("0", Common.Format.String, "NULL"))
            If row.Table.Columns.Contains("new") AndAlso row("new").ToString.Equals("U") Then
                builder.Append(",")
                builder.Append(FormatD(row("day_"), Common.Format.String, "NULL"))
                builder.Append(",")
                ' week, priority, credit_line and id_viaje use the Numeric format, and the date
                ' columns use the Date format. Everything else in this block is written as a
                ' string.
                builder.Append(FormatD(row("week"), Common.Format.Numeric, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("priority"), Common.Format.Numeric, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("create_date"), Common.Format.Date, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("business_type_id"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("name"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("company_name"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("zone"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("colony"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("village"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("small_village"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("canton"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("channel_id"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("credit_line"), Common.Format.Numeric, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("e_mail"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("mail_address"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("new"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("birthday"), Common.Format.Date, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("anniversary"), Common.Format.Date, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("comments"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("cellular"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("latitude"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("longitude"), Common.Format.String, "NULL"))
                builder.Append(",")
                builder.Append(FormatD(row("id_viaje"), Common.Format.Numeric, "NULL"))
                builder.Append(",")
                ' The current time, formatted as a date, is given to FormatD as its third argument
                ' for date_created, where the other columns pass NULL.
                builder.Append(FormatD(row("date_created"), Common.Format.Date, FormatD(Now(), Common.Format.Date, "NULL")))
            End If
            If row.Table.Columns.Contains("series") Then
                builder.Append(",  ")
                builder.Append(FormatD(row("series"), Common.Format.String, "NULL"))
                builder.Append(", ")
                builder.Append(FormatD(row("serie_type"), Common.Format.String, "NULL"))
                builder.Append(",  ")
                builder.Append(FormatD(row("cust_num"), Common.Format.Numeric, "NULL"))
            End If

            builder.Append(")")

            Return builder.ToString
        End Function
        ''' <summary>
        ''' Returns Nothing when Helper.ActualizarClientes is off or when no t_customer row has this
        ''' customer_id; SendCustomers then skips the update. The existence check runs on the same
        ''' transaction id, so it also sees rows written earlier in this transaction. It looks up
        ''' the row's own customer_id, which GetSqlNewCustomerInsert does not change.
        ''' </summary>
        Private Function GetSqlUpdateCustomer(ByVal sb As StringBuilder, ByVal row As DataRow, ByVal idTransaccion As Integer) As String
            If Not Helper.ActualizarClientes Then Return Nothing

            sb.Length = 0
            sb.Append("select customer_id ")
            sb.Append("from t_customer ")
            ' Single quotes in the id are doubled so the value can sit inside the quoted SQL
            ' literal.
            sb.Append(String.Format(" where customer_id  = '{0}' ", row("customer_id").ToString.Trim.Replace("'", "''")))
            Dim existe As Boolean = Manager.GetDatatable(sb.ToString(), True, "my_table", idTransaccion).Rows.Count > 0

            If existe Then
                sb.Length = 0
                sb.Append("update t_customer set ")
                sb.Append(String.Format(" nit = {0}, ", FormatD(row("nit"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" address = {0}, ", FormatD(row("address"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" name = {0}, ", FormatD(row("name"), Common.Format.String, "NULL")))
                ' company_name and contact_person both take the row's name value; the row supplies
                ' no separate fields for them.
                sb.Append(String.Format(" company_name = {0}, ", FormatD(row("name"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" trade_name = {0}, ", FormatD(row("trade_name"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" address2 = {0}, ", FormatD(row("address2"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" zone = {0}, ", FormatD(row("zone"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" village = {0}, ", FormatD(row("village"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" contact_person = {0}, ", FormatD(row("name"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" phones = {0} ", FormatD(row("phones"), Common.Format.String, "NULL")))
                sb.Append(String.Format(" where customer_id  = '{0}' ", row("customer_id").ToString.Trim.Replace("'", "''")))

                Return (sb.ToString())
            End If

            Return Nothing
        End Function
        ''' <summary>
        ''' Updates one existing route assignment, matched on customer, route, company, DAY_ and
        ''' WEEK_. The company comes from the row when the table has a system_company_id column,
        ''' otherwise from strIdEmpresa. PRIORITY is passed as the raw value, and the other fields
        ''' are passed as text.
        ''' </summary>
        Private Sub GenerarQueryUpdateClientesXRuta(ByVal dr As DataRow, ByVal strIdRuta As String, ByVal strIdEmpresa As String, ByVal intIdTransaccion As Integer)
            With Manager.Query
                .From("T_CUSTOMERS_X_T_ROUTE ")
                .Update("PRIORITY", dr("PRIORITY"))
                .Update("DEACTIVATE", dr("DEACTIVATE").ToString)
                .Update("DEACTIVATE_COMMENT", dr("DEACTIVATE_COMMENT").ToString)
                .Where("CUSTOMER_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, dr("CUSTOMER_ID").ToString)
                .Where("ROUTE_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, strIdRuta)
                If dr.Table.Columns.Contains("system_company_id") Then
                    .Where("SYSTEM_COMPANY_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, dr("SYSTEM_COMPANY_ID").ToString)
                Else
                    .Where("SYSTEM_COMPANY_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, strIdEmpresa)
                End If
                .Where("DAY_", Cytenor.Data.QueryBuilder.RelOps.Equals, dr("DAY_").ToString, False)
                .Where("WEEK_", Cytenor.Data.QueryBuilder.RelOps.Equals, dr("WEEK_").ToString, False)
            End With
            ' ExecuteNonQuery with only the transaction id runs the statement just set up on
            ' Manager.Query. The same pattern is used in the other Generar methods.
            Manager.ExecuteNonQuery(intIdTransaccion)
        End Sub
        ''' <summary>
        ''' Uses its own new builder rather than the shared one. CUSTOMER_ID is read after
        ''' GetSqlNewCustomerInsert may have replaced it with a new customer's final id.
        ''' </summary>
        Private Function GetSqlContactUpdates(ByVal row As DataRow, ByVal strIdRuta As String) As String
            Dim sb As New StringBuilder()
            sb.Append("insert into T_CONTACT_UPDATES (CONTACT_ID, CUSTOMER_ID, NAME, COMMENTS, ROUTE_ID, ESFA_STATUS) values ( ")
            sb.Append(FormatD(row("CONTACT_ID"), Common.Format.String, "NULL"))
            sb.Append(",")
            sb.Append(FormatD(row("CUSTOMER_ID"), Common.Format.String, "NULL"))
            sb.Append(",")
            sb.Append(FormatD(row("NAME"), Common.Format.String, "NULL"))
            sb.Append(",")
            sb.Append(FormatD(row("COMMENTS"), Common.Format.String, "NULL"))
            sb.Append(",")
            sb.Append(FormatD(strIdRuta, Common.Format.String, "NULL"))
            sb.Append(",")
            sb.Append("'0' ")
            sb.Append(") ")

            Return sb.ToString
        End Function
        ''' <summary>
        ''' The SLP_CODE here is userId, while GenerarInsertDatosGen stores the sales employee id in
        ''' the same column.
        ''' </summary>
        Private Sub GenerarInsertDatosFact(ByVal dr As DataRow, ByVal strIdRuta As String, ByVal strIdEmpresa As String, ByVal intIdTransaccion As Integer, ByVal userId As String)
            With Manager.Query
                .From("T_CUSTOMER_INV_UPDATES")
                .Insert("CUSTOMER_ID", dr("CUSTOMER_ID").ToString)
                If dr.Table.Columns.Contains("system_company_id") Then
                    .Insert("SYSTEM_COMPANY_ID", dr("SYSTEM_COMPANY_ID").ToString)
                Else
                    .Insert("SYSTEM_COMPANY_ID", strIdEmpresa)
                End If

                ' CDate throws when UPDATE_DATE is DBNull or not a date, and that exception rolls
                ' back the whole file in SendCustomers.
                .Insert("UPDATE_DATE", CDate(dr("UPDATE_DATE")))
                .Insert("NIT", dr("NIT").ToString)
                .Insert("TRADE_NAME", dr("TRADE_NAME").ToString)
                .Insert("ADDRESS2", dr("ADDRESS2").ToString)
                .Insert("ROUTE_ID", strIdRuta)
                .Insert("SLP_CODE", userId)
                .Insert("ESFA_STATUS", "0")
            End With
            Manager.ExecuteNonQuery(intIdTransaccion)
        End Sub

        ''' <summary>
        ''' Same shape as GenerarInsertDatosFact but for telephone and address, with the company
        ''' taken from the row when present, otherwise from strIdEmpresa.
        ''' </summary>
        Private Sub GenerarInsertDatosGen(ByVal dr As DataRow, ByVal strIdRuta As String, ByVal strIdEmpresa As String, ByVal strIdVendedor As String, ByVal intIdTransaccion As Integer)
            With Manager.Query
                .From("T_CUSTOMER_GEN_UPDATES")
                .Insert("CUSTOMER_ID", dr("CUSTOMER_ID").ToString)
                If dr.Table.Columns.Contains("system_company_id") Then
                    .Insert("SYSTEM_COMPANY_ID", dr("SYSTEM_COMPANY_ID").ToString)
                Else
                    .Insert("SYSTEM_COMPANY_ID", strIdEmpresa)
                End If
                .Insert("UPDATE_DATE", CDate(dr("UPDATE_DATE")))
                .Insert("TELEPHONE", dr("TELEPHONE").ToString)
                .Insert("ADDRESS", dr("ADDRESS").ToString)
                .Insert("ESFA_STATUS", "0")
                .Insert("ROUTE_ID", strIdRuta)
                .Insert("SLP_CODE", strIdVendedor)
            End With
            Manager.ExecuteNonQuery(intIdTransaccion)
        End Sub
        ''' <summary>
        ''' Unlike the other inserts, system_company_id is read from the row with no fallback
        ''' parameter, so the table must carry that column. CInt fails on a missing level_id, which
        ''' also rolls back the file.
        ''' </summary>
        Private Sub GenerarInsertDireccionesPorCliente(ByVal dr As DataRow, ByVal strIdRuta As String, ByVal intIdTransaccion As Integer)
            With Manager.Query
                .From("T_ADDRESS_X_CUSTOMER")
                .Insert("system_company_id", dr("system_company_id").ToString)
                .Insert("customer_id", dr("customer_id").ToString)
                .Insert("name", dr("name").ToString)
                .Insert("address", dr("address").ToString)
                .Insert("zone", dr("zone").ToString)
                .Insert("group_id", dr("group_id").ToString)
                .Insert("level_id", CInt(dr("level_id")))
                .Insert("zip_code", dr("zip_code").ToString)
                .Insert("latitude", dr("latitude").ToString)
                .Insert("longitude", dr("longitude").ToString)
                .Insert("SLP_CODE", dr("SLP_CODE").ToString)
                .Insert("ESFA_STATUS", "0")
                ' The error and ERP reference columns start with fixed placeholder values.
                .Insert("ERROR_CODE", "-")
                .Insert("ERROR_DESCRIPTION", "--")
                .Insert("ERP_REFERENCE", "0")
                .Insert("ROUTE_ID", strIdRuta)
                ' USER_ID repeats the row's SLP_CODE.
                .Insert("USER_ID", dr("SLP_CODE").ToString)
            End With
            Manager.ExecuteNonQuery(intIdTransaccion)
        End Sub
        ''' <summary>
        ''' Processes the tables in this order: display, new customers, route assignments,
        ''' addresses, contacts, invoice updates, general updates. New customers must come before
        ''' addresses and contacts because that step rewrites their customer ids. blnErrorInFile is
        ''' only ever set to True, never cleared, so the caller must initialise it. Errors never
        ''' propagate.
        ''' </summary>
        Public Sub SendCustomers(ByVal customer As DataSet, ByVal routeId As String, ByVal saleEmployId As String, ByVal systemCompanyId As String, ByVal userId As String, ByRef blnErrorInFile As Boolean)
            Dim sb As New StringBuilder
            Dim sql As String = ""
            Dim intIdTransaction As Integer

            Try
                ' If Begin fails there is nothing to roll back, so the method flags the file,
                ' raises the event and returns before touching any table.
                intIdTransaction = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar información de clientes ")
                Return
            End Try

            Try
                ' Tables returns Nothing for a missing name, so this check and the Contains checks
                ' below behave the same when the table is absent.
                If (Not customer.Tables("t_display_adversiting") Is Nothing) AndAlso (customer.Tables("t_display_adversiting").Rows.Count > 0) Then
                    ' A failure in any display row rolls back the whole file through the outer
                    ' handler.
                    Try
                        For Each row As DataRow In customer.Tables("t_display_adversiting").Rows
                            sql = Me.GetSqlSaleDisplayAdversitingInsert(sb, row)
                            Manager.ExecuteNonQuery(sql, intIdTransaction)
                        Next
                    Catch
                        Throw
                    End Try
                End If

                ' Each new customer is inserted and then, when GetSqlUpdateCustomer returns a
                ' statement, also updated in t_customer, all within the same transaction.
                If customer.Tables.Contains("t_new_customers_added") AndAlso (customer.Tables("t_new_customers_added").Rows.Count > 0) Then
                    Try
                        For Each row As DataRow In customer.Tables("t_new_customers_added").Rows
                            sql = Me.GetSqlNewCustomerInsert(sb, row, saleEmployId, customer)
                            Manager.ExecuteNonQuery(sql, intIdTransaction)
                            sql = Me.GetSqlUpdateCustomer(sb, row, intIdTransaction)
                            If sql IsNot Nothing Then
                                Manager.ExecuteNonQuery(sql, intIdTransaction)
                            End If
                        Next
                    Catch ex As Exception
                        ' Only the message is kept, and it reaches the outer handler, which
                        ' appends it to the error text.
                        Throw New Exception(ex.Message)
                    End Try

                End If

                If (Not customer.Tables("t_customers_x_t_route") Is Nothing) AndAlso (customer.Tables("t_customers_x_t_route").Rows.Count > 0) Then
                    ' A failure in any route assignment row rolls back the whole file through the
                    ' outer handler.
                    Try
                        For Each r As DataRow In customer.Tables("t_customers_x_t_route").Rows
                            Call GenerarQueryUpdateClientesXRuta(r, routeId, systemCompanyId, intIdTransaction)
                        Next
                    Catch
                        Throw
                    End Try
                End If

                If customer.Tables.Contains("t_address_x_customer") AndAlso (customer.Tables("t_address_x_customer").Rows.Count > 0) Then
                    ' A failure in any address row rolls back the whole file through the outer
                    ' handler.
                    Try
                        For Each r As DataRow In customer.Tables("t_address_x_customer").Rows
                            Call GenerarInsertDireccionesPorCliente(r, routeId, intIdTransaction)
                        Next
                    Catch ex As Exception
                        Throw
                    End Try
                End If

                ' The contact rows here may already carry new customer ids assigned during the
                ' new-customer loop above.
                If customer.Tables.Contains("T_CONTACT_UPDATES") AndAlso (customer.Tables("T_CONTACT_UPDATES").Rows.Count > 0) Then
                    Try
                        For Each r As DataRow In customer.Tables("T_CONTACT_UPDATES").Rows
                            sql = Me.GetSqlContactUpdates(r, routeId)
                            Manager.ExecuteNonQuery(sql, intIdTransaction)
                        Next
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try
                End If
                ' These two tables are processed only when present; an empty table simply runs no
                ' loop, and any exception goes straight to the outer handler.
                If customer.Tables.Contains("T_CUSTOMER_INV_UPDATES") Then
                    For Each r As DataRow In customer.Tables("T_CUSTOMER_INV_UPDATES").Rows
                        GenerarInsertDatosFact(r, routeId, systemCompanyId, intIdTransaction, userId)
                    Next
                End If
                If customer.Tables.Contains("T_CUSTOMER_GEN_UPDATES") Then
                    For Each r As DataRow In customer.Tables("T_CUSTOMER_GEN_UPDATES").Rows
                        GenerarInsertDatosGen(r, routeId, systemCompanyId, saleEmployId, intIdTransaction)
                    Next
                End If
                ' Only the route, display and new-customer tables are dropped before saving. The
                ' address, contact and update tables stay in the saved set.
                RemoveDtFromDs(customer, "T_CUSTOMERS_X_T_ROUTE")
                RemoveDtFromDs(customer, "t_display_adversiting")
                RemoveDtFromDs(customer, "t_new_customers_added")
                ' t_presets must exist; otherwise this line throws and the whole file is rolled
                ' back. Only the first customers preset row is marked Deleted; it stays in the
                ' table until changes are accepted.
                If customer.Tables("t_presets").Select(" set_name = 'customers'").Length > 0 Then customer.Tables("t_presets").Select(" set_name = 'customers'")(0).Delete()
                ' The commit waits for the save, so the database changes and the saved file either
                ' both go through or the transaction is rolled back.
                If SaveTempFile(customer) Then
                    Me.Manager.Transaction.Commit(intIdTransaction)
                Else
                    Me.Manager.Transaction.Rollback(intIdTransaction)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar información de clientes ")
                End If
            Catch ex As Exception
                Me.Manager.Transaction.Rollback(intIdTransaction)
                blnErrorInFile = True
                ' sql holds the last hand-built statement. When a Query-builder step fails, such
                ' as an address insert, the message shows an earlier statement, or an empty one if
                ' none was built.
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar informacion de clientes: " & sql & ex.Message)
            End Try
        End Sub
    End Class
End Namespace

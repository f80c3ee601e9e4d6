Imports System.Text
Imports System.Data.SqlClient
Imports wa_bo_sender.DTO
Imports wa_bo_sender.Util
Imports Cytenor.Data

Namespace Servicios
    ''' <summary>
    ''' Takes a DataSet of sales orders received from a handheld and writes order headers, order
    ''' lines, promotion condition groups and signatures inside one transaction. It can also create
    ''' stock movement requests. It then removes the processed tables and saves what remains of the
    ''' DataSet through SaveTempFile. SendSalesOrders is the public entry point. Each private
    ''' builder clears the StringBuilder it receives, refills it and returns its text, so one
    ''' builder can be reused for every statement.
    ''' </summary>
    Public Class OrdenServicio
        Inherits Util.Common
        ''' <summary>
        ''' Builds a literal INSERT into t_signature from one signature row. Each value goes through
        ''' FormatD with the literal NULL as its third argument, and the image uses the ByteArray
        ''' format. Setting Length to 0 first discards whatever the caller left in the builder.
        ''' InsertarFirmaDePedido writes the same columns with parameters and uses the generated
        ''' header id instead of the row's doc_entry.
        ''' </summary>
        Private Function ObtenerInsertFirmaDePedidos(ByRef builder As StringBuilder, ByRef row As DataRow) As String
            builder.Length = 0
            builder.Append(" insert into t_signature( ")
            builder.Append(" doc_entry")
            builder.Append(" ,system_company_id")
            builder.Append(" ,doc_num")
            builder.Append(" ,series")
            builder.Append(" ,serie_type")
            builder.Append(" ,doc_type")
            builder.Append(" ,object_type")
            builder.Append(" ,img")
            builder.Append(" )")
            builder.Append(" values(")
            builder.Append(FormatD(row("doc_entry"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_num"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("series"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("serie_type"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_type"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("object_type"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            ' The image bytes are turned into SQL text by FormatD, so the statement grows with the
            ' size of the signature.
            builder.Append(FormatD(row("img"), Format.ByteArray, "NULL"))
            builder.Append(" )")

            Return builder.ToString()
        End Function


        ''' <summary>
        ''' Passes the file and database manager to the base class and stores the temporary path in
        ''' TempPath. The file's Name later prefixes every message raised through OcurrioUnError.
        ''' </summary>
        Sub New(ByVal fileInfo As System.IO.FileInfo, ByVal manager As Cytenor.Application.eSFA.Data.DBManager, ByVal tpath As String)
            MyBase.New(fileInfo, manager)
            TempPath = tpath
        End Sub

        ''' <summary>
        ''' Builds the UPDATE used when the handheld sends an order the back office already knows,
        ''' that is, one whose doc_entry_bo is not null. Only paid_to_date, paid_fc and update_date
        ''' change. The target row is found by doc_entry_bo and system_company_id, not by the
        ''' handheld's doc_entry. update_date comes from the row here, whereas the insert path
        ''' writes the #SYSDATE# token.
        ''' </summary>
        Private Function GetTSaleOrderSqlUpdate(ByVal builder As StringBuilder, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append(" update t_sale_order")
            builder.Append(" set    ")
            builder.Append(" paid_to_date      = ")
            builder.Append(FormatD(row("paid_to_date"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" paid_fc           = ")
            builder.Append(FormatD(row("paid_fc"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" update_date       = ")
            builder.Append(FormatD(row("update_date"), Format.Date, "NULL"))
            builder.Append(" where  doc_entry         = ")
            builder.Append(FormatD(row("doc_entry_bo"), Format.Numeric, "NULL"))
            builder.Append(" and    system_company_id = ")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Applies dispatch status changes to an order that already exists, found by doc_num,
        ''' serie_type and series. If the lookup finds no row, nothing is written. Each flag can
        ''' only be raised: esfa_status can become '1' and canceled can become 'Y', never the
        ''' reverse. SendSalesOrders calls this only when Helper.DespachoEsfa is on.
        ''' </summary>
        Private Sub ExecuteTSaleOrderSqlUpdate(ByVal row As DataRow, ByVal idTransaccion As Integer)
            Dim sQL As New StringBuilder

            sQL.Append("select doc_entry ")
            sQL.Append("from t_sale_order ")
            sQL.Append(" where doc_num = ")
            ' LiteralNumerico renders doc_num with invariant culture, so the SQL always gets a dot
            ' as the decimal separator whatever the server's regional settings are.
            sQL.Append(LiteralNumerico(row("doc_num")))
            sQL.Append(" and serie_type = '")
            ' Text values are trimmed and their single quotes doubled before being placed between
            ' quotes. For example, O'A becomes 'O''A'.
            sQL.Append(row("serie_type").ToString().Trim().Replace("'", "''"))
            sQL.Append("' ")
            sQL.Append("and series = '")
            sQL.Append(row("series").ToString().Trim().Replace("'", "''"))
            sQL.Append("' ")

            ' Only the number of returned rows matters; the doc_entry values fetched are never
            ' read.
            Dim _Dt_SaleOrder As DataTable = Manager.GetDatatable(sQL.ToString(), True, "my_table", idTransaccion)

            If _Dt_SaleOrder.Rows.Count > 0 Then 'Si ya existe el pedido en el dispositivo movil
                ' Object.Equals against the String "1" is true only when the column holds exactly
                ' that string. A numeric 1, DBNull or a padded "1 " does not match, so no update
                ' is issued.
                If row("esfa_status").Equals("1") Then
                    ' The lookup text is no longer needed, so the builder is cleared and the
                    ' UPDATE reuses the same three key conditions.
                    sQL.Length = 0
                    sQL.Append("update t_sale_order set ")
                    sQL.Append("esfa_status = '1' ")
                    sQL.Append(" where doc_num = ")
                    sQL.Append(LiteralNumerico(row("doc_num")))
                    sQL.Append(" and serie_type = '")
                    sQL.Append(row("serie_type").ToString().Trim().Replace("'", "''"))
                    sQL.Append("' ")
                    sQL.Append("and series = '")
                    sQL.Append(row("series").ToString().Trim().Replace("'", "''"))
                    sQL.Append("' ")

                    Manager.ExecuteUpdate(sQL.ToString(), idTransaccion)
                End If

                ' The cancel check is independent of the status check. One call can therefore
                ' issue zero, one or two UPDATEs, all in the caller's transaction.
                If row("canceled").Equals("Y") Then
                    sQL.Length = 0
                    sQL.Append("update t_sale_order set ")
                    sQL.Append("canceled = 'Y' ")
                    sQL.Append(" where doc_num = ")
                    sQL.Append(LiteralNumerico(row("doc_num")))
                    sQL.Append(" and serie_type = '")
                    sQL.Append(row("serie_type").ToString().Trim().Replace("'", "''"))
                    sQL.Append("' ")
                    sQL.Append("and series = '")
                    sQL.Append(row("series").ToString().Trim().Replace("'", "''"))
                    sQL.Append("' ")

                    Manager.ExecuteUpdate(sQL.ToString(), idTransaccion)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Converts a numeric value or numeric text to Decimal and back to text with invariant
        ''' culture. For example, 12.50D gives "12.50" and the string "7" gives "7". DBNull or
        ''' non-numeric text makes Convert throw. Through the SO_UPDT_DISP wrapper in
        ''' SendSalesOrders, that rolls back the whole file.
        ''' </summary>
        Private Shared Function LiteralNumerico(ByVal value As Object) As String
            Return Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Builds the INSERT for a new order header. docEntry is the back-office id drawn from
        ''' s_sale_order, and docEntryHh is the handheld's own doc_entry. Both are appended as raw
        ''' text without quoting, so they must already be valid numeric literals. Columns and values
        ''' are written in the same order, and each optional column is guarded by the same test in
        ''' both halves so the two counts stay equal.
        ''' </summary>
        Private Function GetTSaleOrderSql(ByVal builder As StringBuilder, ByVal row As DataRow, ByVal routeId As String, ByVal docEntry As String, ByVal docEntryHh As String) As String
            builder.Length = 0
            builder.Append("  insert into t_sale_order (")
            builder.Append("  doc_entry")
            builder.Append("  ,system_company_id")
            builder.Append("  ,doc_num")
            builder.Append("  ,doc_type")
            builder.Append("  ,canceled")
            builder.Append("  ,hand_written")
            builder.Append("  ,printed")
            builder.Append("  ,object_type")
            builder.Append("  ,doc_date")
            builder.Append("  ,doc_due_date")
            builder.Append("  ,card_code")
            builder.Append("  ,card_name")
            builder.Append("  ,address")
            builder.Append("  ,vat_sum")
            builder.Append("  ,vat_sum_fc")
            builder.Append("  ,disc_percent")
            builder.Append("  ,disc_sum")
            builder.Append("  ,disc_sum_fc")
            builder.Append("  ,doc_curr")
            builder.Append("  ,doc_rate")
            builder.Append("  ,doc_total")
            builder.Append("  ,doc_total_fc")
            builder.Append("  ,paid_to_date")
            builder.Append("  ,paid_fc")
            builder.Append("  ,ref1")
            builder.Append("  ,ref2")
            builder.Append("  ,comments")
            builder.Append("  ,doc_time")
            builder.Append("  ,slp_code")
            builder.Append("  ,confirmed")
            builder.Append("  ,create_date")
            builder.Append("  ,series")
            builder.Append("  ,serie_type")
            builder.Append("  , tax_date")
            builder.Append("  ,address2")
            builder.Append("  ,paid_sum")
            builder.Append("  ,paid_sum_fc")
            builder.Append("  ,update_date")
            builder.Append("  ,closing_date")
            builder.Append("  ,vat_date")
            builder.Append("  ,cancel_date")
            builder.Append("  ,doc_status")
            builder.Append("  ,sync")
            builder.Append("  ,esfa_status")
            builder.Append("  ,error_code")
            builder.Append("  ,error_description")
            builder.Append("  ,vm_reference")
            builder.Append("  ,route_id ")
            builder.Append("  ,doc_entry_hh")
            ' payment_method_id is listed only when the incoming table has that column. Its value
            ' is appended under the identical Contains test near the end of the statement.
            If (row.Table.Columns.Contains("payment_method_id")) Then builder.Append(",payment_method_id")
            builder.Append("  ) ")
            builder.Append("  values (  ")
            ' doc_entry receives the generated id rather than the row's doc_entry, so the handheld
            ' number survives only in doc_entry_hh.
            builder.Append(docEntry)
            builder.Append("  ,")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_num"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_type"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("canceled"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("hand_written"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("printed"), Format.String, "NULL"))
            builder.Append("  ,")
            ' The row's own object_type column is not read; the literal is always written.
            builder.Append("16") ':.PEDIDO VENTA
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_due_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("card_code"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("card_name"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("address"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("vat_sum"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("vat_sum_fc"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("disc_percent"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("disc_sum"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("disc_sum_fc"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_curr"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_rate"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_total"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_total_fc"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("paid_to_date"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("paid_fc"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("ref1"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("ref2"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("comments"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_time"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("slp_code"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("confirmed"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("create_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("series"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("serie_type"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("tax_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("address2"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("paid_sum"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("paid_sum_fc"), Format.Numeric, "NULL"))
            builder.Append("  ,")
            ' update_date is written as the #SYSDATE# token instead of a row value, so the
            ' handheld's update time is not stored on insert.
            builder.Append(" #SYSDATE# ")
            builder.Append("  ,")
            builder.Append(FormatD(row("closing_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("vat_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("cancel_date"), Format.Date, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("doc_status"), Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(row("sync"), Format.String, "NULL"))
            builder.Append("  ,")
            ' When the column exists, its value goes through FormatD with '0' as the third
            ' argument. When the column is absent, the literal '0' is written. Either way, a new
            ' order has an esfa_status value to start from.
            If (row.Table.Columns.Contains("esfa_status")) Then
                builder.Append(FormatD(row("esfa_status"), Format.String, "'0'"))
            Else
                builder.Append("'0'")
            End If
            builder.Append("  ,")
            ' error_code, error_description and vm_reference are given Nothing, so each receives
            ' what FormatD produces for a missing value with NULL as its third argument.
            builder.Append(FormatD(Nothing, Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(Nothing, Format.String, "NULL"))
            builder.Append("  ,")
            builder.Append(FormatD(Nothing, Format.String, "NULL"))
            builder.Append("  ,")
            ' route_id comes from the caller, not from the row, and is quoted with any embedded
            ' single quotes doubled.
            builder.Append("'")
            builder.Append(Replace(routeId, "'", "''"))
            builder.Append("'")
            builder.Append(",")
            ' doc_entry_hh stores the handheld number next to the generated doc_entry and is
            ' appended unquoted.
            builder.Append(docEntryHh)
            If (row.Table.Columns.Contains("payment_method_id")) Then
                builder.Append(",")
                builder.Append(FormatD(row("payment_method_id"), Format.String, "NULL"))
            End If
            builder.Append(" )")

            Return builder.ToString()
        End Function


        ''' <summary>
        ''' Builds the INSERT for one order line. docEntry is the header's generated id, taken from
        ''' the Document registered under the line's handheld doc_entry. That way a line follows its
        ''' header even though the line row itself carries the device number. Values follow the
        ''' column list one for one.
        ''' </summary>
        Private Function GetTSaleOrderRowSql(ByVal builder As StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
            builder.Length = 0
            builder.Append("  insert into t_sale_order_row (")
            builder.Append("system_company_id")
            builder.Append(", doc_entry")
            builder.Append(", line_num")
            builder.Append(", target_type")
            builder.Append(", target_entry")
            builder.Append(", base_ref")
            builder.Append(", base_type")
            builder.Append(", base_entry")
            builder.Append(", base_line")
            builder.Append(", line_status")
            builder.Append(", item_code")
            builder.Append(", description")
            builder.Append(", quantity")
            builder.Append(", ship_date")
            builder.Append(", open_qty")
            builder.Append(", price")
            builder.Append(", currency")
            builder.Append(", rate")
            builder.Append(", disc_prcnt")
            builder.Append(", line_total")
            builder.Append(", total_frgn")
            builder.Append(", open_sum")
            builder.Append(", open_sum_fc")
            builder.Append(", whs_code")
            builder.Append(", slp_code")
            builder.Append(", commission")
            builder.Append(", tax_status")
            builder.Append(", vat_prcnt")
            builder.Append(", tax_type")
            builder.Append(", tax_code")
            builder.Append(", vat_sum")
            builder.Append(", vat_sum_frgn")
            builder.Append(", base_qty")
            builder.Append(", base_open_qty")
            builder.Append(", family_id")
            builder.Append(", family_dsc")
            builder.Append(", brand_id")
            builder.Append(", brand_dsc")
            builder.Append(", flavor_id")
            builder.Append(", flavor_dsc")
            builder.Append(", promotional")
            builder.Append(", selling_um")
            builder.Append(", acct_code")
            builder.Append(", stock_um")
            builder.Append(", selling_qty")
            ' When an EXCLUSIVE column exists, the column list gets the #I#EXCLUSIVE#D# token
            ' rather than a plain name. The matching value is added under the same test further
            ' down.
            If (row.Table.Columns.Contains("EXCLUSIVE")) Then
                builder.Append(" , #I#EXCLUSIVE#D# ")
            End If

            builder.Append("  ) ")
            builder.Append("  values (  ")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(docEntry)
            builder.Append(", ")
            ' line_num is copied from the handheld row, so line numbering inside the order is
            ' whatever the device sent.
            builder.Append(FormatD(row("line_num"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("target_type"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("target_entry"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("base_ref"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("base_type"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("base_entry"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("base_line"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("line_status"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("item_code"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("description"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("quantity"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("ship_date"), Format.Date, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("open_qty"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("price"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("currency"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("rate"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("disc_prcnt"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("line_total"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("total_frgn"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("open_sum"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("open_sum_fc"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("whs_code"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("slp_code"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("commission"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("tax_status"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("vat_prcnt"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("tax_type"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("tax_code"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("vat_sum"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("vat_sum_frgn"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("base_qty"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("base_open_qty"), Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("family_id"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("family_dsc"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("brand_id"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("brand_dsc"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("flavor_id"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("flavor_dsc"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("promotional"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("selling_um"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("acct_code"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("stock_um"), Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD(row("selling_qty"), Format.Numeric, "NULL"))

            If (row.Table.Columns.Contains("EXCLUSIVE")) Then
                builder.Append(", ")
                ' The value is converted with ToString before FormatD and uses 'N' as the third
                ' argument instead of NULL.
                builder.Append(FormatD(row("EXCLUSIVE").ToString(), Format.String, "'N'"))
            End If

            builder.Append("  )")

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Writes the header of a batched movement request as an INSERT...SELECT from T_ROUTE
        ''' joined to T_USER on the sales employee. If routeId matches no route, or the route's
        ''' employee has no user, no header row is created. reqNum is placed unquoted as no_doc and
        ''' also inside the description text. The statement runs at once in the given transaction.
        ''' </summary>
        Private Sub AgrergarEncabezadoMovimiento(ByVal sQL As StringBuilder, ByVal dbUser As String _
                                                 , ByVal reqNum As String, ByVal routeId As String, ByVal intIdTransaccion As Integer, Optional ByVal routedate As Date = Nothing)
            ' A Date cannot be null, so an omitted routedate arrives as Nothing, the minimum Date,
            ' and is replaced by the current time. Only the MSSQL branch below reads routedate;
            ' the other branch writes sysdate for fecha.
            If routedate = Nothing Then
                routedate = Date.Now
            End If
            ' On engines other than MSSQL, the header goes to gt_movbode under the dbUser schema
            ' and uses sysdate, substr, TRIM and || directly. On MSSQL it goes to t_movbode with
            ' no schema prefix, adds system_company_id and route_id, and uses the #SYSDATE#,
            ' #TRIM# and #||# tokens.
            If Util.Helper.DatabaseEngine <> "MSSQL" Then
                sQL.Length = 0
                sQL.Append(" insert into ")
                sQL.Append(dbUser)
                sQL.Append(".")
                sQL.Append("gt_movbode (")
                sQL.Append(" sede")
                sQL.Append(" , tipo_doc")
                sQL.Append(" , no_doc")
                sQL.Append(" , fecha")
                sQL.Append(" , status")
                sQL.Append(" , customer_id")
                sQL.Append(" , invoice_id")
                sQL.Append(" , account_id")
                sQL.Append(" , autorizado")
                sQL.Append(" , descripcion")
                sQL.Append(" , generado")
                sQL.Append(" , req_date")
                sQL.Append(" , user_id")
                sQL.Append(" , user_name")
                sQL.Append(" , req_status")
                sQL.Append(" ) ")
                sQL.Append("select ")
                ' sede is the first character of the route's WAREHOUSE_ID; for example, B01 gives
                ' B.
                sQL.Append("substr(c.WAREHOUSE_ID,1,1) sede , ")
                sQL.Append("'MOVI' tipo_doc , ")
                sQL.Append(reqNum)
                sQL.Append(" doc_num , ")
                sQL.Append("sysdate fecha , ")
                sQL.Append("'P' status , ")
                sQL.Append("TRIM(C.ROUTE_ID) customer_id , ")
                sQL.Append("NULL invoice_id , ")
                sQL.Append("NULL account_id, ")
                sQL.Append("NULL autorizado, ")
                sQL.Append("'requerimiento de movimiento #: ")
                sQL.Append(reqNum)
                sQL.Append(" enviado desde modulo movil ' descripcion, ")
                sQL.Append("'H' generado, ")
                sQL.Append("sysdate req_date, ")
                sQL.Append("TRIM(C.SALE_EMPLOYEE_ID) user_id, ")
                sQL.Append("E.FIRST_NAME || E.LAST_NAME user_name, ")
                sQL.Append("'0' req_status ")
                sQL.Append("from T_ROUTE c , T_USER E ")
                sQL.Append("where c.ROUTE_ID = '")
                sQL.Append(Replace(routeId, "'", "''"))
                sQL.Append("'")
                sQL.Append("AND C.SALE_EMPLOYEE_ID = E.USER_ID ")
            Else
                sQL.Length = 0
                sQL.Append(" insert into ")
                sQL.Append("t_movbode (")
                sQL.Append(" system_company_id ")
                sQL.Append(" , sede")
                sQL.Append(" , tipo_doc")
                sQL.Append(" , no_doc")
                sQL.Append(" , fecha")
                sQL.Append(" , status")
                sQL.Append(" , customer_id")
                sQL.Append(" , invoice_id")
                sQL.Append(" , account_id")
                sQL.Append(" , autorizado")
                sQL.Append(" , descripcion")
                sQL.Append(" , generado")
                sQL.Append(" , req_date")
                sQL.Append(" , user_id")
                sQL.Append(" , user_name")
                sQL.Append(" , req_status")
                sQL.Append(" , route_id")
                sQL.Append(" ) ")
                sQL.Append("select ")
                sQL.Append(" c.system_company_id , ")
                sQL.Append("SUBSTRING(c.WAREHOUSE_ID,1,1) sede , ")
                sQL.Append("'MOVI' tipo_doc , ")
                sQL.Append(reqNum)
                sQL.Append(" doc_num , ")
                ' fecha takes the date passed by the caller, the doc_date of the first aggregated
                ' row in SendStockReq. req_date, by contrast, gets the #SYSDATE# token.
                sQL.Append(FormatD(routedate, Format.Date, "NULL"))
                sQL.Append(" fecha , ")
                sQL.Append("'P' status , ")
                sQL.Append("#TRIM#(C.ROUTE_ID) customer_id , ")
                sQL.Append("NULL invoice_id , ")
                sQL.Append("NULL account_id, ")
                sQL.Append("NULL autorizado, ")
                sQL.Append("'requerimiento de movimiento #: ")
                sQL.Append(reqNum)
                sQL.Append(" enviado desde modulo movil ' descripcion, ")
                sQL.Append("'H' generado, ")
                sQL.Append("#SYSDATE# req_date, ")
                sQL.Append("#TRIM#(C.SALE_EMPLOYEE_ID) user_id, ")
                sQL.Append("E.FIRST_NAME #||# E.LAST_NAME user_name, ")
                sQL.Append("'0' req_status, ")
                sQL.Append("c.route_id ")
                sQL.Append(" from T_ROUTE c , T_USER E ")
                sQL.Append(" where c.ROUTE_ID = '")
                sQL.Append(Replace(routeId, "'", "''"))
                sQL.Append("'")
                sQL.Append("AND C.SALE_EMPLOYEE_ID = E.USER_ID ")
            End If
            Manager.ExecuteNonQuery(sQL.ToString(), intIdTransaccion)

        End Sub

        ''' <summary>
        ''' Header for the per-order movement request used when the channel flag is off. tipo_doc is
        ''' 'I', sede is the full WAREHOUSE_ID, and the originating order's doc_num and series go
        ''' into esfa_doc_num and esfa_series. Like the other overload, it inserts through a SELECT
        ''' on T_ROUTE and T_USER, so an unknown route yields no header. There is no engine branch:
        ''' tokens are always used.
        ''' </summary>
        Private Sub AgrergarEncabezadoMovimiento(ByVal sQL As StringBuilder _
                                                 , ByVal reqNum As String, ByVal routeId As String _
                                                 , ByVal intDocNum As Integer, ByVal strSerie As String _
                                                   , ByVal intIdTransaccion As Integer)
            sQL.Length = 0
            sQL.Append(" insert into ")
            sQL.Append("t_movbode (")
            sQL.Append(" system_company_id ")
            sQL.Append(" , sede")
            sQL.Append(" , tipo_doc")
            sQL.Append(" , no_doc")
            sQL.Append(" , fecha")
            sQL.Append(" , status")
            sQL.Append(" , customer_id")
            sQL.Append(" , invoice_id")
            sQL.Append(" , account_id")
            sQL.Append(" , autorizado")
            sQL.Append(" , descripcion")
            sQL.Append(" , generado")
            sQL.Append(" , req_date")
            sQL.Append(" , user_id")
            sQL.Append(" , user_name")
            sQL.Append(" , req_status")
            sQL.Append(" , route_id")
            sQL.Append(" ,  esfa_doc_num ")
            sQL.Append(" , esfa_series ")
            sQL.Append(" ) ")
            sQL.Append("select ")
            sQL.Append(" c.system_company_id , ")
            sQL.Append("c.WAREHOUSE_ID  sede , ")
            sQL.Append("'I' tipo_doc , ")
            sQL.Append(reqNum)
            sQL.Append(" doc_num , ")
            sQL.Append("#SYSDATE# fecha , ")
            sQL.Append("'P' status , ")
            sQL.Append("#TRIM#(C.ROUTE_ID) customer_id , ")
            sQL.Append("NULL invoice_id , ")
            sQL.Append("NULL account_id, ")
            sQL.Append("NULL autorizado, ")
            sQL.Append("'requerimiento de movimiento #: ")
            sQL.Append(reqNum)
            sQL.Append(" enviado desde modulo movil ' descripcion, ")
            sQL.Append("'H' generado, ")
            sQL.Append("#SYSDATE# req_date, ")
            sQL.Append("#TRIM#(C.SALE_EMPLOYEE_ID) user_id, ")
            sQL.Append("E.FIRST_NAME #||# E.LAST_NAME user_name, ")
            sQL.Append("'0' req_status ")
            sQL.Append(",c.route_id")
            sQL.Append(",")
            ' intDocNum is appended as an unquoted integer. strSerie is quoted with its single
            ' quotes doubled.
            sQL.Append(intDocNum)
            sQL.Append(" esfa_doc_num ")
            sQL.Append(" ,")
            sQL.Append("'" & Replace(strSerie, "'", "''") & "'")
            sQL.Append(" esfa_series ")
            sQL.Append("from T_ROUTE c , T_USER E ")
            sQL.Append("where c.ROUTE_ID = '")
            sQL.Append(Replace(routeId, "'", "''"))
            sQL.Append("'")
            sQL.Append("AND C.SALE_EMPLOYEE_ID = E.USER_ID ")

            Manager.ExecuteNonQuery(sQL.ToString(), intIdTransaccion)
        End Sub

        ''' <summary>
        ''' Batched stock request. One s_stock_req number covers the whole batch, and item
        ''' quantities are summed across all listed orders. strArrSaleOrders must be a
        ''' comma-separated list of numeric doc_entry values, such as 101,102, because it is placed
        ''' unquoted inside IN. Only uncancelled orders of this route and sales employee whose
        ''' customer has channel_id DET are counted. The header is written once, before the first
        ''' detail. REF1 is stamped only when a header was written.
        ''' </summary>
        Private Sub SendStockReq(ByVal strSystemCompanyId As String, ByVal strRouteId As String, _
                                 ByVal strSaleEmployeId As String, ByVal strWarehouseId As String, _
                                 ByVal strLocationId As String, ByVal strArrSaleOrders As String, _
                                 ByVal intIdTransaccion As Integer)
            ' The sequence value is drawn before knowing whether any line qualifies. An empty
            ' result still consumes a number.
            Dim strStockReq As String = Manager.GetSequenceValue("s_stock_req")
            ' dbUser is used only to qualify gt_movbode and gt_movbodd on the non-MSSQL path.
            Dim dbUser As String = Manager.GetUserDB(strSystemCompanyId, -1)
            Dim sQl As New System.Text.StringBuilder
            Dim blnEnc As Boolean = False

            If Util.Helper.DatabaseEngine <> "MSSQL" Then
                sQl.Length = 0
                sQl.Append("select ")
                sQl.Append("a.ITEM_CODE item_id , ")
                sQl.Append("a.DESCRIPTION description , ")
                sQl.Append("sum(a.QUANTITY) max_quantity , ")
                sQl.Append("a.STOCK_UM stock_um ")
                sQl.Append("from T_SALE_ORDER_ROW a , T_SALE_ORDER b, T_CUSTOMER c  ")
                sQl.Append("where a.DOC_ENTRY = b.DOC_ENTRY ")
                sQl.Append(" and b.doc_entry in (")
                sQl.Append(strArrSaleOrders)
                sQl.Append(")")
                sQl.Append("and a.SYSTEM_COMPANY_ID = b.SYSTEM_COMPANY_ID ")
                sQl.Append("and trim(b.ROUTE_ID) ='")
                sQl.Append(strRouteId.Trim().Replace("'", "''"))
                sQl.Append("'")
                sQl.Append("and trim(b.SLP_CODE) ='")
                sQl.Append(strSaleEmployeId.Trim().Replace("'", "''"))
                sQl.Append("'")
                sQl.Append(" and b.canceled ='N' ")
                sQl.Append(" and b.card_code = c.customer_id and b.system_company_id = c.system_company_id  and c.channel_id ='DET' ")
                ' Grouping by item, description and stock unit sums quantities across orders. For
                ' example, two orders with 3 and 5 units of the same item give one line with
                ' max_quantity 8.
                sQl.Append("group by a.ITEM_CODE , a.DESCRIPTION , a.STOCK_UM ")

                Dim dt As DataTable = Manager.GetDatatable(sQl.ToString(), True, "my_table", intIdTransaccion)
                ' i numbers the details from 1 and also serves as the first-row test. The header
                ' is therefore inserted once, just before the first detail, and never when the
                ' query returns no rows.
                Dim i As Integer = 1
                For j As Integer = 0 To dt.Rows.Count - 1
                    If i = 1 Then
                        ' The header call clears and reuses sQl, so the detail statement must be
                        ' rebuilt from an empty builder, as the next step does.
                        AgrergarEncabezadoMovimiento(sQl, dbUser, strStockReq, strRouteId, intIdTransaccion)
                        blnEnc = True
                    End If
                    sQl.Length = 0
                    sQl.Append(" insert into ")
                    sQl.Append(dbUser)
                    sQl.Append(".")
                    sQl.Append("gt_movbodd (")
                    sQl.Append(" sede")
                    sQl.Append(" , tipo_doc")
                    sQl.Append(" , no_doc")
                    sQl.Append(" , linea")
                    sQl.Append(" , generado")
                    sQl.Append(" , pending_id_o")
                    sQl.Append(" , pending_id_d")
                    sQl.Append(" , transaction_id_o")
                    sQl.Append(" , transaction_date_o")
                    sQl.Append(" , warehouse_o")
                    sQl.Append(" , location_o")
                    sQl.Append(" , anula_tr_id_o")
                    sQl.Append(" , anula_tr_date_o")
                    sQl.Append(" , transaction_id_d")
                    sQl.Append(" , transaction_date_d")
                    sQl.Append(" , warehouse_d")
                    sQl.Append(" , location_d")
                    sQl.Append(" , anula_tr_id_d")
                    sQl.Append(" , anula_tr_date_d")
                    sQl.Append(" , part_id")
                    sQl.Append(" , us_qty")
                    sQl.Append(" , selling_um")
                    sQl.Append(" , status")
                    sQl.Append(" , anula_razon")
                    sQl.Append(" , anula_autorizado")
                    sQl.Append(" , anula_cantidad")
                    sQl.Append(" , account_id")
                    sQl.Append(" , req_qty")
                    sQl.Append(" , approved_qty")
                    sQl.Append(" ) ")
                    sQl.Append(" values (  '")
                    ' Substring(0, 1) derives sede the same way the header does, from the first
                    ' character. An empty strWarehouseId throws ArgumentOutOfRangeException and
                    ' rolls back the file.
                    sQl.Append(strWarehouseId.Substring(0, 1).Replace("'", "''"))
                    sQl.Append("' , ")
                    sQl.Append("'MOVI'")
                    sQl.Append(" , ")
                    sQl.Append(strStockReq)
                    sQl.Append(" , ")
                    sQl.Append(i)
                    sQl.Append(" , ")
                    sQl.Append("'H'")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , '")
                    sQl.Append(strWarehouseId.Trim().Replace("'", "''"))
                    sQl.Append("' , '")
                    sQl.Append(strLocationId.Trim().Replace("'", "''"))
                    sQl.Append("' , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(FormatD(dt.Rows(j)("item_id"), Format.String, "NULL"))
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(FormatD(dt.Rows(j)("stock_um"), Format.String, "NULL"))
                    sQl.Append(" , ")
                    sQl.Append(" 'N'")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    ' max_quantity goes into req_qty, while us_qty and approved_qty stay null.
                    sQl.Append(FormatD(dt.Rows(j)("max_quantity"), Format.Numeric, "NULL"))
                    sQl.Append(" , ")
                    sQl.Append(" null ")
                    sQl.Append(" )")
                    Manager.ExecuteInsert(sQl.ToString(), intIdTransaccion)
                    i = i + 1
                Next
            Else
                ' On MSSQL the aggregation is also grouped by the order date cast to date. The
                ' same item ordered on two different days therefore produces two detail lines.
                sQl.Length = 0
                sQl.Append("select ")
                sQl.Append("a.ITEM_CODE item_id , ")
                sQl.Append("a.DESCRIPTION description , ")
                sQl.Append("sum(a.QUANTITY) max_quantity , ")
                sQl.Append("a.STOCK_UM stock_um , ")
                sQl.Append("cast(b.doc_date as date) doc_date ")
                sQl.Append("from T_SALE_ORDER_ROW a , T_SALE_ORDER b, T_CUSTOMER c  ")
                sQl.Append("where a.DOC_ENTRY = b.DOC_ENTRY ")
                sQl.Append(" and b.doc_entry in (")
                sQl.Append(strArrSaleOrders)
                sQl.Append(")")
                sQl.Append("and a.SYSTEM_COMPANY_ID = b.SYSTEM_COMPANY_ID ")
                sQl.Append("and #TRIM#(b.ROUTE_ID) ='")
                sQl.Append(strRouteId.Trim().Replace("'", "''"))
                sQl.Append("'")
                sQl.Append("and #TRIM#(b.SLP_CODE) ='")
                sQl.Append(strSaleEmployeId.Trim().Replace("'", "''"))
                sQl.Append("'")
                sQl.Append(" and b.canceled ='N' ")
                sQl.Append(" and b.card_code = c.customer_id and b.system_company_id = c.system_company_id  and c.channel_id ='DET' ")
                sQl.Append("group by a.ITEM_CODE , a.DESCRIPTION , a.STOCK_UM, cast(b.doc_date as date) ")

                Dim dt As DataTable = Manager.GetDatatable(sQl.ToString(), True, "my_table", intIdTransaccion)
                Dim i As Integer = 1
                For j As Integer = 0 To dt.Rows.Count - 1
                    If i = 1 Then
                        ' The first returned row's doc_date becomes the header's fecha. Rows from
                        ' other dates still go under this single header, with consecutive line
                        ' numbers.
                        Dim dtmRouteDate As Date = Convert.ToDateTime(dt.Rows(j)("doc_date"))
                        AgrergarEncabezadoMovimiento(sQl, dbUser, strStockReq, strRouteId, intIdTransaccion, dtmRouteDate)
                        blnEnc = True
                    End If
                    sQl.Length = 0
                    sQl.Append(" insert into ")
                    sQl.Append(" t_movbodd (")
                    sQl.Append(" system_company_id ")
                    sQl.Append(" , sede")
                    sQl.Append(" , tipo_doc")
                    sQl.Append(" , no_doc")
                    sQl.Append(" , linea")
                    sQl.Append(" , generado")
                    sQl.Append(" , pending_id_o")
                    sQl.Append(" , pending_id_d")
                    sQl.Append(" , transaction_id_o")
                    sQl.Append(" , transaction_date_o")
                    sQl.Append(" , warehouse_o")
                    sQl.Append(" , location_o")
                    sQl.Append(" , anula_tr_id_o")
                    sQl.Append(" , anula_tr_date_o")
                    sQl.Append(" , transaction_id_d")
                    sQl.Append(" , transaction_date_d")
                    sQl.Append(" , warehouse_d")
                    sQl.Append(" , location_d")
                    sQl.Append(" , anula_tr_id_d")
                    sQl.Append(" , anula_tr_date_d")
                    sQl.Append(" , part_id")
                    sQl.Append(" , us_qty")
                    sQl.Append(" , selling_um")
                    sQl.Append(" , status")
                    sQl.Append(" , anula_razon")
                    sQl.Append(" , anula_autorizado")
                    sQl.Append(" , anula_cantidad")
                    sQl.Append(" , account_id")
                    sQl.Append(" , req_qty")
                    sQl.Append(" , approved_qty")
                    sQl.Append(" ) ")
                    sQl.Append(" values (  '")
                    ' Unlike the non-MSSQL detail, system_company_id comes first and is taken from
                    ' the caller's strSystemCompanyId.
                    sQl.Append(Replace(strSystemCompanyId, "'", "''"))
                    sQl.Append("' , '")
                    sQl.Append(strWarehouseId.Substring(0, 1).Replace("'", "''"))
                    sQl.Append("' , ")
                    sQl.Append("'MOVI'")
                    sQl.Append(" , ")
                    sQl.Append(strStockReq)
                    sQl.Append(" , ")
                    sQl.Append(i)
                    sQl.Append(" , ")
                    sQl.Append("'H'")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , '")
                    sQl.Append(strWarehouseId.Trim().Replace("'", "''"))
                    sQl.Append("' , '")
                    sQl.Append(strLocationId.Trim().Replace("'", "''"))
                    sQl.Append("' , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(FormatD(dt.Rows(j)("item_id"), Format.String, "NULL"))
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(FormatD(dt.Rows(j)("stock_um"), Format.String, "NULL"))
                    sQl.Append(" , ")
                    sQl.Append(" 'N'")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(" null")
                    sQl.Append(" , ")
                    sQl.Append(FormatD(dt.Rows(j)("max_quantity"), Format.Numeric, "NULL"))
                    sQl.Append(" , ")
                    sQl.Append(" null ")
                    sQl.Append(" )")
                    Manager.ExecuteInsert(sQl.ToString(), intIdTransaccion)
                    i = i + 1
                Next
            End If
            ' The UPDATE uses only the IN list. Every listed order gets the request number in
            ' REF1, including orders the aggregation left out because of their channel or
            ' cancellation. ExecuteInsert is used here to run an UPDATE.
            If blnEnc Then

                sQl.Length = 0
                sQl.Append(" Update T_SALE_ORDER ")
                sQl.Append(" SET REF1 = '")
                sQl.Append(strStockReq)
                sQl.Append("' WHERE DOC_ENTRY IN (")
                sQl.Append(strArrSaleOrders)
                sQl.Append(") ")
                Manager.ExecuteInsert(sQl.ToString(), intIdTransaccion)
            End If
        End Sub

        ''' <summary>
        ''' Per-order stock request, used when Util.Helper.PorCanal is off. Each order in
        ''' strArrSaleOrders gets its own s_stock_req number, its own header from the six-argument
        ''' AgrergarEncabezadoMovimiento, and one detail per order line. The header is written
        ''' before the lines are examined, so an order with no qualifying lines still gets a header.
        ''' REF1 is not updated here.
        ''' </summary>
        Private Sub SendStockReq(ByVal strRouteId As String _
                                , ByVal strWarehouseId As String, ByVal strLocationId As String, ByVal strArrSaleOrders As String _
                                , ByVal intIdTransaccion As Integer)
            Dim sQl As New System.Text.StringBuilder

            sQl.Append("Select *  from t_sale_order where doc_entry in (")
            sQl.Append(strArrSaleOrders)
            sQl.Append(")")

            Dim _Dt As DataTable = Manager.GetDatatable(sQl.ToString(), True, "my_table", intIdTransaccion)
            Try
                For Each dr As DataRow In _Dt.Rows
                    ' Drawing the number inside the loop gives each order a distinct requirement;
                    ' for example, three orders consume three sequence values.
                    Dim strStockReq As String = Manager.GetSequenceValue("s_stock_req")
                    sQl.Length = 0
                    sQl.Append("select ")
                    sQl.Append("a.ITEM_CODE item_id , ")
                    sQl.Append("a.DESCRIPTION description , ")
                    ' Quantities are taken line by line without summing, so two lines with the
                    ' same item produce two details.
                    sQl.Append(" a.QUANTITY  max_quantity , ")
                    sQl.Append("a.STOCK_UM stock_um ")
                    sQl.Append("from T_SALE_ORDER_ROW a , T_SALE_ORDER b, T_CUSTOMER c  ")
                    sQl.Append("where a.DOC_ENTRY = b.DOC_ENTRY ")
                    sQl.Append("and a.SYSTEM_COMPANY_ID = b.SYSTEM_COMPANY_ID ")
                    sQl.Append(" and b.canceled ='N' ")
                    sQl.Append(" and b.card_code = c.customer_id and b.system_company_id = c.system_company_id   ")
                    sQl.Append(" and b.doc_entry = ")
                    ' The fetched order's doc_entry is appended unquoted, while series is quoted
                    ' with its single quotes doubled.
                    sQl.Append(dr("doc_entry"))
                    sQl.Append(" and b.series ='")
                    sQl.Append(dr("series").ToString().Replace("'", "''"))
                    sQl.Append("'")

                    Dim _Dt_Lineas = Manager.GetDatatable(sQl.ToString(), True, "my_table", intIdTransaccion)

                    ' CInt(dr("doc_num")) throws on DBNull or on a value outside the Integer
                    ' range. The handler below rethrows it to SendSalesOrders.
                    AgrergarEncabezadoMovimiento(sQl, strStockReq, strRouteId, CInt(dr("doc_num")), CStr(dr("series")), intIdTransaccion)
                    Dim i As Integer = 1
                    For j As Integer = 0 To _Dt_Lineas.Rows.Count - 1
                        sQl.Length = 0
                        sQl.Append(" insert into ")
                        sQl.Append("t_movbodd (")
                        sQl.Append("system_company_id,")
                        sQl.Append(" sede")
                        sQl.Append(" , tipo_doc")
                        sQl.Append(" , no_doc")
                        sQl.Append(" , linea")
                        sQl.Append(" , generado")
                        sQl.Append(" , pending_id_o")
                        sQl.Append(" , pending_id_d")
                        sQl.Append(" , transaction_id_o")
                        sQl.Append(" , transaction_date_o")
                        sQl.Append(" , warehouse_o")
                        sQl.Append(" , location_o")
                        sQl.Append(" , anula_tr_id_o")
                        sQl.Append(" , anula_tr_date_o")
                        sQl.Append(" , transaction_id_d")
                        sQl.Append(" , transaction_date_d")
                        sQl.Append(" , warehouse_d")
                        sQl.Append(" , location_d")
                        sQl.Append(" , anula_tr_id_d")
                        sQl.Append(" , anula_tr_date_d")
                        sQl.Append(" , part_id")
                        sQl.Append(" , us_qty")
                        sQl.Append(" , selling_um")
                        sQl.Append(" , status")
                        sQl.Append(" , anula_razon")
                        sQl.Append(" , anula_autorizado")
                        sQl.Append(" , anula_cantidad")
                        sQl.Append(" , account_id")
                        sQl.Append(" , req_qty")
                        sQl.Append(" , approved_qty")
                        sQl.Append(" ) ")
                        sQl.Append(" values (  '")
                        sQl.Append(dr("system_company_id").ToString().Replace("'", "''"))
                        sQl.Append("','")
                        ' sede is the whole strWarehouseId here, consistent with this header's
                        ' full WAREHOUSE_ID, and tipo_doc is 'I' to match the header.
                        sQl.Append(Replace(strWarehouseId, "'", "''"))
                        sQl.Append("' , ")
                        sQl.Append("'I'")
                        sQl.Append(" , ")
                        sQl.Append(strStockReq)
                        sQl.Append(" , ")
                        sQl.Append(i)
                        sQl.Append(" , ")
                        sQl.Append("'H'")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , '")
                        sQl.Append(strWarehouseId.Trim().Replace("'", "''"))
                        sQl.Append("' , '")
                        sQl.Append(strLocationId.Trim().Replace("'", "''"))
                        sQl.Append("' , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(FormatD(_Dt_Lineas.Rows(j)("item_id"), Format.String, "NULL"))
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(FormatD(_Dt_Lineas.Rows(j)("stock_um"), Format.String, "NULL"))
                        sQl.Append(" , ")
                        sQl.Append(" 'N'")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(" null")
                        sQl.Append(" , ")
                        sQl.Append(FormatD(_Dt_Lineas.Rows(j)("max_quantity"), Format.Numeric, "NULL"))
                        sQl.Append(" , ")
                        sQl.Append(" null ")
                        sQl.Append(" )")
                        Manager.ExecuteInsert(sQl.ToString(), intIdTransaccion)
                        i = i + 1
                    Next
                Next
            Catch ex As Exception
                ' The handler only rethrows, so any failure reaches SendSalesOrders, which rolls
                ' back the whole transaction.
                Throw
            End Try


        End Sub

        ''' <summary>
        ''' Builds the UPDATE for a line of an order the back office already knows. Only the link,
        ''' status, open-quantity and base-quantity fields change; item, price and totals keep their
        ''' stored values. The line is matched by line_num, system_company_id and the raw docEntry.
        ''' In SendSalesOrders, that docEntry is the header's doc_entry_bo.
        ''' </summary>
        Private Function GetTSaleOrderRowSqlUpdate(ByVal builder As StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
            builder.Length = 0
            builder.Append(" update t_sale_order_row")
            builder.Append(" set    target_type       = ")
            builder.Append(FormatD(row("target_type"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" target_entry      = ")
            builder.Append(FormatD(row("target_entry"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" base_ref          = ")
            builder.Append(FormatD(row("base_ref"), Format.String, "NULL"))
            builder.Append(" ,")
            builder.Append(" base_type         = ")
            builder.Append(FormatD(row("base_type"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" base_entry        = ")
            builder.Append(FormatD(row("base_entry"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" base_line         = ")
            builder.Append(FormatD(row("base_line"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" line_status       = ")
            builder.Append(FormatD(row("line_status"), Format.String, "NULL"))
            builder.Append(" ,")
            builder.Append(" open_qty          = ")
            builder.Append(FormatD(row("open_qty"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" open_sum          = ")
            builder.Append(FormatD(row("open_sum"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" open_sum_fc       = ")
            builder.Append(FormatD(row("open_sum_fc"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" base_qty          = ")
            builder.Append(FormatD(row("base_qty"), Format.Numeric, "NULL"))
            builder.Append(" ,")
            builder.Append(" base_open_qty     = ")
            builder.Append(FormatD(row("base_open_qty"), Format.Numeric, "NULL"))
            builder.Append(" where  line_num          = ")
            builder.Append(FormatD(row("line_num"), Format.String, "NULL"))
            builder.Append(" and    system_company_id = ")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(" and    doc_entry         = ")
            builder.Append(docEntry)

            Return builder.ToString()
        End Function
        ''' <summary>
        ''' Builds the INSERT into t_sale_ord_x_cond_group that ties an order line to a promotion
        ''' condition group. doc_entry is the generated header id. When the source table has no id
        ''' column, the literal 0 is written.
        ''' </summary>
        Private Function GetTSaleOrdXCondGroupSql(ByVal builder As StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
            builder.Length = 0
            builder.Append("  insert into t_sale_ord_x_cond_group (")
            builder.Append(" line_num")
            builder.Append("  , doc_entry")
            builder.Append("  , system_company_id")
            builder.Append("  , promo_id")
            builder.Append("  , condition_group_id")
            builder.Append("  , prcnt_appl")
            builder.Append("  , amount")
            builder.Append("  , qty")
            builder.Append("  , item_code")
            builder.Append("  , family_id")
            builder.Append("  , brand_id")
            builder.Append("  , flavor_id")
            builder.Append("  , id")
            builder.Append("  , cond_qty")
            builder.Append("  , cond_amount")
            builder.Append("  ) ")
            builder.Append("  values ( ")
            builder.Append(FormatD(row("line_num"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(docEntry)
            builder.Append(",")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("promo_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("condition_group_id"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("prcnt_appl"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("amount"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("qty"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("item_code"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("family_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("brand_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("flavor_id"), Format.String, "NULL"))
            builder.Append(",")

            ' The comma after id is written in both branches, so cond_qty always has its
            ' separator.
            If (row.Table.Columns.Contains("id")) Then
                builder.Append(FormatD(row("id"), Format.Numeric, "NULL"))
                builder.Append(",")
            Else
                builder.Append("0,")
            End If

            builder.Append(FormatD(row("cond_qty"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("cond_amount"), Format.Numeric, "NULL"))
            builder.Append("  )")

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Inserts one signature with a parameterized SqlCommand bound to the manager's active
        ''' connection and the transaction registered under idTransaction. The image bytes therefore
        ''' travel as a binary parameter instead of SQL text. doc_entry takes the generated header
        ''' id, not the row's handheld value.
        ''' </summary>
        Private Sub InsertarFirmaDePedido(ByVal row As DataRow, ByVal idTransaction As Integer, ByVal docEntry As String)
            Dim command As New SqlCommand(" INSERT INTO t_signature (doc_entry, system_company_id, doc_num, series, serie_type, doc_type, object_type, img) VALUES(@doc_entry, @system_company_id, @doc_num, @series, @serie_type, @doc_type, @object_type, @img)", Manager.ActiveConnection(idTransaction), Manager.Transaction.DarTransaccion(idTransaction))
            Dim param_doc_entry As New SqlParameter("@doc_entry", SqlDbType.Decimal)
            Dim param_system_company_id As New SqlParameter("@system_company_id", DbType.String)
            Dim param_doc_num As New SqlParameter("@doc_num", DbType.Decimal)
            Dim param_series As New SqlParameter("@series", DbType.String)
            Dim param_serie_type As New SqlParameter("@serie_type", DbType.String)
            Dim param_doc_type As New SqlParameter("@doc_type", DbType.String)
            Dim param_object_type As New SqlParameter("@object_type", DbType.Decimal)
            Dim param_img As New SqlParameter("@img", DbType.Binary)

            param_doc_entry.Value = docEntry

            param_system_company_id.Value = row("system_company_id")
            param_doc_num.Value = row("doc_num")
            param_series.Value = row("series")
            param_serie_type.Value = row("serie_type")
            param_doc_type.Value = row("doc_type")
            param_object_type.Value = row("object_type")
            ' CType to Byte() throws when img is DBNull. In SendSalesOrders that exception is
            ' absorbed by the empty handler around the signature loop, which ends the loop.
            param_img.Value = CType(row("img"), Byte())
            command.Parameters.Add(param_doc_entry)
            command.Parameters.Add(param_system_company_id)
            command.Parameters.Add(param_doc_num)
            command.Parameters.Add(param_series)
            command.Parameters.Add(param_serie_type)
            command.Parameters.Add(param_doc_type)
            command.Parameters.Add(param_object_type)
            command.Parameters.Add(param_img)
            command.ExecuteNonQuery()
            command.Parameters.Clear()
            command.Dispose()
        End Sub

        ''' <summary>
        ''' Sets esfa_status to "0" on this route and sales employee's orders selected with
        ''' esfa_status equal to "*". Each UPDATE matches on all five selected columns. Any
        ''' exception inside the loop is caught and ignored, so the remaining rows are skipped and
        ''' the caller continues in the same transaction.
        ''' </summary>
        Private Sub CambiarEstadoPedido(ByVal routeId As String, ByVal saleEmployeId As String, ByVal intIdTransaccion As Integer)
            Dim where As QueryBuilder = Manager.Query

            where.From("t_sale_order")
            where.Select("doc_entry")
            where.Select("system_company_id")
            where.Select("esfa_status")
            where.Select("route_id")
            where.Select("slp_code")

            where.Where("esfa_status", QueryBuilder.RelOps.Equals, "*")
            where.Where("route_id", QueryBuilder.RelOps.Equals, routeId)
            where.Where("slp_code", QueryBuilder.RelOps.Equals, saleEmployeId)

            Dim _Dt_SaleOrder As DataTable = Manager.GetDatatable(intIdTransaccion)

            Try
                For Each dr As DataRow In _Dt_SaleOrder.Rows
                    Dim update As QueryBuilder = Manager.Query
                    update.Update("esfa_status", "0")

                    update.From("t_sale_order ")

                    ' CStr throws on a DBNull column, and the empty handler below absorbs that.
                    update.Where("system_company_id", QueryBuilder.RelOps.Equals, CStr(dr("system_company_id")))
                    update.Where("doc_entry", QueryBuilder.RelOps.Equals, CStr(dr("doc_entry")))
                    update.Where("esfa_status", QueryBuilder.RelOps.Equals, CStr(dr("esfa_status")))
                    update.Where("route_id", QueryBuilder.RelOps.Equals, CStr(dr("route_id")))
                    update.Where("slp_code", QueryBuilder.RelOps.Equals, CStr(dr("slp_code")))
                    Manager.ExecuteNonQuery(intIdTransaccion)
                Next
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Raised with a message prefixed by the file name when the transaction cannot begin, when
        ''' any step throws and is rolled back, and when SaveTempFile returns False.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)
        ''' <summary>
        ''' Processes one handheld file's orders in a single transaction. Headers are inserted or
        ''' updated first and registered in documentos under their handheld doc_entry. Lines,
        ''' condition groups and signatures then look up their header there to get the back-office
        ''' id and the execute and skip flags. Stock requests, the esfa_status reset and document
        ''' transfers follow, processed tables are removed, and SaveTempFile decides commit or
        ''' rollback. blnErrorInFile is only ever set to True.
        ''' </summary>
        Public Sub SendSalesOrders(ByVal saleOrder As DataSet _
                                   , ByVal saleEmployeId As String _
                                   , ByVal routeId As String _
                                   , ByVal systemCompanyId As String _
                                   , ByVal warehouseId As String _
                                   , ByVal locationId As String _
                                   , ByVal esValidacion As Boolean _
                                   , <System.Runtime.InteropServices.Out()> ByRef blnErrorInFile As Boolean)

            Dim sQl As New System.Text.StringBuilder
            ' documentos maps the handheld doc_entry, as text, to the Document built for it. A
            ' repeated doc_entry in t_sale_order makes Hashtable.Add throw, which rolls back the
            ' whole file.
            Dim documentos As New System.Collections.Hashtable
            ' strSqlActual and strSqlRegistro hold the last statement built, and strErrorInRow the
            ' stage reached, so error reports show where processing stopped.
            Dim strSqlActual As String = ""
            ' resultados collects the doc_num of each order whose header statement ran or was
            ' found present after a failed insert, each followed by a comma. It is handed to
            ' ComprobarTrasladoDeDocumentos.
            Dim resultados As New StringBuilder(" ")

            Dim strErrorInRow As String = "Begin Transaction"
            Dim strSqlRegistro As String = ""
            Dim idTransaction As Integer
            Try
                ' If the transaction cannot start, there is nothing to roll back. The method
                ' reports the error and returns before touching any table.
                idTransaction = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Pedidos: " & ex.Message)
                Exit Sub
            End Try


            Try

                Dim bln_hasrows_sale_order As Boolean

                ' A missing or empty t_sale_order skips headers, lines, stock requests, condition
                ' groups, signatures and the esfa_status reset. Document transfers and the table
                ' cleanup below still run.
                If saleOrder.Tables("t_sale_order") IsNot Nothing Then
                    bln_hasrows_sale_order = saleOrder.Tables("t_sale_order").Rows.Count > 0
                Else
                    bln_hasrows_sale_order = False
                End If

                If bln_hasrows_sale_order Then
                    Dim builderStockReq As New StringBuilder
                    Dim bDocument As Document
                    Dim sentencia As String
                    Dim docEntry As String


                    strErrorInRow = "t_sale_order"

                    For Each _row As DataRow In saleOrder.Tables("t_sale_order").Rows

                        ' Transforma el document entry al actual en el dispositivo movil
                        Dim docEntryHh As String = _row("doc_entry")

                        ' The inherited SeEjecutaSql decides, from the validation flag and the
                        ' row, whether this order's statements run. When the channel flag is off,
                        ' its result also gates collection for the stock request.
                        Dim blnEsEjecutable As Boolean = SeEjecutaSql(esValidacion, _row, "T_SALE_ORDER", idTransaction)

                        'Añadido para validar novedades del modal en los casos de doc_entry_bo igual a null en pedido nuevo
                        Dim bln_Is_Document_Nuevo As Boolean

                        ' A DBNull doc_entry_bo means a new id is generated and the header is
                        ' inserted. Otherwise doc_entry_bo is kept and the header is updated.
                        bln_Is_Document_Nuevo = IsDBNull(_row("doc_entry_bo"))


                        ' Si el pedido no existe en DB, creamos el Id generico para el insert, ingresamos los datos en el diccionario (BOdocument) 
                        If bln_Is_Document_Nuevo Then

                            ' The sequence value is drawn before the existence and execution
                            ' checks, so numbers can be consumed by orders that are never
                            ' inserted.
                            docEntry = Manager.GetSequenceValue("s_sale_order")
                            bDocument = New Document(docEntry, True)
                            sentencia = GetTSaleOrderSql(sQl, _row, routeId, docEntry, docEntryHh)

                            'Se adiciona validación para el pedido nuevo del datafono, evitando que se publique el Id generico en el merge de las ESD.
                            Dim bln_Validate_Merge_Datafono As Boolean

                            ' With Util.Helper.PorCanal on, every new order is collected for the
                            ' stock request regardless of blnEsEjecutable. With it off, a new
                            ' order is collected only when t_sale_order has send_stock_req, its
                            ' value is "Y", and the order is executable.
                            If Not Util.Helper.PorCanal Then

                                'Si el t_sale_order contiene la columna send_stock_req, se realiza la afectacion del Id generico en el campo ref1
                                If saleOrder.Tables("t_sale_order").Columns.Contains("send_stock_req") Then

                                    If _row("send_stock_req").ToString.Equals("Y") Then
                                        bln_Validate_Merge_Datafono = blnEsEjecutable
                                    Else
                                        bln_Validate_Merge_Datafono = False
                                    End If
                                Else
                                    bln_Validate_Merge_Datafono = False
                                End If

                            Else
                                bln_Validate_Merge_Datafono = True
                            End If

                            If bln_Validate_Merge_Datafono Then
                                ' Ids accumulate as 101,102, with a trailing comma. The comma is
                                ' cut off before SendStockReq is called.
                                builderStockReq.Append(docEntry)
                                builderStockReq.Append(",")
                            End If

                        Else
                            ' For an existing order, the Document carries doc_entry_bo, so line
                            ' updates below target the back-office entry.
                            bDocument = New Document(_row("doc_entry_bo"), False)
                            sentencia = GetTSaleOrderSqlUpdate(sQl, _row)
                        End If

                        strSqlRegistro = sentencia
                        strSqlActual = sentencia
                        ' Every header is registered whether or not its statement runs, so child
                        ' rows can always find it. A child row whose header is absent gets Nothing
                        ' from the lookup and fails when its fields are read.
                        documentos.Add(docEntryHh, bDocument)

                        bDocument.SeEjecutaSql = blnEsEjecutable

                        ' When ExisteElDocumento reports the document as present, the header
                        ' statement is not run and the order's child inserts are skipped.
                        If bDocument.SeEjecutaSql Then
                            If Not ExisteElDocumento(_row, idTransaction, "T_SALE_ORDER") Then

                                'SolucionGLPI7626 ''SINCRONIZACION RUTAS CONSOLIDADO'
                                Try
                                    ' ExecuteInsert also runs the UPDATE text built for orders
                                    ' that already have doc_entry_bo.
                                    Manager.ExecuteInsert(sentencia, idTransaction)
                                Catch ex As Exception
                                    ' A failed statement is tolerated only when a second existence
                                    ' check now finds the document. In that case its child inserts
                                    ' are skipped; any other failure is rethrown to the outer
                                    ' rollback.
                                    If ExisteElDocumento(_row, idTransaction, "T_SALE_ORDER") Then
                                        bDocument.SeEjecutaSql = False
                                    Else
                                        Throw
                                    End If
                                End Try
                                resultados.Append(_row("doc_num").ToString & ",")
                            Else
                                bDocument.SeEjecutaSql = False
                                ' Se adiciona funcionalidad para el manejo del
                                ' estado de despacho ESFA en los documentos
                                ' que llegan a pedidos movil por parte del
                                ' modulo de despacho
                                If Helper.DespachoEsfa = True Then
                                    ' SaltarLineas keeps this order's line rows from being
                                    ' inserted or updated. A failure of the dispatch update is
                                    ' rethrown with the SO_UPDT_DISP: prefix and rolls back the
                                    ' file.
                                    Try
                                        bDocument.SaltarLineas = True
                                        ExecuteTSaleOrderSqlUpdate(_row, idTransaction)
                                    Catch ex As Exception
                                        bDocument.SeEjecutaSql = False
                                        Throw New Exception("SO_UPDT_DISP:" & ex.Message)
                                    End Try
                                End If
                            End If
                        End If

                    Next

                    strErrorInRow = "t_sale_order_row"
                    Dim bDocumentAux As Document

                    ' Lines of new headers are inserted only when their header was executed. Lines
                    ' of existing headers are updated whenever SaltarLineas is off, even if the
                    ' header statement was skipped. Lines of a header with SaltarLineas set are
                    ' not touched. A t_sale_order_row table missing from the DataSet throws and
                    ' rolls back.
                    For Each _row As DataRow In saleOrder.Tables("t_sale_order_row").Rows
                        ' The line's doc_entry is the handheld number, the same key used when the
                        ' header was registered.
                        bDocumentAux = DirectCast(documentos(CStr(_row("doc_entry"))), Document)
                        If bDocumentAux.BlnNew AndAlso (Not bDocumentAux.SaltarLineas) Then
                            sentencia = GetTSaleOrderRowSql(sQl, _row, bDocumentAux.StrNewEntry)
                            strSqlRegistro = sentencia
                            strSqlActual = sentencia
                            If bDocumentAux.SeEjecutaSql Then
                                Manager.ExecuteInsert(sentencia, idTransaction)
                            End If
                        Else
                            If Not bDocumentAux.SaltarLineas Then
                                sentencia = GetTSaleOrderRowSqlUpdate(sQl, _row, bDocumentAux.StrNewEntry)
                                strSqlRegistro = sentencia
                                strSqlActual = sentencia
                                Manager.ExecuteInsert(sentencia, idTransaction)
                            End If
                        End If


                    Next

                    ' SendStockReq runs only when at least one id was collected. Dropping the last
                    ' character removes the trailing comma, so 101,102, becomes 101,102.
                    If builderStockReq.Length > 0 Then
                        With builderStockReq
                            .Length = .Length - 1
                        End With

                        ' The seven-argument overload sums all orders into one request; the
                        ' five-argument overload writes one request per order.
                        If Util.Helper.PorCanal Then
                            SendStockReq(systemCompanyId, routeId, saleEmployeId, warehouseId, locationId, builderStockReq.ToString, idTransaction)
                        Else
                            SendStockReq(routeId, warehouseId, locationId, builderStockReq.ToString, idTransaction)
                        End If

                    End If

                    ' Ingresa información de los pedidos
                    ' que hacen parte de una campaña en la nueva tabla t_sale_ord_x_cond_group.
                    ' el id número 1 indica que la información pertence a un pedido cumplido
                    ' a partir de la acumulacion de cantidades
                    Dim drCondGroup As DataRow

                    ' Condition group rows are inserted only for new, executed headers. Any
                    ' failure, including a missing table or an unknown doc_entry, is caught and
                    ' ignored. The remaining groups are skipped while the transaction continues
                    ' toward commit.
                    Try
                        For Each drCondGroup In saleOrder.Tables("t_sale_order_row_x_t_condition_group").Rows

                            Dim bDocu As Document = DirectCast(documentos(CStr(drCondGroup("doc_entry"))), Document)

                            If bDocu.BlnNew AndAlso bDocu.SeEjecutaSql Then

                                sentencia = GetTSaleOrdXCondGroupSql(sQl, drCondGroup, bDocu.StrNewEntry)
                                strSqlActual = sentencia
                                Manager.ExecuteNonQuery(sentencia, idTransaction)

                            End If

                        Next
                    Catch ex As Exception

                    End Try

                    'Adicion registro firma t_signature
                    If saleOrder.Tables.Contains("t_signature") Then
                        Dim drFirma As DataRow
                        Try
                            ' Signatures follow the same rule: only new, executed headers get one,
                            ' and any error ends this loop without failing the file.
                            For Each drFirma In saleOrder.Tables("t_signature").Rows

                                Dim bDocu As Document = DirectCast(documentos(CStr(drFirma("doc_entry"))), Document)

                                If bDocu.BlnNew AndAlso bDocu.SeEjecutaSql Then
                                    InsertarFirmaDePedido(drFirma, idTransaction, bDocu.StrNewEntry)
                                End If

                            Next
                        Catch ex As Exception

                        End Try
                    End If
                    ' Runs in the same transaction, after all inserts, for the route and sales
                    ' employee of this file.
                    CambiarEstadoPedido(routeId, saleEmployeId, idTransaction)

                End If

                ' Proceso de trasladado de documentos para pedidos
                ' para pedidos se toma la informacion del modulo que
                ' entrega despachos.
                If saleOrder.Tables.Contains("t_sale_order_list") Then
                    Dim dt As DataTable = saleOrder.Tables("t_sale_order_list")
                    If dt.Rows.Count > 0 Then
                        ' The route id comes from the first row of t_route. That table must exist
                        ' and have a row, or the transaction rolls back.
                        ComprobarTrasladoDeDocumentos(dt.Rows, "T_SALE_ORDER", saleOrder.Tables("t_route").Rows(0)("route_id").ToString(), idTransaction, resultados)
                    End If
                End If

                documentos.Clear()

                ' Processed tables are removed so that the DataSet passed to SaveTempFile keeps
                ' only what this service did not handle.
                RemoveDtFromDs(saleOrder, "t_sale_order")
                RemoveDtFromDs(saleOrder, "t_sale_order_row")
                RemoveDtFromDs(saleOrder, "t_sale_order_row_x_t_condition_group")
                If saleOrder.Tables.Contains("t_signature") Then
                    RemoveDtFromDs(saleOrder, "t_signature")
                End If
                ' The sale_orders preset row is marked deleted. t_presets must exist, otherwise
                ' the Select call throws and everything rolls back.
                If saleOrder.Tables("t_presets").Select(" set_name = 'sale_orders'").Length > 0 Then
                    saleOrder.Tables("t_presets").Select(" set_name = 'sale_orders'")(0).Delete()
                End If


                ' Database changes are committed only when SaveTempFile reports success. A False
                ' result rolls back and raises a message without the statement text.
                If SaveTempFile(saleOrder) Then
                    Manager.Transaction.Commit(idTransaction)
                Else
                    Manager.Transaction.Rollback(idTransaction)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Pedidos")
                End If

            Catch e As Exception
                ' Any uncaught failure rolls back, flags the file, raises OcurrioUnError with the
                ' last statement and stage, and logs through Helper.RegistrarError.
                Manager.Transaction.Rollback(idTransaction)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Pedidos: " & strSqlActual & " " & strErrorInRow & " " & e.Message)
                Helper.RegistrarError(FileInfo.Name & " Error al sincronizar Pedidos en :" & strSqlRegistro & strErrorInRow, System.Reflection.MethodBase.GetCurrentMethod.Name, e, Manager)
            End Try

        End Sub
    End Class
End Namespace

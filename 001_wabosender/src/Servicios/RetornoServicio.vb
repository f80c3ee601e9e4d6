' Copies return documents from an incoming DataSet into the database inside one transaction, then
' removes them from the set and saves the set as a temp file. EnviarDocumentosDeRetorno drives the
' work: each t_return header gets a fresh entry from the s_return sequence and is then inserted,
' updated or skipped. The result is recorded as a Document keyed by the header's original
' doc_entry. The t_return_row pass then looks up that Document to decide whether to insert each
' line and under which new entry, so headers must be processed before rows. Any failure rolls the
' transaction back, sets the caller's error flag and raises OcurrioUnError.
Imports wa_bo_sender.DTO
Imports System.Text

Imports System.IO
Imports Cytenor
Imports wa_bo_sender.Util
Imports Cytenor.Helper


Namespace Servicios
    ''' <summary>
    ''' Builds SQL text by concatenation with FormatD and runs it through the Manager and the
    ''' transaction helpers it inherits.
    ''' </summary>
    Public Class RetornoServicio
        Inherits Common

        ''' <summary>
        ''' Passes the file info and database manager to the base constructor and keeps tpath in
        ''' TempPath; neither argument is checked here.
        ''' </summary>
        Public Sub New(ByVal fileInfo As FileInfo, ByVal manager As Cytenor.Application.eSFA.Data.DBManager, tpath As String)
            MyBase.New(fileInfo, manager)
            Me.TempPath = tpath

        End Sub


        ''' <summary>
        ''' Returns one INSERT for t_return built from a header row. The column list and the value
        ''' list must stay aligned position by position, so adding or moving a column means editing
        ''' both halves. docEntry is appended unquoted, so it must already be a valid numeric
        ''' literal.
        ''' </summary>
        Private Function ObtenerSqlInsertParaRetornos(sb As StringBuilder, fila As DataRow, idRuta As String, docEntry As String) As String
            ' The same StringBuilder is shared across headers and rows, so clearing it stops
            ' earlier statements from piling up in front of this one.
            sb.Length = 0
            sb.Append("  insert into t_return (")
            sb.Append("  doc_entry")
            sb.Append("  ,system_company_id")
            sb.Append("  ,doc_num")
            sb.Append("  ,doc_type")
            sb.Append("  ,canceled")
            sb.Append("  ,hand_written")
            sb.Append("  ,printed")
            sb.Append("  ,object_type")
            sb.Append("  ,doc_date")
            sb.Append("  ,doc_due_date")
            sb.Append("  ,card_code")
            sb.Append("  ,card_name")
            sb.Append("  ,address")
            sb.Append("  ,vat_sum")
            sb.Append("  ,vat_sum_fc")
            sb.Append("  ,disc_percent")
            sb.Append("  ,disc_sum")
            sb.Append("  ,disc_sum_fc")
            sb.Append("  ,doc_curr")
            sb.Append("  ,doc_rate")
            sb.Append("  ,doc_total")
            sb.Append("  ,doc_total_fc")
            sb.Append("  ,paid_to_date")
            sb.Append("  ,paid_fc")
            sb.Append("  ,ref1")
            sb.Append("  ,ref2")
            sb.Append("  ,comments")
            sb.Append("  ,doc_time")
            sb.Append("  ,slp_code")
            sb.Append("  ,confirmed")
            sb.Append("  ,create_date")
            sb.Append("  ,series")
            sb.Append("  ,serie_type")
            sb.Append("  , tax_date")
            sb.Append("  ,address2")
            sb.Append("  ,paid_sum")
            sb.Append("  ,paid_sum_fc")
            sb.Append("  ,update_date")
            sb.Append("  ,closing_date")
            sb.Append("  ,vat_date")
            sb.Append("  ,cancel_date")
            sb.Append("  ,doc_status")
            sb.Append("  ,sync")
            sb.Append("  ,times_printed")
            sb.Append("  ,doc_entry_bo")
            sb.Append("  ,id_viaje")
            sb.Append("  ,item_group")
            sb.Append("  ,nit")
            sb.Append("  ,payment_method_id")
            sb.Append("  ,esfa_status")
            sb.Append("  ,target_doc_num")
            sb.Append("  ,target_series")
            sb.Append("  ,reason_id")
            sb.Append("  ,reason_description")
            sb.Append("  ,route_id")
            sb.Append("  ) ")
            sb.Append("  values (  ")
            sb.Append(docEntry)
            sb.Append("  ,")
            ' The third FormatD argument is the fallback text; for most columns that is the SQL
            ' keyword NULL.
            sb.Append(FormatD(fila.Item("system_company_id"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_num"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_type"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("canceled"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("hand_written"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("printed"), Format.String, "NULL"))
            sb.Append("  ,")
            ' object_type is always written as 16, whatever the incoming row holds.
            sb.Append(16)
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_due_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("card_code"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("card_name"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("address"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("vat_sum"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("vat_sum_fc"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("disc_percent"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("disc_sum"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("disc_sum_fc"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_curr"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_rate"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_total"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_total_fc"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("paid_to_date"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("paid_fc"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("ref1"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("ref2"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("comments"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_time"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("slp_code"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("confirmed"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("create_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("series"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("serie_type"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("tax_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("address2"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("paid_sum"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("paid_sum_fc"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("update_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("closing_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("vat_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("cancel_date"), Format.Date, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_status"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("sync"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("times_printed"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("doc_entry_bo"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("id_viaje"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("item_group"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("nit"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("payment_method_id"), Format.String, "NULL"))
            sb.Append("  ,")
            ' esfa_status is the only optional header column: DataRow.Item throws
            ' ArgumentException for an unknown column name, so the check avoids that. When the
            ' column is absent the literal '0' is written, and '0' is also the fallback when it is
            ' present. Every other column read here must exist in the table.
            If fila.Table.Columns.Contains("esfa_status") Then
                sb.Append(FormatD(fila.Item("esfa_status"), Format.String, "'0'"))
            Else
                sb.Append("'0'")
            End If
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("target_doc_num"), Format.Numeric, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("target_series"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("reason_id"), Format.String, "NULL"))
            sb.Append("  ,")
            sb.Append(FormatD(fila.Item("reason_description"), Format.String, "NULL"))
            sb.Append("  ,")
            ' route_id comes from the caller's route, not from the row, so every header in one
            ' call gets the same route.
            sb.Append(FormatD(idRuta, Format.String, "NULL"))
            sb.Append(" )")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns one INSERT for t_return_row. Here the new docEntry is the second value, after
        ''' system_company_id, and the column and value orders must stay aligned as in the header
        ''' builder.
        ''' </summary>
        Private Function ObtenerSqlInsertParaDetalleRetornos(sb As StringBuilder, fila As DataRow, docEntry As String) As String
            ' Clears the builder shared with the header builder.
            sb.Length = 0
            sb.Append("  insert into t_return_row (")
            sb.Append("system_company_id")
            sb.Append(", doc_entry")
            sb.Append(", line_num")
            sb.Append(", target_type")
            sb.Append(", target_entry")
            sb.Append(", base_ref")
            sb.Append(", base_type")
            sb.Append(", base_entry")
            sb.Append(", base_line")
            sb.Append(", line_status")
            sb.Append(", item_code")
            sb.Append(", description")
            sb.Append(", quantity")
            sb.Append(", ship_date")
            sb.Append(", open_qty")
            sb.Append(", price")
            sb.Append(", currency")
            sb.Append(", rate")
            sb.Append(", disc_prcnt")
            sb.Append(", line_total")
            sb.Append(", total_frgn")
            sb.Append(", open_sum")
            sb.Append(", open_sum_fc")
            sb.Append(", whs_code")
            sb.Append(", slp_code")
            sb.Append(", commission")
            sb.Append(", tax_status")
            sb.Append(", vat_prcnt")
            sb.Append(", tax_type")
            sb.Append(", tax_code")
            sb.Append(", vat_sum")
            sb.Append(", vat_sum_frgn")
            sb.Append(", base_qty")
            sb.Append(", base_open_qty")
            sb.Append(", family_id")
            sb.Append(", family_dsc")
            sb.Append(", brand_id")
            sb.Append(", brand_dsc")
            sb.Append(", flavor_id")
            sb.Append(", flavor_dsc")
            sb.Append(", promotional")
            sb.Append(", selling_um")
            sb.Append(", acct_code")
            sb.Append(", stock_um")
            sb.Append(", selling_qty")
            ' The optional EXCLUSIVE column is appended with its #I# and #D# markers exactly as
            ' written. The matching value at the end uses the same Contains test, so the two lists
            ' gain or lose this item together.
            If fila.Table.Columns.Contains("EXCLUSIVE") Then
                sb.Append(" , #I#EXCLUSIVE#D# ")
            End If
            sb.Append("  ) ")
            sb.Append("  values (  ")
            sb.Append(FormatD(fila.Item("system_company_id"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(docEntry)
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("line_num"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("target_type"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("target_entry"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("base_ref"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("base_type"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("base_entry"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("base_line"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("line_status"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("item_code"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("description"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("quantity"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("ship_date"), Format.Date, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("open_qty"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("price"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("currency"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("rate"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("disc_prcnt"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("line_total"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("total_frgn"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("open_sum"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("open_sum_fc"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("whs_code"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("slp_code"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("commission"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("tax_status"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("vat_prcnt"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("tax_type"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("tax_code"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("vat_sum"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("vat_sum_frgn"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("base_qty"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("base_open_qty"), Format.Numeric, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("family_id"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("family_dsc"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("brand_id"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("brand_dsc"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("flavor_id"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("flavor_dsc"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("promotional"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("selling_um"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("acct_code"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("stock_um"), Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD(fila.Item("selling_qty"), Format.Numeric, "NULL"))
            If fila.Table.Columns.Contains("EXCLUSIVE") Then
                sb.Append(", ")
                ' ToString() runs first, so a DBNull value reaches FormatD as an empty string
                ' rather than as DBNull; 'N' is the fallback given.
                sb.Append(FormatD(fila.Item("EXCLUSIVE").ToString(), Format.String, "'N'"))
            End If
            sb.Append("  )")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns an UPDATE that closes an existing return (doc_status 'C' plus its target series
        ''' and number), or Nothing when no update applies. The ClosedReturns setting chooses which
        ''' incoming status triggers it. With "Y", only rows arriving as "C" qualify. Otherwise only
        ''' rows arriving as "O" do. Example: ClosedReturns="Y" and an incoming status of "O"
        ''' returns Nothing, so the caller runs nothing for that header.
        ''' </summary>
        Private Function ObtenerSqlUpdateParaRetornos(row As DataRow, idTransaccion As Integer) As String

            ' A missing or empty setting takes the Else branch, and so does any value other than
            ' "Y" exactly; the comparison is case-sensitive, so "y" also goes to Else.
            If Not String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("ClosedReturns")) AndAlso System.Configuration.ConfigurationManager.AppSettings("ClosedReturns").Equals("Y") Then
                ' Equals on the boxed column value is false for DBNull or any other text, and
                ' those cases fall through to Return Nothing.
                If row("doc_status").Equals("C") Then
                    Dim sb As New StringBuilder()
                    sb.Append("select doc_entry ")
                    sb.Append("from t_return ")
                    sb.Append(" where doc_num = ")
                    ' NumeroSql throws if doc_num is DBNull or not numeric; the exception reaches
                    ' the caller's Catch and rolls back the whole file.
                    sb.Append(NumeroSql(row("doc_num")))
                    sb.Append(" and series = '")
                    ' The series is trimmed and single quotes are doubled so the SQL literal stays
                    ' intact; for example O'B becomes O''B.
                    sb.Append(row("series").ToString().Trim().Replace("'", "''"))
                    sb.Append("' ")
                    ' The lookup is given the transaction id, so it is part of the same
                    ' transaction as the inserts made earlier in this call.
                    Dim otable = Manager.GetDatatable(sb.ToString, True, "my_table", idTransaccion)
                    ' The UPDATE is built only when a row with this doc_num and series already
                    ' exists; otherwise the method ends with Nothing.
                    If otable.Rows.Count > 0 Then
                        sb.Length = 0
                        sb.Append("update t_return set ")
                        ' Both branches write status 'C'; only the incoming status that triggers
                        ' them differs.
                        sb.Append("doc_status = 'C' ")
                        sb.Append(" , target_series = ")
                        sb.Append(FormatD(row("target_series"), Format.String, "NULL"))
                        sb.Append(" , target_doc_num = ")
                        sb.Append(FormatD(row("target_doc_num"), Format.Numeric, "NULL"))
                        sb.Append(" where doc_num = ")
                        sb.Append(NumeroSql(row("doc_num")))
                        sb.Append(" and series = '")
                        sb.Append(row("series").ToString().Trim().Replace("'", "''"))
                        sb.Append("' ")
                        Return sb.ToString()
                    End If
                End If
            Else
                ' With ClosedReturns not "Y", an incoming open return that already exists is
                ' closed in the table.
                If row("doc_status").Equals("O") Then
                    Dim sb As New StringBuilder()
                    sb.Append("select doc_entry ")
                    sb.Append("from t_return ")
                    sb.Append(" where doc_num = ")
                    sb.Append(NumeroSql(row("doc_num")))
                    sb.Append(" and series = '")
                    sb.Append(row("series").ToString().Trim().Replace("'", "''"))
                    sb.Append("' ")
                    Dim otable = Manager.GetDatatable(sb.ToString, True, "my_table", idTransaccion)
                    If otable.Rows.Count > 0 Then
                        sb.Length = 0
                        sb.Append("update t_return set ")
                        sb.Append("doc_status = 'C' ")
                        sb.Append(" , target_series = ")
                        sb.Append(FormatD(row("target_series"), Format.String, "NULL"))
                        sb.Append(" , target_doc_num = ")
                        sb.Append(FormatD(row("target_doc_num"), Format.Numeric, "NULL"))
                        sb.Append(" where doc_num = ")
                        sb.Append(NumeroSql(row("doc_num")))
                        sb.Append(" and series = '")
                        sb.Append(row("series").ToString().Trim().Replace("'", "''"))
                        sb.Append("' ")
                        Return sb.ToString()
                    End If
                End If
            End If


            ' Reached whenever the status does not match the branch or no stored row matches.
            Return Nothing

        End Function

        ''' <summary>
        ''' Invariant culture is used both to convert and to format, so the decimal separator is
        ''' always a dot whatever the machine culture: decimal 1234.5 becomes 1234.5 in the SQL.
        ''' </summary>
        Private Shared Function NumeroSql(valor As Object) As String
            Return Convert.ToDecimal(valor, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The only error channel: each message starts with the file name, and the caller must
        ''' subscribe to see it.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)

        ''' <summary>
        ''' Processes one DataSet in a single transaction. routeId fills route_id on every inserted
        ''' header, and esValidacion is passed to SeEjecutaSql. blnErrorInFile is only ever set to
        ''' True here, never reset, so the caller owns its initial value.
        ''' </summary>
        Public Sub EnviarDocumentosDeRetorno([set] As DataSet, routeId As String, esValidacion As Boolean, ByRef blnErrorInFile As Boolean)
            Dim trid As Integer
            Dim sb As New StringBuilder()
            ' Maps each header's original doc_entry string to its Document, carrying the new entry
            ' and whether its lines should be inserted.
            Dim documentos As New Hashtable()
            ' Starts with a space and collects the doc_num of each inserted header followed by a
            ' comma, e.g. " 101,102,"; it is passed on for the transfer check.
            Dim enviados As New StringBuilder(" ")
            ' Kept outside the Try so the error message can include the last SQL statement built.
            Dim sql2Exec As String = ""
            Try
                ' If the transaction cannot start, the method returns at once; there is nothing to
                ' roll back.
                trid = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Retornos: " & ex.Message)
                Return
            End Try
            Dim doc As DTO.Document
            Try
                ' A missing t_return table skips the header pass; any t_return_row rows would then
                ' find no Document.
                If Not [set].Tables("t_return") Is Nothing Then
                    If [set].Tables("t_return").Rows.Count > 0 Then

                        For Each fila As DataRow In [set].Tables("t_return").Rows
                            'Obtiene entry de Doc original
                            Dim originalEntry As String = CType(fila.Item("doc_entry"), String)
                            ' A sequence value is drawn for every header, even ones that end up
                            ' skipped or updated, so sequence numbers can be consumed without a
                            ' stored row.
                            Dim newEntryHeader As String = Manager.GetSequenceValue("s_return")
                            doc = New DTO.Document(newEntryHeader, True)
                            ' The decision is stored on the Document so the detail pass below can
                            ' respect it.
                            doc.SeEjecutaSql = SeEjecutaSql(esValidacion, fila, "t_return", trid)
                            If doc.SeEjecutaSql = True Then
                                'Verifica Duplicados
                                If Not ExisteElDocumento(fila, trid, "t_return") Then
                                    'No existe
                                    sql2Exec = ObtenerSqlInsertParaRetornos(sb, fila, routeId, newEntryHeader)
                                    ' The header is inserted under the new entry, and only
                                    ' inserted headers are listed in enviados.
                                    Manager.ExecuteNonQuery(sql2Exec, trid)
                                    enviados.Append(fila.Item("doc_num").ToString() & ",")
                                Else
                                    'Existe Actualiza
                                    doc.SeEjecutaSql = False
                                    ' SeEjecutaSql was cleared just above, so an existing return
                                    ' never gets its lines inserted again. The update may come
                                    ' back as Nothing, and that case is skipped below.
                                    sql2Exec = ObtenerSqlUpdateParaRetornos(fila, trid)
                                    If Not String.IsNullOrEmpty(sql2Exec) Then
                                        Manager.ExecuteNonQuery(sql2Exec, trid)
                                    End If
                                End If
                            End If
                            ' Every header is recorded, including skipped ones, so the detail
                            ' lookup can find it. Hashtable.Add throws on a repeated key, so two
                            ' headers sharing a doc_entry abort and roll back the whole file.
                            documentos.Add(originalEntry, doc)
                        Next
                    End If
                End If

                If Not [set].Tables("t_return_row") Is Nothing Then
                    If [set].Tables("t_return_row").Rows.Count > 0 Then
                        For Each fila As DataRow In [set].Tables("t_return_row").Rows
                            'Obtiene entry de Doc original
                            Dim originalEntry As String = CType(fila.Item("doc_entry"), String)
                            ' A line whose doc_entry matches no header gets Nothing from the
                            ' Hashtable. Reading SeEjecutaSql on it then throws, which rolls back
                            ' everything.
                            doc = documentos(originalEntry)
                            If doc.SeEjecutaSql = True Then
                                ' Lines are written under the header's new entry, not the
                                ' doc_entry they arrived with.
                                sql2Exec = ObtenerSqlInsertParaDetalleRetornos(sb, fila, doc.StrNewEntry)
                                Manager.ExecuteInsert(sql2Exec, trid)
                            End If
                        Next
                    End If
                End If

                'Inicia trasladar documentos
                If [set].Tables.Contains("t_return_list") Then
                    ' At least one t_route row must exist, or this throws.
                    Dim dt = [set].Tables("t_return_list")
                    ' Passes the table name "T_RETURN" and the list of inserted doc_nums along
                    ' with the rows to check.
                    If dt.Rows.Count > 0 Then
                        ComprobarTrasladoDeDocumentos(dt.Rows, "T_RETURN", [set].Tables("t_route").Rows(0)("route_id").ToString(), trid, enviados)
                    End If
                End If
                'Finaliza traslado de documentos

                documentos.Clear()

                ' Removing the processed tables keeps them out of the temp file saved below.
                RemoveDtFromDs([set], "t_return")
                RemoveDtFromDs([set], "t_return_row")

                ' t_presets must exist, or this line throws and the transaction rolls back. Only
                ' the first 'returns' preset row is marked deleted.
                If [set].Tables("t_presets").Select(" set_name = 'returns'").Length > 0 Then
                    [set].Tables("t_presets").Select(" set_name = 'returns'")(0).Delete()
                End If

                ' The commit depends on the temp file being saved. If saving fails, the inserts
                ' and updates are rolled back, so the database and the file do not drift apart.
                If SaveTempFile([set]) Then
                    Manager.Transaction.Commit(trid)
                Else
                    Manager.Transaction.Rollback(trid)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Retornos")
                End If
            Catch ex As Exception
                ' Any exception in the passes above lands here. The message includes the last SQL
                ' text built, which helps find the failing statement.
                Manager.Transaction.Rollback(trid)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Retorno: " & sql2Exec & "... " & ex.Message)
            End Try


        End Sub

    End Class
End Namespace

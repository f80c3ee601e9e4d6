Namespace Servicios
     ''' <summary>
     ''' Writes the invoices and credit notes of one route file into the back-office database. It
     ''' also writes their dependent rows and reports failures through OcurrioUnError.
     ''' </summary>
     Public Class FacturaServicio
          Inherits Util.Common
          ''' <summary>
          ''' Every message raised here starts with the name of the file being processed.
          ''' </summary>
          Public Event OcurrioUnError As Action(Of String)
          ''' <summary>
          ''' Both arguments go to the base class. tpath is stored in TempPath.
          ''' </summary>
          Public Sub New(ByVal fileInfo As IO.FileInfo, ByVal manager As Cytenor.Application.eSFA.Data.DBManager, ByVal tpath As String)
               ' FileInfo and Manager, which every later method uses, are set up by the base
               ' constructor from these two arguments. FileInfo.Name starts every error message in
               ' this class. Manager supplies the sequence values, the query builder, the lookups
               ' and the transaction that SendInvoices opens and then commits or rolls back.
               MyBase.New(fileInfo, manager)
               ' The base constructor has already finished before this assignment, so anything the
               ' base constructor does runs before TempPath holds the value passed in.
               TempPath = tpath
          End Sub

#Region " Notas de Crédito "
          ''' <summary>
          ''' Builds the t_credit_note insert. docEntry is the new back-office entry, and docEntryHh
          ''' is the handheld entry kept in doc_entry_hh. Both are written unquoted.
          ''' </summary>
          Private Function GetTCreditNoteSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal routeId As String, ByVal docEntry As String, ByVal docEntryHh As String, ByVal tieneNit As Boolean, ByVal notas As DataTable) As String
               ' The setting is read on each call. The same local drives both the times_printed
               ' column and its value further down, so for one statement the two sides always
               ' agree. GetTInvoiceSql reads the same key, so one setting governs both document
               ' types.
               Dim timesPrinted As String = System.Configuration.ConfigurationManager.AppSettings("times_printed")

               ' The same builder is passed to every statement builder in SendInvoices. Each one
               ' clears it first and returns a new string, so reusing the builder does not change
               ' text already returned.
               builder.Length = 0
               ' The fixed columns start with doc_entry, and the value list below starts with
               ' docEntry, so the nth fixed column pairs with the nth fixed value. A column added
               ' here needs a value at the same position below, before the optional blocks.
               builder.Append("  insert into t_credit_note (")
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
               ' Optional columns are added to the column list and to the value list under
               ' identical conditions and in identical order: times_printed, NIT, id_type.
               ' Changing one side without the other shifts every later value into the wrong
               ' column. The times_printed setting goes through VB's string-to-Boolean conversion,
               ' so it must hold a value such as True, False or a number.
               If timesPrinted Then
                    builder.Append(", times_printed")
               End If
               If tieneNit Then
                    builder.Append(", NIT")
               End If
               If notas.Columns.Contains("id_type") Then
                    builder.Append(", id_type")
               End If
               ' These two columns close the column list after the optional ones. That matches the
               ' value side, where base_doc_num and base_series are also appended after the
               ' times_printed, NIT and id_type values.
               builder.Append("  ,base_doc_num ")
               builder.Append("  ,base_series ")
               builder.Append("  ) ")
               builder.Append("  values (  ")
               ' docEntry is appended as raw text, not through FormatD or ValorNumerico. It must
               ' already be valid SQL for a number, such as the s_credit_note value SendInvoices
               ' passes. For example, "5012" is written as 5012 with no quotes.
               builder.Append(docEntry)
               builder.Append("  ,")
               ' Each value is produced by FormatD from the row cell and the declared kind
               ' (String, Numeric or Date), and the third argument is the SQL text used as
               ' fallback. Each cell is read with the DataRow indexer, which throws
               ' ArgumentException when the column is missing, so every fixed column read here
               ' must exist in t_credit_note.
               builder.Append(FormatD(row("system_company_id"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               ' doc_num goes in as Numeric. SendInvoices also appends its ToString text to the
               ' pending credit-note list, so the number written here and the number in that list
               ' come from the same cell.
               builder.Append(FormatD(row("doc_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_type"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("canceled"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("hand_written"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("printed"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               ' For credit notes object_type is always the constant 13, whatever the row holds.
               ' The row's object_type column is never read.
               builder.Append(13)
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_due_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("card_code"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("card_name"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("address"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("vat_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("vat_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("disc_percent"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("disc_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("disc_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_curr"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_rate"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_total"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_total_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_to_date"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("ref1"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("ref2"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("comments"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_time"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("slp_code"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("confirmed"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("create_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("series"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("serie_type"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("tax_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("address2"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("update_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("closing_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("vat_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("cancel_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_status"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("sync"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               ' esfa_status is always '0' for a credit note. The three values after it
               ' (error_code, error_description, vm_reference) are always NULL.
               builder.Append("'0'")
               builder.Append("  ,")
               ' Nothing is passed instead of a cell, so these three values need no matching
               ' column in the file, and FormatD falls back to its "NULL" text for each one.
               builder.Append(FormatD(Nothing, Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(Nothing, Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(Nothing, Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               ' The route id comes from the caller's routeId argument, not from any column of the
               ' row, so every credit note in one call carries the same route_id.
               builder.Append("'")
               ' Single quotes in routeId are doubled so they stay inside the SQL literal.
               builder.Append(Replace(routeId, "'", "''"))
               builder.Append("'")
               builder.Append(",")
               ' The handheld doc_entry is written unquoted through ValorNumerico, so it must be
               ' numeric even though it is kept as a string key.
               builder.Append(ValorNumerico(docEntryHh))
               ' This value is added only under the same test as the times_printed column above.
               ' When the setting is on, every credit-note row must have a times_printed column,
               ' or the indexer throws and SendInvoices rolls back the file.
               If timesPrinted Then
                    builder.Append(",")
                    builder.Append(FormatD(row("times_printed"), Util.Common.Format.Numeric, "NULL"))
               End If
               If tieneNit Then
                    builder.Append(",")
                    ' When the row has no NIT the fallback is 'C.F.' instead of NULL. Fallbacks
                    ' are SQL text, so this one carries its own quotes. tieneNit tests "NIT" while
                    ' the value is read as "nit"; DataTable column names match case-insensitively,
                    ' so both name the same column.
                    builder.Append(FormatD(row("nit"), Util.Common.Format.String, "'C.F.'"))
               End If
               ' The test is on the notas table, which SendInvoices passes as the table the row
               ' comes from. Column and value therefore appear together for every row of one file,
               ' or for none.
               If notas.Columns.Contains("id_type") Then
                    builder.Append(",")
                    builder.Append(FormatD(row("id_type"), Util.Common.Format.String, "NULL"))
               End If
               ' base_doc_num and base_series always come last, after the optional columns, and
               ' every credit-note row must have both columns.
               builder.Append("  ,")
               builder.Append(FormatD(row("base_doc_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("base_series"), Util.Common.Format.String, "NULL"))
               builder.Append(" )")
               ' The text is copied out with ToString before the caller reuses the builder for the
               ' next statement, so clearing it in the next builder call does not affect this
               ' string.
               Return builder.ToString()
          End Function



          ''' <summary>
          ''' Builds one t_credit_note_row insert under the new header entry. Every listed column
          ''' must exist in the row.
          ''' </summary>
          Private Function GetTCreditNoteRowSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
               ' The builder is the shared sbSql from SendInvoices. Clearing it first drops the
               ' previous statement, so this insert does not start with leftover text.
               builder.Length = 0
               ' Unlike the header, this statement has no optional columns. Every line row
               ' therefore produces the same column list, and each value below must stay at the
               ' position of its column.
               builder.Append("  insert into t_credit_note_row (")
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
               builder.Append(", base_doc_num")
               builder.Append(", base_series")
               builder.Append("  ) ")
               builder.Append("  values (  ")
               builder.Append(FormatD(row("system_company_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               ' docEntry is the header's new entry that SendInvoices passes as StrNewEntry. The
               ' row's own doc_entry cell, which holds the handheld key, is never written here. It
               ' is only used by the caller to find the header.
               builder.Append(docEntry)
               builder.Append(", ")
               ' line_num is taken from the file as it is. This builder does not check it for
               ' uniqueness or order within the document.
               builder.Append(FormatD(row("line_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("target_type"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("target_entry"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_ref"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_type"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_entry"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_line"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("line_status"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("item_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("description"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("quantity"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("ship_date"), Util.Common.Format.Date, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("open_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("price"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("currency"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("rate"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("disc_prcnt"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("line_total"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("total_frgn"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("open_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("open_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("whs_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("slp_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("commission"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tax_status"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("vat_prcnt"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tax_type"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tax_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("vat_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("vat_sum_frgn"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_open_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("family_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("family_dsc"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("brand_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("brand_dsc"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("flavor_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("flavor_dsc"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("promotional"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("selling_um"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("acct_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("stock_um"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("selling_qty"), Util.Common.Format.Numeric, "NULL"))
               ' base_doc_num and base_series close the line row, the same two columns that close
               ' the credit-note header, so a line row needs both cells just as its header does.
               builder.Append("  ,")
               builder.Append(FormatD(row("base_doc_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("base_series"), Util.Common.Format.String, "NULL"))
               builder.Append("  )")
               Return builder.ToString()
          End Function

#End Region

#Region " Invoices "

          ''' <summary>
          ''' Builds the t_invoice insert. The optional columns depend on the columns of the invoice
          ''' table, which is facturas.
          ''' </summary>
          Private Function GetTInvoiceSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow,
                                           ByVal routeId As String,
                                           ByVal docEntry As String,
                                           ByVal docEntryHh As String,
                                           ByVal tieneNit As Boolean,
                                           ByVal facturas As DataTable) As String
               ' This is the same times_printed key that GetTCreditNoteSql reads, so credit notes
               ' and invoices in one run either both carry times_printed or both omit it.
               Dim timesPrinted As String = System.Configuration.ConfigurationManager.AppSettings("times_printed")

               ' The shared sbSql builder is cleared before use, as in every statement builder
               ' here, so text left from the credit-note pass cannot leak into the invoice insert.
               builder.Length = 0
               ' This column list matches the credit-note header up to doc_entry_hh. It has no
               ' base_doc_num or base_series columns, and its optional section can also hold
               ' email, target_doc_num, target_series and payment_method_id.
               builder.Append("  insert into t_invoice (")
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
               builder.Append("  ,tax_date")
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
               ' Same pairing rule as the credit note, with email, target_doc_num, target_series
               ' and payment_method_id added in this order. Each value block further down is
               ' guarded by the same Contains check.
               If timesPrinted Then
                    builder.Append(", times_printed")
               End If
               If tieneNit Then
                    builder.Append(", NIT")
               End If
               If facturas.Columns.Contains("id_type") Then
                    builder.Append(", id_type")
               End If

               ' The Contains checks here are made on facturas, while the esfa_status check
               ' further down uses row.Table. SendInvoices passes the t_invoice table as facturas
               ' and rows taken from that same table, so both checks look at the same columns.
               If facturas.Columns.Contains("email") Then
                    builder.Append(", email")
               End If

               If facturas.Columns.Contains("target_doc_num") Then
                    builder.Append(", target_doc_num")
               End If

               If facturas.Columns.Contains("target_series") Then
                    builder.Append(", target_series")
               End If

               If facturas.Columns.Contains("payment_method_id") Then
                    builder.Append(", payment_method_id")
               End If

               ' Unlike the credit-note header, nothing follows the optional columns here, so the
               ' last optional column present is the last value in the statement.
               builder.Append("  ) ")
               builder.Append("  values (  ")
               ' docEntry is the raw s_invoice value from SendInvoices, written unquoted in first
               ' position. Every invoice child row later uses the same text as its doc_entry.
               builder.Append(docEntry)
               builder.Append("  ,")
               builder.Append(FormatD(row("system_company_id"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_type"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("canceled"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("hand_written"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("printed"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               ' For invoices object_type comes from the row, with 13 as the FormatD fallback
               ' instead of NULL.
               builder.Append(FormatD(row("object_type"), Util.Common.Format.Numeric, "13"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_due_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("card_code"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("card_name"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("address"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("vat_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("vat_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("disc_percent"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("disc_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("disc_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_curr"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_rate"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_total"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_total_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_to_date"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("ref1"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("ref2"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("comments"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_time"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("slp_code"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("confirmed"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("create_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("series"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("serie_type"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("tax_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("address2"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("paid_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  ,")
               ' update_date is never taken from the file. The unquoted token #SYSDATE# is written
               ' where the value goes.
               builder.Append(" #SYSDATE# ")
               builder.Append("  ,")
               builder.Append(FormatD(row("closing_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("vat_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("cancel_date"), Util.Common.Format.Date, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("doc_status"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(row("sync"), Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               ' For invoices esfa_status comes from the file when the column exists, with '0' as
               ' fallback. Without the column it is '0'.
               If row.Table.Columns.Contains("esfa_status") Then
                    ' When the column exists but the cell gives FormatD nothing usable, the
                    ' fallback '0' is written, so an invoice's esfa_status is '0' unless the file
                    ' gives a value.
                    builder.Append(FormatD(row("esfa_status"), Util.Common.Format.String, "'0'"))
               Else
                    builder.Append("'0'")
               End If
               builder.Append("  ,")
               ' As for credit notes, error_code, error_description and vm_reference get Nothing,
               ' so they need no file columns and fall back to NULL.
               builder.Append(FormatD(Nothing, Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(Nothing, Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append(FormatD(Nothing, Util.Common.Format.String, "NULL"))
               builder.Append("  ,")
               builder.Append("'")
               ' Doubling single quotes keeps the route id inside one SQL literal. For example, a
               ' route id of AB'1 is written as 'AB''1'.
               builder.Append(Replace(routeId, "'", "''"))
               builder.Append("'")
               builder.Append(",")
               ' The handheld key goes through ValorNumerico, which parses it as Decimal and
               ' prints it in invariant form. For example, "0042" is written as 42, and "12.50"
               ' stays 12.50 because Decimal keeps its scale. A key that is not numeric throws
               ' FormatException and rolls back the file.
               builder.Append(ValorNumerico(docEntryHh))
               If timesPrinted Then
                    builder.Append(",")
                    builder.Append(FormatD(row("times_printed"), Util.Common.Format.Numeric, "NULL"))
               End If
               If tieneNit Then
                    builder.Append(",")
                    ' As for credit notes, a missing NIT falls back to 'C.F.'. The column is read
                    ' as "nit" while tieneNit tested "NIT", and both name the same DataTable
                    ' column.
                    builder.Append(FormatD(row("nit"), Util.Common.Format.String, "'C.F.'"))
               End If
               If facturas.Columns.Contains("id_type") Then
                    builder.Append(",")
                    builder.Append(FormatD(row("id_type"), Util.Common.Format.String, "NULL"))
               End If

               If facturas.Columns.Contains("email") Then
                    builder.Append(",")
                    builder.Append(FormatD(row("email"), Util.Common.Format.String, "NULL"))
               End If

               ' target_doc_num goes in as Numeric and target_series as String. GetTInvoiceUpdate
               ' reads both cells without a Contains check, so they must exist whenever a
               ' cancellation update runs.
               If facturas.Columns.Contains("target_doc_num") Then
                    builder.Append(", ")
                    builder.Append(FormatD(row("target_doc_num"), Util.Common.Format.Numeric, "NULL"))
               End If

               If facturas.Columns.Contains("target_series") Then
                    builder.Append(", ")
                    builder.Append(FormatD(row("target_series"), Util.Common.Format.String, "NULL"))
               End If

               ' payment_method_id is the last optional value. If another optional column is added
               ' after it, its column and its value must both come after payment_method_id.
               If facturas.Columns.Contains("payment_method_id") Then
                    builder.Append(", ")
                    builder.Append(FormatD(row("payment_method_id"), Util.Common.Format.String, "NULL"))
               End If


               builder.Append(" )")
               Return builder.ToString()
          End Function

          ''' <summary>
          ''' Builds one t_invoice_row insert. CONVERSION_FACTOR is required, and EXCLUSIVE is
          ''' optional.
          ''' </summary>
          Private Function GetTInvoiceRowSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
               ' The shared builder is cleared so this line insert starts fresh, and the text
               ' returned for the header is not affected.
               builder.Length = 0
               ' The column list matches the credit-note line list except at the end. It has no
               ' base_doc_num or base_series columns, and it adds CONVERSION_FACTOR, plus
               ' EXCLUSIVE when present.
               builder.Append("  insert into t_invoice_row (")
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
               builder.Append(", CONVERSION_FACTOR")
               ' The test uses row.Table, the t_invoice_row table that SendInvoices iterates, so
               ' for one file either every line carries EXCLUSIVE or none does.
               If row.Table.Columns.Contains("EXCLUSIVE") Then
                    ' EXCLUSIVE goes into the column list as the token #I#EXCLUSIVE#D#, not as the
                    ' plain name. The value list adds its entry under the same Contains check.
                    builder.Append(" , #I#EXCLUSIVE#D# ")
               End If
               builder.Append("  ) ")
               builder.Append("  values (  ")
               builder.Append(FormatD(row("system_company_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(docEntry)
               builder.Append(", ")
               builder.Append(FormatD(row("line_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("target_type"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("target_entry"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_ref"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_type"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_entry"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_line"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("line_status"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("item_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("description"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("quantity"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("ship_date"), Util.Common.Format.Date, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("open_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("price"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("currency"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("rate"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("disc_prcnt"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("line_total"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("total_frgn"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("open_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("open_sum_fc"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("whs_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("slp_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("commission"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tax_status"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("vat_prcnt"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tax_type"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tax_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("vat_sum"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("vat_sum_frgn"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("base_open_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("family_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("family_dsc"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("brand_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("brand_dsc"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("flavor_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("flavor_dsc"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("promotional"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("selling_um"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("acct_code"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("stock_um"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("selling_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               ' CONVERSION_FACTOR has no Contains check. A t_invoice_row table without that
               ' column makes the indexer throw for the first line, and SendInvoices' outer
               ' handler rolls back the whole file.
               builder.Append(FormatD(row("CONVERSION_FACTOR"), Util.Common.Format.Numeric, "NULL"))
               If row.Table.Columns.Contains("EXCLUSIVE") Then
                    builder.Append(", ")
                    ' ToString runs first, so a DBNull reaches FormatD as an empty string rather
                    ' than as DBNull. 'N' is the fallback.
                    builder.Append(FormatD(row("EXCLUSIVE").ToString, Util.Common.Format.String, "'N'"))
               End If
               ' The statement closes after CONVERSION_FACTOR, or after EXCLUSIVE when present, so
               ' the value count matches the column count in both cases.
               builder.Append("  )")
               Return builder.ToString()
          End Function

          ''' <summary>
          ''' Builds the t_fel insert under the new document entry. The row must carry every listed
          ''' column, including adenda1 to adenda20.
          ''' </summary>
          Private Function GetTFelRowSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
               ' Clearing the shared builder matters here because the FEL passes reuse sbSql right
               ' after the line loops.
               builder.Length = 0
               ' t_fel gets one fixed column list with no optional columns, so every cell listed,
               ' from route_id to adenda20, must be present in the file's t_fel table.
               builder.Append("  insert into t_fel (")
               builder.Append(" doc_entry")
               builder.Append(", route_id")
               builder.Append(", telefonos")
               builder.Append(", nombre_vendedor")
               builder.Append(", nit_emisor")
               builder.Append(", nombre_emisor")
               builder.Append(", comercial_emisor")
               builder.Append(", direccion_emisor")
               builder.Append(", series")
               builder.Append(", doc_num")
               builder.Append(", card_name")
               builder.Append(", address")
               builder.Append(", nit")
               builder.Append(", codigo_postal_cliente")
               builder.Append(", create_date")
               builder.Append(", correo_emisor")
               builder.Append(", codigo_postal")
               builder.Append(", municipio")
               builder.Append(", departamento")
               builder.Append(", pais")
               builder.Append(", municipio_cliente")
               builder.Append(", departamento_cliente")
               builder.Append(", pais_cliente")
               builder.Append(", correo_receptor")
               builder.Append(", codigo_escenario1")
               builder.Append(", tipo_frase1")
               builder.Append(", codigo_escenario2")
               builder.Append(", tipo_frase2")
               builder.Append(", nombre_impuesto")
               builder.Append(", total_impuesto")
               builder.Append(", gran_total")
               builder.Append(", fel_estado")
               builder.Append(", fel_serie")
               builder.Append(", fel_preimpreso")
               builder.Append(", fel_acceso")
               builder.Append(", fel_aut")
               builder.Append(", fel_ref")
               builder.Append(", fel_error")
               builder.Append(", fel_nit_certificador")
               builder.Append(", fel_nombre_certificador")
               builder.Append(", fel_fecha_certificacion")
               builder.Append(", fel_codigo_moneda")
               builder.Append(", fel_tipo")
               builder.Append(", fel_afiliacion")
               builder.Append(", fel_codigo_est")
               builder.Append(", adenda1")
               builder.Append(", adenda2")
               builder.Append(", adenda3")
               builder.Append(", adenda4")
               builder.Append(", adenda5")
               builder.Append(", adenda6")
               builder.Append(", adenda7")
               builder.Append(", adenda8")
               builder.Append(", adenda9")
               builder.Append(", adenda10")
               builder.Append(", adenda11")
               builder.Append(", adenda12")
               builder.Append(", adenda13")
               builder.Append(", adenda14")
               builder.Append(", adenda15")
               builder.Append(", adenda16")
               builder.Append(", adenda17")
               builder.Append(", adenda18")
               builder.Append(", adenda19")
               builder.Append(", adenda20")
               builder.Append("  ) ")
               builder.Append("  values (  ")
               ' docEntry is the StrNewEntry of whichever document owns the FEL row. That is an
               ' s_credit_note value in the credit-note pass and an s_invoice value in the invoice
               ' pass.
               builder.Append(docEntry)
               builder.Append(", ")
               ' route_id here comes from the FEL row itself. The caller's routeId is not passed
               ' to this builder, so the stored value is whatever the file carries.
               builder.Append(FormatD(row("route_id"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("telefonos"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("nombre_vendedor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("nit_emisor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("nombre_emisor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("comercial_emisor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("direccion_emisor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("series"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               ' doc_num is Numeric here, as in the headers. GetTFELUpdate later matches on this
               ' doc_num with ValorNumerico, together with series and the caller's route id.
               builder.Append(FormatD(row("doc_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("card_name"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("address"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               ' Unlike the header inserts, a missing nit here falls back to NULL, not 'C.F.'.
               builder.Append(FormatD(row("nit"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("codigo_postal_cliente"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               ' create_date and fel_fecha_certificacion are the only Date values in this
               ' statement. total_impuesto and gran_total are the only Numeric values besides
               ' doc_num.
               builder.Append(FormatD(row("create_date"), Util.Common.Format.Date, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("correo_emisor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("codigo_postal"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("municipio"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("departamento"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("pais"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("municipio_cliente"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("departamento_cliente"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("pais_cliente"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("correo_receptor"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("codigo_escenario1"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tipo_frase1"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("codigo_escenario2"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("tipo_frase2"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("nombre_impuesto"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("total_impuesto"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("gran_total"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_estado"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_serie"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_preimpreso"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_acceso"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_aut"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_ref"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_error"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_nit_certificador"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_nombre_certificador"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_fecha_certificacion"), Util.Common.Format.Date, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_codigo_moneda"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_tipo"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_afiliacion"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("fel_codigo_est"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               ' adenda1 to adenda20 are all plain String values with NULL fallback. Each one is
               ' read by name, so a file that drops any of them fails the indexer and rolls back.
               builder.Append(FormatD(row("adenda1"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda2"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda3"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda4"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda5"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda6"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda7"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda8"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda9"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda10"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda11"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda12"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda13"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda14"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda15"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda16"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda17"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda18"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda19"), Util.Common.Format.String, "NULL"))
               builder.Append(", ")
               builder.Append(FormatD(row("adenda20"), Util.Common.Format.String, "NULL"))
               builder.Append("  )")
               Return builder.ToString()
          End Function

          ''' <summary>
          ''' Returns the cancellation update for an invoice that already exists, or Nothing.
          ''' </summary>
          Private Function GetTInvoiceUpdate(ByVal row As DataRow, ByVal idTransaccion As Integer) As String
               ' Only a canceled value exactly equal to "Y" produces an update. Object.Equals is
               ' used, so case and spaces count and DBNull never matches. Anything else returns
               ' Nothing, which the caller skips.
               If row("canceled").Equals("Y") Then
                    ' A local builder is used instead of the shared sbSql, because this method is
                    ' called from inside the invoice loop and only receives the row.
                    Dim sql As New System.Text.StringBuilder

                    sql.Append("select doc_entry ")
                    sql.Append("from t_invoice ")
                    sql.Append(" where doc_num = ")
                    ' ValorNumerico throws InvalidCastException when doc_num is DBNull. During the
                    ' invoice pass that exception is rethrown by the surrounding handler, and the
                    ' outer handler rolls back the file.
                    sql.Append(ValorNumerico(row("doc_num")))
                    sql.Append(" and serie_type = '")
                    ' DBNull.ToString gives an empty string, so a header without serie_type is
                    ' matched against serie_type = ''.
                    sql.Append(row("serie_type").ToString.Trim.Replace("'", "''"))
                    sql.Append("' ")
                    sql.Append("and series = '")
                    sql.Append(row("series").ToString.Trim.Replace("'", "''"))
                    sql.Append("' ")

                    ' The lookup and the update use the same key: doc_num, trimmed serie_type and
                    ' trimmed series. With no match, Nothing is returned and the stored invoice is
                    ' left unchanged.
                    Dim existe As Boolean = Manager.GetDatatable(sql.ToString, True, "my_table", idTransaccion).Rows.Count > 0

                    If existe Then
                         ' Setting Length to 0 reuses the same builder for the update. The select
                         ' text is no longer needed, because its only use was the existence check
                         ' just above.
                         sql.Length = 0

                         sql.Append("update t_invoice set ")
                         ' canceled is set to the literal 'Y', the same value that let this branch
                         ' run. The other assignments follow, separated by commas.
                         sql.Append("canceled = 'Y' ,")
                         ' The update reads reason_description, target_series, target_doc_num,
                         ' cancel_date and closing_date from the row, even though the insert
                         ' treats target_series and target_doc_num as optional. A missing column
                         ' makes the DataRow indexer throw ArgumentException.
                         sql.Append("reason_description = ")
                         sql.Append(FormatD(row("reason_description"), Util.Common.Format.String, "NULL"))
                         sql.Append(" , target_series = ")
                         sql.Append(FormatD(row("target_series"), Util.Common.Format.String, "NULL"))
                         sql.Append(" , target_doc_num = ")
                         sql.Append(FormatD(row("target_doc_num"), Util.Common.Format.Numeric, "NULL"))
                         sql.Append(" , cancel_date = ")
                         sql.Append(FormatD(row("cancel_date"), Util.Common.Format.Date, "NULL"))
                         sql.Append(" , closing_date = ")
                         sql.Append(FormatD(row("closing_date"), Util.Common.Format.Date, "NULL"))

                         ' The where clause is rebuilt from the same cells as the lookup, so the
                         ' update matches the rows the select found. If several stored invoices
                         ' share that key, all of them are updated.
                         sql.Append(" where doc_num = ")
                         sql.Append(ValorNumerico(row("doc_num")))
                         sql.Append(" and serie_type = '")
                         sql.Append(row("serie_type").ToString.Trim.Replace("'", "''"))
                         sql.Append("' ")
                         sql.Append("and series = '")
                         sql.Append(row("series").ToString.Trim.Replace("'", "''"))
                         sql.Append("' ")
                         ' The update text is returned, not run. SendInvoices runs it on the same
                         ' transaction only when the string is not empty.
                         Return sql.ToString()
                    End If
               End If
               ' Nothing is returned both when canceled is not "Y" and when no stored invoice
               ' matches. The caller checks with String.IsNullOrEmpty and skips both cases the
               ' same way.
               Return Nothing
          End Function


          ''' <summary>
          ''' Returns the FEL status update for an existing FEL row, or Nothing.
          ''' </summary>
          Private Function GetTFELUpdate(ByVal row As DataRow, ByVal routeId As String, ByVal idTransaccion As Integer) As String
               ' Only fel_estado 'A' or 'I' updates an existing FEL row, and only fel_estado
               ' changes. Any other value returns Nothing.
               If row("fel_estado").Equals("A") Or row("fel_estado").Equals("I") Then
                    ' As in GetTInvoiceUpdate, a local builder holds first the lookup and then the
                    ' update, so the shared sbSql is left alone.
                    Dim sql As New System.Text.StringBuilder

                    sql.Append("select doc_entry ")
                    sql.Append("from t_fel ")
                    sql.Append(" where doc_num = ")
                    ' doc_num is parsed with ValorNumerico. For example, a cell holding 00157 as
                    ' text is matched as doc_num = 157.
                    sql.Append(ValorNumerico(row("doc_num")))
                    ' The match uses the routeId argument, not the row's route_id column that
                    ' GetTFelRowSql writes.
                    sql.Append(" and route_id = '")
                    sql.Append(Replace(routeId, "'", "''"))
                    sql.Append("' ")
                    sql.Append("and series = '")
                    sql.Append(row("series").ToString.Trim.Replace("'", "''"))
                    sql.Append("' ")

                    ' The lookup runs on the file's transaction, so a FEL row inserted earlier in
                    ' the same call is found here too.
                    Dim existe As Boolean = Manager.GetDatatable(sql.ToString, True, "my_table", idTransaccion).Rows.Count > 0

                    If existe Then
                         ' The builder is cleared and reused for the update once the lookup has
                         ' confirmed a matching row.
                         sql.Length = 0

                         sql.Append("update t_fel set ")
                         ' The letter written is the one the row carries, so 'A' stays 'A' and 'I'
                         ' stays 'I'. DBNull never gets this far, because Equals failed above.
                         If row("fel_estado").Equals("A") Then
                              sql.Append("fel_estado = 'A' ")
                         Else
                              sql.Append("fel_estado = 'I' ")
                         End If

                         ' The where clause repeats the lookup's key of doc_num, caller route id
                         ' and trimmed series, so only rows the lookup could see are updated.
                         sql.Append(" where doc_num = ")
                         sql.Append(ValorNumerico(row("doc_num")))
                         sql.Append(" and route_id = '")
                         sql.Append(Replace(routeId, "'", "''"))
                         sql.Append("' ")
                         sql.Append("and series = '")
                         sql.Append(row("series").ToString.Trim.Replace("'", "''"))
                         sql.Append("' ")
                         Return sql.ToString()
                    End If
               End If
               ' Nothing means there is no update. The caller tests with String.IsNullOrEmpty
               ' before running anything.
               Return Nothing
          End Function

          ''' <summary>
          ''' Inserts one electronic transaction under the entry given by the caller.
          ''' </summary>
          Private Sub GenerarInsertTransacionesElectronicas(ByVal drtr As DataRow, ByVal intIdTransaccion As Integer, ByVal docEntry As String)
               ' "---" stays in the rethrown message when the failure happens before the query
               ' text exists, such as in a column read or the Date conversion.
               Dim sql As String = "---"
               Try
                    ' The statement is assembled on Manager.Query, the same query builder
                    ' SendInvoices uses for the serial, lot and EPIN inserts, so this block has to
                    ' finish with ExecuteNonQuery before another block starts queuing columns.
                    With Manager.Query
                         .From("T_ELECTRONIC_TRANSACTION")
                         ' docEntry is the s_electronic_transaction value the caller takes for
                         ' this row. The row is tied to an invoice only through DOC_NUM_INV and
                         ' SERIE_ID_INV from the file, not through the invoice's new entry.
                         .Insert("DOC_ENTRY", docEntry)
                         .Insert("SYSTEM_COMPANY_ID", drtr("SYSTEM_COMPANY_ID").ToString)
                         ' DOC_NUM_INV and AMOUNT are passed as the raw cell objects, while the
                         ' other columns go through ToString. A DBNull in those two cells reaches
                         ' the query builder as DBNull, not as an empty string.
                         .Insert("DOC_NUM_INV", drtr("DOC_NUM_INV"))
                         .Insert("SERIE_ID_INV", drtr("SERIE_ID_INV").ToString)
                         .Insert("TRANSACTION_CODE", drtr("TRANSACTION_CODE").ToString)
                         .Insert("OPERATION_TYPE", drtr("OPERATION_TYPE").ToString)
                         .Insert("AMOUNT", drtr("AMOUNT"))
                         .Insert("TRANSACTION_PHONE", drtr("TRANSACTION_PHONE").ToString)
                         .Insert("REFERENCE", drtr("REFERENCE").ToString)
                         .Insert("STATUS", drtr("STATUS").ToString)
                         .Insert("ROUTE_ID", drtr("ROUTE_ID").ToString)
                         ' CType to Date throws on DBNull, so every row needs a DATE value.
                         .Insert("DATE", CType(drtr("DATE"), Date))
                         .Insert("SLP_CODE", drtr("SLP_CODE").ToString)
                         .Insert("MESSAGE", drtr("MESSAGE").ToString)
                         .Insert("SYNC", drtr("SYNC").ToString)

                         ' The statement text is taken into sql before it runs. If ExecuteNonQuery
                         ' fails, the catch can therefore append the exact text that was sent.
                         sql = Manager.Query.GetQueryString
                         Manager.ExecuteNonQuery(sql, intIdTransaccion)
                    End With
               Catch ex As Exception
                    ' The rethrown message carries the statement text after the original message.
                    Throw New Exception(ex.Message + " " + sql)
               End Try
          End Sub

          ''' <summary>
          ''' Builds one condition-group insert. line_num comes before doc_entry here, and the
          ''' values follow that order.
          ''' </summary>
          Private Function GetTInvoiceXCondGroupSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
               ' The shared builder is cleared before the condition-group statement, so only this
               ' insert is run.
               builder.Length = 0
               builder.Append("  insert into t_invoice_x_cond_group (")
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
               builder.Append(FormatD(row("line_num"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               ' docEntry is the invoice's StrNewEntry, not the row's handheld doc_entry, which is
               ' used only to find the invoice in htDocumentos.
               builder.Append(docEntry)
               builder.Append(",")
               builder.Append(FormatD(row("system_company_id"), Util.Common.Format.String, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("promo_id"), Util.Common.Format.String, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("condition_group_id"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("prcnt_appl"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("amount"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("item_code"), Util.Common.Format.String, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("family_id"), Util.Common.Format.String, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("brand_id"), Util.Common.Format.String, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("flavor_id"), Util.Common.Format.String, "NULL"))
               builder.Append(",")
               ' id goes in as Numeric like the quantity and amount columns. Only promo_id and the
               ' item, family, brand and flavor codes go in as String.
               builder.Append(FormatD(row("id"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("cond_qty"), Util.Common.Format.Numeric, "NULL"))
               builder.Append(",")
               builder.Append(FormatD(row("cond_amount"), Util.Common.Format.Numeric, "NULL"))
               builder.Append("  )")
               Return builder.ToString()
          End Function

          ''' <summary>
          ''' Inserts one property reading.
          ''' </summary>
          Private Sub GenerarInsertHistoricoProp(ByVal drch As DataRow, ByVal intIdTransaccion As Integer)
               ' The insert is assembled on the shared Manager.Query and run by ExecuteNonQuery
               ' with only the transaction id, as the serial and lot rows are.
               With Manager.Query
                    .From("T_ESFA_PROP_HIST_MST")
                    ' DOC_ENTRY comes from s_prop_hist, not from the file, and ESFA_STATUS is
                    ' always "0".
                    .Insert("DOC_ENTRY", Manager.GetSequenceValue("s_prop_hist"))
                    .Insert("SYSTEM_COMPANY_ID", drch("SYSTEM_COMPANY_ID").ToString)
                    .Insert("PROPERTY_ID", drch("PROPERTY_ID").ToString)
                    ' YEAR, MONTH, the three measurement cells and DOC_NUM are passed as raw cell
                    ' objects. The remaining columns go through ToString, so DBNull in those
                    ' becomes an empty string.
                    .Insert("YEAR", drch("YEAR"))
                    .Insert("MONTH", drch("MONTH"))
                    .Insert("MEASUREMENT_TYPE", drch("MEASUREMENT_TYPE").ToString)
                    .Insert("METER_ID", drch("METER_ID").ToString)
                    .Insert("INITIAL_MEASUREMENT", drch("INITIAL_MEASUREMENT"))
                    .Insert("FINAL_MEASUREMENT", drch("FINAL_MEASUREMENT"))
                    .Insert("CONSUMPTION", drch("CONSUMPTION"))
                    .Insert("INVOICED", drch("INVOICED").ToString)
                    .Insert("DOC_NUM", drch("DOC_NUM"))
                    .Insert("SERIES", drch("SERIES").ToString)
                    .Insert("SERIE_TYPE", drch("SERIE_TYPE").ToString)
                    .Insert("ESFA_STATUS", "0")
                    .Insert("STATE_ID", drch("STATE_ID").ToString)
                    ' The reading is written on the file's transaction, so it is rolled back with
                    ' everything else if a later step fails.
                    Manager.ExecuteNonQuery(intIdTransaccion)
               End With
          End Sub

          ''' <summary>
          ''' Inserts one condo reading.
          ''' </summary>
          Private Sub GenerarInsertHistoricoCondo(ByVal drch As DataRow, ByVal intIdTransaccion As Integer)
               With Manager.Query
                    .From("T_ESFA_CONDO_HIST_MST")
                    ' DOC_ENTRY and LECTURE_ID both come from s_condo_hist, through two separate
                    ' calls.
                    .Insert("DOC_ENTRY", Manager.GetSequenceValue("s_condo_hist"))
                    .Insert("SYSTEM_COMPANY_ID", drch("SYSTEM_COMPANY_ID").ToString)
                    .Insert("CONDO_ID", drch("CONDO_ID").ToString)
                    .Insert("YEAR", drch("YEAR"))
                    .Insert("MONTH", drch("MONTH"))
                    ' CType to Date throws on DBNull, so every condo reading needs LECTURE_DATE. A
                    ' failure here rolls back the whole file.
                    .Insert("LECTURE_DATE", CType(drch("LECTURE_DATE"), Date))
                    .Insert("LECTURE_ID", Manager.GetSequenceValue("s_condo_hist"))
                    .Insert("METER_ID", drch("METER_ID").ToString)
                    .Insert("INITIAL_MEASUREMENT", drch("INITIAL_MEASUREMENT"))
                    .Insert("FINAL_MEASUREMENT", drch("FINAL_MEASUREMENT"))
                    .Insert("CONSUMPTION", drch("CONSUMPTION"))
                    .Insert("ESFA_STATUS", "0")
                    .Insert("STATE_ID", drch("STATE_ID").ToString)
                    ' The queued insert runs on the file's transaction, so readings are committed
                    ' or rolled back together with the invoices.
                    Manager.ExecuteNonQuery(intIdTransaccion)
               End With
          End Sub

          ''' <summary>
          ''' True when a condo reading with the same company, condo, year, month and meter is
          ''' already stored.
          ''' </summary>
          Private Function ExisteLecturaContadorGlobal(ByVal drch As DataRow, ByVal idTransaccion As Integer) As Boolean
               ' This lookup also uses the shared Manager.Query, now as a select. It must run
               ' before GenerarInsertHistoricoCondo queues its own insert on the same builder.
               With Manager.Query
                    .From("T_ESFA_CONDO_HIST_MST")
                    .Select("DOC_ENTRY")
                    .Where("SYSTEM_COMPANY_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, drch("SYSTEM_COMPANY_ID").ToString)
                    .Where("CONDO_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, drch("CONDO_ID").ToString)
                    .Where("YEAR", Cytenor.Data.QueryBuilder.RelOps.Equals, Convert.ToString(drch("YEAR")))
                    .Where("MONTH", Cytenor.Data.QueryBuilder.RelOps.Equals, drch("MONTH").ToString)
                    .Where("METER_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, drch("METER_ID").ToString)
               End With
               ' The select runs on the file's transaction, so a reading inserted earlier in the
               ' same file with the same five values is found too. Within one validation run, the
               ' second of two identical rows is therefore skipped.
               Return Manager.GetDatatable(idTransaccion).Rows.Count > 0
          End Function

          ''' <summary>
          ''' Returns an update when the promo and customer pair is already stored, or an insert
          ''' otherwise. Only the statement text is returned; the caller runs it.
          ''' </summary>
          Private Function ProcesarPromoMaxQty(ByVal row As DataRow, ByVal idTransaccion As Integer) As String
               Dim sql As New System.Text.StringBuilder
               ' The key is promo_id plus customer_id. The lookup and the write run on the same
               ' transaction, so the branch sees rows written earlier in this file.
               sql.Append(String.Format("select promo_id from t_promo_max_qty where promo_id = '{0}' and customer_id = '{1}' ", row("promo_id").ToString.Replace("'", "''"), row("customer_id").ToString.Replace("'", "''")))
               ' The lookup uses the caller's transaction id. A pair inserted by an earlier row of
               ' the same file therefore sends later rows down the update branch.
               Dim existe As Boolean = Manager.GetDatatable(sql.ToString, True, "my_table", idTransaccion).Rows.Count > 0
               If existe Then
                    sql.Length = 0
                    ' An existing limit only gets curr_qty replaced. max_qty is written only when
                    ' the row is first inserted.
                    sql.Append(String.Format("update t_promo_max_qty set curr_qty = {0} where promo_id = '{1}' and customer_id = '{2}' ", ValorNumerico(row("curr_qty")), row("promo_id").ToString.Replace("'", "''"), row("customer_id").ToString.Replace("'", "''")))
                    Return sql.ToString
               Else
                    sql.Length = 0
                    ' A new pair gets both curr_qty and max_qty from the file. This is the only
                    ' place max_qty is written.
                    sql.Append(" INSERT INTO T_PROMO_MAX_QTY (PROMO_ID, SYSTEM_COMPANY_ID, CUSTOMER_ID, CURR_QTY, MAX_QTY)")
                    sql.Append("values ( ")
                    ' Upper-case names read the same columns as the lower-case ones above, since
                    ' DataRow column lookup ignores case.
                    sql.Append(String.Format("'{0}', ", row("PROMO_ID").ToString.Replace("'", "''")))
                    sql.Append(String.Format("'{0}', ", row("SYSTEM_COMPANY_ID").ToString.Replace("'", "''")))
                    sql.Append(String.Format("'{0}', ", row("CUSTOMER_ID").ToString.Replace("'", "''")))
                    ' CURR_QTY and MAX_QTY go through ValorNumerico. DBNull or non-numeric text
                    ' throws here, and SendInvoices catches that per promo row, reports it and
                    ' moves on.
                    sql.Append(String.Format(" {0}, ", ValorNumerico(row("CURR_QTY"))))
                    sql.Append(String.Format(" {0} ", ValorNumerico(row("MAX_QTY"))))
                    sql.Append(") ")
                    Return sql.ToString
               End If
          End Function

          ''' <summary>
          ''' Converts through Decimal with the invariant culture, so the SQL text always uses "."
          ''' as decimal separator whatever the machine culture. For example, 12.5 is written as
          ''' "12.5", never "12,5". Text is parsed as invariant too, so "1,5" reads as 15. Nothing
          ''' becomes 0, DBNull throws InvalidCastException and non-numeric text throws
          ''' FormatException. In the document steps those exceptions reach the outer handler and
          ''' roll back the file; in the t_promo_max_qty step they are caught per row.
          ''' </summary>
          Private Shared Function ValorNumerico(ByVal value As Object) As String
               ' Decimal keeps trailing zeros, so "2.50" comes out as 2.50 and 7 as 7. The output
               ' is written unquoted in the SQL text.
               Return Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
          End Function

          ''' <summary>
          ''' Writes every document section of one route file in a single transaction. The order is
          ''' credit notes and their children, the credit-note list check, invoices and their
          ''' children, the invoice list check, condo readings, then promo limits. It then trims the
          ''' DataSet and commits only when the trimmed DataSet is saved. blnErrorInFile is only
          ''' ever set to True here, never to False, so the caller must reset it before calling.
          ''' </summary>
          Public Sub SendInvoices(ByVal invoice As DataSet, ByVal routeId As String, ByVal esValidacion As Boolean, <System.Runtime.InteropServices.Out()> ByRef blnErrorInFile As Boolean)
               ' One builder is shared by every statement builder in this call, and each clears it
               ' before use. It must not be used for two statements at once.
               Dim sbSql As New System.Text.StringBuilder
               ' htDocumentos maps the handheld doc_entry, as a String, to the DTO.Document
               ' holding the new entry and the SeEjecutaSql and SaltarLineas flags. The
               ' credit-note pass fills it, it is cleared, and then the invoice pass fills it
               ' again.
               Dim htDocumentos As New Hashtable

               ' Both lists start with one space and get "doc_num," appended per accepted
               ' document. For example, invoices 7 and 9 give " 7,9,". With no documents the text
               ' stays " ".
               Dim sbDocumentosTrasladados As System.Text.StringBuilder = New System.Text.StringBuilder(" ")
               Dim sbDocPendientePorTrasladar As System.Text.StringBuilder = New System.Text.StringBuilder(" ")

               Dim intIdTransaccion As Integer

               ' active_table names the stage in progress and is included in every error message.
               ' It is set before each section so a failure points at that section.
               Dim active_table As String = "Begin Transaction"
               ' sql is only assigned by some steps and is never cleared, so an error message can
               ' show the last statement assigned in an earlier step next to the active_table of a
               ' later one.
               Dim sql As String = ""
               Try
                    ' The transaction is opened in its own handler. If it cannot start, the file
                    ' is flagged and nothing is written.
                    intIdTransaccion = Manager.Transaction.Begin()
               Catch ex As Exception
                    ' The flag is set and the method returns without calling Rollback, because no
                    ' transaction id was obtained.
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Facturas en BeginTransaction: " & ex.Message)
                    Util.Helper.RegistrarError(FileInfo.Name & " Error al sincronizar Facturas en BeginTransaction" & FileInfo.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex, Manager)
                    ' Returning here skips every section. The DataSet is not trimmed and
                    ' SaveTempFile is not called for this file.
                    Exit Sub
               End Try

               Try
                    active_table = "t_credit_note"
                    Dim document As DTO.Document
                    'Notas de Creditos
                    If Not (invoice.Tables("t_credit_note")) Is Nothing Then
                         If invoice.Tables("t_credit_note").Rows.Count > 0 Then
                              ' NIT presence is checked once per table. Every credit note in the
                              ' file therefore gets the same column list.
                              Dim tieneNit As Boolean = invoice.Tables("t_credit_note").Columns.Contains("NIT")
                              Dim dr As DataRow
                              For Each dr In invoice.Tables("t_credit_note").Rows
                                   ' The new entry is requested for every header, before
                                   ' SeEjecutaSql decides whether the header is written.
                                   Dim docEntry As String = Manager.GetSequenceValue("s_credit_note")
                                   ' Child rows are written under this new entry (StrNewEntry),
                                   ' not under the handheld doc_entry.
                                   document = New DTO.Document(docEntry, True)
                                   Dim docEntryHH As String
                                   ' The cell is converted to String by VB's conversion, which
                                   ' throws on DBNull, so every header needs a doc_entry. The
                                   ' child loops convert with CStr in the same way, so a numeric
                                   ' 15 gives "15" on both sides.
                                   docEntryHH = dr("doc_entry")
                                   ' The key is the handheld doc_entry held as a String. Every
                                   ' child loop looks it up with CStr(dr("doc_entry")), so the key
                                   ' must stay a String or those lookups miss. Hashtable.Add
                                   ' throws ArgumentException on a repeated key, so two headers
                                   ' with the same handheld doc_entry in one file make the whole
                                   ' file roll back.
                                   htDocumentos.Add(docEntryHH, document)
                                   ' SeEjecutaSql decides per header. False drops the header and
                                   ' every row tied to it in this file.
                                   document.SeEjecutaSql = SeEjecutaSql(esValidacion, dr, "t_credit_note", intIdTransaccion)
                                   If document.SeEjecutaSql Then
                                        ' Collects doc_nums of credit notes that will be written,
                                        ' each followed by a comma after the leading space. For
                                        ' example " 101,102," is passed to
                                        ' ComprobarTrasladoDeDocumentos with t_credit_note_list.
                                        sbDocPendientePorTrasladar.Append(dr("doc_num").ToString & ",")
                                        ' Only accepted credit notes are inserted, with the shared
                                        ' sbSql builder. A failure throws straight to the outer
                                        ' handler, which rolls back the file.
                                        Manager.ExecuteNonQuery(GetTCreditNoteSql(sbSql, dr, routeId, docEntry, docEntryHH, tieneNit, invoice.Tables("t_credit_note")), intIdTransaccion)
                                   End If
                              Next

                              ' t_credit_note_row is read without a Contains check, so it must be
                              ' present whenever the file has credit-note headers.
                              For Each dr In invoice.Tables("t_credit_note_row").Rows
                                   ' Every credit-note line must belong to a header in this file.
                                   ' An unknown doc_entry makes the cast return Nothing, the next
                                   ' line throws, and the whole file rolls back.
                                   document = DirectCast(htDocumentos.Item(CStr(dr("doc_entry"))), DTO.Document)
                                   If (document.SeEjecutaSql) Then
                                        ' Lines of declined headers are read and looked up but not
                                        ' written, so their absence from the database follows from
                                        ' the header decision alone.
                                        Manager.ExecuteNonQuery(GetTCreditNoteRowSql(sbSql, dr, document.StrNewEntry), intIdTransaccion)
                                   End If
                              Next

                              'FEL
                              active_table = "t_fel_nc"
                              ' Both passes read the same t_fel table. This pass only finds
                              ' doc_entries in the credit-note htDocumentos, so rows that belong to
                              ' invoices resolve to Nothing and are passed over here.
                              If invoice.Tables.Contains("t_fel") Then
                                   For Each dr In invoice.Tables("t_fel").Rows
                                        ' Hashtable.Item returns Nothing for an unknown key
                                        ' instead of throwing, which is what lets the check on the
                                        ' next line skip FEL rows that belong to invoices.
                                        document = DirectCast(htDocumentos.Item(CStr(dr("doc_entry"))), DTO.Document)
                                        ' Unlike the line loops, a FEL row without a matching
                                        ' header is ignored rather than failing the file.
                                        If document IsNot Nothing AndAlso document.SeEjecutaSql Then
                                             ' Whether to insert or update is decided by
                                             ' ExisteFEL, on the same transaction. A FEL row for a
                                             ' new credit note that is already stored goes to
                                             ' GetTFELUpdate.
                                             Dim noExisteFel As Boolean = Not ExisteFEL(dr, intIdTransaccion)
                                             If noExisteFel Then
                                                  ' The text is kept in sql before it runs, so a
                                                  ' failure reports this FEL insert in the outer error
                                                  ' message.
                                                  sql = GetTFelRowSql(sbSql, dr, document.StrNewEntry)
                                                  Manager.ExecuteNonQuery(sql, intIdTransaccion)
                                             Else
                                                  ' GetTFELUpdate returns Nothing unless fel_estado is
                                                  ' 'A' or 'I' and a stored row matches. In that case
                                                  ' the FEL row is left as it is.
                                                  sql = GetTFELUpdate(dr, routeId, intIdTransaccion)
                                                  If Not String.IsNullOrEmpty(sql) Then
                                                       Manager.ExecuteNonQuery(sql, intIdTransaccion)
                                                  End If
                                             End If
                                        End If
                                   Next
                              End If
                         End If
                         ' Clearing here keeps credit-note keys out of the invoice pass. Otherwise
                         ' a credit note and an invoice sharing a handheld doc_entry would make
                         ' Add throw, and invoice child rows could resolve to the credit note's
                         ' new entry.
                         htDocumentos.Clear()
                    End If


                    ' The label is changed before the check, so a failure inside
                    ' ComprobarTrasladoDeDocumentos is reported as t_credit_note_list.
                    active_table = "t_credit_note_list"
                    If invoice.Tables.Contains("t_credit_note_list") Then
                         Dim t_notas As DataTable = invoice.Tables("t_credit_note_list")
                         If t_notas.Rows.Count > 0 Then
                              ' t_route must have at least one row whenever the list table has
                              ' rows. Rows(0) throws IndexOutOfRangeException on an empty table.
                              ComprobarTrasladoDeDocumentos(t_notas.Rows, "T_CREDIT_NOTE", invoice.Tables("t_route").Rows(0)("route_id").ToString, intIdTransaccion, sbDocPendientePorTrasladar)
                         End If
                    End If

                    'Facturas
                    active_table = "t_invoice"
                    If Not (invoice.Tables("t_invoice")) Is Nothing Then
                         If invoice.Tables("t_invoice").Rows.Count > 0 Then
                              ' As with credit notes, NIT presence is checked once per table and
                              ' drives both the column and the value in GetTInvoiceSql.
                              Dim tieneNit As Boolean = invoice.Tables("t_invoice").Columns.Contains("NIT")
                              Dim dr As DataRow
                              For Each dr In invoice.Tables("t_invoice").Rows
                                   ' As with credit notes, the entry is requested before
                                   ' SeEjecutaSql decides.
                                   Dim docEntry As String = Manager.GetSequenceValue("s_invoice")
                                   document = New DTO.Document(docEntry, True)
                                   ' DocNum, SerieId and SysteCompanyId are kept only for the
                                   ' measurement lookup further down.
                                   document.DocNum = dr("DOC_NUM").ToString
                                   document.SerieId = dr("SERIES").ToString
                                   document.SysteCompanyId = dr("SYSTEM_COMPANY_ID").ToString
                                   ' The same String conversion as the credit-note pass is used,
                                   ' and the child loops use the same CStr lookup, so keys match
                                   ' across tables.
                                   Dim docEntryHH As String = dr("doc_entry")
                                   ' Add throws ArgumentException when two invoices in one file
                                   ' share a handheld doc_entry. That rolls back the file, and the
                                   ' earlier Clear keeps credit-note keys from colliding here.
                                   htDocumentos.Add(docEntryHH, document)
                                   document.SeEjecutaSql = SeEjecutaSql(esValidacion, dr, "t_invoice", intIdTransaccion)
                                   If document.SeEjecutaSql Then
                                        ' The existence check comes first, so a resend of the same
                                        ' file takes the else branch and does not try to insert
                                        ' the invoice again.
                                        Dim noExisteDocumento As Boolean = Not ExisteElDocumento(dr, intIdTransaccion, "t_invoice")
                                        If noExisteDocumento Then
                                             Try
                                                  ' sql holds the invoice text before it runs, so if
                                                  ' the insert fails and is rethrown, the outer
                                                  ' message shows this statement.
                                                  sql = GetTInvoiceSql(sbSql, dr, routeId, docEntry, docEntryHH, tieneNit, invoice.Tables("t_invoice"))
                                                  Manager.ExecuteNonQuery(sql, intIdTransaccion)
                                             Catch ex As Exception
                                                  ' After a failed insert the invoice is looked up
                                                  ' again. If it is found now, the failure is treated
                                                  ' as a duplicate and the document is skipped. Any
                                                  ' other failure is rethrown to the outer handler,
                                                  ' which rolls back the whole file.
                                                  Dim alreadyExists As Boolean = ExisteElDocumento(dr, intIdTransaccion, "t_invoice")
                                                  If alreadyExists Then
                                                       ' A skipped invoice gets no lines, FEL, serial, lot,
                                                       ' EPIN or condition-group rows. Its doc_num is still
                                                       ' added to sbDocumentosTrasladados below, because
                                                       ' that append sits inside the block entered before
                                                       ' the insert was tried.
                                                       document.SeEjecutaSql = False
                                                  Else
                                                       ' Throw with no argument rethrows the original
                                                       ' exception, so the outer handler sees the real
                                                       ' database error.
                                                       Throw
                                                  End If
                                             End Try
                                        Else
                                             ' An invoice that already exists gets no lines, serial,
                                             ' lot, EPIN, condition-group or measurement rows again.
                                             ' Its FEL rows still go through the FEL pass.
                                             document.SaltarLineas = True
                                             ' The FEL setting counts as on only when it is
                                             ' exactly "Y", case included. When it is missing or
                                             ' empty it is off, and an existing invoice then gets
                                             ' no cancellation update.
                                             Dim SOFT_FEL As Boolean = If(Not String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("FEL")), System.Configuration.ConfigurationManager.AppSettings("FEL").Equals("Y"), False)
                                             If SOFT_FEL Then
                                                  Try
                                                       ' GetTInvoiceUpdate runs its own lookup and returns
                                                       ' Nothing unless the row is canceled with "Y" and
                                                       ' the invoice is found. Only a real update text is
                                                       ' run.
                                                       sql = GetTInvoiceUpdate(dr, intIdTransaccion)
                                                       If Not String.IsNullOrEmpty(sql) Then
                                                            Manager.ExecuteNonQuery(sql, intIdTransaccion)
                                                       End If
                                                  Catch ex As Exception
                                                       document.SeEjecutaSql = False
                                                       ' The exception is rethrown to the outer handler,
                                                       ' which rolls back everything written for this file,
                                                       ' earlier invoices included.
                                                       Throw
                                                  End Try
                                             End If
                                        End If
                                        ' Appended for both newly inserted invoices and invoices
                                        ' that already existed.
                                        sbDocumentosTrasladados.Append(dr("doc_num").ToString + ",")
                                   End If
                              Next
                              ' The label moves to t_invoice_row before the line loop, so any
                              ' failure from here until the FEL pass names the line table.
                              active_table = "t_invoice_row"
                              ' t_invoice_row has no presence check, so it must exist whenever the
                              ' file has invoice headers, even if it has no rows.
                              For Each dr In invoice.Tables("t_invoice_row").Rows
                                   ' As with credit notes, a line whose header is not in htDocumentos
                                   ' leaves document as Nothing, and the next line throws. Lines
                                   ' are skipped for headers that SeEjecutaSql declined and for
                                   ' invoices that already exist.
                                   document = DirectCast(htDocumentos.Item(CStr(dr("doc_entry"))), DTO.Document)
                                   If (document.SeEjecutaSql) AndAlso Not document.SaltarLineas Then
                                        ' Each line is written under the invoice's StrNewEntry
                                        ' with the shared builder. A failure is not caught here
                                        ' and rolls back the file.
                                        Manager.ExecuteNonQuery(GetTInvoiceRowSql(sbSql, dr, document.StrNewEntry), intIdTransaccion)
                                   End If
                              Next

                              'FEL
                              active_table = "t_fel"
                              ' Same handling as the credit-note FEL pass, now against the invoice
                              ' htDocumentos. FEL rows for credit notes resolve to Nothing here.
                              If invoice.Tables.Contains("t_fel") Then
                                   ' The invoice FEL pass runs after the credit-note one, over the
                                   ' same t_fel rows. Each row is written at most once per call,
                                   ' because a doc_entry is in only one of the two key sets.
                                   For Each dr In invoice.Tables("t_fel").Rows
                                        document = DirectCast(htDocumentos.Item(CStr(dr("doc_entry"))), DTO.Document)
                                        If document IsNot Nothing AndAlso document.SeEjecutaSql Then
                                             ' ExisteFEL is asked again per row. A FEL row for an
                                             ' invoice that already existed can still be inserted
                                             ' if no FEL row is stored for it.
                                             Dim noExisteFel As Boolean = Not ExisteFEL(dr, intIdTransaccion)
                                             If noExisteFel Then
                                                  sql = GetTFelRowSql(sbSql, dr, document.StrNewEntry)
                                                  Manager.ExecuteNonQuery(sql, intIdTransaccion)
                                             Else
                                                  sql = GetTFELUpdate(dr, routeId, intIdTransaccion)
                                                  If Not String.IsNullOrEmpty(sql) Then
                                                       Manager.ExecuteNonQuery(sql, intIdTransaccion)
                                                  End If
                                             End If
                                        End If
                                   Next
                              End If

                              ' Column and value pairs are queued on the shared Manager.Query. The
                              ' ExecuteNonQuery overload that takes only the transaction id runs
                              ' them as one insert into the table named by From.
                              active_table = "T_INV_SERIE_X_ROW"
                              ' Serial rows are optional. When the table is present, every row
                              ' must match an invoice in this file, or the lookup gives Nothing
                              ' and the next line throws.
                              If invoice.Tables.Contains("T_INV_SERIE_X_ROW") Then
                                   ' The Catch only rethrows, so a failure is handled by the outer
                                   ' handler, which rolls back the file.
                                   Try
                                        For Each drInvSerieXRow As DataRow In invoice.Tables("T_INV_SERIE_X_ROW").Rows
                                             document = DirectCast(htDocumentos.Item(CStr(drInvSerieXRow("doc_entry"))), DTO.Document)
                                             If document.SeEjecutaSql AndAlso Not document.SaltarLineas Then
                                                  With Manager.Query
                                                       ' The serial row is attached to the invoice's new
                                                       ' entry. The file's doc_entry cell is used only for
                                                       ' the hashtable lookup.
                                                       .Insert("doc_entry", document.StrNewEntry)
                                                       .Insert("system_company_id", drInvSerieXRow("system_company_id").ToString)
                                                       ' line_num is passed as the raw cell object, while
                                                       ' the other columns go through ToString.
                                                       .Insert("line_num", drInvSerieXRow("line_num"))
                                                       .Insert("serie_num", drInvSerieXRow("serie_num").ToString)
                                                       .Insert("item_id", drInvSerieXRow("item_id").ToString)
                                                       ' Here the table is named after the columns. In
                                                       ' GenerarInsertTransacionesElectronicas it is named
                                                       ' before them. The shown code uses both orders on
                                                       ' Manager.Query.
                                                       .From("t_inv_serie_x_row")
                                                  End With
                                                  ' The queued statement runs on the file's
                                                  ' transaction before the next row starts queuing on
                                                  ' the same Manager.Query.
                                                  Manager.ExecuteNonQuery(intIdTransaccion)
                                             End If
                                        Next
                                   Catch
                                        Throw
                                   End Try
                              End If

                              active_table = "T_INV_LOTS_X_ROW"
                              If invoice.Tables.Contains("T_INV_LOTS_X_ROW") Then
                                   Try
                                        For Each drInvLotsXRow As DataRow In invoice.Tables("T_INV_LOTS_X_ROW").Rows
                                             ' As with serial rows, a lot row whose doc_entry
                                             ' matches no invoice in this file leaves document as
                                             ' Nothing, and the next line throws.
                                             document = DirectCast(htDocumentos.Item(CStr(drInvLotsXRow("doc_entry"))), DTO.Document)
                                             If document.SeEjecutaSql AndAlso Not document.SaltarLineas Then
                                                  With Manager.Query
                                                       .Insert("doc_entry", document.StrNewEntry)
                                                       .Insert("system_company_id", drInvLotsXRow("system_company_id").ToString)
                                                       .Insert("line_num", drInvLotsXRow("line_num"))
                                                       .Insert("lot_number", drInvLotsXRow("lot_number").ToString)
                                                       .Insert("item_id", drInvLotsXRow("item_id").ToString)
                                                       ' quantity is passed as text through ToString,
                                                       ' unlike line_num, which is passed as the raw cell
                                                       ' object.
                                                       .Insert("quantity", drInvLotsXRow("quantity").ToString)
                                                       .From("t_inv_lots_x_row")
                                                  End With
                                                  ' Each lot row is run as soon as it is queued, so
                                                  ' the shared query builder holds only one insert at
                                                  ' a time.
                                                  Manager.ExecuteNonQuery(intIdTransaccion)
                                             End If
                                        Next
                                   Catch
                                        Throw
                                   End Try
                              End If

                              active_table = "T_ELECTRONIC_TRANSACTION"
                              If invoice.Tables.Contains("T_ELECTRONIC_TRANSACTION") Then
                                   ' Electronic transactions are written for every row in the
                                   ' table, not only for invoices that SeEjecutaSql accepted. Each
                                   ' row takes its own s_electronic_transaction value. A failure
                                   ' here is not handled locally, so it rolls back the file.
                                   For Each drCajero As DataRow In invoice.Tables("T_ELECTRONIC_TRANSACTION").Rows
                                        Dim docEntry As String = Manager.GetSequenceValue("s_electronic_transaction")
                                        ' The sequence value is taken before the insert is built.
                                        ' If the insert fails, the value is still used up and the
                                        ' file rolls back.
                                        GenerarInsertTransacionesElectronicas(drCajero, intIdTransaccion, docEntry)
                                   Next
                              End If

                              ' Inserted under the invoice's new entry, with the same
                              ' queued-insert pattern as the serial rows.
                              active_table = "T_EPIN_TRANSACTION"
                              If invoice.Tables.Contains("T_EPIN_TRANSACTION") Then
                                   Try
                                        For Each drEpinTr As DataRow In invoice.Tables("T_EPIN_TRANSACTION").Rows
                                             ' EPIN rows follow the same rule as serial and lot
                                             ' rows: each must belong to an invoice in this file,
                                             ' and it is written only for new accepted invoices.
                                             document = DirectCast(htDocumentos.Item(CStr(drEpinTr("doc_entry"))), DTO.Document)
                                             If document.SeEjecutaSql AndAlso Not document.SaltarLineas Then
                                                  With Manager.Query
                                                       .Insert("DOC_ENTRY", document.StrNewEntry)
                                                       .Insert("SYSTEM_COMPANY_ID", drEpinTr("SYSTEM_COMPANY_ID").ToString)
                                                       .Insert("DOC_NUM_INV", drEpinTr("DOC_NUM_INV"))
                                                       .Insert("SERIE_ID_INV", drEpinTr("SERIE_ID_INV").ToString)
                                                       .Insert("EPIN_ID_ROUTE", drEpinTr("EPIN_ID_ROUTE").ToString)
                                                       .Insert("OPERATION_TYPE", drEpinTr("OPERATION_TYPE").ToString)
                                                       .Insert("AMOUNT", drEpinTr("AMOUNT"))
                                                       .Insert("CUSTOMER_EPIN_PHONE", drEpinTr("CUSTOMER_EPIN_PHONE").ToString)
                                                       .Insert("REFERENCE", drEpinTr("REFERENCE").ToString)
                                                       .Insert("STATUS", drEpinTr("STATUS").ToString)
                                                       .Insert("ROUTE_ID", drEpinTr("ROUTE_ID").ToString)
                                                       ' CType to Date throws on DBNull, so every EPIN row
                                                       ' of a new accepted invoice needs DATE. A failure
                                                       ' rolls back the file.
                                                       .Insert("DATE", CType(drEpinTr("DATE"), Date))
                                                       .Insert("SLP_CODE", drEpinTr("SLP_CODE").ToString)
                                                       .Insert("MESSAGE", drEpinTr("MESSAGE").ToString)
                                                       .Insert("SYNC", drEpinTr("SYNC").ToString)
                                                       .From("T_EPIN_TRANSACTION")
                                                  End With
                                                  ' The EPIN insert runs on the file's transaction
                                                  ' right after queuing, before the next row reuses
                                                  ' Manager.Query.
                                                  Manager.ExecuteNonQuery(intIdTransaccion)
                                             End If
                                        Next
                                   Catch
                                        Throw
                                   End Try
                              End If

                              ' The condition-group rows go in under the new invoice entry, and
                              ' only for new documents that SeEjecutaSql accepted.
                              active_table = "t_invoice_x_t_c_g"
                              ' The table is located by name, which gives Nothing when it is
                              ' absent, so files without condition groups skip this section.
                              If Not (invoice.Tables("t_invoice_row_x_t_condition_group")) Is Nothing Then
                                   Try
                                        For Each dr In invoice.Tables("t_invoice_row_x_t_condition_group").Rows
                                             document = DirectCast(htDocumentos.Item(CStr(dr("doc_entry"))), DTO.Document)
                                             If (document.SeEjecutaSql) AndAlso Not document.SaltarLineas Then
                                                  ' Condition-group rows use the shared sbSql builder,
                                                  ' cleared by GetTInvoiceXCondGroupSql before each
                                                  ' statement.
                                                  Manager.ExecuteNonQuery(GetTInvoiceXCondGroupSql(sbSql, dr, document.StrNewEntry), intIdTransaccion)
                                             End If
                                        Next
                                   Catch
                                        Throw
                                   End Try
                              End If

                              active_table = "t_historical_measurement"
                              If invoice.Tables.Contains("t_historical_measurement") Then
                                   ' The loop reuses the dr variable declared for the invoice
                                   ' pass. This section runs only when the file has invoice
                                   ' headers.
                                   For Each dr In invoice.Tables("t_historical_measurement").Rows
                                        Dim docNum = dr("DOC_NUM").ToString,
                                            series = dr("SERIES").ToString,
                                            companyId = dr("SYSTEM_COMPANY_ID").ToString
                                        ' Hashtable has no lookup by document number, so its
                                        ' values are copied into an array for each measurement
                                        ' row. The array is searched by DocNum, SerieId and
                                        ' SysteCompanyId, which only the invoice pass sets. With
                                        ' no documents, htDocumentos.Count - 1 is -1 and VB declares
                                        ' an empty array, so nothing is found and nothing is
                                        ' written. The work grows with measurement rows times
                                        ' documents.
                                        Dim documentos(htDocumentos.Count - 1) As DTO.Document
                                        htDocumentos.Values.CopyTo(documentos, 0)
                                        ' The three comparisons are exact, case-sensitive string
                                        ' matches against values taken with ToString from the
                                        ' header rows.
                                        document = (From doc In documentos
                                                    Where doc.DocNum = docNum And
                                                            doc.SerieId = series And
                                                            doc.SysteCompanyId = companyId).FirstOrDefault
                                        If document IsNot Nothing AndAlso document.SeEjecutaSql AndAlso Not document.SaltarLineas Then
                                             ' The measurement row is inserted with its own
                                             ' s_prop_hist entry, not the invoice's StrNewEntry.
                                             ' The link to the invoice is only the DOC_NUM and
                                             ' SERIES values copied from the row.
                                             GenerarInsertHistoricoProp(dr, intIdTransaccion)
                                        End If
                                   Next
                              End If
                         End If
                         ' Clearing the invoice keys ends their use. None of the later sections
                         ' read htDocumentos.
                         htDocumentos.Clear()
                    End If

                    active_table = "t_invoice_list"
                    If invoice.Tables.Contains("t_invoice_list") Then
                         Dim t_facturas As DataTable = invoice.Tables("t_invoice_list")
                         If t_facturas.Rows.Count > 0 Then
                              ' Receives the doc_nums collected in sbDocumentosTrasladados, in the
                              ' same " n," form as the credit-note list.
                              ComprobarTrasladoDeDocumentos(t_facturas.Rows, "T_INVOICE", invoice.Tables("t_route").Rows(0)("route_id").ToString, intIdTransaccion, sbDocumentosTrasladados)
                         End If
                    End If
                    ' Condo readings are handled even when the file has no invoices, since this
                    ' section is outside the invoice block.
                    active_table = "t_condo_historical_measurement"
                    If invoice.Tables.Contains("t_condo_historical_measurement") Then
                         For Each dr As DataRow In invoice.Tables("t_condo_historical_measurement").Rows
                              ' Outside validation every reading is inserted. During validation, a
                              ' reading already stored for the same company, condo, year, month
                              ' and meter is left out, so sending the same file again does not add
                              ' it twice. These rows are not tied to any invoice.
                              If (Not esValidacion) Then
                                   GenerarInsertHistoricoCondo(dr, intIdTransaccion)
                              Else
                                   ' The duplicate check runs only in validation mode and on the
                                   ' file's transaction, so a reading inserted earlier in this
                                   ' file also counts as existing.
                                   Dim existe As Boolean = ExisteLecturaContadorGlobal(dr, intIdTransaccion)
                                   If Not (existe) Then
                                        GenerarInsertHistoricoCondo(dr, intIdTransaccion)
                                   End If
                              End If
                         Next
                    End If
                    active_table = "t_promo_max_qty"
                    ' Both conditions test whether the same table is present, so either one alone
                    ' would skip a file without t_promo_max_qty.
                    If invoice.Tables("t_promo_max_qty") IsNot Nothing AndAlso invoice.Tables.Contains("t_promo_max_qty") Then
                         For Each row As DataRow In invoice.Tables("t_promo_max_qty").Rows
                              ' Each promo row has its own handler. A failure raises
                              ' OcurrioUnError and moves on to the next row without setting
                              ' blnErrorInFile, so the file can still commit.
                              Try
                                   ' sql gets the promo text before it runs. If
                                   ' ProcesarPromoMaxQty itself throws, sql still holds the
                                   ' previous statement, and that text appears in the message.
                                   sql = ProcesarPromoMaxQty(row, intIdTransaccion)
                                   Manager.ExecuteNonQuery(sql, intIdTransaccion)
                              Catch ex As Exception
                                   ' The message is raised without a space between the file name
                                   ' and "Error". The transaction stays open, and the loop
                                   ' continues with the next promo row.
                                   RaiseEvent OcurrioUnError(FileInfo.Name + "Error promo_max_qty: " + sql + " " + active_table + " " + ex.Message)
                              End Try
                         Next
                    End If

                    ' Tables already written are removed from the DataSet before SaveTempFile, so
                    ' they are not part of what is saved.
                    If invoice.Tables.Contains("T_INV_SERIE_X_ROW") Then
                         ' Only the tables named in these calls are removed. Other tables, such as
                         ' t_fel, the list tables and the measurement tables, stay in the DataSet
                         ' that SaveTempFile receives.
                         RemoveDtFromDs(invoice, "T_INV_SERIE_X_ROW")
                    End If

                    If invoice.Tables.Contains("T_EPIN_TRANSACTION") Then
                         RemoveDtFromDs(invoice, "T_EPIN_TRANSACTION")
                    End If

                    If invoice.Tables.Contains("t_credit_note") Then
                         RemoveDtFromDs(invoice, "t_credit_note")
                    End If

                    If invoice.Tables.Contains("t_credit_note_row") Then
                         RemoveDtFromDs(invoice, "t_credit_note_row")
                    End If

                    ' These three removals have no Contains check, unlike the ones above, so they
                    ' run even for files without invoices.
                    RemoveDtFromDs(invoice, "t_invoice")
                    RemoveDtFromDs(invoice, "t_invoice_row")
                    RemoveDtFromDs(invoice, "t_invoice_row_x_t_condition_group")

                    ' t_presets must exist, or this line throws and the file rolls back. Only the
                    ' first row whose set_name is 'invoices' is deleted, before the DataSet is
                    ' saved.
                    If invoice.Tables("t_presets").Select(" set_name = 'invoices'").Length > 0 Then
                         ' Select is run a second time to get the row, and Delete then marks only
                         ' the first matching row. Later rows with the same set_name stay as they
                         ' are.
                         invoice.Tables("t_presets").Select(" set_name = 'invoices'")(0).Delete()
                    End If

                    ' The commit happens only after SaveTempFile returns True. If saving fails,
                    ' all database work for this file is rolled back and reported with the last
                    ' stage name.
                    If SaveTempFile(invoice) Then
                         ' The commit is the only point where this file's database work becomes
                         ' permanent. Every earlier step relies on it happening last.
                         Manager.Transaction.Commit(intIdTransaccion)
                    Else
                         Manager.Transaction.Rollback(intIdTransaccion)
                         ' The flag is set only on this path and in the outer catch. A successful
                         ' commit leaves it as the caller passed it.
                         blnErrorInFile = True
                         RaiseEvent OcurrioUnError(FileInfo.Name & "STF Error al sincronizar Facturas en " & active_table)
                         ' RegistrarError gets Nothing in place of an exception, because a failed
                         ' save only returns False and raises nothing.
                         Util.Helper.RegistrarError(FileInfo.Name & "STF Error al sincronizar Facturas en " & active_table, System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing, Manager)
                    End If
               Catch ex As Exception
                    ' If Rollback itself throws here, that exception leaves SendInvoices before
                    ' blnErrorInFile is set and before the event is raised.
                    Manager.Transaction.Rollback(intIdTransaccion)
                    blnErrorInFile = True
                    ' ex.ToString gives the stack trace as well as the message, so the event text
                    ' is longer than the message passed to RegistrarError, which receives ex
                    ' itself.
                    RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Facturas en :" & sql & active_table & " " & ex.ToString)
                    Util.Helper.RegistrarError(FileInfo.Name & " Error al sincronizar Facturas en :" & sql & active_table, System.Reflection.MethodBase.GetCurrentMethod().Name, ex, Manager)
               End Try
          End Sub

#End Region

     End Class
End Namespace

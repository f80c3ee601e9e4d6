' Copies payment documents from a received DataSet into database tables inside one transaction,
' then saves the reduced DataSet as a temp file. SendPayments drives the whole flow. It opens the
' transaction and inserts each t_payment row under a new s_payment sequence value. A Hashtable
' records which incoming doc_entry received which new value. The child tables (checks, invoices,
' credits, deposits, supplies and internal reconciliations) are then inserted with their doc_entry
' translated through that map, so the header loop has to run first. The private builders each turn
' one DataRow into an insert statement in a StringBuilder that the caller shares, formatting
' values through FormatD from the base class. Any failure rolls everything back and is reported
' through the OcurrioUnError event and the ByRef error flag.
Imports System
Imports System.Data
Imports wa_bo_sender.Util
Imports Cytenor.Data
Imports System.Text
Imports System.Data.SqlClient
Imports System.Globalization

Namespace Servicios
    ''' <summary>
    ''' Beyond the inherited members and TempPath, the class keeps no state of its own. Every error
    ''' message it raises starts with FileInfo.Name, so one instance works on one received file.
    ''' </summary>
    Public Class PagoServicio : Inherits Common

        ''' <summary>
        ''' Carries only a message string, so handlers learn that a step failed but cannot influence
        ''' the transaction. The ByRef flag of SendPayments is what tells the caller the outcome.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)

        ''' <summary>
        ''' Passes the file and the database manager on to Common and keeps tpath in TempPath, which
        ''' this class sets here and nowhere else.
        ''' </summary>
        Sub New(ByVal fileInfo As System.IO.FileInfo, ByVal manager As Cytenor.Application.eSFA.Data.DBManager, ByVal tpath As String)
            MyBase.New(fileInfo, manager)
            Me.TempPath = tpath
        End Sub

        ''' <summary>
        ''' Builds the insert for one payment header row. docEntry is the new key already drawn from
        ''' the sequence. docEntryHh is the row's own doc_entry, kept in doc_entry_hh so the
        ''' inserted record can be traced back to the incoming one. pagosConMmt may be Nothing or
        ''' empty; doc_total is then copied unchanged.
        ''' </summary>
        Private Function GetTPaymentSql(ByVal builder As System.Text.StringBuilder, _
                               ByVal row As DataRow, ByVal docEntry As String, _
                                ByVal docEntryHh As String, ByVal routeId As String, ByVal pagosConMmt As DataTable) As String
            ' Running total of sum_applied over the t_payment_x_mmt rows that point at this
            ' payment. It stays zero when none match.
            Dim pagosMmt As Decimal = 0
            If (Not pagosConMmt Is Nothing AndAlso pagosConMmt.Rows.Count > 0) Then
                Dim afectados() As DataRow
                ' The row's doc_entry is written into the filter expression raw, without quotes,
                ' so it is compared as a number. Example: mmt rows with sum_applied 20 and 30 for
                ' doc_entry 7 are both selected for header 7.
                afectados = pagosConMmt.Select(String.Format(" doc_entry = {0}", row.Item("doc_entry")))
                ' Aggregate starts from the zero above and adds each applied amount, so an empty
                ' match leaves zero. A DBNull in sum_applied makes Convert.ToDecimal throw, and
                ' that rolls back the whole file.
                pagosMmt = afectados.Aggregate(Of Decimal)(pagosMmt, Function(current, fila) current + Convert.ToDecimal(fila.Item("sum_applied")))
            End If
            ' The same StringBuilder is reused for every statement of SendPayments. Clearing it
            ' first keeps the previous statement's text out of this one.
            builder.Length = 0
            ' The column list and the values below are paired only by position. Adding, removing
            ' or moving a column here has to be matched at the same place in the values part.
            builder.Append(" insert into t_payment (")
            builder.Append("     doc_entry")
            builder.Append("     , route_id ")
            builder.Append("     , system_company_id")
            builder.Append("     , address")
            builder.Append("     , apply_vat")
            builder.Append("     , bank_acct")
            builder.Append("     , data_source")
            builder.Append("     , slp_code")
            builder.Append("     , tax_code")
            builder.Append("     , vat_sum")
            builder.Append("     , vat_sum_fc")
            builder.Append("     , vat_prcnt")
            builder.Append("     , dcount")
            builder.Append("     , dcnt_sum")
            builder.Append("     , dcnt_sum_fc")
            builder.Append("     , card_code")
            builder.Append("     , card_name")
            builder.Append("     , cash_acct")
            builder.Append("     , cash_sum")
            builder.Append("     , cash_sum_fc")
            builder.Append("     , check_acct")
            builder.Append("     , check_sum")
            builder.Append("     , check_sum_fc")
            builder.Append("     , confirmed")
            builder.Append("     , doc_curr")
            builder.Append("     , doc_date")
            builder.Append("     , handwritten")
            builder.Append("     , diff_curr")
            builder.Append("     , pa_priority")
            builder.Append("     , obj_type")
            builder.Append("     , printed")
            builder.Append("     , ref1")
            builder.Append("     , ref2")
            builder.Append("     , comments")
            builder.Append("     , series")
            builder.Append("     , tax_date")
            builder.Append("     , doc_num")
            builder.Append("     , doc_rate")
            builder.Append("     , doc_type")
            builder.Append("     , doc_total")
            builder.Append("     , doc_total_fc")
            builder.Append("     , canceled")
            builder.Append("     , doc_due_date")
            builder.Append("     , doc_time")
            builder.Append("     , cntct_code")
            builder.Append("     , update_date")
            builder.Append("     , create_date")
            builder.Append("     , status_2")
            builder.Append("     , pay_mth")
            builder.Append("     , hand_written")
            builder.Append("     , serie_type")
            builder.Append("     , esfa_status")
            builder.Append("     ,doc_entry_hh ")
            builder.Append("     ) ")
            builder.Append("  values ( ")
            ' docEntry is appended as it stands, with no quotes, so it has to be a numeric literal
            ' such as the sequence returns.
            builder.Append(docEntry)
            builder.Append(" , '")
            ' routeId is the only value quoted by hand here. Doubling single quotes keeps a quote
            ' inside it from ending the literal; for example, R'1 is written as 'R''1'.
            builder.Append(Replace(routeId, "'", "''"))
            builder.Append("' , ")
            ' FormatD turns each column into SQL text according to the Format kind chosen for it
            ' (String, Numeric or Date). The kind has to match the target column's type.
            builder.Append(FormatD(row.Item("system_company_id"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("address"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("apply_vat"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("bank_acct"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("data_source"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("slp_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("tax_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("vat_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("vat_sum_fc"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("vat_prcnt"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("dcount"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("dcnt_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("dcnt_sum_fc"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("card_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("card_name"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("cash_acct"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("cash_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("cash_sum_fc"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_acct"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_sum_fc"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("confirmed"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_curr"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("handwritten"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("diff_curr"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("pa_priority"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("obj_type"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("printed"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("ref1"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("ref2"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("comments"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("series"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("tax_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_rate"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_type"), Format.String))
            builder.Append(" , ")
            ' doc_total is stored net of the mmt amounts. FormatD is called here with an extra "0"
            ' argument. Its text is parsed with the invariant culture, reduced by pagosMmt and
            ' written back in invariant form, so the decimal separator is a dot. Example:
            ' doc_total 150.00 with pagosMmt 50 gives 100.00. doc_total_fc on the next line is
            ' written unchanged.
            builder.Append((Convert.ToDecimal(FormatD(row.Item("doc_total"), Format.Numeric, "0"), CultureInfo.InvariantCulture) - pagosMmt).ToString(CultureInfo.InvariantCulture))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_total_fc"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("canceled"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_due_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_time"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("cntct_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("update_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("create_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("status_2"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("pay_mth"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("hand_written"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("serie_type"), Format.String))
            builder.Append(" , ")
            ' esfa_status is the fixed string '0' for every payment header inserted here.
            builder.Append(" '0' ")
            builder.Append(" , ")
            ' Parsing and reprinting docEntryHh checks that it is a number and normalises its
            ' text; for example, " 1,204.0 " becomes 1204.0. A non-numeric doc_entry throws
            ' FormatException and the whole file is rolled back.
            builder.Append(Decimal.Parse(docEntryHh, NumberStyles.Number, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            builder.Append(")")
            Return builder.ToString
        End Function

        ''' <summary>
        ''' Builds the insert for one check line of a payment, keyed by the payment's new docEntry
        ''' instead of the row's own doc_entry. When linking is true, inv_doc_num, inv_serie,
        ''' dep_doc_num and dep_serie are added to both the column list and the values, so the row
        ''' must then contain those four columns.
        ''' </summary>
        Private Function GetTPaymentCheckSql(ByVal builder As StringBuilder, _
                            ByVal row As DataRow, ByVal docEntry As String, ByVal linking As Boolean) As String
            builder.Length = 0
            builder.Append(" insert into t_payment_checks (")
            builder.Append("  	doc_entry")
            builder.Append("     , line_num")
            builder.Append("     , system_company_id")
            builder.Append("     , doc_num")
            builder.Append("     , account_num")
            ' banck_code and check_acount are used as spelled, both as table columns and as row
            ' columns.
            builder.Append("     , banck_code")
            builder.Append("     , branch")
            builder.Append("     , check_acount")
            builder.Append("     , country_code")
            builder.Append("     , details")
            builder.Append("     , due_date")
            builder.Append("     , check_num")
            builder.Append("     , trnsfrable")
            builder.Append("     , check_sum")
            builder.Append("     , currency")
            builder.Append("     , doc_rate")
            builder.Append("     , inv_type")
            builder.Append("     , check_date")
            builder.Append("     , deposit_type")
            builder.Append("     , deposit_bank")
            builder.Append("     , receipt_num")
            builder.Append("     , deposit_sum")
            builder.Append("     , deposit_date")
            builder.Append("     , status_2")
            ' The optional columns come after status_2, and their values come after status further
            ' down. The two lists stay aligned only because both If blocks test the same flag.
            If (linking) Then
                builder.Append(" , inv_doc_num  ")
                builder.Append(" , inv_serie ")
                builder.Append(" , dep_doc_num ")
                builder.Append(" , dep_serie")
            End If
            builder.Append("   ) ")
            builder.Append(" values ( ")
            ' docEntry comes from the map built in SendPayments, so every check line is stored
            ' under the sequence value given to its payment header.
            builder.Append(docEntry)
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("line_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("system_company_id"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("account_num"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("banck_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("branch"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_acount"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("country_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("details"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("due_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("trnsfrable"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("currency"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_rate"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("inv_type"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_type"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_bank"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("receipt_num"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_date"), Format.Date))
            builder.Append(" , ")
            ' The table's status_2 column is filled from the row's status column; the row has no
            ' status_2.
            builder.Append(FormatD(row.Item("status"), Format.String))
            ' The four linking values are read from the row only when the column list above also
            ' named them.
            If (linking) Then
                builder.Append(",")
                builder.Append(FormatD(row.Item("inv_doc_num"), Format.Numeric))
                builder.Append(",")
                builder.Append(FormatD(row.Item("inv_serie"), Format.String))
                builder.Append(",")
                builder.Append(FormatD(row.Item("dep_doc_num"), Format.Numeric))
                builder.Append(",")
                builder.Append(FormatD(row.Item("dep_serie"), Format.String))
            End If
            builder.Append(")")
            Return builder.ToString
        End Function

        ''' <summary>
        ''' Builds the insert for one invoice line of a payment, following the same pattern as the
        ''' check statement. It carries the applied amounts, the link date and the deposit details
        ''' of the line. The same four linking columns are added under the same flag.
        ''' </summary>
        Private Function GetTPaymentInvoiceSql(ByVal builder As System.Text.StringBuilder, _
                            ByVal row As DataRow, ByVal docEntry As String, ByVal linking As Boolean) As String
            builder.Length = 0
            builder.Append("insert into t_payment_invoices (")
            builder.Append(" doc_entry")
            builder.Append(", line_num")
            builder.Append(", system_company_id")
            builder.Append(", doc_num")
            builder.Append(", applied_fc")
            builder.Append(", discount_rate")
            builder.Append(", inv_type")
            builder.Append(", doc_rate")
            builder.Append(", link_date")
            builder.Append(", sum_applied")
            builder.Append(", deposit_type")
            builder.Append(", deposit_bank")
            builder.Append(", receipt_num")
            builder.Append(", deposit_sum")
            builder.Append(", deposit_date")
            builder.Append(",status_2 ")
            If (linking) Then
                builder.Append(" , inv_doc_num  ")
                builder.Append(" , inv_serie ")
                builder.Append(" , dep_doc_num ")
                builder.Append(" , dep_serie")
            End If
            builder.Append(" )")
            builder.Append(" values ( ")
            ' As with checks, docEntry here is the mapped key of the header, not the row's own
            ' doc_entry.
            builder.Append(docEntry)
            builder.Append(", ")
            builder.Append(FormatD(row.Item("line_num"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("system_company_id"), Format.String))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("doc_num"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("applied_fc"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("discount_rate"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("inv_type"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("doc_rate"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("link_date"), Format.Date))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("sum_applied"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("deposit_type"), Format.String))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("deposit_bank"), Format.String))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("receipt_num"), Format.String))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("deposit_sum"), Format.Numeric))
            builder.Append(", ")
            builder.Append(FormatD(row.Item("deposit_date"), Format.Date))
            builder.Append(",")
            ' As with checks, the row's status fills the table's status_2.
            builder.Append(FormatD(row.Item("status"), Format.String))
            If (linking) Then
                builder.Append(",")
                builder.Append(FormatD(row.Item("inv_doc_num"), Format.Numeric))
                builder.Append(",")
                builder.Append(FormatD(row.Item("inv_serie"), Format.String))
                builder.Append(",")
                builder.Append(FormatD(row.Item("dep_doc_num"), Format.Numeric))
                builder.Append(",")
                builder.Append(FormatD(row.Item("dep_serie"), Format.String))
            End If
            builder.Append(")")
            Return builder.ToString
        End Function

        ''' <summary>
        ''' Builds the insert for one credit line. Its column set and value order are identical to
        ''' the check statement, including the status to status_2 mapping and the four linking
        ''' columns; only the target table t_payment_credits differs.
        ''' </summary>
        Private Function GetTPaymentCreditSql(ByVal builder As StringBuilder, _
                            ByVal row As DataRow, ByVal docEntry As String, ByVal linking As Boolean) As String
            builder.Length = 0
            builder.Append(" insert into t_payment_credits (")
            builder.Append("  	doc_entry")
            builder.Append("     , line_num")
            builder.Append("     , system_company_id")
            builder.Append("     , doc_num")
            builder.Append("     , account_num")
            builder.Append("     , banck_code")
            builder.Append("     , branch")
            builder.Append("     , check_acount")
            builder.Append("     , country_code")
            builder.Append("     , details")
            builder.Append("     , due_date")
            builder.Append("     , check_num")
            builder.Append("     , trnsfrable")
            builder.Append("     , check_sum")
            builder.Append("     , currency")
            builder.Append("     , doc_rate")
            builder.Append("     , inv_type")
            builder.Append("     , check_date")
            builder.Append("     , deposit_type")
            builder.Append("     , deposit_bank")
            builder.Append("     , receipt_num")
            builder.Append("     , deposit_sum")
            builder.Append("     , deposit_date")
            builder.Append("     , status_2")
            If (linking) Then
                builder.Append(" , inv_doc_num  ")
                builder.Append(" , inv_serie ")
                builder.Append(" , dep_doc_num ")
                builder.Append(" , dep_serie")
            End If
            builder.Append("   ) ")
            builder.Append(" values ( ")
            ' The mapped header key again replaces the row's own doc_entry.
            builder.Append(docEntry)
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("line_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("system_company_id"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("account_num"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("banck_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("branch"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_acount"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("country_code"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("details"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("due_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("trnsfrable"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("currency"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_rate"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("inv_type"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("check_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_type"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_bank"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("receipt_num"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_sum"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("deposit_date"), Format.Date))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("status"), Format.String))
            If (linking) Then
                builder.Append(",")
                builder.Append(FormatD(row.Item("inv_doc_num"), Format.Numeric))
                builder.Append(",")
                builder.Append(FormatD(row.Item("inv_serie"), Format.String))
                builder.Append(",")
                builder.Append(FormatD(row.Item("dep_doc_num"), Format.Numeric))
                builder.Append(",")
                builder.Append(FormatD(row.Item("dep_serie"), Format.String))
            End If
            builder.Append(")")
            Return builder.ToString
        End Function

        ''' <summary>
        ''' Builds the insert for one internal reconciliation row. docEntry, the payment's new key
        ''' found through doc_entry_pymt, goes into the doc_entry column. The doc_entry_pymt column
        ''' itself is written with the row's incoming value, not the mapped one.
        ''' </summary>
        Private Function GetTInternalReconciliationSql(ByVal builder As StringBuilder, _
                          ByVal row As DataRow, ByVal docEntry As String) As String

            builder.Length = 0
            builder.Append(" insert into t_internal_reconciliation (")
            builder.Append("       doc_entry")
            builder.Append("     , doc_entry_pymt")
            builder.Append("     , system_company_id")
            builder.Append("     , inv_erp")
            builder.Append("     , inv_doc_entry")
            builder.Append("     , inv_doc_num")
            builder.Append("     , inv_serie")
            builder.Append("     , target_type")
            builder.Append("     , target_erp")
            builder.Append("     , target_doc_entry")
            builder.Append("     , target_doc_num")
            builder.Append("     , target_serie")
            builder.Append("     , rec_total")
            builder.Append("     , esfa_status")
            builder.Append("   ) ")
            builder.Append(" values ( ")
            builder.Append(docEntry)
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("doc_entry_pymt"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("system_company_id"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("inv_erp"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("inv_doc_entry"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("inv_doc_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("inv_serie"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("target_type"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("target_erp"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("target_doc_entry"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("target_doc_num"), Format.Numeric))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("target_serie"), Format.String))
            builder.Append(" , ")
            builder.Append(FormatD(row.Item("rec_total"), Format.Numeric))
            builder.Append(" , ")
            ' esfa_status is passed through FormatD as the String kind; the header statement
            ' writes its '0' as a literal instead.
            builder.Append(FormatD("0", Format.String))
            builder.Append(")")

            Return builder.ToString
        End Function

        ''' <summary>
        ''' Writes every payment table of the DataSet inside one transaction and commits only after
        ''' the reduced DataSet has been saved to the temp file. blnErrorInFile is only ever set to
        ''' True here, never cleared, so the caller has to reset it before each file.
        ''' </summary>
        Public Sub SendPayments(ByVal payment As DataSet, ByVal routeId As String, ByRef blnErrorInFile As Boolean)
            ' Handle returned by Manager.Transaction.Begin. Every ExecuteNonQuery, Commit and
            ' Rollback below receives it, so all statements of the file belong to one transaction.
            Dim trans As Integer
            Dim builder As New System.Text.StringBuilder
            ' Maps each incoming t_payment doc_entry, as text, to the new sequence value given to
            ' that header. Child rows find their header through it, so a child's doc_entry has to
            ' give the same text as its header's.
            Dim map As Hashtable = New Hashtable()

            ' Declared outside the loops so the reconciliation handler can put the last statement
            ' it attempted into its error message.
            Dim query As String = ""
            Dim docEntry As String
            ' Stays Nothing when the DataSet has no t_payment_x_mmt table; GetTPaymentSql then
            ' keeps doc_total as received.
            Dim dtPagosMmt As DataTable = Nothing
            Try
                ' If the transaction cannot start, nothing has been written yet. The method
                ' therefore only flags the error and returns, without a rollback.
                trans = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(String.Concat(Me.FileInfo.Name, " Error al sincronizar pagos"))
                Exit Sub
            End Try

            Try
                If payment.Tables.Contains("t_payment_x_mmt") Then
                    dtPagosMmt = payment.Tables("t_payment_x_mmt")
                End If
                ' With no t_payment table or no rows in it, no inserts run, but the code still
                ' goes on to the removal, preset and save steps below and commits if the save
                ' succeeds.
                If (payment.Tables("t_payment") IsNot Nothing AndAlso payment.Tables("t_payment").Rows.Count > 0) Then

                    ' These inner Try blocks only rethrow. Every failure therefore reaches the
                    ' outer handler, which rolls the whole file back.
                    Try
                        For Each row As DataRow In payment.Tables("t_payment").Rows
                            ' A new key is drawn for each row, so headers from the same file get
                            ' distinct doc_entry values.
                            docEntry = Manager.GetSequenceValue("s_payment")
                            ' CStr throws on a DBNull, so every header row must carry a doc_entry.
                            Dim docEntryHh As String = CStr(row.Item("doc_entry"))
                            Manager.ExecuteNonQuery(Me.GetTPaymentSql(builder, row, docEntry, docEntryHh, routeId, dtPagosMmt), trans)
                            ' Hashtable.Add throws on a key already present. Two t_payment rows
                            ' with the same doc_entry therefore fail and roll back the file,
                            ' rather than one mapping overwriting the other.
                            map.Add(docEntryHh, docEntry)
                        Next
                    Catch ex As Exception
                        Throw
                    End Try

                    Dim linking As Boolean
                    Dim numberOfColumns As Integer

                    ' t_payment_checks and t_payment_invoices are read without a Contains check,
                    ' so a DataSet with payment headers must include both. If one is missing,
                    ' Tables returns Nothing, the Columns access throws, and the file is rolled
                    ' back.
                    numberOfColumns = payment.Tables("t_payment_checks").Columns.Count
                    ' The linking columns are detected only from the column count. With 28 or more
                    ' columns in the checks table, the longer statement is built; with 27 or
                    ' fewer, it is not.
                    linking = numberOfColumns >= 28
                    Try
                        For Each row As DataRow In payment.Tables("t_payment_checks").Rows
                            ' Each line's doc_entry is looked up in the map to get its header's
                            ' new key, so lines must refer to headers that came in this same file.
                            Manager.ExecuteNonQuery(Me.GetTPaymentCheckSql(builder, row, CStr(map(CStr(row.Item("doc_entry")))), linking), trans)
                        Next
                    Catch ex As Exception
                        Throw
                    End Try

                    numberOfColumns = payment.Tables("t_payment_invoices").Columns.Count
                    ' For invoice lines the count that selects the linking columns is 20 instead
                    ' of 28.
                    linking = numberOfColumns >= 20
                    Try
                        For Each row As DataRow In payment.Tables("t_payment_invoices").Rows
                            Manager.ExecuteNonQuery(Me.GetTPaymentInvoiceSql(builder, row, CStr(map(CStr(row.Item("doc_entry")))), linking), trans)
                        Next
                    Catch ex As Exception
                        Throw
                    End Try


                    ' Credits, deposits, supplies and reconciliations are optional tables and are
                    ' skipped when absent.
                    If payment.Tables.Contains("t_payment_credits") Then
                        numberOfColumns = payment.Tables("t_payment_credits").Columns.Count()
                        ' Credit lines use the same threshold of 28 columns as checks, matching
                        ' their identical column set.
                        linking = numberOfColumns >= 28
                        Try
                            For Each row As DataRow In payment.Tables("t_payment_credits").Rows
                                Manager.ExecuteNonQuery(Me.GetTPaymentCreditSql(builder, row, CStr(map(CStr(row.Item("doc_entry")))), linking), trans)
                            Next
                        Catch ex As Exception
                            Throw
                        End Try
                    End If

                    If payment.Tables.Contains("T_PAYMENT_X_DEPOSIT") Then
                        Try

                            For Each row As DataRow In payment.Tables("T_PAYMENT_X_DEPOSIT").Rows
                                ' Deposit rows are written through Manager.Query rather than
                                ' hand-built SQL. Each Insert call names a column and passes its
                                ' value from the row, From names the table, and
                                ' ExecuteNonQuery(trans) runs the statement in the shared
                                ' transaction.
                                With Me.Manager.Query
                                    ' DOC_ENTRY receives the mapped new payment key; the row's own
                                    ' value is used only to look it up.
                                    .Insert("DOC_ENTRY", map(CStr(row.Item("DOC_ENTRY"))))
                                    .Insert("SYSTEM_COMPANY_ID", row.Item("SYSTEM_COMPANY_ID").ToString)
                                    .Insert("LINE_NUM", row.Item("LINE_NUM"))
                                    .Insert("APPLIED_FC", row.Item("APPLIED_FC"))
                                    .Insert("INV_TYPE", row.Item("INV_TYPE"))
                                    .Insert("DOC_RATE", row.Item("DOC_RATE"))
                                    ' CDate and CInt in this block throw on DBNull or on values
                                    ' that do not convert, which rolls back the file. Other values
                                    ' are passed as they come from the row, or as text where
                                    ' ToString is applied.
                                    .Insert("LINK_DATE", CDate(row.Item("LINK_DATE")))
                                    .Insert("SUM_APPLIED", row.Item("SUM_APPLIED"))
                                    .Insert("DEPOSIT_TYPE", row.Item("DEPOSIT_TYPE").ToString)
                                    .Insert("BANK_ID", row.Item("BANK_ID").ToString)
                                    .Insert("ACCOUNT_NUM", row.Item("ACCOUNT_NUM").ToString)
                                    .Insert("DEPOSIT_SUM", row.Item("DEPOSIT_SUM"))
                                    .Insert("DEPOSIT_DATE", CDate(row.Item("DEPOSIT_DATE")))
                                    .Insert("STATUS", row.Item("STATUS").ToString)
                                    ' INV_DOC_NUM is converted to Integer here; the supply block
                                    ' below passes it unconverted.
                                    .Insert("INV_DOC_NUM", CInt(row.Item("INV_DOC_NUM")))
                                    .Insert("INV_SERIE", row.Item("INV_SERIE").ToString)
                                    .Insert("DEPOSIT_NUM", row.Item("DEPOSIT_NUM"))
                                    .From("T_PAYMENT_X_DEPOSIT")

                                    Manager.ExecuteNonQuery(trans)
                                End With

                            Next
                        Catch
                            Throw
                        End Try

                    End If

                    If payment.Tables.Contains("T_PAYMENT_X_SUPPLY") Then
                        Try
                            For Each row As DataRow In payment.Tables("T_PAYMENT_X_SUPPLY").Rows
                                With Me.Manager.Query
                                    ' Supply rows follow the deposit pattern with supply amount,
                                    ' date and number columns plus INV_DOC_ENTRY. SUPPY_SUM is
                                    ' used as spelled, both as the row column and as the target
                                    ' column.
                                    .Insert("DOC_ENTRY", map(CStr(row.Item("DOC_ENTRY"))))
                                    .Insert("SYSTEM_COMPANY_ID", row.Item("SYSTEM_COMPANY_ID").ToString)
                                    .Insert("LINE_NUM", row.Item("LINE_NUM"))
                                    .Insert("APPLIED_FC", row.Item("APPLIED_FC"))
                                    ' INV_TYPE is sent as text here, while the deposit block
                                    ' passes it as it comes from the row.
                                    .Insert("INV_TYPE", row.Item("INV_TYPE").ToString)
                                    .Insert("DOC_RATE", row.Item("DOC_RATE"))
                                    .Insert("LINK_DATE", CDate(row.Item("LINK_DATE")))
                                    .Insert("SUM_APPLIED", row.Item("SUM_APPLIED"))
                                    .Insert("DEPOSIT_TYPE", row.Item("DEPOSIT_TYPE").ToString)
                                    .Insert("BANK_ID", row.Item("BANK_ID").ToString)
                                    .Insert("ACCOUNT_NUM", row.Item("ACCOUNT_NUM").ToString)
                                    .Insert("SUPPY_SUM", row.Item("SUPPY_SUM"))
                                    .Insert("SUPPLY_DATE", CDate(row.Item("SUPPLY_DATE")))
                                    .Insert("STATUS", row.Item("STATUS").ToString)
                                    .Insert("INV_DOC_NUM", row.Item("INV_DOC_NUM"))
                                    .Insert("INV_SERIE", row.Item("INV_SERIE").ToString)
                                    .Insert("SUPPLY_NUM", row.Item("SUPPLY_NUM"))
                                    .Insert("INV_DOC_ENTRY", row.Item("INV_DOC_ENTRY"))
                                    .From("T_PAYMENT_X_SUPPLY")

                                    Manager.ExecuteNonQuery(trans)
                                End With

                            Next
                        Catch
                            Throw
                        End Try
                    End If

                    If payment.Tables.Contains("t_internal_reconciliation") Then
                        Try
                            For Each row As DataRow In payment.Tables("t_internal_reconciliation").Rows
                                ' Reconciliation rows are tied to their payment through
                                ' doc_entry_pymt rather than doc_entry. The built statement stays
                                ' in query for the handler below.
                                query = Me.GetTInternalReconciliationSql(builder, row, CStr(map(CStr(row.Item("doc_entry_pymt")))))
                                Me.Manager.ExecuteNonQuery(query, trans)
                            Next
                        Catch ex As Exception
                            ' Only this table reports a failure per row, with the exception and
                            ' the SQL, before the outer handler rolls the payments back.
                            RaiseEvent OcurrioUnError(Me.FileInfo.Name & ex.ToString & query)
                            Throw
                        End Try
                    End If

                End If
                ' Only the header, invoice and check tables are removed from the DataSet before it
                ' is saved. Credits, deposits, supplies, reconciliations and t_payment_x_mmt stay
                ' in it.
                RemoveDtFromDs(payment, "t_payment")
                RemoveDtFromDs(payment, "t_payment_invoices")
                RemoveDtFromDs(payment, "t_payment_checks")
                ' t_presets must exist, or this line throws and the file is rolled back. Only the
                ' first preset row named payments is deleted. DataRow.Delete marks an existing row
                ' as deleted and removes a newly added row outright.
                If (payment.Tables("t_presets").Select(" set_name = 'payments'").Length > 0) Then payment.Tables("t_presets").Select(" set_name = 'payments'")(0).Delete()
                ' The commit depends on the temp file. If SaveTempFile reports failure, all
                ' inserts of this file are rolled back, so the database does not keep payments
                ' whose reduced file was not saved.
                If Me.SaveTempFile(payment) Then
                    Manager.Transaction.Commit(trans)
                Else
                    Manager.Transaction.Rollback(trans)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar pagos")
                End If
            Catch ex As Exception
                ' Any exception from the inserts, the table removals or the save ends here. The
                ' exception is not rethrown, so callers learn of it only through the flag and the
                ' event message, which includes ex.Message.
                blnErrorInFile = True
                Manager.Transaction.Rollback(trans)
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar pagos: " & ex.Message)
            End Try
        End Sub

    End Class
End Namespace

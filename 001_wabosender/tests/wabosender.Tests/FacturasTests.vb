' The sets invoices and validar_facturas through ProcessFileService on the database stand-in.
Public Class FacturasTests

    ' Header and line columns: the ones given a value first, then the rest that the inserts read.
    Private Const Cabecera As String = "doc_entry:n, doc_num:n, series, serie_type, system_company_id, canceled, doc_date:d, card_name, nit, times_printed:n, reason_description, cancel_date:d, target_series, target_doc_num:n, base_doc_num:n, base_series, doc_type, hand_written, printed, object_type, doc_due_date, card_code, address, vat_sum, vat_sum_fc, disc_percent, disc_sum, disc_sum_fc, doc_curr, doc_rate, doc_total, doc_total_fc, paid_to_date, paid_fc, ref1, ref2, comments, doc_time, slp_code, confirmed, create_date, tax_date, address2, paid_sum, paid_sum_fc, update_date, closing_date, vat_date, doc_status, sync"
    ''' <summary>
    ''' Line columns. Facturas gives each line only the first four values: the header's doc_entry,
    ''' line_num 0, quantity 2.5 and company E5. The checks below therefore read every invoice line
    ''' back as 2.500000.
    ''' </summary>
    Private Const Linea As String = "doc_entry:n, line_num:n, quantity:n, system_company_id, CONVERSION_FACTOR, base_doc_num, base_series, target_type, target_entry, base_ref, base_type, base_entry, base_line, line_status, item_code, description, ship_date, open_qty, price, currency, rate, disc_prcnt, line_total, total_frgn, open_sum, open_sum_fc, whs_code, slp_code, commission, tax_status, vat_prcnt, tax_type, tax_code, vat_sum, vat_sum_frgn, base_qty, base_open_qty, family_id, family_dsc, brand_id, brand_dsc, flavor_id, flavor_dsc, promotional, selling_um, acct_code, stock_um, selling_qty"
    ''' <summary>
    ''' This can't be a Const because it calls a function: the FEL columns are followed by
    ''' Enumerable.Range(1, 20) turned into ", adenda1" up to ", adenda20". The rows given below
    ''' fill only the first five columns: doc_entry, doc_num, series, fel_estado and route_id.
    ''' </summary>
    Private Shared ReadOnly Fel As String = "doc_entry:n, doc_num:n, series, fel_estado, route_id, telefonos, nombre_vendedor, nit_emisor, nombre_emisor, comercial_emisor, direccion_emisor, card_name, address, nit, codigo_postal_cliente, create_date, correo_emisor, codigo_postal, municipio, departamento, pais, municipio_cliente, departamento_cliente, pais_cliente, correo_receptor, codigo_escenario1, tipo_frase1, codigo_escenario2, tipo_frase2, nombre_impuesto, total_impuesto, gran_total, fel_nit_certificador, fel_serie, fel_preimpreso, fel_acceso, fel_aut, fel_ref, fel_error, fel_nombre_certificador, fel_fecha_certificacion, fel_codigo_moneda, fel_tipo, fel_afiliacion, fel_codigo_est" & String.Concat(Enumerable.Range(1, 20).Select(Function(i) ", adenda" & i))
    ''' <summary>
    ''' Columns of the invoice and credit-note lists. The lists name documents by doc_num and
    ''' series, and the report rows in t_validate_docs_result name those of them that are missing or
    ''' were sent.
    ''' </summary>
    Private Const Lista As String = "doc_num:n, series, serie_type, system_company_id"
    ''' <summary>
    ''' Fixed to the second, so the to_char checks can expect "2024-05-06 07:08:09" exactly.
    ''' </summary>
    Private Shared ReadOnly Fecha As New Date(2024, 5, 6, 7, 8, 9)

    ''' <summary>
    ''' A header that fills the first eight Cabecera columns: entry, number, series (A5 unless
    ''' given), serie_type F, company E5, canceled N, doc_date and a card name with single quotes.
    ''' The first check reads that name back unchanged, and every other column stays empty in the
    ''' set.
    ''' </summary>
    Private Shared Function Doc(ByVal entry As Integer, ByVal num As Integer, Optional ByVal serie As String = "A5") As Object()
        Return {entry, num, serie, "F", "E5", "N", Fecha, "Cliente 'cinco'"}
    End Function

    ' The route's invoices with one line each.
    Private Shared Function Facturas(ByVal ruta As String, ByVal setName As String, ParamArray docs As Object()()) As DataSet
        Dim ds As DataSet = NuevoPaquete(ruta, setName)
        Tabla(ds, "t_invoice", Cabecera, docs)
        Tabla(ds, "t_invoice_row", Linea, docs.Select(Function(d) New Object() {d(0), 0, 2.5D, "E5"}).ToArray())
        Return ds
    End Function

    ''' <summary>
    ''' Sends the set as package nombre lying in processing of a new inbox and returns the run's
    ''' messages. It waits for the package to be processed only when no message starts with "E ".
    ''' Either way it asserts that the package sits in errors exactly when such a message came, so a
    ''' test expecting failure gets its messages back without waiting.
    ''' </summary>
    Private Shared Function Correr(ByVal ds As DataSet, ByVal nombre As String) As List(Of String)
        Dim bandeja As String = NuevaBandeja()
        Dim mensajes As List(Of String) = Procesar(bandeja, Paquete(ds, bandeja & "processing/", nombre))
        If Not mensajes.Any(Function(m) m.StartsWith("E ")) Then EsperarProcesado(bandeja, nombre, mensajes)
        Assert.Equal(mensajes.Any(Function(m) m.StartsWith("E ")), File.Exists(bandeja & "errors/" & nombre))
        Return mensajes
    End Function

    ''' <summary>
    ''' Turns the query's rows into one string: a row's values are joined by "|" and rows by a
    ''' space, so rows (5001, A) and (5002, B) give "5001|A 5002|B". Null values come out empty.
    ''' </summary>
    Private Shared Function Valor(ByVal sql As String) As String
        Return String.Join(" ", Filas(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>
    ''' Runs before each test, since xUnit makes a new instance per test. The tests share one
    ''' database, so this deletes every row of company E5 in the invoice-related tables, and the FEL
    ''' and report rows of routes beginning R5.
    ''' </summary>
    Public Sub New()
        For Each t In {"t_invoice", "t_invoice_row", "t_credit_note", "t_credit_note_row", "t_inv_lots_x_row", "t_inv_serie_x_row", "t_electronic_transaction", "t_epin_transaction", "t_invoice_x_cond_group", "t_promo_max_qty", "t_esfa_condo_hist_mst", "t_esfa_prop_hist_mst"}
            Db.ExecuteNonQuery("delete from " & t & " where system_company_id = 'E5'", -1)
        Next
        Db.ExecuteNonQuery("delete from t_fel where route_id like 'R5%'", -1)
        Db.ExecuteNonQuery("delete from t_validate_docs_result where route_id like 'R5%'", -1)
    End Sub

    <Fact>
    Public Sub InvoicesWritesDocumentsAndWhatHangsOnThem()
        Dim ds As DataSet = Facturas("R5A", "invoices", Doc(1, 5001), Doc(2, 5002))
        ' Only the first invoice carries a nit. The check below expects the second, sent with
        ' none, to be stored as C.F., and both to take the package's route R5A.
        ds.Tables("t_invoice").Rows(0)("nit") = "123-4"
        Tabla(ds, "t_credit_note", Cabecera, Doc(3, 5101, "N5"), Doc(4, 5102, "N5"))
        ' Credit note 3 gets two lines and note 4 one, which the per-note count checks as 2 and 1.
        Tabla(ds, "t_credit_note_row", Linea, {3, 0, 1D, "E5"}, {3, 1, 1D, "E5"}, {4, 0, 2D, "E5"})
        Tabla(ds, "T_INV_LOTS_X_ROW", "doc_entry:n, line_num:n, quantity:n, system_company_id, lot_number, item_id", {1, 0, 2.5D, "E5", "L1"})
        ' Two series rows on the same line of invoice 2; the check gathers them, ordered, as
        ' S1,S2.
        Tabla(ds, "T_INV_SERIE_X_ROW", "doc_entry:n, line_num:n, system_company_id, serie_num, item_id", {2, 0, "E5", "S1"}, {2, 0, "E5", "S2"})
        ' Tied to its invoice by number 5001, not by entry. Its amount and date are read back as
        ' 50.500000 and the full timestamp.
        Tabla(ds, "T_ELECTRONIC_TRANSACTION", "DOC_NUM_INV:n, AMOUNT:n, DATE:d, SYSTEM_COMPANY_ID, SERIE_ID_INV, TRANSACTION_CODE, OPERATION_TYPE, TRANSACTION_PHONE, REFERENCE, STATUS, ROUTE_ID, SLP_CODE, MESSAGE, SYNC", {5001, 50.5D, Fecha, "E5"})
        Tabla(ds, "T_EPIN_TRANSACTION", "doc_entry:n, DOC_NUM_INV:n, AMOUNT:n, DATE:d, SYSTEM_COMPANY_ID, SERIE_ID_INV, EPIN_ID_ROUTE, OPERATION_TYPE, CUSTOMER_EPIN_PHONE, REFERENCE, STATUS, ROUTE_ID, SLP_CODE, MESSAGE, SYNC", {2, 5002, 25D, Fecha, "E5"})
        Tabla(ds, "t_invoice_row_x_t_condition_group", "doc_entry:n, line_num:n, system_company_id, promo_id, condition_group_id, prcnt_appl, amount, qty, item_code, family_id, brand_id, flavor_id, id, cond_qty, cond_amount", {1, 0, "E5", "P5"})
        ' FEL rows for invoice entry 1 and credit note entry 4. Each is found again by joining on
        ' the stored document's doc_entry and doc_num.
        Tabla(ds, "t_fel", Fel, {1, 5001, "A5", "A", "R5A"}, {4, 5102, "N5", "A", "R5A"})
        ' Measurement for invoice 5002, read back from t_esfa_prop_hist_mst by doc_num with
        ' consumption 5.5.
        Tabla(ds, "t_historical_measurement", "DOC_NUM:n, SERIES, SYSTEM_COMPANY_ID, CONSUMPTION:n, YEAR:n, MONTH:n, PROPERTY_ID, MEASUREMENT_TYPE, METER_ID, INITIAL_MEASUREMENT, FINAL_MEASUREMENT, INVOICED, SERIE_TYPE, STATE_ID", {5002, "A5", "E5", 5.5D, 2024, 5})
        ' The condominium reading is read back from t_esfa_condo_hist_mst as 30.
        Tabla(ds, "t_condo_historical_measurement", "SYSTEM_COMPANY_ID, CONSUMPTION:n, YEAR:n, MONTH:n, LECTURE_DATE:d, CONDO_ID, METER_ID, INITIAL_MEASUREMENT, FINAL_MEASUREMENT, STATE_ID", {"E5", 30D, 2024, 5, Fecha})
        Tabla(ds, "t_promo_max_qty", "promo_id, system_company_id, customer_id, curr_qty:n, max_qty:n", {"P5A", "E5", "C5", 3D, 10D})
        ' Both invoices are listed and both are written, so the report holds one row with status A
        ' naming 5001,5002.
        Tabla(ds, "t_invoice_list", Lista, {5001, "A5", "F", "E5"}, {5002, "A5", "F", "E5"})
        Correr(ds, "f5a.zip")

        Assert.Equal("5001|123-4|R5A|Cliente 'cinco' 5002|C.F.|R5A|Cliente 'cinco'", Valor("select doc_num, nit, route_id, card_name from t_invoice where system_company_id = 'E5' order by doc_num"))
        ' Every row under its own document's new entry: 5001 has the lot, the promotion and the FEL
        ' row, 5002 the series, the e-pin and the property reading; 5101 has two lines.
        Assert.Equal("5001|2.500000|2.500000|P5|A 5002|2.500000|S1,S2|5002|5.500000", Valor("select i.doc_num, r.quantity, l.quantity, g.promo_id, f.fel_estado from t_invoice i join t_invoice_row r on r.doc_entry = i.doc_entry join t_inv_lots_x_row l on l.doc_entry = i.doc_entry join t_invoice_x_cond_group g on g.doc_entry = i.doc_entry join t_fel f on f.doc_entry = i.doc_entry and f.doc_num = i.doc_num where i.system_company_id = 'E5'") & " " &
                     Valor("select i.doc_num, r.quantity, (select group_concat(serie_num order by serie_num) from t_inv_serie_x_row s where s.doc_entry = i.doc_entry), e.doc_num_inv, p.consumption from t_invoice i join t_invoice_row r on r.doc_entry = i.doc_entry join t_epin_transaction e on e.doc_entry = i.doc_entry join t_esfa_prop_hist_mst p on p.doc_num = i.doc_num and p.system_company_id = 'E5' where i.system_company_id = 'E5'"))
        ' Doc leaves object_type empty, yet both notes are expected to read 13 after the run.
        Assert.Equal("5101|2|13 5102|1|13", Valor("select c.doc_num, (select count(*) from t_credit_note_row r where r.doc_entry = c.doc_entry), c.object_type from t_credit_note c where c.system_company_id = 'E5' order by c.doc_num"))
        Assert.Equal("5102|A", Valor("select f.doc_num, f.fel_estado from t_fel f join t_credit_note c on c.doc_entry = f.doc_entry and c.doc_num = f.doc_num where c.system_company_id = 'E5'"))
        ' Three results joined by spaces: the electronic transaction's amount and date, the
        ' condominium consumption, and the promotion's current and maximum quantities.
        Assert.Equal("50.500000|2024-05-06 07:08:09 30.000000 3.000000|10.000000", Valor("select amount, to_char(""DATE"", 'YYYY-MM-DD HH24:MI:SS') from t_electronic_transaction where system_company_id = 'E5'") & " " & Valor("select consumption from t_esfa_condo_hist_mst where system_company_id = 'E5'") & " " & Valor("select curr_qty, max_qty from t_promo_max_qty where system_company_id = 'E5'"))
        ' The message has two spaces after the colon, and the numbers are joined by a comma with
        ' no spaces.
        Assert.Equal("A|SE ENVIARON LOS DOCUMENTOS:  5001,5002 DE LA SERIE A5", Valor("select status, message from t_validate_docs_result where route_id = 'R5A'"))

        ' A series, lot, e-pin or condition-group row of a new invoice that the database refuses
        ' rolls the invoices back, the new one with them.
        ds.Tables("t_invoice").Rows.Add(Doc(3, 5003))
        ' The new invoice 5003 gets a line of its own, so in each run below only the added row can
        ' be refused.
        ds.Tables("t_invoice_row").Rows.Add(3, 0, 1D, "E5")
        Const E As String = "system_company_id"
        ' Each entry is a set built from ds with one more row for entry 3 whose system_company_id
        ' is EmpresaLarga; the e-pin row also carries DATE. The series, lot, e-pin and
        ' condition-group tables are each tried alone.
        For Each mala In {ConFila(ds, "T_INV_SERIE_X_ROW", "doc_entry", 3, E, EmpresaLarga), ConFila(ds, "T_INV_LOTS_X_ROW", "doc_entry", 3, E, EmpresaLarga),
                          ConFila(ds, "T_EPIN_TRANSACTION", "doc_entry", 3, "DATE", Fecha, E, EmpresaLarga), ConFila(ds, "t_invoice_row_x_t_condition_group", "doc_entry", 3, E, EmpresaLarga)}
            ' Each set is handed to Errado in turn; the check after the loop shows what stayed.
            Errado(mala)
        Next
        ' After the four failed runs only 5001 and 5002 remain and the credit notes still number
        ' two, so nothing of 5003 or the rest of those runs stayed.
        Assert.Equal("5001 5002|2", Valor("select doc_num from t_invoice where system_company_id = 'E5' order by doc_num") & "|" & Valor("select count(*) from t_credit_note where system_company_id = 'E5'"))
    End Sub

    <Fact>
    Public Sub ValidarFacturasWritesOnlyWhatIsMissingAndReportsTheList()
        ' Invoice 5201 is first sent as a plain invoices set, with a lot row and a condition-group
        ' row and no list.
        Dim enviada As DataSet = Facturas("R5B", "invoices", Doc(1, 5201))
        Tabla(enviada, "T_INV_LOTS_X_ROW", "doc_entry:n, line_num:n, quantity:n, system_company_id, lot_number, item_id", {1, 0, 2.5D, "E5", "L1"})
        Tabla(enviada, "t_invoice_row_x_t_condition_group", "doc_entry:n, line_num:n, system_company_id, promo_id, condition_group_id, prcnt_appl, amount, qty, item_code, family_id, brand_id, flavor_id, id, cond_qty, cond_amount", {1, 0, "E5", "P5"})
        ' Sent twice: the second send finds the invoice and writes nothing under it again.
        Correr(enviada, "f5b.zip")
        ' The same set under another package name. The counts below expect one line, one lot and
        ' one condition-group row for 5201.
        Correr(enviada, "f5b2.zip")
        ' Two identical validation runs, so the second finds everything already written.
        For Each nombre In {"f5c.zip", "f5d.zip"}
            ' 5201 is already stored; 5202 is new.
            Dim ds As DataSet = Facturas("R5B", "validar_facturas", Doc(1, 5201), Doc(2, 5202))
            Tabla(ds, "t_condo_historical_measurement", "SYSTEM_COMPANY_ID, CONSUMPTION:n, YEAR:n, MONTH:n, LECTURE_DATE:d, CONDO_ID, METER_ID, INITIAL_MEASUREMENT, FINAL_MEASUREMENT, STATE_ID", {"E5", 30D, 2024, 5, Fecha, "C5", "M1"})
            ' 5200 is listed but never sent in any set, and it is what the report names as
            ' missing.
            Tabla(ds, "t_invoice_list", Lista, {5200, "A5", "F", "E5"}, {5201, "A5", "F", "E5"}, {5202, "A5", "F", "E5"})
            ' Credit note 5210 is only listed: this set carries no credit notes.
            Tabla(ds, "t_credit_note_list", Lista, {5210, "N5", "F", "E5"})
            Correr(ds, nombre)
        Next

        ' Expected, in order: invoices 5201 and 5202, two invoice lines in all, one condominium
        ' reading even though both validation runs carry it, and one lot and one condition group
        ' from the first send.
        Assert.Equal("5201 5202 2 1 1|1", Valor("select doc_num from t_invoice where system_company_id = 'E5' order by doc_num") & " " & Valor("select count(*) from t_invoice_row where system_company_id = 'E5'") & " " & Valor("select count(*) from t_esfa_condo_hist_mst where system_company_id = 'E5'") &
                     " " & Valor("select (select count(*) from t_inv_lots_x_row where system_company_id = 'E5'), (select count(*) from t_invoice_x_cond_group where system_company_id = 'E5') from dual"))
        ' The missing documents are reported once; the sent ones on each run that sends some.
        Assert.Equal("T_CREDIT_NOTE|-|NO SE ENCONTRARON LOS DOCUMENTOS:  5210 DE LA SERIE N5 T_INVOICE|-|NO SE ENCONTRARON LOS DOCUMENTOS:  5200 DE LA SERIE A5 T_INVOICE|A|SE ENVIARON LOS DOCUMENTOS:  5202 DE LA SERIE A5",
                     Valor("select table_id, status, message from t_validate_docs_result where route_id = 'R5B' order by doc_entry"))
    End Sub

    <Fact>
    Public Sub WithFelACancelledInvoiceIsUpdatedWithoutLinesAgain()
        Try
            ' Both settings hold for this test only; the Finally puts them back even when a run
            ' throws.
            Ajuste("FEL", "Y")
            Ajuste("times_printed", "1")
            Dim ds As DataSet = Facturas("R5C", "invoices", Doc(1, 5301))
            ' The set says 2 printings while the setting says 1; the final check expects the
            ' stored value 2.
            ds.Tables("t_invoice").Rows(0)("times_printed") = 2
            Tabla(ds, "t_fel", Fel, {1, 5301, "A5", "A", "R5C"})
            Correr(ds, "f5e.zip")
            Dim f As DataRow = ds.Tables("t_invoice").Rows(0)
            ' The same invoice, now cancelled with a reason, date and target, is sent again in a
            ' second package.
            f("canceled") = "Y" : f("reason_description") = "Anulada" : f("cancel_date") = Fecha : f("target_series") = "A5" : f("target_doc_num") = 5302
            ' The FEL state changes from A to I, and the check expects I, so the FEL row is
            ' updated as well.
            ds.Tables("t_fel").Rows(0)("fel_estado") = "I"
            Correr(ds, "f5f.zip")
        Finally
            Ajuste("FEL", "")
            Ajuste("times_printed", "0")
        End Try

        ' The single line shows the second run did not add the line again, while the header took
        ' every cancel field.
        Assert.Equal("Y|Anulada|A5|5302|2024-05-06 07:08:09|2|1|I", Valor("select i.canceled, i.reason_description, i.target_series, i.target_doc_num, to_char(i.cancel_date, 'YYYY-MM-DD HH24:MI:SS'), i.times_printed, (select count(*) from t_invoice_row r where r.system_company_id = 'E5'), f.fel_estado from t_invoice i join t_fel f on f.doc_entry = i.doc_entry where i.system_company_id = 'E5'"))
    End Sub

    <Fact>
    Public Sub ALineWithoutItsInvoiceRollsTheFileBack()
        Dim ds As DataSet = Facturas("R5D", "invoices", Doc(1, 5401))
        ' A line for entry 9, which no header in the set has.
        ds.Tables("t_invoice_row").Rows.Add(9, 0, 1D, "E5")
        Dim mensajes As List(Of String) = Correr(ds, "f5g.zip")

        ' The error message names the package, the set's description Facturas and the table of the
        ' bad row.
        Assert.Contains(mensajes, Function(m) m.Contains("f5g.zip Error al sincronizar Facturas") AndAlso m.Contains("t_invoice_row"))
        ' Invoice 5401 is not kept, even though its own line was correct.
        Assert.Equal("0", Valor("select count(*) from t_invoice where system_company_id = 'E5'"))
        ' The newest t_failure_log row carries the same message.
        Assert.Contains("f5g.zip Error al sincronizar Facturas", Valor("select message from t_failure_log where id = (select max(id) from t_failure_log)"))
    End Sub

End Class

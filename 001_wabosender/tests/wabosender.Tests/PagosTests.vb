' The sets payments, deposit, expenses, sale_goal and CodigosDeAutorizacion through ProcessFileService,
' and the removal of duplicates after a pass of ProcessService. Routes R6.., documents 6000+.
Public Class PagosTests

    ''' <summary>
    ''' Payment header columns; the rows below fill at most the first seven: entry, number, total,
    ''' card name, date, series and serie type.
    ''' </summary>
    Private Const Pago As String = "doc_entry:n, doc_num:n, doc_total:n, card_name, doc_date:d, series, serie_type, system_company_id, address, apply_vat, bank_acct, data_source, slp_code, tax_code, vat_sum, vat_sum_fc, vat_prcnt, dcount, dcnt_sum, dcnt_sum_fc, card_code, cash_acct, cash_sum, cash_sum_fc, check_acct, check_sum, check_sum_fc, confirmed, doc_curr, handwritten, diff_curr, pa_priority, obj_type, printed, ref1, ref2, comments, tax_date, doc_rate, doc_type, doc_total_fc, canceled, doc_due_date, doc_time, cntct_code, update_date, create_date, status_2, pay_mth, hand_written"
    Private Const Enlace As String = "inv_doc_num:n, inv_serie, dep_doc_num, dep_serie, "
    Private Const Cheque As String = "doc_entry:n, line_num:n, system_company_id, doc_num, account_num, banck_code, branch, check_acount, country_code, details, due_date, check_num, trnsfrable, check_sum, currency, doc_rate, inv_type, check_date, deposit_type, deposit_bank, receipt_num, deposit_sum, deposit_date, status"
    Private Const Factura As String = "doc_entry:n, line_num:n, system_company_id, doc_num, applied_fc, discount_rate, inv_type, doc_rate, link_date, sum_applied, deposit_type, deposit_bank, receipt_num, deposit_sum, deposit_date, status"
    ''' <summary>
    ''' Opens and closes with a comma so it sits between a date-and-number pair and a sum column.
    ''' For deposits, {F, D1, 1, F, 7001} gives DEPOSIT_DATE, DEPOSIT_NUM D1, DOC_ENTRY 1, LINK_DATE
    ''' and INV_DOC_NUM 7001.
    ''' </summary>
    Private Const Aplicado As String = ", DOC_ENTRY:n, LINK_DATE:d, INV_DOC_NUM:n, SYSTEM_COMPANY_ID, LINE_NUM, APPLIED_FC, INV_TYPE, DOC_RATE, SUM_APPLIED, DEPOSIT_TYPE, BANK_ID, ACCOUNT_NUM, STATUS, INV_SERIE, "
    ''' <summary>
    ''' Set at 08:30, so the authorization check reads 08:30 and, nine hours on, 17:30.
    ''' </summary>
    Private ReadOnly F As Date = #5/10/2024 8:30:00 AM#
    Private Mensajes As List(Of String)

    ' Runs the data set as package p.zip lying in processing of a new inbox; returns the inbox.
    Private Function Enviar(ByVal ds As DataSet) As String
        Dim bandeja As String = NuevaBandeja()
        ' Each call uses a new inbox, so the fixed name p.zip never clashes.
        Mensajes = Procesar(bandeja, Paquete(ds, bandeja & "processing/", "p.zip"))
        Return bandeja
    End Function

    ' Inserts one row through the data layer's query builder (name, value, name, value...).
    Private Sub Insertar(ByVal tabla As String, ParamArray pares As Object())
        ' Pairs are read two at a time: Insertar(t, "a", 1, "b", 2) adds a = 1 and b = 2, then the
        ' table, then runs the insert.
        For i As Integer = 0 To pares.Length - 1 Step 2
            Db.Query.Insert(CStr(pares(i)), pares(i + 1))
        Next
        Db.Query.From(tabla)
        Db.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Runs each statement in the order given.
    ''' </summary>
    Private Sub Ejecutar(ParamArray sentencias As String())
        For Each s In sentencias
            Db.ExecuteNonQuery(s, -1)
        Next
    End Sub

    ' A query's rows as text: values by spaces, rows by "|".
    Private Function Valores(ByVal sql As String) As String
        ' Decimals are shown in invariant culture with at most two decimals and no trailing zeros:
        ' 300.000000 gives 300 and 150.500000 gives 150.5. Other values go through
        ' Convert.ToString, so a null gives an empty string. The separators are the reverse of
        ' those in FacturasTests' Valor.
        Return String.Join("|", Filas(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(
            Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0.##", Globalization.CultureInfo.InvariantCulture), Convert.ToString(v))))))
    End Function

    <Fact>
    Public Sub PaymentsWriteTheirLinesUnderTheNewKeys()
        ' Removes payments of route R601 left by an earlier run.
        Ejecutar("delete from t_payment where route_id = 'R601'")
        Dim ds As DataSet = NuevoPaquete("R601", "payments")
        ' Both payments total 500, and each has a quote in the card name that is expected back
        ' unchanged.
        Tabla(ds, "t_payment", Pago, {1, 6001, 500, "O'Neil", F, "P6", "RC"}, {2, 6002, 500, "O'Neil", F, "P6", "RC"})
        ' Payment 1 gets two checks and payment 2 one, matching the counts 2 and 1 below.
        Tabla(ds, "t_payment_checks", Enlace & Cheque, {7001, "F6", 8001, "D6", 1, 0}, {7003, "F6", 8001, "D6", 1, 1}, {7002, "F6", 8002, "D6", 2, 0})
        Tabla(ds, "t_payment_invoices", Enlace & Factura, {7001, "F6", 8001, "D6", 1, 0}, {7002, "F6", 8002, "D6", 2, 0})
        ' One credit, for payment 2 only.
        Tabla(ds, "t_payment_credits", Cheque, {2, 0})
        ' A deposit link for payment 1 and, next, a supply link for payment 2.
        Tabla(ds, "T_PAYMENT_X_DEPOSIT", "DEPOSIT_DATE:d, DEPOSIT_NUM" & Aplicado & "DEPOSIT_SUM", {F, "D1", 1, F, 7001})
        Tabla(ds, "T_PAYMENT_X_SUPPLY", "SUPPLY_DATE:d, SUPPLY_NUM" & Aplicado & "SUPPY_SUM, INV_DOC_ENTRY", {F, "S2", 2, F, 7002})
        ' Reconciliations of 10 and 20, tied by doc_entry_pymt.
        Tabla(ds, "t_internal_reconciliation", "doc_entry_pymt:n, rec_total:n, system_company_id, inv_erp, inv_doc_entry, inv_doc_num, inv_serie, target_type, target_erp, target_doc_entry, target_doc_num, target_serie", {1, 10}, {2, 20})
        ' Payment movements already applied come off doc_total.
        Tabla(ds, "t_payment_x_mmt", "doc_entry:n, sum_applied:n", {1, 120}, {1, 80}, {2, 50})

        EsperarProcesado(Enviar(ds), "p.zip", Mensajes)
        ' Payment 1 has 120 + 80 = 200 applied, so 500 - 200 = 300 is expected; payment 2 has 50
        ' applied, giving 450. doc_entry_hh keeps the entry as sent, while child rows are counted
        ' under the stored doc_entry, so the counts only match if every child row moved onto the
        ' new key.
        Assert.Equal("1 300 O'Neil 2 1 0 1 0 10|2 450 O'Neil 1 1 1 0 1 20", Valores(
            "select p.doc_entry_hh, p.doc_total, p.card_name," &
            " (select count(*) from t_payment_checks x where x.doc_entry = p.doc_entry and x.inv_doc_num is not null)," &
            " (select count(*) from t_payment_invoices x where x.doc_entry = p.doc_entry and x.inv_doc_num is not null)," &
            " (select count(*) from t_payment_credits x where x.doc_entry = p.doc_entry)," &
            " (select count(*) from t_payment_x_deposit x where x.doc_entry = p.doc_entry)," &
            " (select count(*) from t_payment_x_supply x where x.doc_entry = p.doc_entry)," &
            " (select sum(rec_total) from t_internal_reconciliation x where x.doc_entry = p.doc_entry)" &
            " from t_payment p where p.route_id = 'R601' order by 1"))

        ' A row that the database refuses, in any of the tables, rolls every payment back.
        Const E As String = "system_company_id"
        ' Each set adds one row whose system_company_id is EmpresaLarga: either a new payment 3 or
        ' a child row under payment 1 or 2. The deposit and supply rows also carry their dates,
        ' and the deposit row an INV_DOC_NUM.
        For Each mala In {ConFila(ds, "t_payment", "doc_entry", 3, E, EmpresaLarga), ConFila(ds, "t_payment_checks", "doc_entry", 1, E, EmpresaLarga),
                          ConFila(ds, "t_payment_invoices", "doc_entry", 1, E, EmpresaLarga), ConFila(ds, "t_payment_credits", "doc_entry", 2, E, EmpresaLarga),
                          ConFila(ds, "T_PAYMENT_X_DEPOSIT", "DOC_ENTRY", 1, "LINK_DATE", F, "DEPOSIT_DATE", F, "INV_DOC_NUM", 1, E, EmpresaLarga),
                          ConFila(ds, "T_PAYMENT_X_SUPPLY", "DOC_ENTRY", 2, "LINK_DATE", F, "SUPPLY_DATE", F, E, EmpresaLarga),
                          ConFila(ds, "t_internal_reconciliation", "doc_entry_pymt", 1, E, EmpresaLarga)}
            Errado(mala)
        Next
        ' Still the two payments from the first run, none added or lost.
        Assert.Equal("2", Valores("select count(*) from t_payment where route_id = 'R601'"))
    End Sub

    <Fact>
    Public Sub PaymentsWithoutTheirChecksTableGoToErrorsAndRollBack()
        Dim ds As DataSet = NuevoPaquete("R602", "payments")
        ' The set has payments and an empty payment-invoices table, but no t_payment_checks table
        ' at all.
        Tabla(ds, "t_payment", Pago, {1, 6011, 500})
        Tabla(ds, "t_payment_invoices", Factura)

        Dim bandeja As String = Enviar(ds)
        ' The messages are shown if the package is not in errors.
        Assert.True(File.Exists(bandeja & "errors/p.zip"), String.Join(" | ", Mensajes))
        Assert.Contains(Mensajes, Function(m) m.Contains("p.zip Error al sincronizar pagos"))
        ' Payment 6011 is not kept.
        Assert.Equal("0", Valores("select count(*) from t_payment where route_id = 'R602'"))
    End Sub

    <Fact>
    Public Sub DepositsWriteTheirRowsUnderTheNewKey()
        ' Removes deposits of route R603 from earlier runs.
        Ejecutar("delete from t_bank_deposit where route_id = 'R603'")
        Dim ds As DataSet = NuevoPaquete("R603", "deposit")
        Tabla(ds, "t_bank_deposit", "doc_entry:n, doc_num:n, amount:n, item_group, system_company_id, bank_id, user_id, receipt_num, date:d, deposit_type, account_num, check_sum:n, status, cash_sum:n, printed, serie_type, serie_id, times_printed:n, CANCELED",
              {1, 6031, 150.5, "G1", "EMP1", "BI", "U6", "RC6031", F}, {2, 6032, 80, "G2", "EMP1", "BI", "U6", "RC6032", F})
        ' Deposit 1 has rows of 80.5 and 70 (150.5 in all); deposit 2 has one row of 80.
        Tabla(ds, "t_bank_deposit_row", "doc_entry:n, amount:n, check_sum:n, system_company_id, bank_id, receipt_num, account_num, cash_sum:n", {1, 80.5, 60}, {1, 70, 40}, {2, 80, 0})

        EsperarProcesado(Enviar(ds), "p.zip", Mensajes)
        ' Each deposit keeps its sent entry in doc_entry_hh and its rows are found under the
        ' stored doc_entry. sync reads Y although the set gave none.
        Assert.Equal("1 6031 G1 Y 2 150.5|2 6032 G2 Y 1 80", Valores(
            "select d.doc_entry_hh, d.doc_num, d.item_group, d.sync, count(r.doc_entry), sum(r.amount) from t_bank_deposit d" &
            " left join t_bank_deposit_row r on r.doc_entry = d.doc_entry where d.route_id = 'R603'" &
            " group by d.doc_entry_hh, d.doc_num, d.item_group, d.sync order by 1"))

        ' A header or a row that the database refuses rolls every deposit back.
        Errado(ConFila(ds, "t_bank_deposit", "doc_entry", 3, "system_company_id", EmpresaLarga))
        Errado(ConFila(ds, "t_bank_deposit_row", "doc_entry", 2, "system_company_id", EmpresaLarga))
        Assert.Equal("2", Valores("select count(*) from t_bank_deposit where route_id = 'R603'"))
    End Sub

    <Fact>
    Public Sub ExpensesWriteTheirDetailsUnderTheNewKey()
        ' The set's t_expenses headers are read back from t_expense, so that is the table cleared.
        Ejecutar("delete from t_expense where route_id = 'R604'")
        Dim ds As DataSet = NuevoPaquete("R604", "expenses")
        Tabla(ds, "t_expenses", "doc_entry:n, doc_num:n, doc_date:d, system_company_id, canceled, printed, slp_code, slp_name, cancel_date:d, update_date:d", {1, 6041, F}, {2, 6042, F})
        ' Expense 1 has details of 112 + 56 = 168; expense 2 has one of 10.
        Tabla(ds, "t_expenses_detail", "doc_entry:n, amount:n, expense_name, date:d, system_company_id, id_expense:n, type_expense, type_document:n, name_document, num_document, tax_type:n, gas_type, galons:n, expense:n, iva:n, tax1:n, tax2:n",
              {1, 112, "Gasolina", F}, {1, 56, "Almuerzo", F}, {2, 10, "Parqueo", F})

        EsperarProcesado(Enviar(ds), "p.zip", Mensajes)
        Assert.Equal("6041 2 168|6042 1 10", Valores(
            "select e.doc_num, count(x.doc_entry), sum(x.amount) from t_expense e left join t_expenses_detail x on x.doc_entry = e.doc_entry" &
            " where e.route_id = 'R604' group by e.doc_num order by 1"))

        ' A detail that the database refuses rolls every expense back.
        Errado(ConFila(ds, "t_expenses_detail", "doc_entry", 2, "system_company_id", EmpresaLarga))
        ' After a detail under expense 2 with the refused company, there are still two expenses.
        Assert.Equal("2", Valores("select count(*) from t_expense where route_id = 'R604'"))
    End Sub

    <Fact>
    Public Sub SaleGoalsAreUpdatedByCustomerRouteAndFamily()
        ' Clears goal 6051 in all three tables.
        Ejecutar("delete from t_sale_goal_x_customer_detail where sale_goal_id = 6051", "delete from t_sale_goal_x_route_detail where sale_goal_id = 6051",
                 "delete from t_sale_goal_x_family where sale_goal_id = 6051")
        For Each c In {"C6051", "C6052"}
            Insertar("t_sale_goal_x_customer_detail", "sale_goal_id", 6051, "system_company_id", "EMP1", "customer_id", c, "item_id", "I1", "curr_qty", 0)
        Next
        ' R699 is a second route with the same goal and item, and it must come out untouched.
        For Each r In {"R605", "R699"}
            Insertar("t_sale_goal_x_route_detail", "sale_goal_id", 6051, "system_company_id", "EMP1", "route_id", r, "item_id", "I1", "curr_qty", 0)
            Insertar("t_sale_goal_x_family", "sale_goal_id", 6051, "system_company_id", "EMP1", "route_id", r, "family_id", "F1", "curr_qty", 0, "curr_amount", 0)
        Next
        Dim ds As DataSet = NuevoPaquete("R605", "sale_goal")
        ' Only C6051 is sent, with 7; C6052 stays at 0.
        Tabla(ds, "t_sale_goal_x_customer_detail", "sale_goal_id:n, system_company_id, customer_id, item_id, curr_qty:n", {6051, "EMP1", "C6051", "I1", 7})
        Tabla(ds, "t_sale_goal_x_route_detail", "sale_goal_id:n, system_company_id, route_id, item_id, curr_qty:n", {6051, "EMP1", "R605", "I1", 10})
        ' The family rows carry no route or company. Yet only R605's family row, the package's
        ' route, is expected to change, to 12 and 340.5.
        Tabla(ds, "t_sale_goal_x_family", "SALE_GOAL_ID:n, FAMILY_ID, CURR_QTY:n, CURR_AMOUNT:n", {6051, "F1", 12, 340.5})

        EsperarProcesado(Enviar(ds), "p.zip", Mensajes)
        Assert.Equal("C6051 7|C6052 0", Valores("select customer_id, curr_qty from t_sale_goal_x_customer_detail where sale_goal_id = 6051 order by 1"))
        Assert.Equal("R605 10 12 340.5|R699 0 0 0", Valores(
            "select r.route_id, r.curr_qty, f.curr_qty, f.curr_amount from t_sale_goal_x_route_detail r join t_sale_goal_x_family f" &
            " on f.route_id = r.route_id and f.sale_goal_id = r.sale_goal_id where r.sale_goal_id = 6051 order by 1"))

        ' A quantity that the database refuses, in any of the tables, rolls every goal back.
        Dim maximo As Decimal = Decimal.MaxValue
        ' Each set has one row with Decimal.MaxValue as its quantity, in a different table each
        ' time.
        For Each mala In {ConFila(ds, "t_sale_goal_x_customer_detail", "sale_goal_id", 6051, "system_company_id", "EMP1", "customer_id", "C6052", "item_id", "I1", "curr_qty", maximo),
                          ConFila(ds, "t_sale_goal_x_route_detail", "sale_goal_id", 6051, "system_company_id", "EMP1", "route_id", "R605", "item_id", "I1", "curr_qty", maximo),
                          ConFila(ds, "t_sale_goal_x_family", "SALE_GOAL_ID", 6051, "FAMILY_ID", "F1", "CURR_QTY", maximo, "CURR_AMOUNT", 1)}
            ' Every set also sets the first customer row to 8. The final check still expects 7, so
            ' that change is rolled back along with the refused row.
            mala.Tables("t_sale_goal_x_customer_detail").Rows(0)("curr_qty") = 8
            Errado(mala)
        Next
        Assert.Equal("C6051 7|C6052 0", Valores("select customer_id, curr_qty from t_sale_goal_x_customer_detail where sale_goal_id = 6051 order by 1"))
    End Sub

    <Fact>
    Public Sub AuthorizationCodesAreUpdatedForTheirCodeCompanyAndRoute()
        ' Clears code A6061, then seeds it for R606 and R699 with status 0.
        Ejecutar("delete from t_authorization_codes where authorization_code = 'A6061'")
        For Each r In {"R606", "R699"}
            Insertar("t_authorization_codes", "authorization_code", "A6061", "system_company_id", "EMP1", "route_id", r, "status_2", 0)
        Next
        Dim ds As DataSet = NuevoPaquete("R606", "CodigosDeAutorizacion")
        ' Valid from 08:30 to 17:30 for seller VR606.
        Tabla(ds, "T_AUTHORIZATION_CODES", "AUTHORIZATION_CODE, SYSTEM_COMPANY_ID, ROUTE_ID, SALE_EMPLOYEE_ID, STATUS_2:n, START_DATE:d, END_DATE:d",
              {"A6061", "EMP1", "R606", "VR606", 1, F, F.AddHours(9)})

        EsperarProcesado(Enviar(ds), "p.zip", Mensajes)
        ' R699 keeps status 0 and its empty seller and dates, which end the row with three spaces.
        Assert.Equal("R606 1 VR606 08:30 17:30|R699 0   ", Valores(
            "select route_id, status_2, sale_employee_id, to_char(start_date, 'HH24:MI'), to_char(end_date, 'HH24:MI')" &
            " from t_authorization_codes where authorization_code = 'A6061' order by 1"))

        ' A status that the database refuses rolls every code back.
        Dim malo As DataSet = ConFila(ds, "T_AUTHORIZATION_CODES", "AUTHORIZATION_CODE", "A6061", "SYSTEM_COMPANY_ID", "EMP1", "ROUTE_ID", "R699", "STATUS_2", 99999999999D)
        ' The set adds an R699 row with a status the column won't take, and sets R606 to 2. The
        ' final check still reads 1.
        malo.Tables("T_AUTHORIZATION_CODES").Rows(0)("STATUS_2") = 2
        Errado(malo)
        Assert.Equal("R606 1|R699 0", Valores("select route_id, status_2 from t_authorization_codes where authorization_code = 'A6061' order by 1"))
    End Sub

    <Fact>
    Public Sub APassWithEliminarDupKeepsTheFirstOfRepeatedPaymentsAndDeposits()
        Ejecutar("delete from t_payment where route_id = 'R609'", "delete from t_bank_deposit where route_id = 'R609'")
        ' Every child row of a payment, by doc_entry, across the six child tables.
        Const Hijas As String = "select doc_entry from t_payment_checks union all select doc_entry from t_payment_invoices union all select doc_entry from t_payment_credits union all " &
            "select doc_entry from t_payment_x_deposit union all select doc_entry from t_payment_x_supply union all select doc_entry from t_internal_reconciliation"
        ' 6091 is made twice, so the pass finds one repeated payment and one repeated deposit
        ' (receipt RC6091).
        For Each n In {6091, 6091, 6092}
            ' Keys come from the sequences, so each iteration gets a new pair.
            Dim pago As Long = CLng(Db.GetSequenceValue("s_payment")), deposito As Long = CLng(Db.GetSequenceValue("s_bank_deposit"))
            Insertar("t_payment", "doc_entry", pago, "route_id", "R609", "system_company_id", "EMP1", "serie_type", "RC", "series", "P69", "doc_num", n)
            Insertar("t_bank_deposit", "doc_entry", deposito, "route_id", "R609", "system_company_id", "EMP1", "bank_id", "BI", "account_num", "AC1", "receipt_num", "RC" & n)
            ' One row in each child table per payment, and one row per deposit.
            For Each hija In {"t_payment_checks", "t_payment_invoices", "t_payment_credits", "t_payment_x_deposit", "t_payment_x_supply", "t_internal_reconciliation"}
                Insertar(hija, "doc_entry", pago)
            Next
            Insertar("t_bank_deposit_row", "doc_entry", deposito)
        Next
        ' Keys are sorted; the checks expect the first and third to remain and the second, the
        ' other 6091, to go.
        Dim pagos As String() = Valores("select doc_entry from t_payment where route_id = 'R609' order by 1").Split("|"c)
        Dim depositos As String() = Valores("select doc_entry from t_bank_deposit where route_id = 'R609' order by 1").Split("|"c)
        Dim b As String = NuevaBandeja()
        ' A pass over a new, empty inbox; the last argument is "1".
        Dim pase As New ProcessService(b & "processed/", b & "errors/", b & "processing/", b & "pending/", b & "temp/", "1")
        Dim mensajes As New List(Of String)
        ' Both events feed the same list.
        AddHandler pase.ProcessedFile, Sub(m) mensajes.Add(m)
        AddHandler pase.FatalError, Sub(m) mensajes.Add(m)

        pase.StarProcess(Db)
        ' The only message expected is Integridad SP Check.
        Assert.Equal({"Integridad SP Check"}, mensajes)
        Assert.Equal(pagos(0) & "|" & pagos(2), Valores("select doc_entry from t_payment where route_id = 'R609' order by 1"))
        Assert.Equal(depositos(0) & "|" & depositos(2), Valores("select doc_entry from t_bank_deposit where route_id = 'R609' order by 1"))
        ' The removed ones' rows go with them.
        Assert.Equal(pagos(0) & " 6|" & pagos(2) & " 6", Valores("select doc_entry, count(*) from (" & Hijas & ") x where doc_entry in (" & String.Join(",", pagos) & ") group by doc_entry order by 1"))
        Assert.Equal(depositos(0) & " 1|" & depositos(2) & " 1", Valores("select doc_entry, count(*) from t_bank_deposit_row where doc_entry in (" & String.Join(",", depositos) & ") group by doc_entry order by 1"))

        ' A pass that finds a package left in processing stops there and says so: the recovery takes it.
        Dim quieta As String = NuevaBandeja()
        ' A package lies in processing of another new inbox before the pass starts.
        Paquete(NuevoPaquete("R609"), quieta & "processing/", "quedado.zip")
        Dim detenido As New ProcessService(quieta & "processed/", quieta & "errors/", quieta & "processing/", quieta & "pending/", quieta & "temp/", "1")
        mensajes.Clear()
        ' Only FatalError is listened to here.
        AddHandler detenido.FatalError, Sub(m) mensajes.Add(m)
        detenido.StarProcess(Db)
        ' Exactly one fatal message, and the package stays where it was.
        Assert.Single(mensajes)
        Assert.True(File.Exists(quieta & "processing/quedado.zip"))
    End Sub

End Class

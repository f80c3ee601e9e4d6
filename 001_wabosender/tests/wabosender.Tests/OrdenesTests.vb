' The sets sale_orders, validar_ordenes, returns and validar_retornos of route R4 (company EMP1,
' seller VR4, customer C4), each run in a series of its own so that runs on one database don't meet.
Public Class OrdenesTests

    ''' <summary>
    ''' Header columns shared by orders and returns; Doc fills the first ten and leaves the rest
    ''' empty.
    ''' </summary>
    Private Const Cab As String = "doc_entry:n, doc_entry_bo:n, system_company_id, doc_num:n, series, serie_type, card_code, slp_code, doc_date:d, doc_total:n, doc_type, hand_written, printed, doc_due_date:d, card_name, address, vat_sum:n, vat_sum_fc:n, disc_percent:n, disc_sum:n, disc_sum_fc:n, doc_curr, doc_rate:n, doc_total_fc:n, paid_to_date:n, paid_fc:n, ref1, ref2, comments, doc_time:n, confirmed, create_date:d, tax_date:d, address2, paid_sum:n, paid_sum_fc:n, update_date:d, closing_date:d, vat_date:d, cancel_date:d, sync"
    ''' <summary>
    ''' send_stock_req and canceled come before the shared header, so the first two values given to
    ''' Doc set them.
    ''' </summary>
    Private Const Orden As String = "send_stock_req, canceled, " & Cab & ", doc_status, esfa_status"
    ''' <summary>
    ''' doc_status comes first, so the one leading value Doc gets for a return (O or C) sets it.
    ''' </summary>
    Private Const Retorno As String = "doc_status, " & Cab & ", target_doc_num:n, target_series, canceled, esfa_status, times_printed:n, id_viaje:n, item_group:n, nit, payment_method_id, reason_id, reason_description"
    ''' <summary>
    ''' Lin fills only the first six of these columns.
    ''' </summary>
    Private Const Linea As String = "doc_entry:n, line_num:n, system_company_id, item_code, quantity:n, stock_um, description, price:n, line_total:n, target_type:n, target_entry:n, base_ref, base_type:n, base_entry:n, base_line:n, line_status, ship_date:d, open_qty:n, currency, rate:n, disc_prcnt:n, total_frgn:n, open_sum:n, open_sum_fc:n, whs_code, slp_code, commission:n, tax_status, vat_prcnt:n, tax_type, tax_code, vat_sum:n, vat_sum_frgn:n, base_qty:n, base_open_qty:n, family_id, family_dsc, brand_id, brand_dsc, flavor_id, flavor_dsc, promotional, selling_um, acct_code, selling_qty:n"
    Private Const Lista As String = "doc_num:n, system_company_id, series, serie_type"

    ''' <summary>
    ''' A series of its own per test instance: S followed by the first nine hex digits of a new
    ''' GUID, ten characters in all. Every document and list row uses it and every query filters on
    ''' it, so runs on one shared database don't see each other's documents.
    ''' </summary>
    Private ReadOnly S As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 9)
    ''' <summary>
    ''' Messages of the latest Enviar call.
    ''' </summary>
    Private Mensajes As List(Of String)

    ''' <summary>
    ''' Makes sure the company, route, seller and customer exist before every test. Alta adds each
    ''' one only when no row already has all of its values.
    ''' </summary>
    Public Sub New()
        Alta("t_system_company", "system_company_id, db_user", "EMP1", "esfa")
        Alta("t_route", "route_id, system_company_id, sale_employee_id, warehouse_id", "R4", "EMP1", "VR4", "B01")
        Alta("t_user", "user_id, first_name, last_name", "VR4", "Ana ", "Lopez")
        Alta("t_customer", "customer_id, system_company_id, channel_id", "C4", "EMP1", "DET")
    End Sub

    Private Shared Sub Alta(ByVal tabla As String, ByVal columnas As String, ParamArray valores As Object())
        Dim cols As String() = columnas.Split(","c)
        ' Columns come from splitting on commas, untrimmed, and the values are quoted into the
        ' text. For t_system_company this gives select 1 from t_system_company where
        ' system_company_id = 'EMP1' and  db_user = 'esfa'. Any row returned means the record is
        ' there, and nothing is inserted.
        If Textos("select 1 from " & tabla & " where " & String.Join(" and ", cols.Select(Function(c, i) c & " = '" & valores(i) & "'"))).Length > 0 Then Return
        For i = 0 To cols.Length - 1
            ' The builder takes each trimmed name with its value, then the table, and only then
            ' runs the insert.
            Db.Query.Insert(cols(i).Trim(), valores(i))
        Next
        Db.Query.From(tabla)
        Db.ExecuteNonQuery()
    End Sub

    Private Shared Function Textos(ByVal sql As String) As String()
        ' The first column of every row as text, or an empty array when there are no rows.
        Return Filas(sql).Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToArray()
    End Function

    Private Function Doc(ByVal entry As Integer, ByVal num As Integer, ParamArray inicio As Object()) As Object()
        ' The leading values come first, then the first ten header columns: entry, doc_entry_bo
        ' empty, company EMP1, number, series S, serie_type P, customer C4, seller VR4, doc_date
        ' and doc_total 10. With Orden, Doc(1, 4001, "Y", "N") therefore sets send_stock_req Y and
        ' canceled N.
        Return inicio.Concat({entry, Nothing, "EMP1", num, S, "P", "C4", "VR4", #5/2/2024 10:30:00 AM#, 10}).ToArray()
    End Function

    Private Shared Function Lin(ByVal entry As Integer, ByVal num As Integer, ByVal item As String, ByVal qty As Decimal) As Object()
        ' Entry, line number, company, item, quantity and stock unit UN.
        Return {entry, num, "EMP1", item, qty, "UN"}
    End Function

    Private Function Lis(ParamArray nums As Integer()) As Object()()
        ' One list row per number, each in series S.
        Return nums.Select(Function(n) New Object() {n, "EMP1", S, "P"}).ToArray()
    End Function

    ' Runs the package lying in processing of a new inbox, as ProcessService does.
    Private Function Enviar(ByVal ds As DataSet) As String
        Dim bandeja As String = NuevaBandeja()
        ' The package is always p4.zip; each call uses a new inbox, so the names never clash.
        Mensajes = Procesar(bandeja, Paquete(ds, bandeja & "processing/", "p4.zip"))
        Return bandeja
    End Function

    Private Sub Enviado(ByVal ds As DataSet)
        ' Sends the set and waits until p4.zip is processed, using the messages of that run.
        EsperarProcesado(Enviar(ds), "p4.zip", Mensajes)
    End Sub

    ' The document check of the list: status "-" names the missing ones, "A" the ones just written.
    Private Function Comprobacion() As String()
        ' Picks this test's rows by the message ending in its series. The status is joined
        ' straight onto the message, and "-" sorts before "A", so the missing row comes first.
        Return Textos("select status || message from t_validate_docs_result where message like '% " & S & "' order by status")
    End Function

    <Fact>
    Public Sub OrdersArriveWithTheirLinesAndStockRequest()
        Dim ds As DataSet = NuevoPaquete("R4", "sale_orders")
        ' Only 4001 asks for stock, because the first leading value is send_stock_req.
        Tabla(ds, "t_sale_order", Orden, Doc(1, 4001, "Y", "N"), Doc(2, 4002, "N", "N"))
        Tabla(ds, "t_sale_order_row", Linea, Lin(1, 0, "IT1", 2), Lin(1, 1, "IT2", 1), Lin(2, 0, "IT1", 4))
        ' The list names 4000, which is never sent, and 4001. The report still names 4002 as sent,
        ' because it was written too.
        Tabla(ds, "t_sale_order_list", Lista, Lis(4000, 4001))
        Enviado(ds)

        Assert.Equal({"IT1", "IT2", "IT1"}, Textos("select r.item_code from t_sale_order o, t_sale_order_row r where r.doc_entry = o.doc_entry and o.series = '" & S & "' and o.route_id = 'R4' order by o.doc_num, r.line_num"))
        Assert.Equal({"-NO SE ENCONTRARON LOS DOCUMENTOS:  4000 DE LA SERIE " & S, "ASE ENVIARON LOS DOCUMENTOS:  4001,4002 DE LA SERIE " & S}, Comprobacion())
        ' Only the order marked send_stock_req asks for its lines.
        Assert.Equal({"IT1", "IT2"}, Textos("select d.part_id from t_movbode e, t_movbodd d where d.no_doc = e.no_doc and e.esfa_series = '" & S & "' and e.esfa_doc_num = 4001 order by d.part_id"))

        ' Sent again, the orders are there already: no lines are added.
        Dim lineas As String() = Textos("select count(*) from t_sale_order_row")
        Enviado(ds)
        ' The count covers the whole table, so only the equality of before and after matters.
        Assert.Equal(lineas, Textos("select count(*) from t_sale_order_row"))
    End Sub

    <Fact>
    Public Sub PorCanalRequestsStockOfTheChannelAndDespachoUpdatesTheOrder()
        ' Set before the Try and reset in the Finally, so other tests don't run with them.
        Ajuste("PorCanal", "Y")
        Ajuste("DespachoEsfa", "Y")
        Try
            Dim ds As DataSet = NuevoPaquete("R4", "sale_orders")
            ' Neither order asks for stock itself.
            Dim pedidos As DataTable = Tabla(ds, "t_sale_order", Orden, Doc(1, 4011, "N", "N"), Doc(2, 4012, "N", "N"))
            Tabla(ds, "t_sale_order_row", Linea, Lin(1, 0, "IT1", 2), Lin(2, 0, "IT1", 5), Lin(2, 1, "IT2", 1))
            Enviado(ds)
            ' All orders of the run share one request number in ref1; Single fails if there is
            ' none or more than one.
            Dim req As String() = Textos("select distinct ref1 from t_sale_order where series = '" & S & "'")
            ' Quantities of the same item are summed over the orders: IT1 gives 2 + 5 = 7 and IT2
            ' gives 1.
            Assert.Equal({"IT1 7", "IT2 1"}, Textos("select part_id || ' ' || round(req_qty) from gt_movbodd where no_doc = " & req.Single() & " order by part_id"))
            ' The seller's user is stored with first name "Ana " and last name Lopez, and the
            ' request is expected to name "Ana Lopez".
            Assert.Equal({"Ana Lopez"}, Textos("select user_name from gt_movbode where no_doc = " & req.Single()))

            pedidos.Rows(0)("canceled") = "Y"
            pedidos.Rows(1)("esfa_status") = "1"
            ' The same orders are sent again. The check expects the first stored as cancelled with
            ' esfa_status 0, and the second with esfa_status 1.
            Enviado(ds)
            Assert.Equal({"Y0", "N1"}, Textos("select canceled || esfa_status from t_sale_order where series = '" & S & "' order by doc_num"))
        Finally
            Ajuste("PorCanal", "N")
            Ajuste("DespachoEsfa", "N")
        End Try
    End Sub

    <Fact>
    Public Sub AnOrderLineWithoutHeaderSendsThePackageToErrorsLeavingNoRows()
        Dim ds As DataSet = NuevoPaquete("R4", "sale_orders")
        Tabla(ds, "t_sale_order", Orden, Doc(1, 4021, "N", "N"))
        ' A line for entry 9, which has no header.
        Tabla(ds, "t_sale_order_row", Linea, Lin(1, 0, "IT1", 2), Lin(9, 0, "IT9", 1))
        Dim bandeja As String = Enviar(ds)
        Assert.True(File.Exists(bandeja & "errors/p4.zip"))
        Assert.Contains(Mensajes, Function(m) m.Contains("p4.zip Error al sincronizar Pedidos"))
        ' No order of this series stays, not even 4021, whose line was correct.
        Assert.Empty(Textos("select doc_entry from t_sale_order where series = '" & S & "'"))
    End Sub

    ' A document sent once, then sent for validation with a new one and the list of the series.
    Private Sub Validar(ByVal envio As String, ByVal validacion As String, ByVal t As String, ByVal columnas As String, ParamArray inicio As Object())
        ' First send: document 4031 with one line.
        Dim ds As DataSet = NuevoPaquete("R4", envio)
        Tabla(ds, "t_" & t, columnas, Doc(1, 4031, inicio))
        Tabla(ds, "t_" & t & "_row", Linea, Lin(1, 0, "IT1", 2))
        Enviado(ds)
        ds = NuevoPaquete("R4", validacion)
        ' Validation send: 4031 again with the new 4032, and a list that also names 4033, which is
        ' never sent.
        Tabla(ds, "t_" & t, columnas, Doc(1, 4031, inicio), Doc(2, 4032, inicio))
        Tabla(ds, "t_" & t & "_row", Linea, Lin(1, 0, "IT1", 2), Lin(2, 0, "IT2", 3))
        Tabla(ds, "t_" & t & "_list", Lista, Lis(4031, 4032, 4033))
        Enviado(ds)
        ' One line each shows that 4031 was not written twice.
        Assert.Equal({"4031 IT1", "4032 IT2"}, Textos("select o.doc_num || ' ' || r.item_code from t_" & t & " o, t_" & t & "_row r where r.doc_entry = o.doc_entry and o.series = '" & S & "' order by o.doc_num"))
        Assert.Equal({"-NO SE ENCONTRARON LOS DOCUMENTOS:  4033 DE LA SERIE " & S, "ASE ENVIARON LOS DOCUMENTOS:  4032 DE LA SERIE " & S}, Comprobacion())
    End Sub

    <Fact>
    Public Sub ValidarOrdenesWritesOnlyTheMissingOrders()
        ' Orders lead with send_stock_req and canceled, both N.
        Validar("sale_orders", "validar_ordenes", "sale_order", Orden, "N", "N")
    End Sub

    <Fact>
    Public Sub ValidarRetornosWritesOnlyTheMissingReturns()
        ' Returns lead with doc_status O.
        Validar("returns", "validar_retornos", "return", Retorno, "O")
    End Sub

    <Fact>
    Public Sub ReturnsArriveWithTheirLinesAndTheOpenOneIsClosed()
        Dim ds As DataSet = NuevoPaquete("R4", "returns")
        ' 4041 is open (O) and 4042 is closed (C).
        Dim retornos As DataTable = Tabla(ds, "t_return", Retorno, Doc(1, 4041, "O"), Doc(2, 4042, "C"))
        Tabla(ds, "t_return_row", Linea, Lin(1, 0, "IT1", 2), Lin(1, 1, "IT2", 1), Lin(2, 0, "IT3", 5))
        ' 4040 is listed but not sent.
        Tabla(ds, "t_return_list", Lista, Lis(4040, 4041))
        Enviado(ds)
        Assert.Equal({"IT1", "IT2", "IT3"}, Textos("select r.item_code from t_return o, t_return_row r where r.doc_entry = o.doc_entry and o.series = '" & S & "' and o.route_id = 'R4' order by o.doc_num, r.line_num"))
        Assert.Equal({"-NO SE ENCONTRARON LOS DOCUMENTOS:  4040 DE LA SERIE " & S, "ASE ENVIARON LOS DOCUMENTOS:  4041,4042 DE LA SERIE " & S}, Comprobacion())

        ' Sent again with ClosedReturns off: the open one is closed with its target, no lines added.
        retornos.Rows(0)("target_doc_num") = 9041
        ' Only the open return gets a target: 9041 in series F4.
        retornos.Rows(0)("target_series") = "F4"
        Dim lineas As String() = Textos("select count(*) from t_return_row")
        Enviado(ds)
        ' The closed return keeps no target, so its empty values leave C followed by two spaces.
        Assert.Equal({"C 9041 F4", "C  "}, Textos("select doc_status || ' ' || target_doc_num || ' ' || target_series from t_return where series = '" & S & "' order by doc_num"))
        ' The line count is the same as before the second send.
        Assert.Equal(lineas, Textos("select count(*) from t_return_row"))
    End Sub

End Class

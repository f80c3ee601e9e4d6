' The sets customers, inventory_task, datawarehouse, log and survey_result through ProcessFileService.
' The services read every column they name, so the tables carry them all, those with values first.
Public Class ClientesTests

    Private Shared Sub Sql(ParamArray sentencias As String())
        ' Each statement runs with id -1, outside any transaction, in the given order; a statement
        ' that fails throws and the later ones do not run.
        For Each s In sentencias
            Db.ExecuteNonQuery(s, -1)
        Next
    End Sub

    Private Shared Sub Borrar(ByVal condicion As String, ParamArray tablas As String())
        For Each t In tablas
            ' The condition is pasted into the text as it stands. The tests share one database, so
            ' this clears the rows that earlier runs left for the test's own route or company.
            Sql("delete from " & t & " where " & condicion)
        Next
    End Sub

    ' The first column of the rows, joined with |.
    Private Shared Function Lista(ByVal consulta As String) As String
        ' DBNull prints as an empty string, so a null cell shows as nothing between the
        ' separators; two rows "a" and "b" give "a|b", and no rows give "".
        Return String.Join("|", Filas(consulta).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Function

    ' The package of the route, run from processing, reaches processed.
    Private Shared Sub Enviar(ByVal ds As DataSet)
        Dim bandeja As String = NuevaBandeja()
        ' The zip is named after the first t_route row, so route R7C travels as "R7C.zip" in a new
        ' inbox.
        Dim nombre As String = ds.Tables("t_route").Rows(0)("route_id") & ".zip"
        ' EsperarProcesado asserts that the package reached processed and left nothing in errors
        ' or temp, and it shows the run's event messages when it fails.
        EsperarProcesado(bandeja, nombre, Procesar(bandeja, Paquete(ds, bandeja & "processing/", nombre)))
    End Sub

    <Fact>
    Public Sub ClientesNuevosYConocidos()
        ' Rows of route R7C from earlier runs are cleared in every customer table the package
        ' writes to, so the counts below start from zero.
        Borrar("route_id = 'R7C'", "t_new_customer", "t_display_adversiting", "t_address_x_customer", "t_contact_updates", "t_customers_x_t_route", "t_customer_inv_updates", "t_customer_gen_updates")
        ' C7T1 is set up as a known customer named "Antes" on route R7C with priority 1 and
        ' deactivate N, so the package's rows must change these values.
        Sql("delete from t_customer where customer_id = 'C7T1'", "insert into t_customer (system_company_id, customer_id, name) values ('E7', 'C7T1', 'Antes')",
            "insert into t_customers_x_t_route values ('C7T1', 'R7C', 'EMP1', 1, 1, 1, 'N', null)")
        Dim ds As DataSet = NuevoPaquete("R7C", "customers")
        Tabla(ds, "t_display_adversiting", "route_id, customer_id, date_:d, system_company_id, day_2, week, status_2, slp_code", {"R7C", "C7T1"})
        ' TMP1, flagged "U", stands for a customer new on the handheld. C7T1, flagged "N", is the
        ' known one, and its name and phones are expected to overwrite t_customer.
        Tabla(ds, "t_new_customers_added", "customer_id, route_id, trade_name, phones, new, name, credit_line:n, create_date:d, system_company_id, nit, address2, address, day_, week:n, priority:n, business_type_id, company_name, zone, colony, village, small_village, canton, channel_id, e_mail, mail_address, birthday:d, anniversary:d, comments, cellular, latitude, longitude, id_viaje:n, date_created:d",
              {"TMP1", "R7C", "Nueva", "5551", "U", "Ana", 1000.5, #3/1/2024 10:00#}, {"C7T1", "R7C", "Conocida", "5553", "N", "Pedro"})
        ' The route row sets priority 5 and deactivate Y for the already linked C7T1, replacing
        ' the 1 and N inserted above.
        Tabla(ds, "t_customers_x_t_route", "customer_id, system_company_id, day_, week_, priority, deactivate, deactivate_comment", {"C7T1", "EMP1", "1", "1", "5", "Y", "cerrado"})
        Tabla(ds, "t_address_x_customer", "customer_id, name, level_id, system_company_id, address, zone, group_id, zip_code, latitude, longitude, slp_code", {"TMP1", "Casa", "1"})
        Tabla(ds, "T_CONTACT_UPDATES", "CONTACT_ID, CUSTOMER_ID, NAME, COMMENTS", {"K1", "TMP1", "Luis"})
        Tabla(ds, "T_CUSTOMER_INV_UPDATES", "CUSTOMER_ID, UPDATE_DATE:d, NIT, TRADE_NAME, ADDRESS2", {"C7T1", #3/2/2024#, "123-4", "Tienda", "Zona 1"})
        Tabla(ds, "T_CUSTOMER_GEN_UPDATES", "CUSTOMER_ID, UPDATE_DATE:d, TELEPHONE, ADDRESS", {"C7T1", #3/2/2024#, "5554", "Calle 2"})
        ' The setting is changed only around this one send and set back to N in Finally, so the
        ' later tests see N even when Enviar fails.
        Ajuste("ActualizarClientes", "Y")
        Try
            Enviar(ds)
        Finally
            Ajuste("ActualizarClientes", "N")
        End Try

        ' Without series the new customer takes its number from s_new_customer; its address and contact follow it.
        Dim id As String = Lista("select customer_id from t_new_customer where route_id = 'R7C' and trade_name = 'Nueva'")
        ' TMP1 does not survive: the stored id must be numeric.
        Assert.True(IsNumeric(id), id)
        ' The address and contact were sent under TMP1, and they are found under the new numeric
        ' id joined on customer_id.
        Assert.Equal("Casa Luis", Lista("select a.name || ' ' || c.name from t_address_x_customer a join t_contact_updates c on c.customer_id = a.customer_id where a.customer_id = '" & id & "'"))
        ' For C7T1, credit_line and create_date are null, and Oracle's || treats a null as empty,
        ' so that row ends in two spaces: "5553  ".
        Assert.Equal("5551 1000.50 2024-03-01 10:00:00|5553  ", Lista("select nvl(phones, telephone) || ' ' || credit_line || ' ' || create_date from t_new_customer where route_id = 'R7C' order by 1"))
        Assert.Equal("Pedro 5553", Lista("select name || ' ' || phones from t_customer where customer_id = 'C7T1'"))
        Assert.Equal("5 Y", Lista("select priority || ' ' || deactivate from t_customers_x_t_route where route_id = 'R7C'"))
        Assert.Equal("C7T1", Lista("select customer_id from t_display_adversiting where route_id = 'R7C'"))
        ' Billing and general data updates are stored for the office, by route and seller.
        Assert.Equal("123-4 Tienda VR7C", Lista("select nit || ' ' || trade_name || ' ' || slp_code from t_customer_inv_updates where route_id = 'R7C'"))
        ' slp_code VR7C comes from the package's t_route sale_employee_id, which NuevoPaquete
        ' builds as "V" plus the route.
        Assert.Equal("5554 Calle 2 VR7C", Lista("select telephone || ' ' || address || ' ' || slp_code from t_customer_gen_updates where route_id = 'R7C'"))

        ' A display, route or address row that the database refuses rolls every customer back.
        For Each mala In {ConFila(ds, "t_display_adversiting", "route_id", "R7C", "customer_id", "C7T2", "system_company_id", EmpresaLarga),
                          ConFila(ds, "t_customers_x_t_route", "customer_id", "C7T1", "system_company_id", "EMP1", "day_", "1", "week_", "1", "priority", "5", "deactivate", "NO"),
                          ConFila(ds, "t_address_x_customer", "customer_id", "TMP1", "name", "Otra", "level_id", "1", "system_company_id", EmpresaLarga)}
            Errado(mala)
        Next
        ' Two new customers still exist, so none of the three bad packages added one.
        Assert.Equal("2", Lista("select count(*) from t_new_customer where route_id = 'R7C'"))
        ' The route row is still "5 Y", so the bad route row did not change it either.
        Assert.Equal("5 Y", Lista("select priority || ' ' || deactivate from t_customers_x_t_route where route_id = 'R7C'"))
    End Sub

    <Fact>
    Public Sub InventariosConsignacionYPop()
        Borrar("system_company_id = 'E7I'", "t_inventory_list", "t_inventory_list_detail", "t_invtask_serie_x_row", "t_inventory_promotional", "t_inventory_promotional_detail", "t_customer_consignment", "t_customer_consignment_row", "t_customer_pop", "t_inventory_task")
        ' The task of 1 March 2024 for R7I starts as not done (N).
        Sql("insert into t_inventory_task values (TO_DATE('01-03-2024', 'DD-MM-YYYY'), 'E7I', 'R7I', 'N')")
        ' Seeded POP: C7P1 holds P1 and P2, and C7P2 holds P1 with 9 on hand. The package below
        ' should add, remove and update these.
        Sql("insert into t_customer_pop (system_company_id, customer_id, item_id, warehouse_id, status, on_hand) select 'E7I', 'C7P1', 'P1', 'B01', 'NEW', 1 from dual union all select 'E7I', 'C7P1', 'P2', 'B01', 'NEW', 1 from dual union all select 'E7I', 'C7P2', 'P1', 'B01', 'NEW', 9 from dual")
        Dim ds As DataSet = NuevoPaquete("R7I", "inventory_task")
        ' The two headers carry the handheld's doc_entry 1 and 2. The assertions read these back
        ' as doc_entry_hh, joined to the details on the server's doc_entry.
        Tabla(ds, "t_inventory_list", "doc_entry:n, system_company_id, doc_num:n, user_name, location_id, doc_type, canceled, printed, date_:d, user_id, serie_id, serie_type, update_date:d, cancel_date:d, warehouse_id, route_id, sync, type_document, times_printed:n",
              {1, "E7I", 7001}, {2, "E7I", 7002})
        ' List 1 repeats I1, and the check below expects it to be stored once.
        Tabla(ds, "t_inventory_list_detail", "doc_entry:n, system_company_id, item_id, state, item_desc, id_family, dsc_family, id_flavor, dsc_flavor, id_brand, dsc_brand, qty_product:n, stock_um",
              {1, "E7I", "I1"}, {1, "E7I", "I1"}, {1, "E7I", "I2"}, {2, "E7I", "I1"})
        ' The series travel in t_invtask_series_x_item and are read back from
        ' t_invtask_serie_x_row, each following its own header.
        Tabla(ds, "t_invtask_series_x_item", "doc_entry:n, system_company_id, line_num:n, serie_num, item_id", {1, "E7I", 0, "S-1", "I1"}, {2, "E7I", 0, "S-2", "I1"})
        Tabla(ds, "t_inventory_promotional", "doc_entry:n, system_company_id, route_id, customer_id, canceled, printed, date_:d, user_id, user_name, update_date:d, canceled_date:d, warehouse_id, location_id", {1, "E7I"})
        Tabla(ds, "t_inventory_promotional_detail", "doc_entry:n, system_company_id, item_id, item_dsc, id_family, dsc_family, id_flavor, dsc_flavor, id_brand, dsc_brand, qty:n", {1, "E7I", "P1"}, {1, "E7I", "P2"})
        Tabla(ds, "t_customer_consignment", "doc_entry:n, system_company_id, doc_num:n, canceled, printed, doc_date:d, doc_due_date:d, card_code, card_name, address, doc_total:n, series, serie_type, ref1, ref2, slp_code, vat_sum:n, disc_sum:n, disc_sum_fc:n, create_date:d, nit, target_doc_num:n, target_series, esfa_status",
              {1, "E7I", 7001}, {2, "E7I", 7002})
        Tabla(ds, "t_customer_consignment_row", "doc_entry:n, system_company_id, line_num:n, item_code, description, family_id, family_dsc, brand_id, brand_dsc, flavor_id, flavor_dsc, lot_id, quantity:n, input_qty:n, original_qty:n, price:n, currency, line_total:n, open_sum:n, disc_prcnt:n, promotional, selling_um, conversion_factor:n",
              {1, "E7I", 0}, {1, "E7I", 1}, {2, "E7I", 0})
        ' P3 is NEW with "Cartel", P2 is DEL for C7P1, and P1 is UPD with 4 on hand for C7P2 (down
        ' from 9).
        Tabla(ds, "t_customer_pop", "customer_id, system_company_id, item_id, description, warehouse_id, status, on_hand:n, last_date:d, lot_id, initial_on_hand:n, initial_date:d",
              {"C7P1", "E7I", "P3", "Cartel", "B01", "NEW", 1}, {"C7P1", "E7I", "P2", "Hielera", "B01", "DEL", 0}, {"C7P2", "E7I", "P1", Nothing, "B01", "UPD", 4})
        ' The task is sent at 3 PM, while the stored task has no time, and the check below still
        ' expects that day's row to be marked done.
        Tabla(ds, "t_inventory_task", "date_:d, system_company_id, route_id, done", {#3/1/2024 3:00:00 PM#, "E7I", "R7I", "Y"})
        Enviar(ds)

        ' A repeated item of one list is written once; each header gets its own number for its lines.
        Assert.Equal("1 I1|1 I2|2 I1", Lista("select doc_entry_hh || ' ' || item_id from t_inventory_list l join t_inventory_list_detail d on d.doc_entry = l.doc_entry where l.system_company_id = 'E7I' order by doc_num, item_id"))
        ' The series of a list's items follow its header.
        Assert.Equal("1 S-1|2 S-2", Lista("select l.doc_entry_hh || ' ' || s.serie_num from t_inventory_list l join t_invtask_serie_x_row s on s.doc_entry = l.doc_entry where l.system_company_id = 'E7I' order by 1"))
        Assert.Equal("2", Lista("select count(*) from t_inventory_promotional_detail d join t_inventory_promotional p on p.doc_entry = d.doc_entry where p.system_company_id = 'E7I'"))
        ' Consignment 7001 has two rows and 7002 has one, giving "2|1" in doc_num order.
        Assert.Equal("2|1", Lista("select count(*) from t_customer_consignment_row r join t_customer_consignment c on c.doc_entry = r.doc_entry where c.system_company_id = 'E7I' group by doc_num order by doc_num"))
        ' POP: a new item comes with its description, DEL removes the customer's item, UPD updates it.
        Const Pop As String = "select customer_id || ' ' || item_id || ' ' || status || ' ' || round(on_hand) || ' ' || description from t_customer_pop where system_company_id = 'E7I' order by 1"
        ' The seeded C7P1 P1 row is untouched, and its null description leaves a trailing space.
        ' P2 is gone, P3 is added, and C7P2 P1 now has 4.
        Assert.Equal("C7P1 P1 NEW 1 |C7P1 P3 NEW 1 Cartel|C7P2 P1 UPD 4 ", Lista(Pop))
        ' The task of that day is done.
        Assert.Equal("Y", Lista("select done from t_inventory_task where route_id = 'R7I'"))

        ' A promotional, task or POP row that the database refuses rolls its part back (the other
        ' parts, each in a transaction of its own, are written again).
        Errado(ConFila(ds, "t_inventory_promotional_detail", "doc_entry", 1, "system_company_id", EmpresaLarga))
        ' Still two detail rows, so the bad promotional line was rolled back with its header's
        ' set.
        Assert.Equal("2", Lista("select count(*) from t_inventory_promotional_detail where system_company_id = 'E7I'"))
        ' done is reset to N first, so that the bad package below, which also carries the good
        ' task row, would show Y if its task part were not rolled back.
        Sql("update t_inventory_task set done = 'N' where route_id = 'R7I'")
        Errado(ConFila(ds, "t_inventory_task", "date_", #3/1/2024#, "system_company_id", "E7I", "route_id", "R7I", "done", "NO"))
        Assert.Equal("N", Lista("select done from t_inventory_task where route_id = 'R7I'"))
        ' The POP rows are captured before the bad package, which also carries the good NEW, DEL
        ' and UPD rows, so any change that is not rolled back would show.
        Dim antes As String = Lista(Pop)
        Errado(ConFila(ds, "t_customer_pop", "customer_id", "C7P3", "system_company_id", EmpresaLarga, "item_id", "P9", "status", "NEW"))
        Assert.Equal(antes, Lista(Pop))

        ' With stodbase set, NEW rows are written with their operation and user, and the package is not flagged.
        Dim sto As DataSet = NuevoPaquete("R7J", "inventory_task")
        ' Here operation_id and user_id lead the columns, so this package's rows give them values.
        Tabla(sto, "t_customer_pop", "operation_id, user_id, customer_id, system_company_id, item_id, description, warehouse_id, status, on_hand:n, last_date:d, lot_id, initial_on_hand:n, initial_date:d",
              {"201", "U7", "C7P4", "E7I", "P1", "Cartel", "B01", "NEW", 2}, {"202", "U7", "C7P4", "E7I", "P2", "Hielera", "B01", "NEW", 3})
        ' stodbase is set only around this send and cleared in Finally, so the other tests run
        ' with it empty.
        Ajuste("stodbase", "cSTO")
        Try
            Enviar(sto)
        Finally
            Ajuste("stodbase", "")
        End Try
        Assert.Equal("201 U7 P1 2|202 U7 P2 3", Lista("select operation_id || ' ' || user_id || ' ' || item_id || ' ' || round(on_hand) from t_customer_pop where customer_id = 'C7P4' order by 1"))
    End Sub

    <Fact>
    Public Sub HistoricoActualizaOInserta()
        Borrar("route_id = 'R7D'", "t_historic_drop_size", "t_avg_sale", "t_avg_sale_order")
        ' Month 2 of 2024 and the pair C7D1/I1 already exist, so the package must update them;
        ' month 3 and C7D2 must be inserted.
        Sql("insert into t_historic_drop_size values ('EMP1', 2, 2024, 'R7D', 1000, 10)", "insert into t_avg_sale values ('C7D1', 'I1', 'EMP1', 1, 1, 'R7D')")
        Dim ds As DataSet = NuevoPaquete("R7D", "datawarehouse")
        Tabla(ds, "t_historic_drop_size", "system_company_id, month_:n, year_:n, amount:n, qty_invoices:n", {"EMP1", 2, 2024, 1500.5, 12}, {"EMP1", 3, 2024, 800, 5})
        Tabla(ds, "t_avg_sale", "card_code, item_code, system_company_id, avg_qty:n, times:n", {"C7D1", "I1", "EMP1", 2.5, 4}, {"C7D2", "I1", "EMP1", 1, 1})
        Tabla(ds, "t_avg_sale_order", "card_code, item_code, system_company_id, avg_qty:n, times:n", {"C7D1", "I2", "EMP1", 3.25, 2})
        Enviar(ds)

        Assert.Equal("2 1500.5 12|3 800 5", Lista("select month_ || ' ' || cast(amount as double) || ' ' || qty_invoices from t_historic_drop_size where route_id = 'R7D' order by month_"))
        Assert.Equal("C7D1 2.5 4|C7D2 1 1", Lista("select card_code || ' ' || cast(avg_qty as double) || ' ' || times from t_avg_sale where route_id = 'R7D' order by 1"))
        Assert.Equal("3.25", Lista("select cast(avg_qty as double) from t_avg_sale_order where route_id = 'R7D' and card_code = 'C7D1'"))

        ' A row of any of the tables that the database refuses rolls the history back; the package,
        ' sent again without it, finds no rows held.
        ds.Tables("t_historic_drop_size").Rows(0)("qty_invoices") = 99
        ' The Copy calls run after qty_invoices of month 2 was set to 99, so every bad package
        ' also carries that change. Seeing 12 after the loop shows the change was rolled back.
        For Each mala In {ConFila(ds, "t_historic_drop_size", "system_company_id", EmpresaLarga, "month_", 4, "year_", 2024),
                          ConFila(ds, "t_avg_sale", "card_code", "C7D3", "item_code", "I1", "system_company_id", EmpresaLarga),
                          ConFila(ds, "t_avg_sale_order", "card_code", "C7D3", "item_code", "I1", "system_company_id", EmpresaLarga)}
            Errado(mala)
        Next
        Assert.Equal("2 1500.5 12|3 800 5", Lista("select month_ || ' ' || cast(amount as double) || ' ' || qty_invoices from t_historic_drop_size where route_id = 'R7D' order by month_"))
        ' The good package now carries 99, and sending it again updates month 2 in place rather
        ' than adding a row.
        Enviar(ds)
        Assert.Equal("2 1500.5 99|3 800 5", Lista("select month_ || ' ' || cast(amount as double) || ' ' || qty_invoices from t_historic_drop_size where route_id = 'R7D' order by month_"))
    End Sub

    <Fact>
    Public Sub BitacoraClaveYReportes()
        Borrar("route_id = 'R7L'", "t_log_hh", "t_report")
        ' U7L starts with password "vieja", so the package's password log must change it.
        Sql("delete from t_password_log where owner_user_id = 'U7L'", "delete from t_user where user_id = 'U7L'", "insert into t_user (user_id, password) values ('U7L', 'vieja')")
        Dim ds As DataSet = NuevoPaquete("R7L", "log")
        ' C7L1 has no supervisor but has a start time and position; C7L2 has only a supervisor.
        Tabla(ds, "t_log_hh", "route_id, card_code, supervisor_id, start_date:d, longitude:n, latitude:n, system_company_id, card_name, address, event_id, event_description, route_description, slp_code, slp_name, supervisor_name, route_kind_id, route_channel_id, end_date:d, route_date:d, key1, key2, key3, key4, date_key1:d",
              {"R7L", "C7L1", Nothing, #3/1/2024 8:00#, -90.5123, 14.6234}, {"R7L", "C7L2", "S1"})
        Tabla(ds, "t_password_log", "DOC_ENTRY:n, SYSTEM_COMPANY_ID, LOGIN_USER_ID, OWNER_USER_ID, DATE_TIME:d, OLD_PASSWORD, NEW_PASSWORD", {1, "EMP1", "U7L", "U7L", #3/1/2024 11:00#, "vieja", "nueva"})
        Tabla(ds, "t_report", "route_id, system_company_id, series, serie_type, doc_num:n, total:n, nit_emisor, type, slp_code, titulo1, titulo2, titulo3, titulo4, titulo5, titulo6, telefono, nombre_serie, resolucion, rango_resolucion, doc_date:d, initial_doc_num:n, final_doc_num:n, total_docs:n, subtotal:n, total_gravado:n, total_excento:n, total_no_sujeto:n, total_devolucion:n, total_credito:n, total_contado:n",
              {"R7L", "EMP1", "S7L", "Z", 7701, 100}, {"R7L", "EMP1", "S7L", "Z", 7702, Nothing, "123"})
        Enviar(ds)

        ' The null supervisor of C7L1 reads back as "-". C7L2's null start date and longitude
        ' leave two trailing spaces.
        Assert.Equal("C7L1 - 2024-03-01 08:00:00 -90.5123|C7L2 S1  ", Lista("select card_code || ' ' || supervisor_id || ' ' || start_date || ' ' || cast(longitude as double) from t_log_hh where route_id = 'R7L' order by 1"))
        Assert.Equal("nueva", Lista("select password from t_user where user_id = 'U7L'"))
        Assert.Equal("vieja nueva", Lista("select old_password || ' ' || new_password from t_password_log where owner_user_id = 'U7L'"))
        ' In the same way, the missing nit_emisor of 7701 reads back as "-". The null total of
        ' 7702 reads back as empty, leaving a trailing space.
        Assert.Equal("7701 - 100|7702 123 ", Lista("select doc_num || ' ' || nit_emisor || ' ' || cast(total as double) from t_report where route_id = 'R7L' order by doc_num"))

        ' A log row that the database refuses rolls the whole log back.
        Errado(ConFila(ds, "t_log_hh", "route_id", "R7L", "card_code", "C7L3", "system_company_id", EmpresaLarga))
        ' The counts are the same as before the bad log: 2 log rows and 1 password row.
        Assert.Equal("2", Lista("select count(*) from t_log_hh where route_id = 'R7L'"))
        Assert.Equal("1", Lista("select count(*) from t_password_log where owner_user_id = 'U7L'"))
    End Sub

    <Fact>
    Public Sub EncuestasDeUnaRuta()
        Borrar("route_id = 'R7S'", "t_survey_result")
        Dim ds As DataSet = NuevoPaquete("R7S", "survey_result")
        Tabla(ds, "t_survey_result", "survey_id, question_id, answer, date_:d", {"E1", "Q1", "Si", #3/1/2024 10:00#}, {"E1", "Q2", "Muy bueno"})
        Enviar(ds)

        ' sale_employee_id VR7S comes from t_route, not from the answers. Ordering by doc_entry
        ' follows the order in which the sequence numbered the rows.
        Assert.Equal("VR7S Q1 Si 2024-03-01 10:00:00|VR7S Q2 Muy bueno ", Lista("select sale_employee_id || ' ' || question_id || ' ' || answer || ' ' || date_ from t_survey_result where route_id = 'R7S' order by doc_entry"))
    End Sub

    ' A mistake in each set: its rows are rolled back, its message raised, the package goes to errors.
    <Fact>
    Public Sub ErroresDeshacenCadaSet()
        Sql("delete from t_user where user_id = 'U7E'", "insert into t_user (user_id, password) values ('U7E', 'vieja')")
        ' Four sets in one package, each given one mistake below, so each must fail on its own and
        ' raise its own message.
        Dim ds As DataSet = NuevoPaquete("R7E", "customers", "inventory_task", "log", "survey_result")
        ' The display row has no customer_id.
        Tabla(ds, "t_display_adversiting", "route_id, date_:d, system_company_id, customer_id, day_2, week, status_2, slp_code", {"R7E"})
        ' The 300-character comment is meant to be refused by the database.
        Tabla(ds, "T_CONTACT_UPDATES", "CONTACT_ID, CUSTOMER_ID, NAME, COMMENTS", {"K1", "C7E1", New String("x"c, 300)})
        ' A text doc_entry is sent where the inventory set writes a number.
        Tabla(ds, "t_inventory_list", "doc_entry", {"X1"})
        ' The second password row has no DOC_ENTRY, so the first change, to "nueva", must be
        ' undone with it.
        Tabla(ds, "t_password_log", "DOC_ENTRY:n, OWNER_USER_ID, NEW_PASSWORD, DATE_TIME:d, SYSTEM_COMPANY_ID, LOGIN_USER_ID, OLD_PASSWORD", {1, "U7E", "nueva", #3/1/2024#}, {Nothing, "U7E", "otra"})
        ' comentario is not a column of T_SURVEY_RESULT, so the insert fails.
        Tabla(ds, "t_survey_result", "survey_id, comentario", {"E9", "x"})
        Dim bandeja As String = NuevaBandeja()
        Dim texto As String = String.Join(" | ", Procesar(bandeja, Paquete(ds, bandeja & "processing/", "R7E.zip")))

        ' The "E " prefix shows that each message came through ErrorFile, and the file name opens
        ' each one.
        For Each m In {"al sincronizar informacion de clientes", "al sincronizar Tareas de Inventario", "al sincronizar Bitacora", "al enviar encuestas"}
            Assert.Contains("E R7E.zip Error " & m, texto)
        Next
        Assert.True(File.Exists(bandeja & "errors/R7E.zip"), texto)
        Assert.Equal("0", Lista("select count(*) from t_display_adversiting where route_id = 'R7E'"))
        ' The password is still "vieja", so the log set rolled back the valid first row too.
        Assert.Equal("vieja", Lista("select password from t_user where user_id = 'U7E'"))

        ' A preset without a set name stops the sets after it and sends the package to errors.
        Errado(NuevoPaquete("R7E", Nothing, "survey_result"))
    End Sub

End Class

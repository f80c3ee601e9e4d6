Imports C1.C1Zip
Imports Cytenor.Application.eSFA.Data
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Servicios
    ''' <summary>
    ''' Writes inventory data from a received DataSet into the database, one SQL statement per row,
    ''' in four stages: inventory lists with their details and series, promotional inventories, task
    ''' completion updates, and customer POP items with consignments. Each stage runs in its own
    ''' transaction from the inherited Manager. It commits only when SaveTempFile returns True.
    ''' Failures are reported through OcurrioUnError and the ByRef error flag.
    ''' </summary>
    Public Class InventarioServicio
        Inherits Util.Common

        ''' <summary>
        ''' Hands the file and the database manager to the Util.Common base, then keeps tpath in the
        ''' inherited TempPath member. The stages below use Manager, FileInfo, FormatD,
        ''' RemoveDtFromDs and SaveTempFile from that base.
        ''' </summary>
        Sub New(fileInfo As FileInfo, manager As Cytenor.Application.eSFA.Data.DBManager, tpath As String)
            MyBase.New(fileInfo, manager)
            Me.TempPath = tpath
        End Sub

        ''' <summary>
        ''' Turns a device key into text that works both as a SQL numeric literal and inside a
        ''' DataTable.Select filter. Convert.ToDecimal and ToString both use the invariant culture,
        ''' so the decimal separator is always a dot whatever the machine culture is. For example,
        ''' the string "7" gives "7", a Double 12.5 gives "12.5", and Nothing gives "0". A DBNull
        ''' value throws InvalidCastException, which the calling stage's outer handler turns into a
        ''' rollback.
        ''' </summary>
        Private Shared Function ToNumericLiteral(ByVal value As Object) As String
            Return Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End Function
#Region "INVENTARIO"

        ''' <summary>
        ''' Builds the INSERT for one t_inventory_list header. It has 21 columns, and the values
        ''' must stay in the same order as the column list. docEntry is the new server key, and
        ''' docEntryHh is the key the row carried in its own doc_entry column.
        ''' </summary>
        Private Function GetTInventoryListSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow,
                                                 ByVal docEntry As String, ByVal docEntryHh As String) As String
            ' The caller passes one StringBuilder for every statement in a stage. Clearing it
            ' first keeps text from the previous statement out of this one. ToString copies the
            ' text, so the returned SQL stays valid after the builder is reused.
            builder.Length = 0
            builder.Append(" insert into t_inventory_list (")
            builder.Append(" doc_entry" &                           '1
                           " , system_company_id" &                 '2
                           " , doc_num" &                           '3
                           " , doc_type" &                          '4
                           " , canceled" &                          '5
                           " , printed" &                           '6
                           " , date_" &                             '7
                           " , user_id" &                           '8
                           " , user_name" &                         '9
                           " , serie_id" &                          '10
                           " , serie_type" &                        '11
                           " , update_date" &                       '12
                           " , cancel_date" &                       '13
                           " , warehouse_id" &                      '14
                           " , location_id" &                       '15
                           " , route_id" &                          '16
                           " , sync" &
                           " , type_document" &
                           " , doc_entry_hh" &
                           " , times_printed" &
                           " , esfa_status" &
                           " ) ")
            builder.Append(" values (")
            ' doc_entry comes from the sequence value the caller fetched, not from the row. The
            ' row's own doc_entry is written further down as doc_entry_hh.
            builder.Append(docEntry)                                                                                                    '1
            builder.Append(", ")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))                                      '2
            builder.Append(", ")
            builder.Append(FormatD((row("doc_num")), Util.Common.Format.Numeric, "NULL"))                                               '3
            builder.Append(", ")
            builder.Append(FormatD((row("doc_type")), Util.Common.Format.String, "NULL"))                                               '4
            builder.Append(", ")
            ' The third FormatD argument differs by column here. It is "'N'" for canceled and
            ' printed, "'NA'" for the user columns, "'0'" for location_id, "'6'" for type_document
            ' and "0" for times_printed, where other columns pass "NULL".
            builder.Append(FormatD((row("canceled")), Util.Common.Format.String, "'N'"))                                                '5
            builder.Append(", ")
            builder.Append(FormatD((row("printed")), Util.Common.Format.String, "'N'"))                                                 '6
            builder.Append(", ")
            builder.Append(FormatD((row("date_")), Util.Common.Format.Date, "NULL"))                                                    '7
            builder.Append(", ")
            builder.Append(FormatD((row("user_id")), Util.Common.Format.String, "'NA'"))                                                '8
            builder.Append(", ")
            builder.Append(FormatD((row("user_name")), Util.Common.Format.String, "'NA'"))                                              '9
            builder.Append(", ")
            builder.Append(FormatD((row("serie_id")), Util.Common.Format.String, "NULL"))                                               '10
            builder.Append(", ")
            builder.Append(FormatD((row("serie_type")), Util.Common.Format.String, "NULL"))                                             '11
            builder.Append(", ")
            builder.Append(FormatD((row("update_date")), Util.Common.Format.Date, "NULL"))                                              '12
            builder.Append(", ")
            builder.Append(FormatD((row("cancel_date")), Util.Common.Format.Date, "NULL"))                                              '13
            builder.Append(", ")
            builder.Append(FormatD((row("warehouse_id")), Util.Common.Format.String, "NULL"))                                           '14
            builder.Append(", ")
            builder.Append(FormatD((row("location_id")), Util.Common.Format.String, "'0'"))                                             '15
            builder.Append(", ")
            builder.Append(FormatD((row("route_id")), Util.Common.Format.String, "NULL"))                                               '16
            builder.Append(", ")
            builder.Append(FormatD((row("sync")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("type_document")), Util.Common.Format.String, "'6'"))
            builder.Append(", ")
            ' Appended as given. The caller has already made it an invariant numeric literal
            ' through ToNumericLiteral.
            builder.Append(docEntryHh)
            builder.Append(", ")
            builder.Append(FormatD((row("times_printed")), Util.Common.Format.Numeric, "0"))
            builder.Append(",")
            ' esfa_status is always written as the literal '0'. No column of the row is read for
            ' it.
            builder.Append("'0'")
            builder.Append("  )")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Builds the INSERT for one t_inventory_list_detail line linked to the new header key.
        ''' Thirteen columns are always present. Up to seven more are added only when the source
        ''' table has them.
        ''' </summary>
        Private Function GetTInventoryListDetailSql(ByVal builder As System.Text.StringBuilder,
                                                 ByVal docEntry As String, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append("insert into t_inventory_list_detail (")
            builder.Append(" system_company_id" &               '1
                            ", doc_entry" &                     '2
                            ", item_id" &                       '3
                            ", state" &                         '4
                            ", item_desc" &
                            ", id_family" &
                            ", dsc_family" &
                            ", id_flavor" &
                            ", dsc_flavor" &
                            ", id_brand" &
                            ", dsc_brand" &
                            ", qty_product" &
                            ", stock_um "
            )
            ' Each optional column is tested by name on the row's DataTable. The same seven tests
            ' are repeated in the same order when the values are appended, which keeps both lists
            ' aligned. For example, if a table has only sold_qty and erp, the statement gets 15
            ' columns and 15 values.
            If row.Table.Columns.Contains("diff_bo_hh") Then
                builder.Append(",diff_bo_hh")
            End If
            If row.Table.Columns.Contains("diff_hh_cnt") Then
                builder.Append(",diff_hh_cnt")
            End If
            If row.Table.Columns.Contains("sold_qty") Then
                builder.Append(",sold_qty")
            End If
            If row.Table.Columns.Contains("bonified_qty") Then
                builder.Append(",bonified_qty")
            End If

            If row.Table.Columns.Contains("difference") Then
                builder.Append(",DIFFERENCE")
            End If
            If row.Table.Columns.Contains("collect_value") Then
                builder.Append(",COLLECT_VALUE")
            End If
            If row.Table.Columns.Contains("erp") Then
                builder.Append(",ERP")
            End If

            ' The first value is system_company_id, not doc_entry, because this column list starts
            ' with system_company_id.
            builder.Append(") values (   ")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))    '1
            builder.Append(", ")
            builder.Append(docEntry)                                                                  '2
            builder.Append(", ")
            builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))              '3
            builder.Append(", ")
            builder.Append(FormatD((row("state")), Util.Common.Format.String, "NULL"))                '4
            builder.Append(", ")
            builder.Append(FormatD((row("item_desc")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("id_family")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("dsc_family")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("id_flavor")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("dsc_flavor")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("id_brand")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("dsc_brand")), Util.Common.Format.String, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("qty_product")), Util.Common.Format.Numeric, "NULL"))
            builder.Append(", ")
            builder.Append(FormatD((row("stock_um")), Util.Common.Format.String, "NULL"))
            ' Same checks and order as in the column list. Each present optional column adds a
            ' comma and its numeric value, passing 0 as the third FormatD argument.
            If row.Table.Columns.Contains("diff_bo_hh") Then
                builder.Append(", ")
                builder.Append(FormatD((row("diff_bo_hh")), Util.Common.Format.Numeric, 0))
            End If
            If row.Table.Columns.Contains("diff_hh_cnt") Then
                builder.Append(", ")
                builder.Append(FormatD((row("diff_hh_cnt")), Util.Common.Format.Numeric, 0))
            End If

            If row.Table.Columns.Contains("sold_qty") Then
                builder.Append(", ")
                builder.Append(FormatD((row("sold_qty")), Util.Common.Format.Numeric, 0))
            End If
            If row.Table.Columns.Contains("bonified_qty") Then
                builder.Append(", ")
                builder.Append(FormatD((row("bonified_qty")), Util.Common.Format.Numeric, 0))
            End If
            If row.Table.Columns.Contains("difference") Then
                builder.Append(", ")
                builder.Append(FormatD((row("difference")), Util.Common.Format.Numeric, 0))
            End If
            If row.Table.Columns.Contains("collect_value") Then
                builder.Append(", ")
                builder.Append(FormatD((row("collect_value")), Util.Common.Format.Numeric, 0))
            End If
            If row.Table.Columns.Contains("erp") Then
                builder.Append(", ")
                builder.Append(FormatD((row("erp")), Util.Common.Format.Numeric, 0))
            End If

            builder.Append(")")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Builds the INSERT for one serial-number row of an inventory list, using the new header
        ''' key as doc_entry.
        ''' </summary>
        Private Function GetTInvTaskSerieXRowSql(ByVal builder As System.Text.StringBuilder,
                                                 ByVal docEntry As String, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append("insert into T_INVTASK_SERIE_X_ROW (")
            builder.Append(" doc_entry" &           '1
                           ", system_company_id" &         '2
                           ", line_num" &         '3
                           ", serie_num" &               '4
                           ", item_id" &          '5
                           ") values (   ")
            builder.Append(docEntry)                                                             '1
            builder.Append(", ")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))              '2
            builder.Append(", ")
            builder.Append(FormatD((row("line_num")), Util.Common.Format.Numeric, "NULL"))              '3
            builder.Append(", ")
            builder.Append(FormatD((row("serie_num")), Util.Common.Format.String, "NULL"))         '4
            builder.Append(", ")
            builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))             '5
            builder.Append(")")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Copies every t_inventory_list row to the database as a header, followed by its detail
        ''' lines and, if the table exists, its series rows. All of this runs in one transaction.
        ''' Any failure rolls the whole stage back and sets blnErrorInFile. The flag is only ever
        ''' set to True, never cleared.
        ''' </summary>
        Private Sub SendInventoryList(invTsk As DataSet, ByRef blnErrorInFile As Boolean)
            Dim tran As Integer
            Dim sql As String = ""
            Dim sb As New Text.StringBuilder

            'Iniciando transaccion
            Try
                ' The Integer returned by Begin identifies the transaction for every
                ' ExecuteNonQuery, Commit and Rollback call in this method. If Begin fails, the
                ' method reports the error and returns before touching any table.
                tran = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar informacion de tareas de inventario ")
                Exit Sub
            End Try


            ' The outer handler covers the inserts, the table removal and the save. Any exception
            ' there ends in a rollback and a message that includes the last SQL text built.
            Try


                ' An absent table or an empty one skips the inserts. The stage still goes on to
                ' remove the tables, save, and commit an empty transaction.
                If Not invTsk.Tables("t_inventory_list") Is Nothing Then
                    If invTsk.Tables("t_inventory_list").Rows.Count > 0 Then

                        'INSERTS
                        Try
                            For Each rowInvList As DataRow In invTsk.Tables("t_inventory_list").Rows
                                Try
                                    ' A new server key is taken per header before its rows are
                                    ' inserted, so every detail and series row of that header
                                    ' shares the same new key.
                                    Dim invListDocEntry As String = Manager.GetSequenceValue("s_inventory_list")
                                    ' The row's own doc_entry is needed twice: as the doc_entry_hh
                                    ' column value and as the filter that finds this header's
                                    ' children in the other tables.
                                    Dim invListDocEntryHh As String = ToNumericLiteral(rowInvList("doc_entry"))
                                    sql = GetTInventoryListSql(sb, rowInvList, invListDocEntry, invListDocEntryHh)
                                    ' The header is inserted before its children, so each child's
                                    ' doc_entry already refers to an inserted header within the
                                    ' transaction.
                                    Manager.ExecuteNonQuery(sql, tran)

                                    Dim rowInvDetail As DataRow
                                    ' Holds the item_id of the previous detail row. It starts
                                    ' empty, so the first row is always inserted unless its
                                    ' item_id text is also empty.
                                    Dim strActualItem = ""
                                    ' Finds the detail rows whose doc_entry equals the header's
                                    ' device key, for example "doc_entry = 12". The detail table
                                    ' must exist whenever headers exist, because it is read
                                    ' without a presence check.
                                    For Each rowInvDetail In invTsk.Tables("t_inventory_list_detail").Select(" doc_entry = " & invListDocEntryHh)
                                        ' Only a repeat of the immediately preceding item_id is
                                        ' skipped. Items A, A, B, A produce inserts for A, B and
                                        ' A.
                                        If strActualItem <> rowInvDetail("item_id").ToString() Then
                                            sql = GetTInventoryListDetailSql(sb, invListDocEntry, rowInvDetail)
                                            Manager.ExecuteNonQuery(sql, tran)
                                        End If
                                        strActualItem = rowInvDetail("item_id").ToString()
                                    Next
                                    ' The series table is optional and is checked with Contains
                                    ' before its rows are read.
                                    If invTsk.Tables.Contains("t_invtask_series_x_item") Then
                                        For Each rowSerie As DataRow In invTsk.Tables("t_invtask_series_x_item").Select(" doc_entry = " & invListDocEntryHh)
                                            sql = GetTInvTaskSerieXRowSql(sb, invListDocEntry, rowSerie)
                                            Manager.ExecuteNonQuery(sql, tran)
                                        Next
                                    End If
                                Catch ex As Exception
                                    ' Re-raising sends the error to the outer handler. That
                                    ' handler rolls back the whole stage, not just this header.
                                    Throw
                                End Try
                            Next
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                End If

                'Eliminando de tablas temporales
                RemoveDtFromDs(invTsk, "t_inventory_list")
                ' The three processed tables are passed to RemoveDtFromDs before SaveTempFile
                ' runs. The series table is included even when it was never read.
                RemoveDtFromDs(invTsk, "t_inventory_list_detail")
                RemoveDtFromDs(invTsk, "t_invtask_series_x_item")

                ' The save result decides the outcome. True commits every insert of this stage.
                ' False rolls them back and reports an error even though all the SQL ran.
                If SaveTempFile(invTsk) Then
                    Manager.Transaction.Commit(tran)
                Else

                    Manager.Transaction.Rollback(tran)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar informacion de tareas de inventario ")
                End If

            Catch ex As Exception
                ' sql still holds the last statement built, so the message shows the statement
                ' that was being run when the failure happened.
                Manager.Transaction.Rollback(tran)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Tareas de Inventario: " & sql & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Builds the INSERT for one t_inventory_promotional_detail line, with 11 columns in the
        ''' listed order, linked to the new promotional header key.
        ''' </summary>
        Private Function GetTInventoryPromoDetSql(ByVal builder As System.Text.StringBuilder, ByVal docEntry As String, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append("INSERT INTO t_inventory_promotional_detail ")
            builder.Append("( ")
            builder.Append("   system_company_id, ")    '1
            builder.Append("   doc_entry, ")            '2
            builder.Append("   item_id, ")              '3
            builder.Append("   item_dsc, ")             '4
            builder.Append("   id_family, ")            '5
            builder.Append("   dsc_family, ")           '6
            builder.Append("   id_flavor, ")            '7
            builder.Append("   dsc_flavor, ")           '8
            builder.Append("   id_brand, ")             '9
            builder.Append("   dsc_brand, ")            '10
            builder.Append("   qty ")                   '11
            builder.Append(") ")
            builder.Append("VALUES (")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))   '1
            builder.Append(",")
            builder.Append(docEntry)                                                                 '2
            builder.Append(",")
            builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))             '3
            builder.Append(",")
            builder.Append(FormatD((row("item_dsc")), Util.Common.Format.String, "NULL"))            '4
            builder.Append(",")
            builder.Append(FormatD((row("id_family")), Util.Common.Format.String, "NULL"))           '5
            builder.Append(",")
            builder.Append(FormatD((row("dsc_family")), Util.Common.Format.String, "NULL"))          '6
            builder.Append(",")
            builder.Append(FormatD((row("id_flavor")), Util.Common.Format.String, "NULL"))           '7
            builder.Append(",")
            builder.Append(FormatD((row("dsc_flavor")), Util.Common.Format.String, "NULL"))          '8
            builder.Append(",")
            builder.Append(FormatD((row("id_brand")), Util.Common.Format.String, "NULL"))            '9
            builder.Append(",")
            builder.Append(FormatD((row("dsc_brand")), Util.Common.Format.String, "NULL"))           '10
            builder.Append(",")
            builder.Append(FormatD((row("qty")), Util.Common.Format.Numeric, "NULL"))                '11
            builder.Append(")")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Copies promotional inventory headers and their detail lines in one transaction. It
        ''' follows the same begin, insert, remove, save, then commit-or-rollback order as the
        ''' inventory list stage. Unlike that stage, it does not skip repeated items. Its error
        ''' messages carry the exception text but not the SQL.
        ''' </summary>
        Private Sub SendInventoryPromotional(invPromo As DataSet, ByRef blnErrorInFile As Boolean)
            Dim tran As Integer
            Dim sb As New Text.StringBuilder

            'Iniciando transaccion
            Try
                tran = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar inventario promocional: " & ex.Message)
                Exit Sub
            End Try

            Try
                'REVISANDO SI HAY QUE COPIAR
                If Not invPromo.Tables("t_inventory_promotional") Is Nothing Then
                    If invPromo.Tables("t_inventory_promotional").Rows.Count > 0 Then
                        Try

                            For Each rowInvPromo As DataRow In invPromo.Tables("t_inventory_promotional").Rows
                                ' Each promotional header gets its own new server key from the
                                ' sequence. Its detail lines are inserted under that key.
                                Dim docEntry = Manager.GetSequenceValue("s_inventory_promotional")  'Obteniendo correlativo
                                Dim docEntryHh As String = ToNumericLiteral(rowInvPromo("doc_entry"))

                                ' The header goes in first, carrying both the new key and the
                                ' device key.
                                Manager.ExecuteNonQuery(GetTIventoryPromoSql(sb, rowInvPromo, docEntry, docEntryHh), tran) 'Cabecera

                                ' Detail lines are matched by the device key. The detail table is
                                ' read without a presence check, so it must exist whenever headers
                                ' exist.
                                For Each invPromoDetail As DataRow In invPromo.Tables("t_inventory_promotional_detail").Select(" doc_entry =" & docEntryHh)
                                    Manager.ExecuteNonQuery(GetTInventoryPromoDetSql(sb, docEntry, invPromoDetail), tran)
                                Next


                            Next
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                End If

                'Eliminando de tablas temporales
                RemoveDtFromDs(invPromo, "t_inventory_promotional")
                RemoveDtFromDs(invPromo, "t_inventory_promotional_detail")

                ' A failed save rolls back all promotional inserts and sets the error flag.
                If SaveTempFile(invPromo) Then
                    Manager.Transaction.Commit(tran)
                Else
                    Manager.Transaction.Rollback(tran)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar inventario promocional")
                End If
            Catch ex As Exception
                Manager.Transaction.Rollback(tran)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar inventario promocional: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Builds the INSERT for one t_inventory_promotional header with 16 columns. The last three
        ''' values are fixed or come from the parameters, not from the row.
        ''' </summary>
        Private Function GetTIventoryPromoSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal docEntry As String, ByVal docEntryHh As String) As String
            builder.Length = 0
            builder.Append("INSERT INTO t_inventory_promotional ")
            builder.Append("( ")
            builder.Append("doc_entry, ")                   '1
            builder.Append("system_company_id, ")           '2
            builder.Append("route_id, ")                    '3
            builder.Append("customer_id, ")                 '4
            builder.Append("canceled, ")                    '5
            builder.Append("printed, ")                     '6
            builder.Append("date_, ")                       '7
            builder.Append("user_id, ")                     '8
            builder.Append("user_name, ")                   '9
            builder.Append("update_date, ")                '10
            builder.Append("canceled_date, ")              '11
            builder.Append("warehouse_id, ")                '12
            builder.Append("location_id, ")                 '13
            builder.Append("sync, ")                        '14
            builder.Append("esfa_status, ")                 '15
            builder.Append("doc_entry_hh ")                 '16
            builder.Append(") ")
            builder.Append("VALUES ( ")
            builder.Append(docEntry)                                                                             '1
            builder.Append(",")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))               '2
            builder.Append(",")
            builder.Append(FormatD((row("route_id")), Util.Common.Format.String, "NULL"))                        '3
            builder.Append(",")
            builder.Append(FormatD((row("customer_id")), Util.Common.Format.String, "NULL"))                     '4
            builder.Append(",")
            builder.Append(FormatD((row("canceled")), Util.Common.Format.String, "NULL"))                        '5
            builder.Append(",")
            builder.Append(FormatD((row("printed")), Util.Common.Format.String, "NULL"))                         '6
            builder.Append(",")
            builder.Append(FormatD((row("date_")), Util.Common.Format.Date, "NULL"))                             '7
            builder.Append(",")
            builder.Append(FormatD((row("user_id")), Util.Common.Format.String, "NULL"))                         '8
            builder.Append(",")
            builder.Append(FormatD((row("user_name")), Util.Common.Format.String, "NULL"))                       '9
            builder.Append(",")
            builder.Append(FormatD((row("update_date")), Util.Common.Format.Date, "NULL"))                       '10
            builder.Append(",")
            builder.Append(FormatD((row("canceled_date")), Util.Common.Format.Date, "NULL"))                     '11
            builder.Append(",")
            builder.Append(FormatD((row("warehouse_id")), Util.Common.Format.String, "NULL"))                    '12
            builder.Append(",")
            builder.Append(FormatD((row("location_id")), Util.Common.Format.String, "NULL"))                     '13
            builder.Append(",")                                                                                     '14
            ' sync is always 'Y' and esfa_status is always '0' for promotional headers, whatever
            ' the row holds.
            builder.Append("'Y'")                                                                                   '14
            builder.Append(",")                                                                                     '15
            builder.Append("'0'")                                                                                   '15
            builder.Append(",")                                                                                     '16
            builder.Append(docEntryHh)                                                                              '16

            builder.Append(") ")
            Return builder.ToString()
        End Function

#End Region

#Region " TAREAS DE INVENTARIO "

        ''' <summary>
        ''' Builds an UPDATE that sets done on the t_inventory_task rows matching the row's date,
        ''' company and route. The #DATE_TO_STRING# and #DATE_TO_STRING_FORMAT# tokens are not
        ''' replaced here. The returned text contains them exactly as written.
        ''' </summary>
        Private Function GetInventoryTaskSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append("UPDATE t_inventory_task ")                                                       '1
            builder.Append("SET done = ")
            ' done is the only column changed. Every other row value is used only to find the
            ' target.
            builder.Append(FormatD((row("done")), Util.Common.Format.String, "NULL"))                          '1

            ' The task's day is compared as text on both sides.
            builder.Append(" WHERE #DATE_TO_STRING#(date_,#DATE_TO_STRING_FORMAT#) = #DATE_TO_STRING#(")
            builder.Append(FormatD((row("date_")), Util.Common.Format.Date, "NULL"))                           '2
            builder.Append(",#DATE_TO_STRING_FORMAT#)")
            ' Because the filter has only these three conditions, one source row can update
            ' several tasks that share day, company and route, or none at all.
            builder.Append(" AND system_company_id = ")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))             '3
            builder.Append(" AND route_id = ")
            builder.Append(FormatD((row("route_id")), Util.Common.Format.String, "NULL"))                      '4
            Return builder.ToString()
        End Function
        ''' <summary>
        ''' Applies the done flag of every t_inventory_task row as an UPDATE in one transaction. It
        ''' then removes that table and saves. It commits only if the save succeeds.
        ''' </summary>
        Private Sub SendInventoryTask(invTsk As DataSet, ByRef blnErrorInFile As Boolean)
            Dim tran As Integer
            Dim sql As String = ""
            Dim sb As New Text.StringBuilder

            'Iniciando transaccion
            Try
                tran = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Tareas de Inventario: " & ex.Message)
                Exit Sub
            End Try

            Try


                If Not invTsk.Tables("t_inventory_task") Is Nothing Then
                    If invTsk.Tables("t_inventory_task").Rows.Count > 0 Then

                        'UPDATES DE T_INVENTORY_TASK
                        Try
                            ' Rows are updated in table order. The first failure leaves the loop,
                            ' and the outer handler rolls back the updates already run.
                            For Each row As DataRow In invTsk.Tables("t_inventory_task").Rows
                                sql = GetInventoryTaskSql(sb, row)
                                Manager.ExecuteNonQuery(sql, tran)
                            Next
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                End If



                'Eliminando de tablas temporales
                RemoveDtFromDs(invTsk, "t_inventory_task")

                ' The commit depends only on SaveTempFile. An UPDATE that matched no task does not
                ' stop the commit.
                If SaveTempFile(invTsk) Then
                    Manager.Transaction.Commit(tran)
                Else
                    Manager.Transaction.Rollback(tran)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Tareas de Inventario")
                End If
            Catch ex As Exception
                Manager.Transaction.Rollback(tran)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Tareas de Inventario: " & ex.Message)
            End Try

        End Sub


        ''' <summary>
        ''' Builds the INSERT for one t_customer_consignment header with 25 columns. route_id is
        ''' taken from the idRuta parameter instead of the row. esfa_status is read from the row,
        ''' unlike the inventory headers.
        ''' </summary>
        Private Function GetCustomerConsignmentSql(ByVal sb As System.Text.StringBuilder, ByVal fila As DataRow, ByVal idRuta As String, ByVal docEntry As String) As String
            sb.Length = 0
            sb.Append("  insert into t_customer_consignment (")
            sb.Append("  doc_entry")                    '1
            sb.Append("  ,system_company_id")           '2
            sb.Append("  ,doc_num")                     '3
            sb.Append("  ,canceled")                    '4
            sb.Append("  ,printed")                     '5
            sb.Append("  ,doc_date")                    '6
            sb.Append("  ,doc_due_date")                '7
            sb.Append("  ,card_code")                   '8
            sb.Append("  ,card_name")                   '9
            sb.Append("  ,address")                     '10
            sb.Append("  ,doc_total")                   '11
            sb.Append("  ,series")                      '12
            sb.Append("  ,serie_type")                  '13
            sb.Append("  ,ref1")                        '14
            sb.Append("  ,ref2")                        '15
            sb.Append("  ,slp_code")                    '16
            sb.Append("  ,vat_sum")                     '17
            sb.Append("  ,disc_sum")                    '18
            sb.Append("  ,disc_sum_fc")                 '19
            sb.Append("  ,create_date")                 '20
            sb.Append("  ,nit")                         '21
            sb.Append("  ,target_doc_num")              '22
            sb.Append("  ,target_series")               '23
            sb.Append("  ,route_id")
            sb.Append("  ,esfa_status")                 '24
            sb.Append("  ) ")
            sb.Append("  values (  ")
            sb.Append(docEntry)                                                                             '1
            sb.Append("  ,")
            sb.Append(FormatD((fila("system_company_id")), Util.Common.Format.String, "NULL"))             'compañía                 '2
            sb.Append("  ,")
            sb.Append(FormatD((fila("doc_num")), Util.Common.Format.Numeric, "NULL"))                       '3
            sb.Append("  ,")
            sb.Append(FormatD((fila("canceled")), Util.Common.Format.String, "NULL"))                       '4
            sb.Append("  ,")
            sb.Append(FormatD((fila("printed")), Util.Common.Format.String, "NULL"))                        '5
            sb.Append("  ,")
            sb.Append(FormatD((fila("doc_date")), Util.Common.Format.Date, "NULL"))                         '6
            sb.Append("  ,")
            sb.Append(FormatD((fila("doc_due_date")), Util.Common.Format.Date, "NULL"))                     '7
            sb.Append("  ,")
            sb.Append(FormatD((fila("card_code")), Util.Common.Format.String, "NULL"))                      '8
            sb.Append("  ,")
            sb.Append(FormatD((fila("card_name")), Util.Common.Format.String, "NULL"))                      '9
            sb.Append("  ,")
            sb.Append(FormatD((fila("address")), Util.Common.Format.String, "NULL"))                        '10
            sb.Append("  ,")
            sb.Append(FormatD((fila("doc_total")), Util.Common.Format.Numeric, "NULL"))                     '11
            sb.Append("  ,")
            sb.Append(FormatD((fila("series")), Util.Common.Format.String, "NULL"))                         '12
            sb.Append("  ,")
            sb.Append(FormatD((fila("serie_type")), Util.Common.Format.String, "NULL"))                     '13
            sb.Append("  ,")
            sb.Append(FormatD((fila("ref1")), Util.Common.Format.String, "NULL"))                           '14
            sb.Append("  ,")
            sb.Append(FormatD((fila("ref2")), Util.Common.Format.String, "NULL"))                           '15
            sb.Append("  ,")
            sb.Append(FormatD((fila("slp_code")), Util.Common.Format.String, "NULL"))                       '16
            sb.Append("  ,")
            sb.Append(FormatD((fila("vat_sum")), Util.Common.Format.Numeric, "NULL"))                       '17
            sb.Append("  ,")
            sb.Append(FormatD((fila("disc_sum")), Util.Common.Format.Numeric, "NULL"))                      '18
            sb.Append("  ,")
            sb.Append(FormatD((fila("disc_sum_fc")), Util.Common.Format.Numeric, "NULL"))                   '19
            sb.Append("  ,")
            sb.Append(FormatD((fila("create_date")), Util.Common.Format.Date, "NULL"))                      '20
            sb.Append("  ,")
            sb.Append(FormatD((fila("nit")), Util.Common.Format.String, "NULL"))                            '21
            sb.Append("  ,")
            sb.Append(FormatD((fila("target_doc_num")), Util.Common.Format.Numeric, "NULL"))                '22
            sb.Append("  ,")
            sb.Append(FormatD((fila("target_series")), Util.Common.Format.String, "NULL"))                  '23
            sb.Append("  , '")
            ' Nothing becomes an empty string, and each single quote is doubled so the route stays
            ' one SQL string literal. For example, A'B is written as 'A''B'.
            sb.Append(If(idRuta, "").Replace("'", "''"))
            sb.Append("'  ,")
            sb.Append(FormatD((fila("esfa_status")), Util.Common.Format.String, "NULL"))
            sb.Append(" )")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Builds the INSERT for one t_customer_consignment_row line with 23 columns. docEntry is
        ''' the server key of its header, not the line's own doc_entry.
        ''' </summary>
        Private Function GetCustomerConsignmentRowSql(ByVal sb As System.Text.StringBuilder, ByVal fila As DataRow, ByVal docEntry As String) As String
            sb.Length = 0
            sb.Append("  insert into t_customer_consignment_row (")
            sb.Append("system_company_id")         '1
            sb.Append(", doc_entry")               '2
            sb.Append(", line_num")                '3
            sb.Append(", item_code")               '4
            sb.Append(", description")             '5
            sb.Append(", family_id")               '6
            sb.Append(", family_dsc")              '7
            sb.Append(", brand_id")                '8
            sb.Append(", brand_dsc")               '9
            sb.Append(", flavor_id")               '10
            sb.Append(", flavor_dsc")              '11
            sb.Append(", lot_id")                  '12
            sb.Append(", quantity")                '13
            sb.Append(", input_qty")               '14
            sb.Append(", original_qty")            '15
            sb.Append(", price")                   '16
            sb.Append(", currency")                '17
            sb.Append(", line_total")              '18
            sb.Append(", open_sum")                '19
            sb.Append(", disc_prcnt")              '20
            sb.Append(", promotional")             '21
            sb.Append(", selling_um")              '22
            sb.Append(", conversion_factor")
            sb.Append("  ) ")
            sb.Append("  values (  ")
            sb.Append(FormatD((fila("system_company_id")), Util.Common.Format.String, "NULL")) 'compañía        '1
            sb.Append(", ")
            sb.Append(docEntry)                                                               '2
            sb.Append(", ")
            sb.Append(FormatD((fila("line_num")), Util.Common.Format.Numeric, "NULL"))        '3
            sb.Append(", ")
            sb.Append(FormatD((fila("item_code")), Util.Common.Format.String, "NULL"))        '4,
            sb.Append(", ")
            sb.Append(FormatD((fila("description")), Util.Common.Format.String, "NULL"))      '5
            sb.Append(", ")
            sb.Append(FormatD((fila("family_id")), Util.Common.Format.String, "NULL"))
            sb.Append(", ")
            sb.Append(FormatD((fila("family_dsc")), Util.Common.Format.String, "NULL"))      '7
            sb.Append(", ")
            sb.Append(FormatD((fila("brand_id")), Util.Common.Format.String, "NULL"))        '8
            sb.Append(", ")
            sb.Append(FormatD((fila("brand_dsc")), Util.Common.Format.String, "NULL"))       '9
            sb.Append(", ")
            sb.Append(FormatD((fila("flavor_id")), Util.Common.Format.String, "NULL"))       '10
            sb.Append(", ")
            sb.Append(FormatD((fila("flavor_dsc")), Util.Common.Format.String, "NULL"))      '11
            sb.Append(", ")
            sb.Append(FormatD((fila("lot_id")), Util.Common.Format.String, "NULL"))          '12
            sb.Append(", ")
            sb.Append(FormatD((fila("quantity")), Util.Common.Format.Numeric, "NULL"))       '13
            sb.Append(", ")
            sb.Append(FormatD((fila("input_qty")), Util.Common.Format.Numeric, "NULL"))      '14
            sb.Append(", ")
            sb.Append(FormatD((fila("original_qty")), Util.Common.Format.Numeric, "NULL"))   '15
            sb.Append(", ")
            sb.Append(FormatD((fila("price")), Util.Common.Format.Numeric, "NULL"))          '16
            sb.Append(", ")
            sb.Append(FormatD((fila("currency")), Util.Common.Format.String, "NULL"))        '17
            sb.Append(", ")
            sb.Append(FormatD((fila("line_total")), Util.Common.Format.Numeric, "NULL"))     '18
            sb.Append(", ")
            sb.Append(FormatD((fila("open_sum")), Util.Common.Format.Numeric, "NULL"))       '19
            sb.Append(", ")
            sb.Append(FormatD((fila("disc_prcnt")), Util.Common.Format.Numeric, "NULL"))     '20
            sb.Append(", ")
            sb.Append(FormatD((fila("promotional")), Util.Common.Format.String, "NULL"))     '21
            sb.Append(", ")
            sb.Append(FormatD((fila("selling_um")), Util.Common.Format.String, "NULL"))      '22
            sb.Append(", ")
            sb.Append(FormatD((fila("conversion_factor")), Util.Common.Format.Numeric, "NULL"))
            sb.Append("  )")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Returns the SQL for one t_customer_pop row. The mode depends on whether the stodbase
        ''' setting is empty. When it is not empty, the method first inserts the row itself on the
        ''' caller's transaction. It then returns a stored-procedure call for status ENT or DEV, or
        ''' Nothing for any other status. When the setting is empty, it returns a DELETE, an UPDATE
        ''' or an INSERT chosen by status.
        ''' </summary>
        Private Function GetTCustomerPOPSql(ByVal builder As System.Text.StringBuilder, ByVal row As DataRow, ByVal tran As Integer) As String
            ' An absent setting and an empty one both take the second branch. The tran parameter
            ' is used only in this first branch.
            If Not String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("stodbase")) Then
                builder.Length = 0
                builder.Append("INSERT INTO t_customer_pop ")
                builder.Append("( ")
                builder.Append(" operation_id, ")       '1
                builder.Append(" customer_id, ")        '2
                builder.Append(" system_company_id, ")  '2
                builder.Append(" user_id, ")            '3
                builder.Append(" item_id, ")            '4
                builder.Append(" description, ")        '4
                builder.Append(" warehouse_id, ")       '5
                builder.Append(" lot_id, ")             '6
                builder.Append(" status, ")             '7
                builder.Append(" on_hand, ")            '8
                builder.Append(" initial_on_hand, ")
                builder.Append(" initial_date, ")       '9
                builder.Append(" last_date ")           '10
                builder.Append(") ")
                builder.Append("VALUES ( ")
                builder.Append(FormatD((row("operation_id")), Util.Common.Format.String, "NULL"))         '1
                builder.Append(",")
                builder.Append(FormatD((row("customer_id")), Util.Common.Format.String, "NULL"))          '2
                builder.Append(",")
                builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))    '2
                builder.Append(",")
                builder.Append(FormatD((row("user_id")), Util.Common.Format.String, "NULL"))              '3
                builder.Append(",")
                builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))              '4
                builder.Append(",")
                builder.Append(FormatD((row("description")), Util.Common.Format.String, "NULL"))          '5
                builder.Append(",")
                builder.Append(FormatD((row("warehouse_id")), Util.Common.Format.String, "NULL"))         '5
                builder.Append(",")
                builder.Append(FormatD((row("lot_id")), Util.Common.Format.String, "NULL"))               '6
                builder.Append(",")
                builder.Append(FormatD((row("status")), Util.Common.Format.String, "NULL"))               '7
                builder.Append(",")
                builder.Append(FormatD((row("on_hand")), Util.Common.Format.Numeric, "NULL"))             '8
                builder.Append(",")
                builder.Append(FormatD((row("initial_on_hand")), Util.Common.Format.Numeric, "NULL"))     '8
                builder.Append(",")
                builder.Append(FormatD((row("initial_date")), Util.Common.Format.Date, "NULL"))           '9
                builder.Append(",")
                builder.Append(FormatD((row("last_date")), Util.Common.Format.Date, "NULL"))              '10
                builder.Append(")")

                ' This INSERT runs here, before the method returns. Even when Nothing is returned,
                ' the row is already written within the transaction.
                Manager.ExecuteNonQuery(builder.ToString(), tran)

                ' String.Equals is an ordinal, case-sensitive comparison, so only the exact text
                ' ENT matches. The setting's value becomes the database part of the procedure
                ' name, for example X.dbo.INAC_InsertPrestamo.
                If CType(row("status"), String).Equals("ENT") Then
                    builder.Length = 0
                    ' The statement starts by declaring @Dt, so the procedure gets the current
                    ' server time as @FECHA_TENTATIVA. The declaration and the EXECUTE run as one
                    ' batch.
                    builder.Append(" DECLARE @Dt datetime = GETDATE() ")
                    builder.Append(String.Format(" EXECUTE {0}.dbo.INAC_InsertPrestamo ", System.Configuration.ConfigurationManager.AppSettings("stodbase")))

                    builder.Append(" @COD = ")
                    builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))                 '1
                    builder.Append(" , @RESPONSABLE = ")
                    builder.Append(FormatD((row("user_id")), Util.Common.Format.Numeric, "NULL"))                '2
                    builder.Append(" , @RESPONSABLE_PRESTAMO = ")
                    builder.Append(FormatD((row("customer_id")), Util.Common.Format.String, "NULL"))             '3
                    builder.Append(" , @DESCRIPCION = ")
                    builder.Append(FormatD((row("description")), Util.Common.Format.String, "NULL"))             '4
                    builder.Append(" , @SOLICITUD =  ")
                    builder.Append(FormatD((row("operation_id")), Util.Common.Format.Numeric, "NULL"))           '4
                    builder.Append(" , @USUARIO = 'SysAdmin' ")
                    builder.Append(" , @FECHA_TENTATIVA = @Dt ")

                    Return builder.ToString()
                ElseIf CType(row("status"), String).Equals("DEV") Then
                    builder.Length = 0
                    builder.Append(String.Format(" EXECUTE {0}.dbo.INAC_UpdatePrestamo ", System.Configuration.ConfigurationManager.AppSettings("stodbase")))
                    builder.Append(" @COD = ")
                    builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))      '1
                    builder.Append(" , @RESPONSABLE = ")
                    builder.Append(FormatD((row("user_id")), Util.Common.Format.Numeric, "NULL"))
                    builder.Append(" , @USUARIO = 'SysAdmin' ")
                    Return builder.ToString()
                Else

                    ' The caller checks for Nothing and runs nothing further for this row. The
                    ' direct INSERT above has already been executed.
                    Return Nothing
                End If
            Else
                ' DEL deletes by customer, item and warehouse. Item and warehouse are trimmed
                ' before comparison, but the customer is not.
                If CType(row("status"), String) = "DEL" Then
                    builder.Length = 0
                    builder.Append(" delete from t_customer_pop ")
                    builder.Append(" where customer_id = '")
                    ' Each key is written with single quotes doubled. A customer_id of C'1 and an
                    ' item_id of " 45 " become customer_id = 'C''1' and item_id = '45'.
                    builder.Append(row("customer_id").ToString().Replace("'", "''"))
                    builder.Append("' and item_id = '")
                    builder.Append(row("item_id").ToString().Trim().Replace("'", "''"))
                    builder.Append("' and warehouse_id = '")
                    builder.Append(row("warehouse_id").ToString().Trim().Replace("'", "''"))
                    builder.Append("' ")
                    Return builder.ToString()

                ElseIf CType(row("status"), String) = "UPD" Then
                    ' UPD rewrites on_hand, last_date and status, matching on the same three keys
                    ' as DEL.
                    builder.Length = 0
                    builder.Append(" update t_customer_pop set ")
                    builder.Append(" on_hand = ")
                    builder.Append(FormatD((row("on_hand")), Util.Common.Format.Numeric, "NULL"))        '8
                    builder.Append(" , last_date = ")
                    builder.Append(FormatD((row("last_date")), Util.Common.Format.Date, "NULL"))         '10
                    builder.Append(" , status = ")
                    builder.Append(FormatD((row("status")), Util.Common.Format.String, "NULL"))
                    builder.Append(" where customer_id = '")
                    builder.Append(row("customer_id").ToString().Replace("'", "''"))
                    builder.Append("' and item_id = '")
                    builder.Append(row("item_id").ToString().Trim().Replace("'", "''"))
                    builder.Append("' and warehouse_id = '")
                    builder.Append(row("warehouse_id").ToString().Trim().Replace("'", "''"))
                    builder.Append("' ")
                    Return builder.ToString()
                Else
                    ' Any other status, including an empty one, is inserted as a new row. This
                    ' INSERT has no operation_id column, unlike the insert in the stodbase branch.
                    builder.Length = 0
                    builder.Append("INSERT INTO t_customer_pop ")
                    builder.Append("( ")
                    builder.Append(" customer_id, ")        '2
                    builder.Append(" system_company_id, ")  '3
                    builder.Append(" item_id, ")            '4
                    builder.Append(" description, ")        '4
                    builder.Append(" warehouse_id, ")       '5
                    builder.Append(" lot_id, ")             '6
                    builder.Append(" status, ")             '7
                    builder.Append(" on_hand, ")            '8
                    builder.Append(" initial_on_hand, ")
                    builder.Append(" initial_date, ")       '9
                    builder.Append(" last_date ")           '10
                    builder.Append(") ")
                    builder.Append("VALUES ( ")
                    builder.Append(FormatD((row("customer_id")), Util.Common.Format.String, "NULL"))          '2
                    builder.Append(",")
                    builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))    '3
                    builder.Append(",")
                    builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))              '4
                    builder.Append(",")
                    builder.Append(FormatD((row("description")), Util.Common.Format.String, "NULL"))          '4
                    builder.Append(",")
                    builder.Append(FormatD((row("warehouse_id")), Util.Common.Format.String, "NULL"))         '5
                    builder.Append(",")
                    builder.Append(FormatD((row("lot_id")), Util.Common.Format.String, "NULL"))               '6
                    builder.Append(",")
                    builder.Append(FormatD((row("status")), Util.Common.Format.String, "NULL"))               '7
                    builder.Append(",")
                    builder.Append(FormatD((row("on_hand")), Util.Common.Format.Numeric, "NULL"))             '8
                    builder.Append(",")
                    builder.Append(FormatD((row("initial_on_hand")), Util.Common.Format.Numeric, "NULL"))     '8
                    builder.Append(",")
                    builder.Append(FormatD((row("initial_date")), Util.Common.Format.Date, "NULL"))           '9
                    builder.Append(",")
                    builder.Append(FormatD((row("last_date")), Util.Common.Format.Date, "NULL"))              '10
                    builder.Append(")")
                    Return builder.ToString()
                End If
            End If
        End Function

        ''' <summary>
        ''' Writes the customer POP rows and then the consignment headers and lines in one
        ''' transaction. It removes those tables, saves, and commits only on a successful save.
        ''' routeId is used only as the route of each consignment header.
        ''' </summary>
        Private Sub SendInventoryXCustomer(invXCust As DataSet, ByRef blnErrorInFile As Boolean, ByVal routeId As String)

            Dim tran As Integer
            Dim sb As New Text.StringBuilder
            ' Maps each header's device doc_entry, as text, to the Document that holds its new
            ' server key and whether it was written. The detail pass uses this map to find the
            ' header of each line.
            Dim shareDocs As New Hashtable
            Dim sqlDoc As DTO.Document

            'INICIO DE TRANSACCION
            Dim sql As String = ""
            Try
                tran = Manager.Transaction.Begin()
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar POP: " & ex.Message)
                Exit Sub
            End Try


            Try
                'POP
                If invXCust.Tables.Contains("t_customer_pop") Then
                    If invXCust.Tables("t_customer_pop").Rows.Count > 0 Then
                        For Each rowPOP As DataRow In invXCust.Tables("t_customer_pop").Rows
                            Try
                                ' May itself run an INSERT before returning. A returned Nothing
                                ' means no further statement is needed for this row.
                                sql = GetTCustomerPOPSql(sb, rowPOP, tran)
                                If sql IsNot Nothing Then
                                    Manager.ExecuteNonQuery(sql, tran)
                                End If
                            Catch ex As Exception
                                ' The event is raised here with the failing SQL, and again by the
                                ' outer handler after the rethrow. Listeners receive two messages
                                ' for one POP failure.
                                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar POP: " & sql & " " & ex.Message)
                                Throw
                            End Try
                        Next
                    End If
                End If

                'CONSIGNACION' SERA COMO FACTURA, ES UN INVENTARIO X CLIENTE
                If Not invXCust.Tables("t_customer_consignment") Is Nothing Then
                    If invXCust.Tables("t_customer_consignment").Rows.Count > 0 Then


                        'CABECERA
                        For Each rowcustConsignment As DataRow In invXCust.Tables("t_customer_consignment").Rows

                            ' Every header gets a new server key, even one whose SQL is later
                            ' skipped.
                            Dim docEntry = Manager.GetSequenceValue("s_customer_consignment")  'Obteniendo correlativo

                            'DOCUMENTO POR ENVIAR
                            sqlDoc = New DTO.Document(docEntry, True)
                            Dim docEntryHh As String = rowcustConsignment("doc_entry")
                            ' Hashtable.Add throws on a duplicate key. Two headers with the same
                            ' device doc_entry abort the stage and roll it back.
                            shareDocs.Add(docEntryHh, sqlDoc)
                            ' The result of SeEjecutaSql decides whether this header is inserted.
                            ' It is stored on the Document, so its lines follow the same decision.
                            sqlDoc.SeEjecutaSql = SeEjecutaSql(False, rowcustConsignment, "t_customer_consignment", tran)

                            'REVISANDO SI HAY QUE EJECUTAR ALGUNA LINEA
                            If sqlDoc.SeEjecutaSql Then
                                sql = GetCustomerConsignmentSql(sb, rowcustConsignment, routeId, docEntry)

                                Manager.ExecuteNonQuery(sql, tran)
                            End If

                        Next
                        'DETALLE
                        For Each rowcustConsignmentDetail As DataRow In invXCust.Tables("t_customer_consignment_row").Rows
                            ' The key is the line's doc_entry converted with CStr, so it must
                            ' produce the same text as the header's value. A line with no matching
                            ' header gets Nothing, which fails on the next line and rolls back the
                            ' stage.
                            sqlDoc = CType(shareDocs(CStr(rowcustConsignmentDetail("doc_entry"))), DTO.Document)

                            If sqlDoc.SeEjecutaSql Then
                                ' Each line is written under its header's StrNewEntry, and only
                                ' when its header was written.
                                Manager.ExecuteNonQuery(GetCustomerConsignmentRowSql(sb, rowcustConsignmentDetail, sqlDoc.StrNewEntry), tran)
                            End If
                        Next

                        ' Clears the map once all lines have been handled. It is a local that is
                        ' not reused after this point.
                        shareDocs.Clear()
                    End If
                End If


                'Eliminando de tablas temporales
                RemoveDtFromDs(invXCust, "t_customer_pop")
                RemoveDtFromDs(invXCust, "t_customer_consignment")

                ' A failed save rolls back the POP and consignment writes together, including the
                ' POP inserts run directly inside GetTCustomerPOPSql.
                If SaveTempFile(invXCust) Then
                    Manager.Transaction.Commit(tran)
                Else
                    Manager.Transaction.Rollback(tran)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar POP_CON")
                End If
            Catch ex As Exception
                Manager.Transaction.Rollback(tran)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar POP_CON: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Builds the INSERT for one t_rival_inventory_x_cust_det line. qty is formatted as a
        ''' string here.
        ''' </summary>
        Private Function GetTRivalIventoryXCustDetSql(ByVal builder As System.Text.StringBuilder, ByVal docEntry As String, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append("INSERT INTO t_rival_inventory_x_cust_det ")
            builder.Append("( ")
            builder.Append("system_company_id, ")   '1
            builder.Append("doc_entry, ")           '2
            builder.Append("rival_grp_itm, ")       '3
            builder.Append("item_id, ")             '4
            builder.Append("qty ")                  '5
            ' amount is added to both the column list and the values only when the row's table has
            ' that column, using the same check twice so the two lists stay aligned.
            If row.Table.Columns.Contains("amount") Then
                builder.Append(", amount ")         '6
            End If
            builder.Append(") ")
            builder.Append("VALUES ( ")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))   '1
            builder.Append(",")
            builder.Append(docEntry)                                                                 '2
            builder.Append(",")
            builder.Append(FormatD((row("rival_grp_itm")), Util.Common.Format.String, "NULL"))       '3
            builder.Append(",")
            builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))             '4
            builder.Append(",")
            builder.Append(FormatD((row("qty")), Util.Common.Format.String, "NULL"))                 '5
            If row.Table.Columns.Contains("amount") Then
                builder.Append(",")
                builder.Append(FormatD((row("amount")), Util.Common.Format.Numeric, "NULL"))         '6
            End If
            builder.Append(")")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Builds the INSERT for one t_inventory_x_customer_detail line, with qty formatted as a
        ''' number and doc_entry set to the given header key.
        ''' </summary>
        Private Function GetTIventoryXCustDetSql(ByVal builder As System.Text.StringBuilder, ByVal docEntry As String, ByVal row As DataRow) As String
            builder.Length = 0
            builder.Append("INSERT INTO t_inventory_x_customer_detail ")
            builder.Append("( ")
            builder.Append("system_company_id, ")   '1
            builder.Append("doc_entry, ")           '2
            builder.Append("item_id, ")             '3
            builder.Append("qty ")                  '4
            builder.Append(") ")
            builder.Append("VALUES ( ")
            builder.Append(FormatD((row("system_company_id")), Util.Common.Format.String, "NULL"))   '1
            builder.Append(",")
            builder.Append(docEntry)                                                                 '2
            builder.Append(",")
            builder.Append(FormatD((row("item_id")), Util.Common.Format.String, "NULL"))             '3
            builder.Append(",")
            builder.Append(FormatD((row("qty")), Util.Common.Format.Numeric, "NULL"))                '4
            builder.Append(")")
            Return builder.ToString()
        End Function

#End Region

        ''' <summary>
        ''' Carries a message that starts with the processed file's name. RaiseEvent with no
        ''' handlers attached does nothing, so the stages do not depend on a listener.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)

        ''' <summary>
        ''' Runs the four stages in a fixed order on the same DataSet. Each stage has its own
        ''' transaction, so a failure rolls back only that stage; stages already committed stay.
        ''' Later stages still run, because none of them checks blnErrorInFile. After the call, the
        ''' flag is True if any stage failed.
        ''' </summary>
        Public Sub SendInventoryTasks([set] As DataSet, ByRef blnErrorInFile As Boolean, ByVal routeId As String)
            SendInventoryList([set], blnErrorInFile)         'Inventario
            SendInventoryPromotional([set], blnErrorInFile)  'Inventario Promocional
            SendInventoryTask([set], blnErrorInFile)         'Tareas de inventario
            SendInventoryXCustomer([set], blnErrorInFile, routeId)      'inventario x cliente
        End Sub
    End Class
End Namespace

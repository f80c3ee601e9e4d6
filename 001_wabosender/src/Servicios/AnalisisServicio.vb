' Pushes history and sales-average tables from a DataSet into the database as update-or-insert
' pairs, all inside one transaction that SendDatawarehouse opens. Each row first gets an UPDATE
' keyed on its identifying columns; when no row changes, the matching INSERT is built and run.
' Once the database writes are done, the processed tables and the 'datawarehouse' preset row are
' taken out of the DataSet and it is handed to SaveTempFile. The transaction commits only when
' that save reports success. Every failure rolls back, sets the caller's ByRef error flag and
' raises OcurrioUnError, so no exception escapes to the caller.
Imports System.Data
Imports System.IO
Imports System.Text
Imports wa_bo_sender.Util
Imports Cytenor.Application.eSFA.Data

Namespace Servicios
  Public Class AnalisisServicio
    Inherits Common

    Public Sub New(ByVal fileInfo As FileInfo, ByVal manager As DBManager, ByVal tpath As String)
      MyBase.New(fileInfo, manager)
      ' The temporary path passed in is kept on the base-class TempPath member after the base
      ' constructor has stored the file and the database manager.
      Me.TempPath = tpath
    End Sub

    ''' <summary>
    ''' Raised with the file name followed by a message on each failure path of SendDatawarehouse,
    ''' in place of throwing.
    ''' </summary>
    Public Event OcurrioUnError As Action(Of String)

    ''' <summary>
    ''' Returns True when the UPDATE changed at least one row. The key is company, month, year and
    ''' route, so a row with no stored match gives 0 rows and False, which tells the caller to
    ''' insert instead.
    ''' </summary>
    Private Function UpdateDropSize(ByVal builder As StringBuilder, _
                            ByVal row As DataRow, _
                            ByVal routeId As String, _
                            ByVal intIdTransaccion As Integer) As Boolean


      ' The caller shares one builder across every statement, so clearing it here stops the text
      ' of the previous statement from being left in front of this one.
      builder.Length = 0
      builder.Append(" update t_historic_drop_size")
      builder.Append(" set")
      builder.Append(" amount = ")
      builder.Append(FormatD(row.Item("amount"), Format.Numeric, "NULL"))
      builder.Append(", qty_invoices = ")
      builder.Append(FormatD(row.Item("qty_invoices"), Format.Numeric, "NULL"))
      builder.Append(" where ")
      builder.Append(" system_company_id = ")
      builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
      builder.Append(" and    month_ = ")
      builder.Append(FormatD(row.Item("month_"), Format.Numeric, "NULL"))
      builder.Append(" and    year_ = ")
      builder.Append(FormatD(row.Item("year_"), Format.Numeric, "NULL"))
      builder.Append(" and route_id = '")
      ' The route is written as a quoted literal with single quotes doubled, so a route A'B
      ' becomes 'A''B'.
      builder.Append(Replace(routeId, "'", "''"))
      builder.Append("'")

      Return Manager.ExecuteNonQuery(builder.ToString, intIdTransaccion) > 0


    End Function


    ''' <summary>
    ''' Only fills the builder and does not execute anything; the caller runs builder.ToString
    ''' afterwards inside the same transaction.
    ''' </summary>
    Private Sub InsertDropSize(ByVal builder As StringBuilder, _
                            ByVal row As DataRow, _
                            ByVal routeId As String)

      builder.Length = 0
      builder.Append(" insert into t_historic_drop_size (")
      builder.Append(" system_company_id")
      builder.Append(" , month_")
      builder.Append(" , year_")
      builder.Append(" , route_id")
      builder.Append(" , amount")
      builder.Append(" , qty_invoices")
      builder.Append(" ) values(")
      builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("month_"), Format.Numeric, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("year_"), Format.Numeric, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(routeId, Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("amount"), Format.Numeric, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("qty_invoices"), Format.Numeric, "NULL"))
      builder.Append(")")

    End Sub

    ''' <summary>
    ''' The table name is a parameter so that t_avg_sale and t_avg_sale_order share this code; rows
    ''' are matched on card, item, company and route, and the result follows the same rule as
    ''' UpdateDropSize.
    ''' </summary>
    Private Function UpdateAvgSale(ByVal builder As StringBuilder, _
                           ByVal row As DataRow, _
                           ByVal routeId As String, _
                           ByVal tableName As String, _
                           ByVal intIdTransaccion As Integer) As Boolean

      builder.Length = 0
      builder.Append(" update ")
      builder.Append(tableName)
      builder.Append(" set   ")
      builder.Append(" avg_qty = ")
      builder.Append(FormatD(row.Item("avg_qty"), Format.Numeric, "NULL"))
      builder.Append(" ,")
      builder.Append(" times = ")
      builder.Append(FormatD(row.Item("times"), Format.Numeric, "NULL"))
      builder.Append(" where ")
      builder.Append(" card_code = ")
      builder.Append(FormatD(row.Item("card_code"), Format.String, "NULL"))
      builder.Append(" and    item_code = ")
      builder.Append(FormatD(row.Item("item_code"), Format.String, "NULL"))
      builder.Append(" and    system_company_id = ")
      builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
      builder.Append(" and    route_id = ")
      builder.Append(FormatD(routeId, Format.String, "NULL"))

      Return Manager.ExecuteNonQuery(builder.ToString, intIdTransaccion) > 0

    End Function

    ''' <summary>
    ''' Builds the INSERT that goes with UpdateAvgSale for the same table and leaves it in the
    ''' builder for the caller to execute.
    ''' </summary>
    Private Sub InsertAvgSale(ByVal builder As StringBuilder, _
                          ByVal row As DataRow, _
                          ByVal routeId As String, _
                          ByVal table As String)

      builder.Length = 0
      builder.Append("insert into ")
      builder.Append(table)
      builder.Append(" (card_code,")
      builder.Append("item_code,")
      builder.Append("system_company_id,")
      builder.Append("avg_qty,")
      builder.Append("times,")
      builder.Append("route_id)")
      builder.Append("values (")
      builder.Append(FormatD(row.Item("card_code"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("item_code"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("avg_qty"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("times"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(routeId, Format.String, "NULL"))
      builder.Append(")")

    End Sub

    ''' <summary>
    ''' blnErrorInFile is only ever set to True here and never cleared, so a caller can carry one
    ''' flag across several calls.
    ''' </summary>
    Public Sub SendDatawarehouse(ByVal dataWarehouse As DataSet, ByVal routeId As String, ByRef blnErrorInFile As Boolean)

      Dim builder As New StringBuilder
      Dim intIdTransaccion As Integer

      Try

        ' This id goes to every statement, commit and rollback below; if Begin throws, the method
        ' returns before the DataSet is changed.
        intIdTransaccion = Manager.Transaction.Begin()

      Catch ex As Exception
        blnErrorInFile = True
        RaiseEvent OcurrioUnError(FileInfo.Name + " Error al sincronizar historico: " + ex.Message)
        Exit Sub
      End Try

      Try
        If dataWarehouse.Tables("t_historic_drop_size") IsNot Nothing _
          AndAlso dataWarehouse.Tables("t_historic_drop_size").Rows.Count > 0 Then


          ' A failure on any row is rethrown to the outer handler, which rolls back everything,
          ' including rows already written from earlier tables.
          Try
            'Actualizo o Inserto de forma Manual
            For Each row As DataRow In dataWarehouse.Tables("t_historic_drop_size").Rows

              'Actulizo Drop_Size Manual
              If Not UpdateDropSize(builder, row, routeId, intIdTransaccion) Then
                ' Reached when the UPDATE matched no row; the same builder now holds the INSERT
                ' for this row.
                InsertDropSize(builder, row, routeId)
                Manager.ExecuteNonQuery(builder.ToString, intIdTransaccion)
              End If

            Next

          Catch
            Throw
          End Try

        End If
        ' Each of the three tables is optional and is skipped when it is absent or has no rows.
        If dataWarehouse.Tables("t_avg_sale") IsNot Nothing _
          AndAlso dataWarehouse.Tables("t_avg_sale").Rows.Count > 0 Then
          Dim tabla As String

          Try
            'Actualizo o Inserto de forma Manual
            For Each row As DataRow In dataWarehouse.Tables("t_avg_sale").Rows

              tabla = "t_avg_sale"
              If Not UpdateAvgSale(builder, row, routeId, tabla, intIdTransaccion) Then
                InsertAvgSale(builder, row, routeId, tabla)
                Manager.ExecuteNonQuery(builder.ToString, intIdTransaccion)
              End If

            Next

          Catch
            Throw
          End Try

        End If
        If dataWarehouse.Tables("t_avg_sale_order") IsNot Nothing _
          AndAlso dataWarehouse.Tables("t_avg_sale_order").Rows.Count > 0 Then
          Dim tabla As String

          Try
            'Actualizo o Inserto de forma Manual
            For Each row As DataRow In dataWarehouse.Tables("t_avg_sale_order").Rows

              tabla = "t_avg_sale_order"
              If Not UpdateAvgSale(builder, row, routeId, tabla, intIdTransaccion) Then
                InsertAvgSale(builder, row, routeId, tabla)
                Manager.ExecuteNonQuery(builder.ToString, intIdTransaccion)
              End If

            Next

          Catch
            Throw
          End Try

        End If

          ' The tables are removed only after all their rows were written, so the file saved below
          ' no longer carries them.
          RemoveDtFromDs(dataWarehouse, "t_historic_drop_size")
          RemoveDtFromDs(dataWarehouse, "t_avg_sale")
          RemoveDtFromDs(dataWarehouse, "t_avg_sale_order")

          ' Tables("t_presets") returns Nothing when that table is absent, and calling Select on
          ' it then throws, which ends in the rollback below. When the preset row is present, the
          ' first match is deleted from the DataSet.
          If dataWarehouse.Tables("t_presets").Select(" set_name = 'datawarehouse'").Length > 0 Then
            dataWarehouse.Tables("t_presets").Select(" set_name = 'datawarehouse'")(0).Delete()
          End If

          ' Commit waits on the file save, so the database writes and the saved file either both
          ' take effect or the database writes are undone.
          If SaveTempFile(dataWarehouse) Then
            Manager.Transaction.Commit(intIdTransaccion)
          Else
            Manager.Transaction.Rollback(intIdTransaccion)
          blnErrorInFile = True
          RaiseEvent OcurrioUnError(FileInfo.Name + " Error al sincronizar informacion de historico ")
        End If

      Catch ex As Exception
        ' Any exception from the writes, table removal, preset deletion or save ends here, with
        ' the whole transaction rolled back.
        Manager.Transaction.Rollback(intIdTransaccion)
        blnErrorInFile = True
        RaiseEvent OcurrioUnError(FileInfo.Name + " Error al sincronizar historico: " + ex.Message)
      End Try

    End Sub
  End Class
End Namespace

Imports Cytenor.Application.eSFA.Data
Imports Cytenor.Application.eSFA
Imports System.Data.SqlClient
Imports System.IO
Imports Cytenor.Data
Imports System.Text
Imports System.Web
Imports System.Runtime.InteropServices

Namespace Servicios
    ''' <summary>
    ''' Pushes sale goal progress back to the database in one transaction, then saves the remaining
    ''' data set through the base class; failures are reported through OcurrioUnError and the ByRef
    ''' flag.
    ''' </summary>
    Public Class ObjetivoDeVentaServicio
        Inherits Util.Common
        Public Sub New(ByVal fileInfo As FileInfo, ByVal manager As Cytenor.Application.eSFA.Data.DBManager, ByVal tpath As String)
            MyBase.New(fileInfo, manager)
            TempPath = tpath
        End Sub

        Private Function GetSqlSaleGoalXCustomerDetUpdate(ByVal builder As StringBuilder, ByVal row As DataRow) As String
            ' The caller reuses one builder for every row, so clearing it here stops the previous
            ' row's statement from being prefixed to this one.
            builder.Length = 0
            builder.Append(" update t_sale_goal_x_customer_detail")
            builder.Append(" set    curr_qty           = ")
            ' Each column value goes through FormatD, so a row becomes one update statement
            ' matched on item, company, customer and sale goal.
            builder.Append(FormatD(row("curr_qty"), Format.Numeric, "NULL"))
            builder.Append(" where  item_id            = ")
            builder.Append(FormatD(row("item_id"), Format.String, "NULL"))
            builder.Append(" and    system_company_id  = ")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(" and    customer_id        = ")
            builder.Append(FormatD(row("customer_id"), Format.String, "NULL"))
            builder.Append(" and    sale_goal_id       = ")
            builder.Append(FormatD(row("sale_goal_id"), Format.Numeric, "NULL"))

            Return builder.ToString()
        End Function

        Private Function GetSqlSaleGoalXRouteDetUpdate(ByVal builder As StringBuilder, ByVal row As DataRow) As String
            ' Cleared for the same reason as the customer statement, because SendSaleGoal passes
            ' the same builder for customer and route rows.
            builder.Length = 0
            builder.Append(" update t_sale_goal_x_route_detail")
            builder.Append(" set    curr_qty           = ")
            builder.Append(FormatD(row("curr_qty"), Format.Numeric, "NULL"))
            builder.Append(" where  item_id            = ")
            builder.Append(FormatD(row("item_id"), Format.String, "NULL"))
            builder.Append(" and    system_company_id  = ")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(" and    route_id           = ")
            builder.Append(FormatD(row("route_id"), Format.String, "NULL"))
            builder.Append(" and    sale_goal_id       = ")
            ' Unlike the customer statement, sale_goal_id is formatted here with Format.String
            ' rather than Format.Numeric.
            builder.Append(FormatD(row("sale_goal_id"), Format.String, "NULL"))

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' blnErrorInFile is only ever set to True in this method, so on success the caller's
        ''' variable keeps whatever value it had before the call.
        ''' </summary>
        Public Sub SendSaleGoal(ByVal saleGoals As DataSet, ByVal routeId As String, ByVal systemCompanyId As String, _
                                <Out()> ByRef blnErrorInFile As Boolean)
            Dim transactionId As Integer
            Dim builder As New StringBuilder

            Try
                ' Every update below runs under this transaction id, so a failure on any row can
                ' roll back all earlier rows.
                transactionId = Manager.Transaction.Begin
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar objetivos de venta: " & ex.Message)
                ' No transaction was opened, so the method returns without a rollback.
                Exit Sub
            End Try
            Try
                Dim dr As DataRow
                ' 1. DETALLE POR CLIENTE ///////////////////////////////////////////////////////
                If Not saleGoals.Tables("t_sale_goal_x_customer_detail") Is Nothing _
                AndAlso saleGoals.Tables("t_sale_goal_x_customer_detail").Rows.Count > 0 Then
                    Try
                        For Each dr In saleGoals.Tables("t_sale_goal_x_customer_detail").Rows
                            Manager.ExecuteNonQuery(GetSqlSaleGoalXCustomerDetUpdate(builder, dr), transactionId)
                        Next
                    Catch ex As Exception
                        ' Rethrowing sends the error to the outer Catch, which rolls back the
                        ' whole transaction and raises the error event.
                        Throw
                    End Try
                End If

                ' 2. DETALLE POR RUTA //////////////////////////////////////////////////////////
                If Not saleGoals.Tables("t_sale_goal_x_route_detail") Is Nothing _
                AndAlso saleGoals.Tables("t_sale_goal_x_route_detail").Rows.Count > 0 Then
                    Try 'MODIFICACION 25/04/2008
                        ' Runs only after all customer detail rows succeed, because a failure
                        ' there has already left the outer Try.
                        For Each dr In saleGoals.Tables("t_sale_goal_x_route_detail").Rows
                            Manager.ExecuteNonQuery(GetSqlSaleGoalXRouteDetUpdate(builder, dr), transactionId)
                        Next
                    Catch ex As Exception
                        Throw
                    End Try
                End If

                ' UPDATE OBJETIVOS POR FAMILIA
                If Not saleGoals.Tables("t_sale_goal_x_family") Is Nothing AndAlso saleGoals.Tables("t_sale_goal_x_family").Rows.Count > 0 Then
                    Try
                        For Each dr In saleGoals.Tables("t_sale_goal_x_family").Rows
                            ' Route and company come from the method's parameters rather than the
                            ' row, so every family row is matched to the caller's route.
                            Me.GenerarUpdateObjetivosXFam(dr, routeId, systemCompanyId, transactionId)
                        Next
                    Catch ex As Exception
                        Throw
                    End Try
                End If

                ' The detail tables are dropped only after their updates have run, so they are
                ' left out of the saved file while t_sale_goal_x_family stays in it.
                RemoveDtFromDs(saleGoals, "t_sale_goal_x_route_detail")
                RemoveDtFromDs(saleGoals, "t_sale_goal_x_customer_detail")

                ' Only the first preset row with set_name 'sale_goal' is deleted, even if Select
                ' returns several.
                If saleGoals.Tables("t_presets").Select(" set_name = 'sale_goal'").Length > 0 Then
                    saleGoals.Tables("t_presets").Select(" set_name = 'sale_goal'")(0).Delete()

                End If
                ' The commit depends on the save result, so database changes and the saved file
                ' either both take effect or the changes are rolled back.
                If SaveTempFile(saleGoals) Then
                    Manager.Transaction.Commit(transactionId)
                Else
                    Manager.Transaction.Rollback(transactionId)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar objetivos de venta")
                End If
            Catch ex As Exception
                ' Also covers an exception thrown by the preset handling or by SaveTempFile, which
                ' rolls back all updates made so far.
                Manager.Transaction.Rollback(transactionId)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar objetivos de venta: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds one update on the shared Manager.Query, setting CURR_QTY and CURR_AMOUNT from the
        ''' row and matching sale goal, route, company and family.
        ''' </summary>
        Private Sub GenerarUpdateObjetivosXFam(ByVal dr As DataRow, ByVal strIdRuta As String, ByVal strIdEmpresa As String, ByVal intIdTransaccion As Integer)
            With Manager.Query
                .From("T_SALE_GOAL_X_FAMILY ")
                .Update("CURR_QTY", dr("CURR_QTY"))
                .Update("CURR_AMOUNT", dr("CURR_AMOUNT"))
                .Where("SALE_GOAL_ID", QueryBuilder.RelOps.Equals, CStr(dr("SALE_GOAL_ID")), False)
                .Where("ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta)
                .Where("SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa)
                .Where("FAMILY_ID", QueryBuilder.RelOps.Equals, dr("FAMILY_ID").ToString)
            End With

            ' Runs the statement that was just built on Manager.Query, inside the caller's
            ' transaction.
            Manager.ExecuteNonQuery(intIdTransaccion)
        End Sub
        ''' <summary>
        ''' Handlers receive one message that starts with the file name, plus the exception text
        ''' when there is one.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)
    End Class
End Namespace

Imports System.Text
Imports Cytenor.Application.eSFA.Data

Namespace Servicios
''' <summary>
''' Copies expense headers and their detail rows from a loaded DataSet into the database inside one
''' transaction. It then drops those rows from the DataSet and commits only when the reduced DataSet
''' is saved again.
''' </summary>
Public Class GastoServicio
    Inherits Util.Common

    ''' <summary>
    ''' The file and the DBManager go to the base class. TempPath is a base-class member set from
    ''' tpath here, before any call to SendExpenses.
    ''' </summary>
    Public Sub New(ByVal fileInfo As System.IO.FileInfo, ByVal manager As DBManager, ByVal tpath As String)
        MyBase.New(fileInfo, manager)
        TempPath = tpath
    End Sub

    ''' <summary>
    ''' Raised by SendExpenses on each failure path, with the file name prefixed to the message. It
    ''' is always paired with blnErrorInFile being set to True.
    ''' </summary>
    Public Event OcurrioUnError As Action(Of String)

    ''' <summary>
    ''' Genera el insert de gastos 
    ''' </summary>
    Private Function GetSqlExpensesInsert(ByVal builder As StringBuilder, ByVal row As DataRow, ByVal routeId As String, ByVal docEntry As String) As String
        ' SendExpenses passes one shared builder to both generators for every row, so clearing it
        ' first keeps one statement from being appended to the previous one.
        builder.Length = 0

        builder.Append(" insert into t_expense (")
        builder.Append(" doc_entry")
        builder.Append(" , system_company_id")
        builder.Append(" , route_id")
        builder.Append(" , doc_num")
        builder.Append(" , canceled")
        builder.Append(" , printed")
        builder.Append(" , doc_date")
        builder.Append(" , slp_code")
        builder.Append(" , slp_name")
        builder.Append(" , cancel_date")
        builder.Append(" , update_date")
        builder.Append(" , esfa_status")
        builder.Append(" ) ")

        builder.Append(" values(")
        ' docEntry is appended without FormatD. It is the new sequence value from SendExpenses,
        ' not the row's own doc_entry column.
        builder.Append(docEntry)
        builder.Append(",")
        builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(routeId, Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("doc_num"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("canceled"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("printed"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("doc_date"), Format.Date, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("slp_code"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("slp_name"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("cancel_date"), Format.Date, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("update_date"), Format.Date, "NULL"))
        ' Every header inserted here gets esfa_status '0', whatever the source row holds.
        builder.Append(", '0'")
        builder.Append(")")

        ' The builder is reused on the next call, so this string must be executed before another
        ' statement is generated.
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Genera el insert del detalle de gastos 
    ''' </summary>
    Private Function GetSqlExpenseDetInsert(ByVal builder As StringBuilder, ByVal row As DataRow, ByVal docEntry As String) As String
        ' Cleared for the same reason as in GetSqlExpensesInsert, because this builder is shared
        ' with the header inserts.
        builder.Length = 0
        builder.Append("insert into t_expenses_detail (")
        builder.Append("system_company_id")
        builder.Append(", doc_entry")
        builder.Append(", id_expense")
        builder.Append(", type_expense")
        builder.Append(", expense_name")
        builder.Append(", type_document")
        builder.Append(", name_document")
        builder.Append(", date")
        builder.Append(", num_document")
        builder.Append(", amount")
        builder.Append(", tax_type")
        builder.Append(", gas_type")
        builder.Append(", galons")
        builder.Append(", expense")
        builder.Append(", iva")
        builder.Append(", tax1")
        builder.Append(", tax2")
        builder.Append(") ")
        builder.Append("values(")
        builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
        builder.Append(",")
        ' The detail is linked to the header's newly generated doc_entry. It does not use the
        ' doc_entry value carried in the detail row.
        builder.Append(FormatD(docEntry, Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("id_expense"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("type_expense"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("expense_name"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("type_document"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("name_document"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("date"), Format.Date, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("num_document"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("amount"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("tax_type"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("gas_type"), Format.String, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("galons"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("expense"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("iva"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("tax1"), Format.Numeric, "NULL"))
        builder.Append(",")
        builder.Append(FormatD(row.Item("tax2"), Format.Numeric, "NULL"))
        builder.Append(")")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Inserta los gastos
    ''' </summary>
    Public Sub SendExpenses(ByVal expenses As DataSet, ByVal routeId As String, <System.Runtime.InteropServices.Out()> ByRef blnErrorInFile As Boolean)
        ' Identifies the transaction that every insert, the commit and the rollbacks below must
        ' share.
        Dim tranId As Integer
        Dim builder As New StringBuilder

        ' If Begin fails, nothing has been written. So the error flag is set and the sub returns
        ' without attempting a rollback.
        Try
            tranId = Manager.Transaction.Begin()
        Catch ex As Exception
            blnErrorInFile = True
            RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Gastos: " & ex.Message)
            Exit Sub
        End Try

        Try
            ' When t_expenses is missing or empty, no inserts run. The tables are still removed,
            ' the preset row deleted and the file saved and committed.
            If Not expenses.Tables("t_expenses") Is Nothing AndAlso expenses.Tables("t_expenses").Rows.Count > 0 Then
                Try
                    For Each expenseRow As DataRow In expenses.Tables("t_expenses").Rows
                        ' Each header draws its own value from s_expenses. For example, three
                        ' headers consume three sequence values even if the transaction later
                        ' rolls back.
                        Dim docEntry = Manager.GetSequenceValue("s_expenses")
                        Manager.ExecuteNonQuery(GetSqlExpensesInsert(builder, expenseRow, routeId, docEntry), tranId)

                        Dim detailRow As DataRow
                        ' Detail rows are matched on the header's original doc_entry, concatenated
                        ' unquoted into the filter. For example, a header with doc_entry 7 selects
                        ' "doc_entry = 7", and those rows are inserted under the new sequence
                        ' value.
                        For Each detailRow In expenses.Tables("t_expenses_detail").Select(" doc_entry = " & expenseRow.Item("doc_entry"))
                            Manager.ExecuteNonQuery(GetSqlExpenseDetInsert(builder, detailRow, docEntry), tranId)
                        Next detailRow
                    Next expenseRow
                Catch
                    ' Rethrowing hands any insert failure to the outer Catch, which rolls back the
                    ' whole transaction.
                    Throw
                End Try
            End If
            ' Removing the processed tables means the file saved below no longer holds the
            ' expenses just inserted.
            RemoveDtFromDs(expenses, "t_expenses")
            RemoveDtFromDs(expenses, "t_expenses_detail")

            ' Only the first t_presets row with set_name 'expenses' is marked deleted. Select is
            ' evaluated a second time to reach it.
            If (expenses.Tables("t_presets").Select(" set_name = 'expenses'").Length > 0) Then
                expenses.Tables("t_presets").Select(" set_name = 'expenses'")(0).Delete()
            End If

            ' The commit depends on the file save, so the database and the saved file either both
            ' reflect the inserts or neither does.
            If SaveTempFile(expenses) Then
                Manager.Transaction.Commit(tranId)
            Else
                Manager.Transaction.Rollback(tranId)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar informacion de gastos ")
            End If
        Catch ex As Exception
            ' Any exception from the inserts, the table removal, the preset deletion or the save
            ' lands here, and the transaction is rolled back before the error is reported.
            Manager.Transaction.Rollback(tranId)
            blnErrorInFile = True
            RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Gastos: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace

' Copies bank deposits and their detail rows from a DataSet into t_bank_deposit and
' t_bank_deposit_row within a single transaction. Each header gets a fresh key from the
' s_bank_deposit sequence, and its own doc_entry is kept as doc_entry_hh. Detail rows are linked
' to a header by comparing their doc_entry text with the header's, and each match is written with
' the header's new key. Once the inserts are done, the deposit tables and the 'deposit' preset row
' are removed and the DataSet is passed to SaveTempFile, which decides between commit and
' rollback. Failures set the ByRef flag and raise OcurrioUnError instead of throwing.
Imports System.Data
Imports System.IO
Imports System.Text
Imports wa_bo_sender.Util
Imports Cytenor.Application.eSFA.Data

Namespace Servicios
  Public Class BancoServio
    Inherits Common

    Public Sub New(ByVal fileInfo As FileInfo, ByVal manager As DBManager, ByVal tpath As String)
      MyBase.New(fileInfo, manager)
      Me.TempPath = tpath
    End Sub

    ''' <summary>
    ''' Raised with the file name and a message on each failure path of SendDepositBank.
    ''' </summary>
    Public Event OcurrioUnError As Action(Of String)

    ''' <summary>
    ''' Parses with the invariant culture, allowing surrounding spaces, a leading sign and a '.'
    ''' decimal point, then prints the value back in invariant form. For example, " -12.50 " gives
    ''' "-12.50", while "1,000" or "1e3" throw a FormatException that leads to the rollback in
    ''' SendDepositBank.
    ''' </summary>
    Private Shared Function NumericLiteral(ByVal value As String) As String
      Dim parsed As Decimal = Decimal.Parse(value, _
        Globalization.NumberStyles.Integer Or Globalization.NumberStyles.AllowDecimalPoint, _
        Globalization.CultureInfo.InvariantCulture)
      Return parsed.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds the header INSERT text and returns it. docEntry is appended exactly as given, as the
    ''' new key, and docEntryHh is written as a number. SYNC is always 'Y' and esfa_status is always
    ''' '0'. The source column "date" feeds date_.
    ''' </summary>
    Private Function GetTDespositBankSlq(ByVal builder As StringBuilder, _
                                         ByVal row As DataRow, _
                                         ByVal routeId As String, _
                                         ByVal docEntry As String, _
                                         ByVal docEntryHh As String) As String

      builder.Length = 0
      builder.Append("insert into t_bank_deposit (")
      builder.Append(" system_company_id")
      builder.Append(", bank_id")
      builder.Append(", user_id")
      builder.Append(", receipt_num")
      builder.Append(", amount")
      builder.Append(", date_")
      builder.Append(", deposit_type")
      builder.Append(", account_num")
      builder.Append(", check_sum")
      builder.Append(", status")
      builder.Append(", cash_sum")
      builder.Append(", doc_entry")
      builder.Append(", printed")
      builder.Append(", serie_type")
      builder.Append(", serie_id")
      builder.Append(", doc_num")
      builder.Append(", SYNC ")
      builder.Append(", TIMES_PRINTED ")
      builder.Append(", CANCELED")
      builder.Append(", route_id")
      builder.Append(", esfa_status")
      builder.Append(", doc_entry_hh ")
      ' item_group is optional; its column name here and its value further down depend on the same
      ' Contains check, so the column and value lists always have the same length.
      If row.Table.Columns.Contains("item_group") Then builder.Append(", item_group ")
      builder.Append(" ) ")
      builder.Append(" values ( ")
      builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("bank_id"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("user_id"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("receipt_num"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("amount"), Format.Numeric, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("date"), Format.Date, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("deposit_type"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("account_num"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("check_sum"), Format.Numeric, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("status"), Format.String, "NULL"))
      builder.Append(",")
      builder.Append(FormatD(row.Item("cash_sum"), Format.Numeric, "NULL"))
      builder.Append(", ")
      builder.Append(docEntry)
      builder.Append(", ")
      builder.Append(FormatD(row.Item("printed"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("serie_type"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("serie_id"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("doc_num"), Format.Numeric, "NULL"))
      builder.Append(", ")
      builder.Append(" 'Y' ")
      builder.Append(", ")
      builder.Append(FormatD(row.Item("times_printed"), Format.Numeric, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("CANCELED"), Format.String, "NULL"))
      builder.Append(", '")
      builder.Append(Replace(routeId, "'", "''"))
      builder.Append("', ")
      builder.Append("'0'")
      builder.Append(", ")
      ' A docEntryHh that is not plain numeric text throws at this point, before any SQL is run
      ' for this row.
      builder.Append(NumericLiteral(docEntryHh))
      If row.Table.Columns.Contains("item_group") Then
        builder.Append(", ")
        builder.Append(FormatD(row.Item("item_group"), Format.String, "NULL"))
        End If
        builder.Append(")")

      Return builder.ToString

    End Function

    ''' <summary>
    ''' Builds a detail INSERT that carries the header's new key and its doc_entry_hh. check_sum and
    ''' amount are added only when the detail table has those columns, and the name list and the
    ''' value list are checked in the same order.
    ''' </summary>
    Private Function GetTDespositBankRowSlq(ByVal builder As StringBuilder, _
                                   ByVal row As DataRow, _
                                   ByVal docEntry As String, _
                                   ByVal docEntryHh As String) As String

      builder.Length = 0
      builder.Append("insert into t_bank_deposit_row (")
      builder.Append(" system_company_id")
      builder.Append(", bank_id")
      builder.Append(", receipt_num")
      builder.Append(", account_num")
      builder.Append(", cash_sum")
      builder.Append(", doc_entry")
      builder.Append(", doc_entry_hh")
      If row.Table.Columns.Contains("check_sum") Then builder.Append(", check_sum ")
      If row.Table.Columns.Contains("amount") Then builder.Append(", amount ")
      builder.Append(" ) ")
      builder.Append(" values ( ")
      builder.Append(FormatD(row.Item("system_company_id"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("bank_id"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("receipt_num"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("account_num"), Format.String, "NULL"))
      builder.Append(", ")
      builder.Append(FormatD(row.Item("cash_sum"), Format.Numeric, "NULL"))
      builder.Append(", ")
      builder.Append(docEntry)
      builder.Append(", ")
      builder.Append(NumericLiteral(docEntryHh))
      If row.Table.Columns.Contains("check_sum") Then
        builder.Append(", ")
        builder.Append(FormatD(row.Item("check_sum"), Format.String, "NULL"))
      End If

      If row.Table.Columns.Contains("amount") Then
        builder.Append(", ")
        builder.Append(FormatD(row.Item("amount"), Format.String, "NULL"))
      End If

      builder.Append(")")

      Return builder.ToString

    End Function

    ''' <summary>
    ''' Every header row is written first, and its details are written straight after it, before the
    ''' next header is handled.
    ''' </summary>
    Public Sub SendDepositBank(ByVal deposit As DataSet, ByVal routeId As String, ByRef blnErrorInFile As Boolean)

      Dim builder As New StringBuilder
      Dim intIdTransaccion As Integer

      Try

        ' If opening the transaction fails, the method reports the error and returns without
        ' touching the DataSet.
        intIdTransaccion = Manager.Transaction.Begin()

      Catch ex As Exception
        blnErrorInFile = True
        RaiseEvent OcurrioUnError(FileInfo.Name + " Error al sincronizar Depositos: " + ex.Message)
        Exit Sub
      End Try

      Try
        If deposit.Tables("t_bank_deposit") IsNot Nothing _
          AndAlso deposit.Tables("t_bank_deposit").Rows.Count > 0 Then
          Dim rowsAffected As Long, docPk As String, docEntryHH As String

          Try

            For Each row As DataRow In deposit.Tables("t_bank_deposit").Rows
              ' A new sequence value is taken for every header, even when its insert later affects
              ' no row.
              docPk = Me.Manager.GetSequenceValue("s_bank_deposit")
              ' CStr throws when doc_entry is DBNull, and that sends control to the rollback
              ' handler.
              docEntryHH = CStr(row.Item("doc_entry"))
              rowsAffected = Manager.ExecuteNonQuery(GetTDespositBankSlq(builder, row, routeId, docPk, docEntryHH), intIdTransaccion)
              ' Details are written only when exactly one header row was inserted. Any other count
              ' skips this header's details and moves on to the next header without raising an
              ' error.
              If rowsAffected = 1 Then

                If deposit.Tables("t_bank_deposit_row") IsNot Nothing _
            AndAlso deposit.Tables("t_bank_deposit_row").Rows.Count > 0 Then

                  Try

                    ' The whole detail table is scanned once for each header, and rows are matched
                    ' by exact text. A detail with "15" links to a header with "15", but "15.0"
                    ' would not.
                    For Each detailRow As DataRow In deposit.Tables("t_bank_deposit_row").Rows
                      Dim detailDocEntryHh As String = CStr(detailRow.Item("doc_entry"))
                      If docEntryHH = detailDocEntryHh Then

                        Me.Manager.ExecuteNonQuery(GetTDespositBankRowSlq(builder, detailRow, docPk, docEntryHH), intIdTransaccion)

                      End If
                    Next

                  Catch
                    Throw
                  End Try
                End If
              End If

            Next

          Catch
            Throw
          End Try
        End If

        RemoveDtFromDs(deposit, "t_bank_deposit")

        ' The detail table is optional here, so it is removed only when present; the header table
        ' is removed in every case.
        If deposit.Tables.Contains("t_bank_deposit_row") Then RemoveDtFromDs(deposit, "t_bank_deposit_row")
        ' t_presets must exist, because a missing table leaves Nothing to call Select on and that
        ' ends in the rollback. When the 'deposit' preset row exists, the first match is deleted.
        If deposit.Tables("t_presets").Select(" set_name = 'deposit'").Length > 0 Then
          deposit.Tables("t_presets").Select(" set_name = 'deposit'")(0).Delete()
        End If
        ' The commit depends on the save result, so the deposit inserts are kept only when the
        ' reduced DataSet was saved.
        If SaveTempFile(deposit) Then
          Manager.Transaction.Commit(intIdTransaccion)
        Else
          Manager.Transaction.Rollback(intIdTransaccion)
          blnErrorInFile = True
          RaiseEvent OcurrioUnError(FileInfo.Name + " Error al sincronizar informacion de depositos ")
        End If

      Catch ex As Exception
        ' Any exception from the inserts, parsing, removal or save rolls back every deposit
        ' written in this call.
        Manager.Transaction.Rollback(intIdTransaccion)
        blnErrorInFile = True
        RaiseEvent OcurrioUnError(FileInfo.Name + " Error al sincronizar Depositos: " + ex.Message)
      End Try

    End Sub

  End Class
End Namespace

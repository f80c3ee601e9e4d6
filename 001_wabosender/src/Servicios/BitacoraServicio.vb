Imports System.Text
Imports System.Runtime.InteropServices
Imports Cytenor.Data
Imports wa_bo_sender.Util

Namespace Servicios
    Public Class BitacoraServicio
        Inherits Common


        ''' <summary>
        ''' Builds the INSERT text for one t_log_hh row. The shared builder is emptied first, so the
        ''' returned string holds only this statement. The column list and the values list must stay
        ''' in the same order and length. logId is appended as given, without FormatD, so the caller
        ''' must pass it already in a form the SQL can take. For example, a sequence value of 57
        ''' yields ", 57," after the system_company_id value.
        ''' </summary>
        Private Function GetSqlLogHhInsert(builder As StringBuilder, row As DataRow, logId As String) As String
            builder.Length = 0
            builder.Append(" insert into t_log_hh ( ")
            builder.Append(" system_company_id")
            builder.Append(" , log_id, card_code")
            builder.Append(" , card_name, address")
            builder.Append(" , event_id")
            builder.Append(" , event_description")
            builder.Append(" , route_id")
            builder.Append(" , route_description")
            builder.Append(" , slp_code")
            builder.Append(" , slp_name")
            builder.Append(" , supervisor_id")
            builder.Append(" , supervisor_name")
            builder.Append(" , route_kind_id")
            builder.Append(" , route_channel_id")
            builder.Append(" , start_date")
            builder.Append(" , end_date")
            builder.Append(" , route_date")
            builder.Append(" , esfa_status")
            builder.Append(" , key1 ")
            builder.Append(" , key2 ")
            builder.Append(" , key3 ")
            builder.Append(" , key4 ")
            builder.Append(" , date_key1 ")
            ' Optional coordinates: the same Contains test is repeated when the values are
            ' written, so both lists gain or lose the two columns together. A table that has
            ' longitude but no latitude column makes row("latitude") throw.
            If row.Table.Columns.Contains("longitude") Then
                builder.Append(" , longitude ")
                builder.Append(" , latitude ")
            End If
            builder.Append(" ) ")
            builder.Append(" values ( 	")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(logId)
            builder.Append(",")
            builder.Append(FormatD(row("card_code"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("card_name"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("address"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("event_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("event_description"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_description"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("slp_code"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("slp_name"), Format.String, "NULL"))
            builder.Append(",")
            ' Unlike the other text columns, supervisor_id passes a quoted dash as FormatD's third
            ' argument instead of NULL.
            builder.Append(FormatD(row("supervisor_id"), Format.String, "'-'"))
            builder.Append(",")
            builder.Append(FormatD(row("supervisor_name"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_kind_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_channel_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("start_date"), Format.Date, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("end_date"), Format.Date, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_date"), Format.Date, "NULL"))
            ' The literal '0' fills the esfa_status column, which has no source field in the row.
            ' It sits between route_date and key1 to match the column list.
            builder.Append(", '0' ,")
            builder.Append(FormatD(row("key1"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("key2"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("key3"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("key4"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("date_key1"), Format.Date, "NULL"))
            If row.Table.Columns.Contains("longitude") Then
                builder.Append(" , ")
                builder.Append(FormatD(row("longitude"), Format.Numeric, "NULL"))
                builder.Append(" ,  ")
                builder.Append(FormatD(row("latitude"), Format.Numeric, "NULL"))
            End If
            builder.Append(")")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Builds the INSERT text for one t_report row: 30 columns and 30 values, both split into
        ''' the same seven numbered groups. Adding a field means adding it to both halves at the
        ''' same group position. Text fields, numeric totals and doc_date each use the matching
        ''' FormatD kind. Like the log builder, it clears and reuses the caller's builder.
        ''' </summary>
        Private Function GetSqlReportInsert(builder As StringBuilder, row As DataRow) As String
            builder.Length = 0
            builder.Append(" insert into t_report ( ")
            '1
            builder.Append(" type")
            builder.Append(" , system_company_id")
            builder.Append(" , route_id")
            builder.Append(" , slp_code")
            '2
            builder.Append(" , titulo1")
            builder.Append(" , titulo2")
            builder.Append(" , titulo3")
            builder.Append(" , titulo4")
            builder.Append(" , titulo5")
            builder.Append(" , titulo6")
            '3
            builder.Append(" , nit_emisor")
            builder.Append(" , telefono")
            builder.Append(" , nombre_serie")
            builder.Append(" , resolucion")
            builder.Append(" , rango_resolucion")
            builder.Append(" , series")
            builder.Append(" , serie_type")
            '4
            builder.Append(" , doc_num")
            builder.Append(" , doc_date ")
            '5
            builder.Append(" , initial_doc_num ")
            builder.Append(" , final_doc_num ")
            builder.Append(" , total_docs ")
            '6
            builder.Append(" , subtotal ")
            builder.Append(" , total_gravado ")
            builder.Append(" , total_excento ")
            builder.Append(" , total_no_sujeto ")
            builder.Append(" , total_devolucion ")
            builder.Append(" , total ")
            '7
            builder.Append(" , total_credito ")
            builder.Append(" , total_contado ")
            builder.Append(" ) ")
            builder.Append(" values ( ")
            '1
            builder.Append(FormatD(row("type"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("system_company_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("route_id"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("slp_code"), Format.String, "NULL"))
            '2
            builder.Append(",")
            builder.Append(FormatD(row("titulo1"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("titulo2"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("titulo3"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("titulo4"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("titulo5"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("titulo6"), Format.String, "NULL"))
            '3
            builder.Append(",")
            ' nit_emisor is the only report column whose third FormatD argument is a quoted dash
            ' rather than NULL.
            builder.Append(FormatD(row("nit_emisor"), Format.String, "'-'"))
            builder.Append(",")
            builder.Append(FormatD(row("telefono"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("nombre_serie"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("resolucion"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("rango_resolucion"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("series"), Format.String, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("serie_type"), Format.String, "NULL"))
            '4
            builder.Append(",")
            builder.Append(FormatD(row("doc_num"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("doc_date"), Format.Date, "NULL"))
            '5
            builder.Append(",")
            builder.Append(FormatD(row("initial_doc_num"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("final_doc_num"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total_docs"), Format.Numeric, "NULL"))
            '6
            builder.Append(",")
            builder.Append(FormatD(row("subtotal"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total_gravado"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total_excento"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total_no_sujeto"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total_devolucion"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total"), Format.Numeric, "NULL"))
            '7
            builder.Append(",")
            builder.Append(FormatD(row("total_credito"), Format.Numeric, "NULL"))
            builder.Append(",")
            builder.Append(FormatD(row("total_contado"), Format.Numeric, "NULL"))
            builder.Append(")")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' SendLog reports each failure through this event, with the file name as a prefix, instead
        ''' of throwing, so callers must subscribe to see the message.
        ''' </summary>
        Public Event OcurrioUnError As Action(Of String)
        ''' <summary>
        ''' Passes the file and database manager to the base class, and keeps tpath in TempPath on
        ''' the base for later use.
        ''' </summary>
        Public Sub New(fileInfo As IO.FileInfo, manager As Cytenor.Application.eSFA.Data.DBManager, tpath As String)
            MyBase.New(fileInfo, manager)
            TempPath = tpath
        End Sub


        ''' <summary>
        ''' Pushes the log tables of one synchronised data set into the database inside a single
        ''' transaction. It then removes those tables and the 'log' preset from the data set and
        ''' saves it as a temp file. The transaction is committed only if that save succeeds.
        ''' blnErrorInFile is only ever set to True here, so on success the caller's own initial
        ''' value stays as it was.
        ''' </summary>
        Public Sub SendLog(log As DataSet, <Out> ByRef blnErrorInFile As Boolean)
            Dim intTransacion As Integer

            Dim builder As New StringBuilder
            Try
                ' If a transaction cannot even be started, nothing has been written yet, so the
                ' method flags the error and returns without any rollback.
                intTransacion = Manager.Transaction.Begin()

            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Bitacora: " & ex.Message)
                Return
            End Try
            Dim docEntry As Long
            Try
                ' Any failure on a t_log_hh row is rethrown by the nested handlers and reaches the
                ' outer Catch. That rolls back the whole sync, including rows already inserted,
                ' unlike report rows below. This table is tested with Is Nothing, while the others
                ' use Tables.Contains.
                If Not log.Tables("t_log_hh") Is Nothing AndAlso log.Tables("t_log_hh").Rows.Count > 0 Then
                    Try
                        For Each row As DataRow In log.Tables("t_log_hh").Rows
                            Try
                                ' A new s_log_hh sequence value is fetched for every row, so each
                                ' log row gets its own log_id inside the transaction.
                                Dim codigoLog = Manager.GetSequenceValue("s_log_hh")
                                Manager.ExecuteNonQuery(GetSqlLogHhInsert(builder, row, codigoLog), intTransacion)
                            Catch ex As Exception
                                Throw
                            End Try
                        Next
                    Catch
                        Throw
                    End Try
                End If

                '----------------------------------
                'enviar actualizaciones de password
                '----------------------------------
                If log.Tables.Contains("t_password_log") AndAlso log.Tables("t_password_log").Rows.Count > 0 Then
                    ' For each password change, two statements run through the shared
                    ' Manager.Query builder. The With block sets up the T_USER update and
                    ' ExecuteNonQuery runs it. Only then is the query rebuilt as the
                    ' T_PASSWORD_LOG insert. Merging the two blocks would mix both statements in
                    ' one query.
                    For Each row As DataRow In log.Tables("t_password_log").Rows
                        docEntry = row("DOC_ENTRY")
                        ' Actualizo la clave del usuario 
                        With Manager.Query
                            .Update("PASSWORD", row("NEW_PASSWORD").ToString())
                            .From("T_USER")
                            .Where("USER_ID", QueryBuilder.RelOps.Equals, row("OWNER_USER_ID").ToString())
                        End With
                        Manager.ExecuteNonQuery(intTransacion)

                        ' The BITACORA_CLAVE sequence value is turned into Int32 for DOC_ENTRY. A
                        ' value above Int32.MaxValue, or text that is not a number, throws and
                        ' rolls back the whole sync.
                        Dim docEntry_txt = Manager.GetSequenceValue("BITACORA_CLAVE")
                        With Manager.Query
                            ' Inserto la bitacora de cambio 
                            .Insert("DOC_ENTRY", Convert.ToInt32(docEntry_txt))
                            .Insert("SYSTEM_COMPANY_ID", row("SYSTEM_COMPANY_ID").ToString())
                            .Insert("LOGIN_USER_ID", row("LOGIN_USER_ID").ToString())
                            .Insert("OWNER_USER_ID", row("OWNER_USER_ID").ToString())
                            ' DATE_TIME must hold a convertible value. A DBNull here makes
                            ' Convert.ToDateTime throw, which rolls back everything.
                            .Insert("DATE_TIME", Convert.ToDateTime(row("DATE_TIME")))
                            .Insert("OLD_PASSWORD", row("OLD_PASSWORD").ToString())
                            .Insert("NEW_PASSWORD", row("NEW_PASSWORD").ToString())
                            .From("T_PASSWORD_LOG")
                        End With
                        Manager.ExecuteNonQuery(intTransacion)
                    Next
                End If
                '----------------------------------
                'FIn enviar actualizaciones de password
                '----------------------------------

                '''''---------Envio de reportes---------------------------------
                If log.Tables.Contains("t_report") AndAlso log.Tables("t_report").Rows.Count > 0 Then
                    For Each row As DataRow In log.Tables("t_report").Rows
                        ' Reports already present, as decided by ExisteElDocumento, are skipped,
                        ' so sending the same file again does not duplicate them.
                        If Not ExisteElDocumento(row, intTransacion, "t_report") Then
                            Try
                                ' A failed report insert is swallowed on purpose, so the loop goes
                                ' on and the rest of the transaction can still commit.
                                Dim sqlReport As String = GetSqlReportInsert(builder, row)
                                Manager.ExecuteNonQuery(sqlReport, intTransacion)
                            Catch ex As Exception
                                'si el registro falla puede volverlo a intentar la siguiente sincronizacion
                            End Try
                        End If
                    Next
                End If
                ' The sent tables are removed from the data set before it is saved, so the temp
                ' file no longer carries what has just been written to the database.
                RemoveDtFromDs(log, "T_PASSWORD_LOG")
                RemoveDtFromDs(log, "t_log_hh")
                RemoveDtFromDs(log, "t_report")

                ' t_presets is read without an existence check. If it is missing, Tables returns
                ' Nothing and the call fails into the outer Catch, which rolls back. Only the
                ' first 'log' preset row is deleted; Select is evaluated twice to find it.
                If log.Tables("t_presets").Select(" set_name = 'log'").Length > 0 Then
                    log.Tables("t_presets").Select(" set_name = 'log'")(0).Delete()
                End If

                ' The database commit depends on the temp file save, so the database writes and
                ' the trimmed file either both take effect or the writes are undone. A False
                ' result rolls back and reports a message with no exception text.
                If SaveTempFile(log) Then
                    Manager.Transaction.Commit(intTransacion)
                Else
                    Manager.Transaction.Rollback(intTransacion)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Bitacora")
                End If

            Catch ex As Exception
                ' The shared error path for every failure after Begin: it undoes all inserts and
                ' updates in this transaction, flags the file and raises the event with the
                ' exception message.
                Manager.Transaction.Rollback(intTransacion)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(FileInfo.Name & " Error al sincronizar Bitacora: " & ex.Message)
            End Try
        End Sub

    End Class
End Namespace

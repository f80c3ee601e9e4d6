Imports Cytenor.Application.eSFA.Data
Imports Cytenor.Application.eSFA.Data.DBManager
Imports wa_bo_sender.Util

Namespace Servicios
Public Class SeguridadServicio : Inherits Common
    Sub New(ByVal fileInfo As IO.FileInfo, ByVal manager As DBManager, ByVal tpath As String)
        MyBase.New(fileInfo, manager)
        TempPath = tpath
    End Sub
    Public Event OcurrioUnError As Action(Of String)

    ''' <summary>
    ''' Applies each row of T_AUTHORIZATION_CODES as an UPDATE inside one transaction, then commits
    ''' only if SaveTempFile returns True. Any failure sets blnErrorInFile to True and raises
    ''' OcurrioUnError, but the flag is never reset to False here.
    ''' </summary>
    Public Sub EnviarCodigosDeAutorizacion(ByVal codigosDeAutorizacion As DataSet, ByRef blnErrorInFile As Boolean)
        Dim trans As Integer
        Dim strSql As New Text.StringBuilder
        ' If the transaction cannot begin, the error is reported and the method exits before the
        ' dataset is changed.
        Try
            trans = Manager.Transaction.Begin
        Catch ex As Exception
            blnErrorInFile = True
            RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Codigos de Autorizacion: " & Me.DarError(ex))
            Exit Sub
        End Try
        Try
            ' A missing or empty table skips the updates but still goes on to the cleanup and save
            ' steps.
            If Not codigosDeAutorizacion.Tables("T_AUTHORIZATION_CODES") Is Nothing _
            AndAlso codigosDeAutorizacion.Tables("T_AUTHORIZATION_CODES").Rows.Count > 0 Then
                Try
                    For Each dr As DataRow In codigosDeAutorizacion.Tables("T_AUTHORIZATION_CODES").Rows
                        Manager.ExecuteNonQuery(DarUpdateCodigoDeAutorizacion(strSql, dr), trans)
                    Next
                Catch
                    Throw
                End Try
            End If
            ' The table and the preset row are removed before SaveTempFile, so the saved dataset
            ' no longer holds them.
            RemoveDtFromDs(codigosDeAutorizacion, "T_AUTHORIZATION_CODES")
            ' Only the first matching preset row is deleted. If there is no t_presets table,
            ' Tables returns Nothing and the exception goes to the rollback handler.
            If codigosDeAutorizacion.Tables("t_presets").Select(" set_name = 'CodigosDeAutorizacion'").Length > 0 Then
                codigosDeAutorizacion.Tables("t_presets").Select(" set_name = 'CodigosDeAutorizacion'")(0).Delete()
            End If
            If SaveTempFile(codigosDeAutorizacion) Then
                Manager.Transaction.Commit(trans)
            Else
                Manager.Transaction.Rollback(trans)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Codigos de Autorizacion")
            End If
        Catch ex As Exception
            Manager.Transaction.Rollback(trans)
            blnErrorInFile = True
            RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al sincronizar Codigos de Autorizacion: " & Me.DarError(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Clears and reuses the caller's StringBuilder for each row. The row is matched on
    ''' AUTHORIZATION_CODE, SYSTEM_COMPANY_ID and ROUTE_ID together, and each value is passed to
    ''' FormatD with "NULL" as its third argument.
    ''' </summary>
    Private Function DarUpdateCodigoDeAutorizacion(ByVal strSql As Text.StringBuilder, ByVal dr As DataRow) As String
        strSql.Length = 0
        strSql.Append(" UPDATE ")
        strSql.Append(" T_AUTHORIZATION_CODES")
        strSql.Append(" SET    ")
        strSql.Append(" STATUS_2           = ")
        strSql.Append(FormatD(dr.Item("STATUS_2"), Format.Numeric, "NULL"))
        strSql.Append(" ,")
        strSql.Append(" START_DATE         = ")
        strSql.Append(FormatD(dr.Item("START_DATE"), Format.Time, "NULL"))
        strSql.Append(" ,")
        strSql.Append(" END_DATE           = ")
        strSql.Append(FormatD(dr.Item("END_DATE"), Format.Time, "NULL"))
        strSql.Append(" ,")
        strSql.Append(" SALE_EMPLOYEE_ID   = ")
        strSql.Append(FormatD(dr.Item("SALE_EMPLOYEE_ID"), Format.String, "NULL"))
        strSql.Append(" WHERE  ")
        strSql.Append(" AUTHORIZATION_CODE = ")
        strSql.Append(FormatD(dr.Item("AUTHORIZATION_CODE"), Format.String, "NULL"))
        strSql.Append(" AND    SYSTEM_COMPANY_ID  = ")
        strSql.Append(FormatD(dr.Item("SYSTEM_COMPANY_ID"), Format.String, "NULL"))
        strSql.Append(" AND    ROUTE_ID           = ")
        strSql.Append(FormatD(dr.Item("ROUTE_ID"), Format.String, "NULL"))
        Return strSql.ToString
    End Function
End Class
End Namespace

Imports Cytenor.Application.eSFA.Data
Imports wa_bo_sender.Util

Namespace Servicios
    ''' <summary>
    ''' Writes the package's survey answers (t_survey_result) to T_SURVEY_RESULT, one row each,
    ''' keyed by s_survey_result and stamped with the route and sale employee of the package.
    ''' </summary>
    Public Class EncuestaServicio : Inherits Common
        Sub New(ByVal fileInfo As IO.FileInfo, ByVal manager As DBManager, ByVal tpath As String)
            MyBase.New(fileInfo, manager)
            ' TempPath is set after the base constructor has run, so it is not available while
            ' that constructor runs.
            TempPath = tpath
        End Sub
        Public Event OcurrioUnError As Action(Of String)

        ''' <summary>
        ''' blnErrorInFile is only ever set to True here, never reset, so the caller keeps one error
        ''' flag across several sets of the same package.
        ''' </summary>
        Public Sub SendSurveyResult(ByVal surveyResult As DataSet, ByVal routeId As String, ByVal saleEmployeeId As String, ByRef blnErrorInFile As Boolean)
            Dim trans As Integer
            Try
                ' If Begin throws, no transaction exists, so the method reports the error and
                ' returns without calling Rollback.
                trans = Manager.Transaction.Begin
            Catch ex As Exception
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al enviar encuestas: " & Me.DarError(ex))
                Exit Sub
            End Try
            Try
                ' If the table is missing, nothing is inserted, but the preset is still removed
                ' and the temp file is still saved and committed.
                If surveyResult.Tables("t_survey_result") IsNot Nothing Then
                    For Each dr As DataRow In surveyResult.Tables("t_survey_result").Rows
                        With Manager.Query
                            .From("T_SURVEY_RESULT")
                            ' Each answer row gets its own DOC_ENTRY from the s_survey_result
                            ' sequence. ROUTE_ID and SALE_EMPLOYEE_ID come from the package's
                            ' route, not from the row.
                            .Insert("DOC_ENTRY", Manager.GetSequenceValue("s_survey_result"))
                            .Insert("ROUTE_ID", routeId)
                            .Insert("SALE_EMPLOYEE_ID", saleEmployeeId)
                            For Each dc As DataColumn In dr.Table.Columns
                                ' A column named DOC_ENTRY, ROUTE_ID or SALE_EMPLOYEE_ID, in any
                                ' letter case, is skipped, so it cannot add the column a second
                                ' time over the package values set above.
                                If Array.IndexOf({"DOC_ENTRY", "ROUTE_ID", "SALE_EMPLOYEE_ID"}, dc.ColumnName.ToUpper()) < 0 Then .Insert(dc.ColumnName, dr(dc))
                            Next
                        End With
                        ' Every row is its own insert within the one transaction, so a refused row
                        ' undoes the rows before it through the Catch block.
                        Manager.ExecuteNonQuery(trans)
                    Next
                End If
                ' The table and its preset row are dropped from the data set before it is saved,
                ' so the temp copy no longer holds the survey set. A missing t_presets table
                ' throws here and rolls everything back.
                RemoveDtFromDs(surveyResult, "t_survey_result")
                If surveyResult.Tables("t_presets").Select(" set_name = 'survey_result'").Length > 0 Then
                    surveyResult.Tables("t_presets").Select(" set_name = 'survey_result'")(0).Delete()
                End If
                ' The commit happens only when the temp copy is saved, so the database rows and
                ' the saved file change together or not at all.
                If SaveTempFile(surveyResult) Then
                    Manager.Transaction.Commit(trans)
                Else
                    Manager.Transaction.Rollback(trans)
                    blnErrorInFile = True
                    RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al enviar encuestas")
                End If
            Catch ex As Exception
                Manager.Transaction.Rollback(trans)
                blnErrorInFile = True
                RaiseEvent OcurrioUnError(Me.FileInfo.Name & " Error al enviar encuestas: " & Me.DarError(ex))
            End Try
        End Sub
    End Class
End Namespace

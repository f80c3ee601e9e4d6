Imports Cytenor.Application.eSFA.Data

Namespace Servicios
    ''' <summary>
    ''' Stores a failure in T_FAILURE_LOG under an id from S_FAILURE_LOG, and returns that id.
    ''' </summary>
    Public Class FailureLog

        Private ReadOnly Manager As DBManager

        Public Sub New(ByVal manager As DBManager)
            Me.Manager = manager
        End Sub

        Public Function SaveFailureLog(ByVal lastQuery As String, ByVal eventDate As DateTime, ByVal message As String, ByVal exceptionType As String, _
                                       ByVal originApp As String, ByVal originMethod As String, ByVal nativeErrorCode As String) As Long
            ' The id is drawn from S_FAILURE_LOG before the insert, so the method can return it to
            ' the caller to refer to the stored row.
            Dim id As Long = CLng(Manager.GetSequenceValue("S_FAILURE_LOG"))
            ' The row is written on a connection of its own, opened here and disposed at the end,
            ' and the transaction id passed to Comando is -1.
            Using conn As IDbConnection = Manager.Factory.GetConnection()
                conn.Open()
                ' The eight ? markers take the eight values in the listed order, from ID through
                ' NATIVE_ERROR_CODE.
                Using cmd As IDbCommand = Manager.Comando("INSERT INTO T_FAILURE_LOG (ID, LAST_QUERY, EVENT_DATE, MESSAGE, EXCEPTION_TYPE, ORIGIN_APP, ORIGIN_METHOD, NATIVE_ERROR_CODE) VALUES (?, ?, ?, ?, ?, ?, ?, ?)", _
                                                          conn, -1, id, lastQuery, eventDate, message, exceptionType, originApp, originMethod, nativeErrorCode)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return id
        End Function

    End Class
End Namespace

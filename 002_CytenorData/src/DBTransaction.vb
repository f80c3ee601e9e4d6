''' <summary>
''' Open transactions by id, each on a connection of its own. Commit and Rollback close it.
''' </summary>
Public Class DBTransaction

    Private ReadOnly Manager As DBManager
    ''' <summary>
    ''' Each transaction's connection stays open from Begin until Terminar closes it.
    ''' </summary>
    Private ReadOnly Abiertas As New Dictionary(Of Integer, IDbTransaction)
    ''' <summary>
    ''' Ids start at 1 and keep growing for each instance, so -1 never names an open transaction.
    ''' </summary>
    Private Siguiente As Integer = 0

    Friend Sub New(ByVal manager As DBManager)
        Me.Manager = manager
    End Sub

    Public Function Begin() As Integer
        Dim conn As IDbConnection = Manager.Factory.GetConnection()
        conn.Open()
        Dim tran As IDbTransaction = conn.BeginTransaction()
        ' Opening the connection happens outside the lock; only the counter and the map are
        ' guarded.
        SyncLock Abiertas
            Siguiente += 1
            Abiertas.Add(Siguiente, tran)
            Return Siguiente
        End SyncLock
    End Function

    Public Sub Commit(ByVal id As Integer)
        Terminar(id, True)
    End Sub

    Public Sub Rollback(ByVal id As Integer)
        Terminar(id, False)
    End Sub

    Private Sub Terminar(ByVal id As Integer, ByVal confirmar As Boolean)
        Dim tran As IDbTransaction
        SyncLock Abiertas
            ' An unknown or already finished id throws KeyNotFoundException here, before any
            ' connection is touched.
            tran = Abiertas(id)
            Abiertas.Remove(id)
        End SyncLock
        ' The connection is read first because a finished transaction can drop its Connection
        ' reference.
        Dim conn As IDbConnection = tran.Connection
        Try
            If confirmar Then tran.Commit() Else tran.Rollback()
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    Public Function DarTransaccion(ByVal id As Integer) As IDbTransaction
        ' -1 stands for no transaction and gives Nothing.
        If id = -1 Then Return Nothing
        SyncLock Abiertas
            Return Abiertas(id)
        End SyncLock
    End Function

    Public Function DarConexion(ByVal id As Integer) As IDbConnection
        Return DarTransaccion(id).Connection
    End Function

End Class

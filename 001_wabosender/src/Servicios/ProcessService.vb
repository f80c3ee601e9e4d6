' Runs batch passes over zip files. Each pass moves up to Helper.MaximoProcesos of the oldest
' pending zips into the processing folder and starts one ProcessFileService thread per zip found
' there, with at most ten. It then polls until every thread has ended. Each worker's events are
' re-raised through this class's own events. When no zip is left in processing, the
' duplicate-removal procedures can run in one transaction. All workers receive the same retry
' SortedList, and _arrProcFiles keeps them so KillProcess can abort the live threads.
Imports Cytenor.Application.eSFA.Data
Imports System.IO
Imports System.Text
Imports System.Threading
Imports wa_bo_sender.DTO
Imports System.Collections.Generic


Namespace Servicios
Public Class ProcessService

#Region "Events"
    Public Event ProcessingFile(ByVal strMsg As String)
    Public Event ProcessedFile(ByVal strMsg As String)
    Public Event ErrorFile(ByVal strMsg As String)
    Public Event FatalError(ByVal strMsg As String)
#End Region

#Region "Variables"
    ''' <summary>
    ''' Holds the workers of the current pass. It is cleared when each pass starts and is read by
    ''' both the wait loop and KillProcess.
    ''' </summary>
    Private ReadOnly _arrProcFiles As System.Collections.ArrayList = New ArrayList()
    ''' <summary>
    ''' Built once here and never cleared by StarProcess, so the per-file data handed to every
    ''' worker as IntentosXArchivo persists across passes.
    ''' </summary>
    Private ReadOnly _lsIntentosXArchivo As New System.Collections.Generic.SortedList(Of String, Nodo)()
    Private ReadOnly _errorPath As String
    Private ReadOnly _pendingPath As String
    Private ReadOnly _processedPath As String
    Private ReadOnly _processingPath As String
    Private ReadOnly _tempPath As String
    Private ReadOnly _processDup As String
#End Region

#Region "Constructors"

    ''' <summary>
    ''' processingPath is joined to file names by plain concatenation, so it must end with a
    ''' directory separator. The duplicate procedures run only when processDup equals "1".
    ''' </summary>
    Public Sub New(ByVal processedPath As String, ByVal errorPath As String, ByVal processingPath As String, _
                   ByVal pendingPath As String, ByVal tempPath As String, ByVal processDup As String)
        MyBase.New()

        _processingPath = processingPath
        _processedPath = processedPath
        _pendingPath = pendingPath
        _errorPath = errorPath
        _tempPath = tempPath
        _processDup = processDup

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Only threads that are still alive are aborted; a worker whose thread has already finished is
    ''' skipped.
    ''' </summary>
    Public Sub KillProcess()

        '_arrprocfiles se ubca en el proceso y se usa como referencia
        Dim i As Integer = 0
        For i = 0 To _arrProcFiles.Count - 1
            If CType(_arrProcFiles(i), ProcessFileService).CurrentThread.IsAlive Then
                CType(_arrProcFiles(i), ProcessFileService).CurrentThread.Abort()
            End If
        Next
    End Sub

#End Region

#Region "Private Method"
    ''' <summary>
    ''' Moves zips oldest first by LastWriteTime: with MaximoProcesos = 3 and five pending zips, the
    ''' three oldest move. A zip whose name already exists in processing stays in pending but still
    ''' counts toward the limit.
    ''' </summary>
    Private Sub MoveToProccessing()
        Dim intMaxProcess As Integer = Util.Helper.MaximoProcesos
        Dim intFileCount As Integer = 0

        Dim dirinfo As New DirectoryInfo(_pendingPath)
        Dim fint As FileInfo
        Dim listZip = dirinfo.GetFiles("*.zip")
        For Each fint In listZip.OrderBy(Function(f) f.LastWriteTime).ToArray()
            If Not File.Exists(_processingPath + fint.Name) Then
                fint.MoveTo(_processingPath + fint.Name)
            End If

            intFileCount += 1
            If intFileCount >= intMaxProcess Then
                Exit For
            End If
        Next
    End Sub

    Protected Sub OnFileError(ByVal msg As String)
        'invokes the event safely
        RaiseEvent ErrorFile(msg)
    End Sub

    Protected Sub OnFatalError(ByVal msg As String)
        'invokes the event safely
        RaiseEvent FatalError(msg)
    End Sub

    Protected Sub OnProcessedFile(ByVal msg As String)
        'invokes the event safely
        RaiseEvent ProcessedFile(msg)
    End Sub

    Protected Sub OnProcessingFile(ByVal msg As String)
        'invokes the event safely
        RaiseEvent ProcessingFile(msg)
    End Sub

#End Region

    ''' <summary>
    ''' A pass starts only when the processing folder holds no zip. It then fills that folder, runs
    ''' the workers, and blocks until all of them finish. Every worker of the pass receives the same
    ''' dbManager.
    ''' </summary>
    Public Function StarProcess(ByRef dbManager As DBManager) As String
        Dim i As Integer = 0
        Dim dirinfo As New DirectoryInfo(_processingPath)
        '' ES NECESARIO VALIDAR QUE EL DIR de procesando el DIR Pendiente no contenga archivos antes de
        ' proceder a mover un archivo nuevo en la carpeta
        'La invocacion tiene q estar en el cliente no aqui, no puede levantare mas de un proces

        If ValidateProccessingState() Then
            _arrProcFiles.Clear()
            Thread.Sleep(1000)
            MoveToProccessing()
            Dim fis As FileInfo
            ' At most ten workers are started per pass, whatever MaximoProcesos is set to.
            For Each fis In dirinfo.GetFiles("*.zip")

                'El detalle se ejecuta en la funcion de proceso dell zip
                'el archivo de temp se elimina en la misma funcion
                Dim pfs As ProcessFileService = New ProcessFileService(fis, dbManager, _tempPath)

                AddHandler pfs.ErrorFile, AddressOf OnFileError
                AddHandler pfs.ProcessedFile, AddressOf OnProcessedFile
                AddHandler pfs.ProcessingFile, AddressOf OnProcessingFile
                AddHandler pfs.FatalError, AddressOf OnFatalError
                pfs.ErrorPath = _errorPath
                pfs.ProcessedPath = _processedPath
                pfs.ProcessingPath = _processingPath
                pfs.TempPath = _tempPath
                pfs.PendingPath = _pendingPath
                pfs.IntentosXArchivo = _lsIntentosXArchivo
                ' Handlers and paths are set before Start so that the worker's first event already
                ' reaches this class.
                pfs.CurrentThread = New Thread(AddressOf pfs.ProcessFile)
                _arrProcFiles.Add(pfs)
                pfs.CurrentThread.Start()
                i += 1
                If i >= 10 Then
                    Exit For
                End If

            Next
            Dim intAlive As Integer
            ' Busy-wait: intAlive becomes 1 as soon as one live thread is found. DoEvents lets a
            ' hosting UI keep pumping messages, and any exception it raises is ignored.
            Do
                intAlive = 0
                For i = 0 To _arrProcFiles.Count - 1


                    If CType(_arrProcFiles(i), ProcessFileService).CurrentThread.IsAlive Then
                        intAlive = 1
                        Exit For
                    End If

                Next

                Try
                    Application.DoEvents()
                Catch x As Exception
                End Try

            Loop While intAlive = 1
        Else
            ' The zips left in processing wait for the recovery: another pass would only find them again.
            Return ""
        End If
        GC.Collect()
        ' Another call is made only while zips remain in processing after every worker of this
        ' pass has ended.
        If dirinfo.GetFiles("*.zip").Length > 0 Then
            Return StarProcess(dbManager)
        Else
            'CONTROL DE CIERRE
            '' ES NECESARIO VALIDAR QUE EL DIR de procesado no este vacio y permita la ejecucion del sp de
            '' inserto borrado de duplicados
            ' Se elimina si no hay error

            If _processDup = "1" Then
                ' Both procedures share one transaction. It is committed and reported through
                ' ProcessedFile on success, or rolled back with FatalError when
                ' EliminarDuplicadosSP returns False.
                Dim intIdTransaccion As Integer = dbManager.Transaction.Begin()
                If EliminarDuplicadosSP(intIdTransaccion, dbManager) Then
                    dbManager.Transaction.Commit(intIdTransaccion)
                    RaiseEvent ProcessedFile("Integridad SP Check")
                Else
                    dbManager.Transaction.Rollback(intIdTransaccion)
                    RaiseEvent FatalError(" Error SP Integridad ")
                End If
            End If
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Only an Oracle engine runs the two procedures, as one anonymous PL/SQL block inside the
    ''' caller's transaction; other engines return True without doing anything. Exceptions are
    ''' logged through Helper.RegistrarError and returned as False so the caller rolls back.
    ''' </summary>
    Private Function EliminarDuplicadosSP(ByRef intIdTransaccion As Integer, ByRef dbManager As DBManager) As Boolean
        Try
            If dbManager.DatabaseEngine.Equals(Cytenor.Data.DatabaseEngine.Oracle) Then
                Dim sb As New StringBuilder
                sb.Append("begin")
                sb.Append(System.Environment.NewLine)
                sb.Append("duplicate_bank_deposit;")
                sb.Append(System.Environment.NewLine)
                sb.Append("duplicate_payment;")
                sb.Append(System.Environment.NewLine)
                sb.Append("end;")
                dbManager.ExecuteNonQuery(sb.ToString, intIdTransaccion)
                Return True
            End If
            Return True

        Catch ex As Exception
            Util.Helper.RegistrarError("Error en SP' de integridad", System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, dbManager)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when processing holds no zip. Otherwise it raises FatalError, since
    ''' leftover zips mean an earlier run did not finish its files.
    ''' </summary>
    Private Function ValidateProccessingState() As Boolean
        Dim dirinfo As New DirectoryInfo(_processingPath)

        If dirinfo.GetFiles("*.zip").Length <= 0 Then
            Return True
        Else
            RaiseEvent FatalError("El Directorio de ""procesando"" no esta vacio es posible que el programa no se cerrara adecuadamente con antelación!")
            Return False
        End If
    End Function

End Class
End Namespace

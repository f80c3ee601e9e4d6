' Takes one zipped upload package, unpacks its XML into a DataSet, sends each data set it names to
' the matching service, then files the package as processed or errored. ProcessFile runs
' SendPackage, which reads route values from the first t_route row and walks the t_presets rows in
' order to pick services. The shared _blnErrorInFile flag then chooses between the error route
' (MoveTmpFileToError, then the move to ProcessedPath) and the clean route (delete the old
' processed copy, move, delete the temp copy). Packages that cannot be read are counted per file
' name in _lsIntentosXArchivo and go back to their path until the sixth failure sends them to
' ErrorPath. Progress and failures go out through four events, and every service's OcurrioUnError
' is forwarded as ErrorFile.
Imports System.Globalization
Imports System.IO
Imports wa_bo_sender.DTO
Imports wa_bo_sender.Util
Imports Cytenor.Application.eSFA.Data
Namespace Servicios
    Public Class ProcessFileService
        Inherits Common

#Region "Events"

        ''' <summary>
        ''' ProcessingFile reports progress and ProcessedFile reports success. ErrorFile reports a
        ''' failure of the package or of a service, through OnOcurrioUnError. FatalError is raised
        ''' only when a package that sent cleanly cannot be filed.
        ''' </summary>
        Public Event ProcessingFile(ByVal strMsg As String)
        Public Event ProcessedFile(ByVal strMsg As String)
        Public Event ErrorFile(ByVal strMsg As String)
        Public Event FatalError(ByVal strMsg As String)
#End Region

#Region "Atributos de empaquetado"
        'Antes era Private pero para MonitorBO necesito exponerla
        Public ProcessedPath As String
        ''' <summary>
        ''' Each path is joined to the file name by plain concatenation, as in ErrorPath &amp;
        ''' FileInfo.Name, so every path must end with a directory separator. Callers set these
        ''' public fields before ProcessFile.
        ''' </summary>
        Public ErrorPath As String
        Public ProcessingPath As String
        Public PendingPath As String

#End Region

#Region "Atributos de Transmisión"

        ''' <summary>
        ''' Error flag for the whole package. It is handed to every service send call and is set
        ''' here when a send throws or t_presets is missing. It starts False and nothing in this
        ''' class clears it, so one instance serves one run.
        ''' </summary>
        Private _blnErrorInFile As Boolean = False
#Region "Servicios de Transmisión"

        Private ReadOnly _ordenServicio As OrdenServicio
        Private ReadOnly _facturaServicio As FacturaServicio
        Private ReadOnly _retornoServicio As RetornoServicio
        Private ReadOnly _inventarioServicio As InventarioServicio
        Private ReadOnly _encuestaServicio As EncuestaServicio


#End Region

        ''' <summary>
        ''' Failure counts keyed by file name. A new instance gets its own empty list, so counts
        ''' build up across runs only when callers share one list through IntentosXArchivo.
        ''' </summary>
        Private _lsIntentosXArchivo As New SortedList(Of String, Nodo)

#End Region
        Public CurrentThread As Threading.Thread

#Region "Constructor "

        ''' <summary>
        ''' Each service gets the same file, database manager and temp path as this class. All their
        ''' OcurrioUnError events are wired here so service errors surface as ErrorFile on this
        ''' object.
        ''' </summary>
        Public Sub New(fileInfo As FileInfo, dbManager As DBManager, tpath As String)
            MyBase.New(fileInfo, dbManager)
            _ordenServicio = New OrdenServicio(fileInfo, dbManager, tpath)
            _facturaServicio = New FacturaServicio(fileInfo, dbManager, tpath)
            _retornoServicio = New RetornoServicio(fileInfo, dbManager, tpath)
            _inventarioServicio = New InventarioServicio(fileInfo, dbManager, tpath)
            _encuestaServicio = New EncuestaServicio(fileInfo, dbManager, tpath)

            _pagoServicio = New PagoServicio(fileInfo, dbManager, tpath)
            _objetivoDeVentaServicio = New ObjetivoDeVentaServicio(fileInfo, dbManager, tpath)
            _gastoServicio = New GastoServicio(fileInfo, dbManager, tpath)
            _analisisServicio = New AnalisisServicio(fileInfo, dbManager, tpath)
            _clienteServicio = New ClienteServicio(fileInfo, dbManager, tpath)
            _seguridadServicio = New SeguridadServicio(fileInfo, dbManager, tpath)
            _bitacoraServicio = New BitacoraServicio(fileInfo, dbManager, tpath)
            _bancoServio = New BancoServio(fileInfo, dbManager, tpath)
            TempPath = tpath

            AddHandler _bancoServio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _bitacoraServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _seguridadServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _clienteServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _analisisServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _gastoServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _objetivoDeVentaServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _pagoServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _ordenServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _facturaServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _retornoServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _inventarioServicio.OcurrioUnError, AddressOf OnOcurrioUnError
            AddHandler _encuestaServicio.OcurrioUnError, AddressOf OnOcurrioUnError

        End Sub

#End Region

        Protected Sub OnOcurrioUnError(ByVal msg As String)
            RaiseEvent ErrorFile(msg)
        End Sub
#Region "Métodos para comprimir y descomprimir"

        ''' <summary>
        ''' Counts a failed read of the package. Failures one to five store counts 1 to 5 and move
        ''' the file to ErrorPath and straight back, so it stays at its path for another try. The
        ''' sixth failure finds the count equal to 5, leaves the file in ErrorPath and drops the
        ''' entry, so a later file with that name starts over at 1. Any IO exception is reported
        ''' through ErrorFile and logged, and by then the count may already have been raised.
        ''' </summary>
        Private Sub AcondicionarArchivo()
            Try
                Dim blnExiste As Boolean
                blnExiste = _lsIntentosXArchivo.ContainsKey(FileInfo.Name)
                If (blnExiste) Then
                    Dim blnMayor As Boolean
                    blnMayor = _lsIntentosXArchivo(FileInfo.Name).NumeroVeces = 5
                    If (blnMayor) Then
                        System.IO.File.Move(FileInfo.FullName, ErrorPath & FileInfo.Name)
                        _lsIntentosXArchivo.Remove(FileInfo.Name)
                    Else
                        Dim objNodo As Nodo
                        objNodo = _lsIntentosXArchivo(FileInfo.Name)
                        objNodo.NumeroVeces += 1
                        System.IO.File.Move(FileInfo.FullName, ErrorPath & FileInfo.Name)
                        System.IO.File.Move(ErrorPath & FileInfo.Name, FileInfo.FullName)
                    End If
                Else
                    Dim objNodo As New Nodo
                    With objNodo
                        .NumeroVeces = 1
                        .NombreArchivo = FileInfo.Name
                    End With
                    _lsIntentosXArchivo.Add(FileInfo.Name, objNodo)
                    System.IO.File.Move(FileInfo.FullName, ErrorPath & FileInfo.Name)
                    System.IO.File.Move(ErrorPath & FileInfo.Name, FileInfo.FullName)

                End If
            Catch ex As Exception
                RaiseEvent ErrorFile(FileInfo.Name & " Error al tratar de recupera archivo " & ex.Message)
                Helper.RegistrarError("Error al tratar de recupera archivo", System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
            End Try
        End Sub
        ''' <summary>
        ''' Clears an older copy under ProcessedPath because MoveToProccessedFile uses
        ''' FileInfo.MoveTo, which fails when the target exists. A missing copy is not an error, so
        ''' False means the delete itself threw.
        ''' </summary>
        Private Function DeleteProcessedFile() As Boolean

            Try
                If (System.IO.File.Exists(ProcessedPath & FileInfo.Name)) Then System.IO.File.Delete(ProcessedPath & FileInfo.Name)
                Return True
            Catch ex As Exception
                Helper.RegistrarError("Error al eliminar archivo en proceso", System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Removes the copy under TempPath. File.Delete does not throw for a missing file, so False
        ''' comes only from an IO or access failure.
        ''' </summary>
        Private Function DelteTmpFile() As Boolean

            Try
                System.IO.File.Delete(TempPath & FileInfo.Name)
                Return True
            Catch ex As Exception
                Helper.RegistrarError("Error al eliminar archivo en temporal", System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns Nothing when the zip has no entries, and also when entries exist but no name
        ''' matches .xml or eXF.a. SendPackage treats both cases as an empty file. A damaged zip or
        ''' a wrong password throws to the caller.
        ''' </summary>
        Private Function GetDatasetFromZip() As DataSet

            ' The GUID name keeps the extracted XML from clashing with other files already in
            ' ProcessingPath.
            Dim xmlFileName As String = "{" & System.Guid.NewGuid.ToString & "}.xml"
            Dim csZip As New C1.C1Zip.C1ZipFile
            csZip.Password = "ZIP_PASSWORD_PLACEHOLDER"
            Dim dsDatos As DataSet = Nothing
            Dim intI As Int32
            csZip.Open(FileInfo.FullName)
            If (csZip.Entries.Count > 0) Then
                For intI = 0 To csZip.Entries.Count - 1
                    ' Each matching entry builds a new DataSet, so with several XML entries only
                    ' the last one read is returned. Each temporary XML file is deleted right
                    ' after it is read.
                    If csZip.Entries(intI).FileName.Contains(".xml") OrElse csZip.Entries(intI).FileName.Contains("eXF.a") Then
                        csZip.Entries.Extract(intI, ProcessingPath + xmlFileName)
                        dsDatos = New DataSet()
                        dsDatos.ReadXml(ProcessingPath + xmlFileName)
                        System.IO.File.Delete(ProcessingPath + xmlFileName)
                    Else
                        Dim filePath As String = csZip.Entries(intI).FileName
                        ' Only the last segment after / or \ is kept, so entries are flattened
                        ' into ProcessingPath and same-named entries from different folders
                        ' overwrite each other. The names . and .. are skipped.
                        filePath = filePath.Substring(filePath.LastIndexOfAny(New Char() {"/"c, "\"c}) + 1)
                        If filePath = "." OrElse filePath = ".." Then Continue For
                        csZip.Entries.Extract(intI, ProcessingPath + filePath)
                    End If
                Next
            Else
                Return Nothing
            End If
            Return dsDatos

        End Function
        ''' <summary>
        ''' Always returns a message for ErrorFile instead of throwing; a failure is logged and its
        ''' text goes into the returned message.
        ''' </summary>
        Private Function MoveTmpFileToError() As String
            Try

                ' A move fails if the target exists, so an older error copy is removed first.
                If System.IO.File.Exists(ErrorPath + FileInfo.Name) Then System.IO.File.Delete(ErrorPath + FileInfo.Name)
                If (System.IO.File.Exists(TempPath + FileInfo.Name)) Then
                    System.IO.File.Move(TempPath + FileInfo.Name, ErrorPath + FileInfo.Name)
                Else
                    ' Without a temp copy the package itself is copied: it still goes on to
                    ' processed, as after a temp copy's move.
                    FileInfo.CopyTo(ErrorPath + FileInfo.Name)
                End If

                Return "Archivo " & FileInfo.Name & " movido a archivos errados"
            Catch ex As Exception
                Helper.RegistrarError("Error al intentar mover el archivo: " + FileInfo.Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
                Return "Error al intentar mover el arhivo : " & FileInfo.Name & " " & ex.Message
            End Try
        End Function
        ''' <summary>
        ''' On success FileInfo.MoveTo repoints FileInfo at the ProcessedPath copy. FileInfo.Name is
        ''' unchanged, so later name-based paths still resolve.
        ''' </summary>
        Private Function MoveToProccessedFile() As Boolean
            Try
                FileInfo.MoveTo(ProcessedPath & FileInfo.Name)
                Return True
            Catch ex As Exception
                Helper.RegistrarError("Error al mover archivo a procesados", System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
                Return False
            End Try

        End Function
#End Region


        ''' <summary>
        ''' Runs the whole package synchronously on the caller's thread.
        ''' </summary>
        Public Sub ProcessFile()
            SendPackage()
        End Sub

        Private Sub SendPackage()
            ' Any culture-aware parsing or formatting on this thread follows es-GT from here on,
            ' including inside the service calls made below.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")
            Dim ds As DataSet
            Dim location, routeId, sysComId, wareHouseId, sei As String
            Dim paso As String = String.Empty
            Try
                ' paso records the step being run, so the error message shows which t_route
                ' column failed to read.
                paso = "gdfz" 'getDataSetFromZip
                ' A Nothing result is turned into an exception, so the failure message carries the
                ' step code gdfz.
                ds = GetDatasetFromZip()
                If ds Is Nothing Then
                    Throw New Exception("El archivo esta vacío")
                End If
                Dim blnExiste = ds.Tables.Contains("t_route")
                If blnExiste Then
                    paso = "tr"
                    With ds.Tables("t_route")
                        paso = "sei"
                        ' Only the first t_route row is read. An empty table or a missing required
                        ' column throws here, and paso names the column that failed. Route id,
                        ' condominium, month and year are also stored on Helper.
                        sei = .Rows(0).Item("sale_employee_id").ToString
                        paso = "ri"
                        routeId = .Rows(0).Item("route_id").ToString
                        Helper.RouteId = routeId
                        paso = "wi"
                        wareHouseId = .Rows(0).Item("warehouse_id").ToString
                        paso = "lc"
                        location = .Rows(0).Item("location").ToString
                        paso = "sci"
                        sysComId = .Rows(0).Item("system_company_id").ToString
                        ' Optional columns fall back to an empty string instead of throwing.
                        Helper.Condominium = If(.Rows(0).Table.Columns.Contains("condominium_id"), .Rows(0).Item("condominium_id").ToString, "")
                        Helper.Month = If(.Rows(0).Table.Columns.Contains("month"), .Rows(0).Item("month").ToString, "")
                        Helper.Year = If(.Rows(0).Table.Columns.Contains("year"), .Rows(0).Item("year").ToString, "")
                    End With
                Else
                    ' A package without t_route counts as done: it moves to ProcessedPath without
                    ' sending anything and without touching TempPath.
                    RaiseEvent ProcessingFile(FileInfo.Name + " En Proceso ")
                    RaiseEvent ProcessingFile(FileInfo.Name & " No contiene información de Ruta ")
                    RaiseEvent ProcessedFile(FileInfo.Name & "  Procesado")
                    DeleteProcessedFile()
                    MoveToProccessedFile()
                    Exit Sub
                End If
            Catch ex As Exception
                ' On a read failure the message shows the step code, for example "sei" when
                ' sale_employee_id is missing. The retry count is then updated, nothing is sent,
                ' and the error flag is left unchanged.
                RaiseEvent ErrorFile(FileInfo.Name & " Contenido de Archivo no valido " & paso & " " & ex.Message)
                AcondicionarArchivo()
                Helper.RegistrarError("Contenido de Archivo no valido", System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
                Exit Sub
            End Try
            ' Runs only after the route data has been read. MoveTmpFileToError and DelteTmpFile
            ' later look for a copy of this file under TempPath.
            SaveTempFile(ds)
            RaiseEvent ProcessingFile(FileInfo.Name & " En Proceso ")
            If (ds.Tables.Contains("t_presets")) Then
                ' Rows of t_presets run in table order, so that order fixes the order of sends. A
                ' set name listed twice is sent twice, and a name that matches no branch is
                ' ignored.
                Dim dt As DataTable = ds.Tables("t_presets").Copy()
                Try
                    For Each row As DataRow In dt.Rows()
                        Dim setName = row("set_name")
                        ' setName is typed Object, so these comparisons are late bound.
                        ' CodigosDeAutorizacion is the only exclusive branch; every other name is
                        ' tested against all of the Ifs below.
                        If (setName = "CodigosDeAutorizacion") Then

                            _seguridadServicio.EnviarCodigosDeAutorizacion(ds, _blnErrorInFile)

                        Else
                            If setName.Equals("validar_ordenes") Then
                                ' validar_ordenes and sale_orders call the same method and differ
                                ' only in the True/False argument. The invoice and return pairs
                                ' follow the same pattern.
                                _ordenServicio.SendSalesOrders(ds, sei, routeId, sysComId, wareHouseId, location, True, _blnErrorInFile)
                            End If

                            If setName.Equals("validar_facturas") Then
                                _facturaServicio.SendInvoices(ds, routeId, True, _blnErrorInFile)
                            End If

                            If setName.Equals("validar_retornos") Then
                                _retornoServicio.EnviarDocumentosDeRetorno(ds, routeId, True, _blnErrorInFile)
                            End If

                            If setName = "sale_orders" Then
                                _ordenServicio.SendSalesOrders(ds, sei, routeId, sysComId, wareHouseId, location, False, _blnErrorInFile)

                            End If

                            If setName = "invoices" Then
                                _facturaServicio.SendInvoices(ds, routeId, False, _blnErrorInFile)
                            End If

                            If setName = "payments" Then
                                _pagoServicio.SendPayments(ds, routeId, _blnErrorInFile)

                            End If

                            If setName = "returns" Then
                                _retornoServicio.EnviarDocumentosDeRetorno(ds, routeId, False, _blnErrorInFile)

                            End If

                            If setName = "inventory_task" Then
                                _inventarioServicio.SendInventoryTasks(ds, _blnErrorInFile, routeId)

                            End If

                            If setName = "survey_result" Then


                                _encuestaServicio.SendSurveyResult(ds, routeId, sei, _blnErrorInFile)

                            End If

                            If setName = "sale_goal" Then
                                _objetivoDeVentaServicio.SendSaleGoal(ds, routeId, sysComId, _blnErrorInFile)

                            End If

                            If setName = "expenses" Then
                                _gastoServicio.SendExpenses(ds, routeId, _blnErrorInFile)

                            End If

                            If setName = "datawarehouse" Then
                                _analisisServicio.SendDatawarehouse(ds, routeId, _blnErrorInFile)

                            End If

                            If setName = "customers" Then
                                _clienteServicio.SendCustomers(ds, routeId, sei, sysComId, sei, _blnErrorInFile)

                            End If

                            If setName = "log" Then
                                _bitacoraServicio.SendLog(ds, _blnErrorInFile)

                            End If

                            If setName = "deposit" Then
                                _bancoServio.SendDepositBank(ds, routeId, _blnErrorInFile)

                            End If
                        End If

                    Next
                Catch ex As Exception
                    ' An exception stops the remaining sets, is logged and sends the file to error.
                    _blnErrorInFile = True
                    Helper.RegistrarError("Error al enviar datos", System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, Manager)
                End Try
            Else
                ' Without t_presets nothing is sent, and the package takes the error route.
                _blnErrorInFile = True
                RaiseEvent ErrorFile(FileInfo.Name & " Este archivo no posee configuracion de envío ")
                Helper.RegistrarError(FileInfo.Name & " Este archivo no posee configuracion de envío ", System.Reflection.MethodInfo.GetCurrentMethod().Name, Nothing, Manager)
            End If

            ' On the error route, the temp copy (or the package itself) goes to ErrorPath, and the
            ' package still moves to ProcessedPath. Failures of these moves are only logged inside
            ' the helpers and never raise FatalError.
            If (_blnErrorInFile) Then
                RaiseEvent ProcessingFile("MoveTmpFileToError")
                Dim msg As String = MoveTmpFileToError()
                DeleteProcessedFile()
                MoveToProccessedFile()
                RaiseEvent ErrorFile(msg)
            Else


                ' On the clean route, each step runs only if the previous one returned True, and
                ' the first failure raises FatalError and stops. For example, a locked processed
                ' copy leaves the package in place and the temp copy undeleted.
                If (DeleteProcessedFile()) Then
                    If (MoveToProccessedFile()) Then
                        If (DelteTmpFile()) Then
                            RaiseEvent ProcessedFile(FileInfo.Name & "  Procesado")
                        Else
                            RaiseEvent FatalError(" El Archivo : " & FileInfo.Name & " No se pudo eliminar de temporales")
                            Helper.RegistrarError(" El Archivo : " & FileInfo.Name & " No se pudo eliminar de temporales", System.Reflection.MethodInfo.GetCurrentMethod().Name, Nothing, Manager)
                        End If
                    Else
                        RaiseEvent FatalError(" El Archivo : " & FileInfo.Name & " No se pudo mover a archivos procesados!")
                        Helper.RegistrarError(" El Archivo : " & FileInfo.Name & " No se pudo mover a archivos procesados!", System.Reflection.MethodInfo.GetCurrentMethod().Name, Nothing, Manager)
                    End If

                Else
                    RaiseEvent FatalError(" El Archivo : " & FileInfo.Name & " ya existe como procesado y no se pudo reescribir ")
                    Helper.RegistrarError(" El Archivo : " & FileInfo.Name & " ya existe como procesado y no se pudo reescribir ", System.Reflection.MethodInfo.GetCurrentMethod().Name, Nothing, Manager)
                End If

            End If
        End Sub

#Region "Atributos Lectura"
        Private ReadOnly _pagoServicio As PagoServicio
        Private ReadOnly _objetivoDeVentaServicio As ObjetivoDeVentaServicio
        Private ReadOnly _gastoServicio As GastoServicio
        Private ReadOnly _analisisServicio As AnalisisServicio
        Private ReadOnly _clienteServicio As ClienteServicio
        Private ReadOnly _seguridadServicio As SeguridadServicio
        Private ReadOnly _bitacoraServicio As BitacoraServicio
        Private ReadOnly _bancoServio As BancoServio
#End Region



        ''' <summary>
        ''' Write-only, so a caller can inject a shared failure-count list. Setting it replaces the
        ''' list this instance held, along with any counts stored in it.
        ''' </summary>
        Public WriteOnly Property IntentosXArchivo() As SortedList(Of String, Nodo)

            Set(value As SortedList(Of String, Nodo))
                _lsIntentosXArchivo = value
            End Set
        End Property
    End Class


End Namespace

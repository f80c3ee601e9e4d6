Imports System.Configuration
Imports System.Threading
Imports wa_bo_sender.DTO

' The tests share one database and the program's settings: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Inbox folders, packages as the handhelds send them, and a run of one package through
' ProcessFileService as ProcessService sets it up.
Public Module Bandeja

    Public ReadOnly Db As Cytenor.Application.eSFA.Data.DBManager

    ' The window reads the entry assembly's version, which a test domain lacks: running this
    ' assembly's empty Main gives it one.
    Public Sub Main()
    End Sub

    ' Under Mono the first web service client hooks System.Web's configuration system in place of
    ' the test assembly's own, whose appSettings the program reads: the hook is taken here, once.
    Private ReadOnly SistemaDeConfiguracion As Reflection.FieldInfo = GetType(ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)

    Sub New()
        Dim propio As Object = SistemaDeConfiguracion.GetValue(Nothing)
        Dim cliente As New ws_esfa_mobile.ws_esfa_mobile3_8()
        SistemaDeConfiguracion.SetValue(Nothing, propio)
        Db = New Cytenor.Application.eSFA.Data.DBManager()
        ' The mail pickup folder of App.config, which start.sh makes for the program.
        Directory.CreateDirectory("/tmp/esfa-mail")
        If Reflection.Assembly.GetEntryAssembly() Is Nothing Then AppDomain.CurrentDomain.ExecuteAssembly(GetType(Bandeja).Assembly.Location)
    End Sub

    Public Function NuevaBandeja() As String
        Dim raiz As String = Path.Combine(Path.GetTempPath(), "esfa-test-" & Guid.NewGuid().ToString("N")) & "/"
        For Each carpeta In {"pending", "processing", "errors", "processed", "temp"}
            Directory.CreateDirectory(raiz & carpeta)
        Next
        Return raiz
    End Function

    ' A data set with its t_route row and, when sets are given, t_presets naming them.
    Public Function NuevoPaquete(ByVal ruta As String, ParamArray sets As String()) As DataSet
        Dim ds As New DataSet("paquete")
        Dim route As DataTable = ds.Tables.Add("t_route")
        For Each c In {"sale_employee_id", "route_id", "warehouse_id", "location", "system_company_id"}
            route.Columns.Add(c)
        Next
        route.Rows.Add("V" & ruta, ruta, "B01", "L01", "EMP1")
        If sets.Length > 0 Then
            Dim presets As DataTable = ds.Tables.Add("t_presets")
            presets.Columns.Add("set_name")
            For Each s In sets
                presets.Rows.Add(s)
            Next
        End If
        Return ds
    End Function

    Public Function Tabla(ByVal ds As DataSet, ByVal nombre As String, ByVal columnas As String, ParamArray filas As Object()()) As DataTable
        Dim dt As DataTable = ds.Tables.Add(nombre)
        For Each c In columnas.Split(","c)
            Dim partes = c.Trim().Split(":"c)
            dt.Columns.Add(partes(0), If(partes.Length = 1, GetType(String), If(partes(1) = "n", GetType(Decimal), GetType(Date))))
        Next
        For Each f In filas
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

    ' The data set as XML with its schema, zipped with the packages' password.
    Public Function Paquete(ByVal ds As DataSet, ByVal carpeta As String, ByVal nombre As String) As FileInfo
        Dim xml As String = Path.Combine(Path.GetTempPath(), nombre & ".xml")
        ds.WriteXml(xml, XmlWriteMode.WriteSchema)
        Dim zip As New C1.C1Zip.C1ZipFile()
        zip.Create(carpeta & nombre)
        zip.Password = "ZIP_PASSWORD_PLACEHOLDER"
        zip.Entries.Add(xml)
        zip.Close()
        File.Delete(xml)
        Return New FileInfo(carpeta & nombre)
    End Function

    ' Runs a package lying in processing; returns the messages its events gave.
    Public Function Procesar(ByVal bandeja As String, ByVal archivo As FileInfo) As List(Of String)
        Dim mensajes As New List(Of String)
        Dim pfs As New ProcessFileService(archivo, Db, bandeja & "temp/")
        AddHandler pfs.ErrorFile, Sub(m) mensajes.Add("E " & m)
        AddHandler pfs.FatalError, Sub(m) mensajes.Add("F " & m)
        AddHandler pfs.ProcessedFile, Sub(m) mensajes.Add("P " & m)
        pfs.ErrorPath = bandeja & "errors/"
        pfs.ProcessedPath = bandeja & "processed/"
        pfs.ProcessingPath = bandeja & "processing/"
        pfs.PendingPath = bandeja & "pending/"
        pfs.IntentosXArchivo = New SortedList(Of String, Nodo)
        pfs.ProcessFile()
        Return mensajes
    End Function

    ' A company id longer than the columns that hold it: the database refuses its row.
    Public ReadOnly EmpresaLarga As New String("E"c, 30)

    ' A copy of the data set with one more row in the table (column name, value, ...).
    Public Function ConFila(ByVal ds As DataSet, ByVal tabla As String, ParamArray pares As Object()) As DataSet
        Dim copia As DataSet = ds.Copy()
        Dim fila As DataRow = copia.Tables(tabla).NewRow()
        For i As Integer = 0 To pares.Length - 1 Step 2
            fila(CStr(pares(i))) = pares(i + 1)
        Next
        copia.Tables(tabla).Rows.Add(fila)
        Return copia
    End Function

    ' Runs the data set as a package lying in processing of a new inbox, which goes to errors;
    ' returns its messages.
    Public Function Errado(ByVal ds As DataSet) As String
        Dim bandeja As String = NuevaBandeja()
        Dim mensajes As String = String.Join(" | ", Procesar(bandeja, Paquete(ds, bandeja & "processing/", "mal.zip")))
        Assert.True(File.Exists(bandeja & "errors/mal.zip"), mensajes)
        Return mensajes
    End Function

    ' Packages that reach processed leave no copy in temp.
    Public Sub EsperarProcesado(ByVal bandeja As String, ByVal nombre As String, ByVal mensajes As List(Of String))
        Assert.True(File.Exists(bandeja & "processed/" & nombre), String.Join(" | ", mensajes))
        Assert.False(File.Exists(bandeja & "errors/" & nombre), String.Join(" | ", mensajes))
        Assert.False(File.Exists(bandeja & "temp/" & nombre))
    End Sub

    Public Function Filas(ByVal sql As String) As DataTable
        Return Db.GetDatatable(sql, True, "filas", -1)
    End Function

    ' Changes one of the program's app settings for the rest of the run.
    Public Sub Ajuste(ByVal clave As String, ByVal valor As String)
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.AppSettings.Settings(clave).Value = valor
        config.Save(ConfigurationSaveMode.Modified)
        ' Mono's RefreshSection leaves the loaded file in place: dropping it makes the next read load it anew.
        Dim sistema As Object = SistemaDeConfiguracion.GetValue(Nothing)
        sistema.GetType().GetField("cfg", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(sistema, Nothing)
    End Sub

End Module

Imports System.Threading

' The window as the program runs it, on the inbox that the web service stand-in serves.
Public Class Ventana
    Inherits Form1

    Public ReadOnly Property Bandeja As String
        Get
            ' The tests append subfolder names straight onto Path, so it ends with a separator.
            Return Path
        End Get
    End Property

    Public ReadOnly Property Registro As String
        Get
            Return UiLog.Text
        End Get
    End Property

    Public ReadOnly Property Informacion As String
        Get
            ' The form reports here the watched directory and the server and database it is
            ' connected to.
            Return UiInformation.Text
        End Get
    End Property

    Public Sub Reenviar(ByVal nombre As String)
        ' Only items whose text equals nombre stay checked, so the Resend click acts on that
        ' package alone.
        For Each item As ListViewItem In UiErrors.Items
            item.Checked = (item.Text = nombre)
        Next
        UiResend.PerformClick()
    End Sub

    ' The lists as the window fills them, before its watchers and timer start the processing.
    Public ListasAlAbrir As String()

    Public Function Listas() As String()
        ' Returns pending, in-process and error items as three comma-joined strings of item texts,
        ' sorted so that the order in which the form adds items does not matter; an empty list
        ' gives "".
        Return {UiOutstanding, UiInProcess, UiErrors}.Select(Function(l) String.Join(",", l.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(t) t))).ToArray()
    End Function

    Public Shared Function Abrir(ByVal antes As Action(Of String)) As Ventana
        ' Bandeja keeps the program's settings before the first web service client takes them over.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(Bandeja).TypeHandle)
        ' The inbox comes from the web service client, so the test works on the same folder as the
        ' program.
        Dim inbox As String = New ws_esfa_mobile.ws_esfa_mobile3_8().get_inbox_path()
        ' All five subfolders are emptied so packages from earlier tests do not show in the lists;
        ' each folder must already exist, or GetFiles throws.
        For Each carpeta In {"pending", "processing", "errors", "processed", "temp"}
            For Each f In Directory.GetFiles(inbox & carpeta)
                File.Delete(f)
            Next
        Next
        ' The caller drops its packages after the cleanup and before the form is built, so the
        ' form finds them when it opens.
        antes(inbox)
        Dim v As New Ventana()
        ' Read between construction and Show, while the form has not yet handled any message.
        v.ListasAlAbrir = v.Listas()
        v.Show()
        ' Lets the form handle its queued messages once before the test continues.
        Application.DoEvents()
        Return v
    End Function

    Public Function Esperar(ByVal condicion As Func(Of Boolean), ByVal segundos As Integer) As Boolean
        Dim fin As Date = Now.AddSeconds(segundos)
        ' The form's timer and events run on this thread, so the wait pumps messages every 50 ms;
        ' the condition is checked once more at the end so the result reflects the state at
        ' timeout.
        Do Until condicion() OrElse Now > fin
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return condicion()
    End Function
End Class


Public Class VentanaTests

    <Fact>
    Public Sub PendingPackagesAreProcessedOrSentToErrors()
        ' Starting one second back lets a log row written in the same second still pass the
        ' err_date filter.
        Dim inicio As Date = Now.AddSeconds(-1)
        Using v = Ventana.Abrir(Sub(inbox)
                                    ' Covers four outcomes: a data set with no route, a package
                                    ' for R1 with no send configuration, a file that is not a zip,
                                    ' and a .bkz backup.
                                    Paquete(New DataSet("sin_ruta"), inbox & "pending/", "sin_ruta.zip")
                                    Paquete(NuevoPaquete("R1"), inbox & "pending/", "sin_presets.zip")
                                    File.WriteAllText(inbox & "pending/ilegible.zip", "no es un zip")
                                    Paquete(New DataSet("respaldo"), inbox & "pending/", "respaldo.bkz")
                                End Sub)
            Dim b As String = v.Bandeja
            Assert.Contains("Observando el Directorio: " & b, v.Informacion)
            Assert.Contains("Conectado a: Server=127.0.0.1 Database=esfa", v.Informacion)
            ' The .bkz backup appears as respaldo like the zips, and every package starts in
            ' pending.
            Assert.Equal({"ilegible,respaldo,sin_presets,sin_ruta", "", ""}, v.ListasAlAbrir)

            ' The log text is the failure message, so a timeout shows what the program did.
            Assert.True(v.Esperar(Function() File.Exists(b & "errors/ilegible.zip"), 120), v.Registro)
            Assert.True(File.Exists(b & "processed/sin_ruta.zip"))
            ' The backup ends in processed with a .zip extension, not .bkz.
            Assert.True(File.Exists(b & "processed/respaldo.zip"))
            Assert.True(File.Exists(b & "errors/sin_presets.zip"))
            Assert.Empty(Directory.GetFiles(b & "temp"))
            ' The log must hold that message exactly six times.
            Assert.Equal(6, Text.RegularExpressions.Regex.Matches(v.Registro, "ilegible.zip Contenido de Archivo no valido").Count)
            Assert.Contains("sin_presets.zip Este archivo no posee configuracion de envío", v.Registro)
            ' The lower bound is written with the data layer's date literal for the current
            ' engine.
            Assert.True(Filas("select id from t_proc_error where description like '%Proceso Iniciado%' and err_date >= " & Db.Formatter.FormatDate(inicio)).Rows.Count > 0)
        End Using
    End Sub

    <Fact>
    Public Sub ResendAndRecoverMovePackagesBackToPending()
        ' The package starts in errors so that the resend path is the only way it reaches
        ' processed.
        Using v = Ventana.Abrir(Sub(inbox) Paquete(New DataSet("reenvio"), inbox & "errors/", "reenvio.zip"))
            Dim b As String = v.Bandeja
            v.Reenviar("reenvio")
            Assert.True(v.Esperar(Function() File.Exists(b & "processed/reenvio.zip"), 30), v.Registro)

            ' A pass that finds packages left in processing stops, and the recovery moves them and
            ' the temp copies back to pending, from where they are processed.
            Paquete(New DataSet("t"), b & "temp/", "a.zip")
            ' a.zip is both in temp and in processing, yet a single a.zip is expected in
            ' processed.
            Paquete(New DataSet("p"), b & "processing/", "a.zip")
            Paquete(New DataSet("p"), b & "processing/", "b.zip")
            Assert.True(v.Esperar(Function() File.Exists(b & "processed/a.zip") AndAlso File.Exists(b & "processed/b.zip"), 30), v.Registro)
            Assert.Empty(Directory.GetFiles(b & "processing"))
            Assert.Empty(Directory.GetFiles(b & "temp"))
            Assert.Contains("Proceso de recuperación Finalizado", v.Registro)
        End Using
    End Sub

End Class

''' <summary>
''' Tests three failure and process paths against the shared test database, read back through Db and
''' Filas. The first test checks that IsAlreadyRunning turns true for a process once a second
''' process of the same name is running. The second checks that RegistrarError stores a row in
''' t_failure_log and writes one mail file under /tmp/esfa-mail that carries the route and the row
''' id. The third checks that AddNewError stores the text without single quotes and keeps
''' backslashes as they are.
''' </summary>
Public Class SenderTests

    <Fact>
    Public Sub AnotherProcessOfTheSameNameCountsAsRunning()
        ' Two processes of a name of their own: copies of sleep.
        Dim copia As String = IO.Path.Combine(IO.Path.GetTempPath(), "esfa" & Guid.NewGuid().ToString("N").Substring(0, 8))
        ' Running a copy of the binary, rather than sleep itself, gives the process its own name;
        ' the test needs /bin/sleep to exist.
        File.Copy("/bin/sleep", copia)
        Dim iniciar = Function() As Process
                          Dim p As Process = Process.Start(copia, "30")
                          ' Until the exec that gives the process its name.
                          Dim fin As Date = Now.AddSeconds(10)
                          ' Each pass looks the process up again by id instead of reading p, so
                          ' the name is current; after 10 seconds the loop stops and the process
                          ' is returned anyway, so a slow start shows as a failed assertion rather
                          ' than a hang.
                          Do Until IO.Path.GetFileName(Process.GetProcessById(p.Id).ProcessName) = IO.Path.GetFileName(copia) OrElse Now > fin
                              Threading.Thread.Sleep(20)
                          Loop
                          Return p
                      End Function
        Using primero = iniciar()
            ' With only this copy running, the process must not count as already running.
            Assert.False(ProccessCheck.Procces.IsAlreadyRunning(primero))
            Using segundo = iniciar()
                ' The same first process is asked about again, and the answer turns true once
                ' another process of that name exists.
                Assert.True(ProccessCheck.Procces.IsAlreadyRunning(primero))
                ' Using only disposes the Process object, so each sleep 30 is killed explicitly.
                segundo.Kill()
            End Using
            primero.Kill()
        End Using
        File.Delete(copia)
    End Sub

    <Fact>
    Public Sub RegistrarErrorStoresTheFailureAndMailsIt()
        ' Counting files first lets the test require exactly one new mail, whatever earlier runs
        ' left in the folder.
        Dim antes As Integer = Directory.GetFiles("/tmp/esfa-mail").Length
        ' RouteId is shared state, and the mail is expected to show it as "Ruta: R9".
        Util.Helper.RouteId = "R9"
        Util.Helper.RegistrarError("al enviar", "Metodo", New InvalidOperationException("fallo 'x'"), Db)

        Dim fila As DataRow = Filas("select * from t_failure_log order by id desc").Rows(0)
        ' The stored message is the exception message, then " - ", then the context text, and the
        ' quotes around x are kept here.
        Assert.Equal("fallo 'x' - al enviar", fila("message"))
        Assert.Equal("System.InvalidOperationException", fila("exception_type"))
        Assert.Equal("Metodo", fila("origin_method"))
        ' The newest file by write time is taken as the mail just written.
        Dim correo As String = Directory.GetFiles("/tmp/esfa-mail").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        Assert.Equal(antes + 1, Directory.GetFiles("/tmp/esfa-mail").Length)
        Dim texto As String = File.ReadAllText(correo)
        Assert.Contains("Ruta: R9", texto)
        ' The mail points back to the failure row by its id.
        Assert.Contains("Referencia: " & fila("id").ToString(), texto)
    End Sub

    <Fact>
    Public Sub LogErrorsAreStoredWithoutQuotes()
        Dim clave As String = Guid.NewGuid().ToString()
        ' Paths are joined with \, which Oracle keeps as it is.
        Call New ErrorService(Db).AddNewError("error de 'prueba' " & clave & " C:\new\tab\")
        ' Single quotes are removed, while \n and \t stay as literal characters; the GUID makes
        ' the LIKE lookup match only this test's row.
        Assert.Equal("error de prueba " & clave & " C:\new\tab\", Filas("select description from t_proc_error where description like '%" & clave & "%'").Rows(0)(0))
    End Sub

End Class

Namespace ProccessCheck

    Public NotInheritable Class Procces

        ''' <summary>
        ''' True when another process runs the same program as the given one.
        ''' </summary>
        Public Shared Function IsAlreadyRunning(ByVal process As Process) As Boolean
            Dim nombre As String = Programa(process)
            Return Process.GetProcesses().Any(Function(p) p.Id <> process.Id AndAlso Programa(p) = nombre)
        End Function

        ''' <summary>
        ''' The process name, which Mono at times gives as a path; under Mono, which names every other
        ''' process it runs after itself, the assembly on the command line.
        ''' </summary>
        Private Shared Function Programa(ByVal p As Process) As String
            Try
                Dim nombre As String = IO.Path.GetFileName(p.ProcessName)
                If Not nombre.StartsWith("mono") Then Return nombre
                Dim exe As String = IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).FirstOrDefault(Function(a) a.EndsWith(".exe"))
                Return If(exe Is Nothing, nombre, IO.Path.GetFileNameWithoutExtension(exe))
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace

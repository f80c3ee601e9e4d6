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
        ''' The process name; under Mono, which names every other process it runs after itself, the
        ''' assembly on the command line.
        ''' </summary>
        Private Shared Function Programa(ByVal p As Process) As String
            Try
                If Not p.ProcessName.StartsWith("mono") Then Return p.ProcessName
                Dim exe As String = IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).FirstOrDefault(Function(a) a.EndsWith(".exe"))
                Return If(exe Is Nothing, p.ProcessName, IO.Path.GetFileNameWithoutExtension(exe))
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace

Namespace ProccessCheck

    Public NotInheritable Class Procces

        ''' <summary>
        ''' True when another process runs under the same process name as the given one.
        ''' </summary>
        Public Shared Function IsAlreadyRunning(ByVal process As Process) As Boolean
            Return Process.GetProcessesByName(process.ProcessName).Any(Function(p) p.Id <> process.Id)
        End Function

    End Class

End Namespace

Namespace Global.Cytenor

    Public NotInheritable Class Helper

        ''' <summary>
        ''' The last statement that the program's database manager ran.
        ''' </summary>
        Public Shared LastQuery As String

    End Class

End Namespace

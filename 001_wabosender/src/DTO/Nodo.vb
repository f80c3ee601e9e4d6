' Pairs a file name with an integer count through two plain properties over private fields;
' nothing here changes the count, so callers set and advance both values themselves.
Namespace DTO
    Public Class Nodo

        Dim _nVeces As Integer
        Dim _nombreArchivo As String

        Public Property NombreArchivo() As String
            Get
                Return _nombreArchivo
            End Get
            Set(ByVal value As String)
                _nombreArchivo = value
            End Set
        End Property

        Public Property NumeroVeces() As Integer
            Get
                Return _nVeces
            End Get
            Set(ByVal value As Integer)
                _nVeces = value
            End Set
        End Property

    End Class
End Namespace

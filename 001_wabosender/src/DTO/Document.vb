' Carries one document's state; the constructor sets only the entry text and new-document flag,
' leaving number, series, company and both flags for callers.
Namespace DTO
    Public Class Document

        Public BlnNew As Boolean
        Public StrNewEntry As String
        Public SeEjecutaSql As Boolean
        Public SaltarLineas As Boolean
        Public DocNum As String
        Public SerieId As String
        Public SysteCompanyId As String

        Public Sub New(strNewEntry As String, blnNew As Boolean)
            Me.StrNewEntry = strNewEntry
            Me.BlnNew = blnNew
        End Sub

    End Class
End Namespace

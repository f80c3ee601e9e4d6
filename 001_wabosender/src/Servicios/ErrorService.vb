' Inserts an error description as a row in T_PROC_ERROR through the inherited Manager. The row ID
' comes from sequence S_PROC_ERROR, and the date is written as the #SYSDATE# token in the
' statement text.
Imports System.Text
Imports Cytenor.Application.eSFA.Data

Namespace Servicios
Public Class ErrorService
    Inherits Util.Common

#Region "Constructors"

    Public Sub New(ByVal dbManager As DBManager)
        MyBase.New(dbManager)
    End Sub

#End Region

#Region "Public Methods"

    Public Sub AddNewError(ByVal strErrDesc As String)
        Try
            ' Any exception from building or running the insert is caught and dropped, so logging
            ' an error never throws to the caller.
            Manager.ExecuteInsert(CreateInsertStatment(strErrDesc), -1)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Friend Method"

    Private Function CreateInsertStatment(ByVal strErrDesc As String) As String
        Dim sbInsert As New StringBuilder
        Dim strErrorId As String = Manager.GetSequenceValue("S_PROC_ERROR")

        ' Single quotes are removed because the description is placed between quotes in the SQL
        ' text, so "it's" is stored as "its".
        strErrDesc = strErrDesc.Replace("'", "")

        sbInsert.Append("INSERT INTO T_PROC_ERROR ")
        sbInsert.Append("(DESCRIPTION,ERR_DATE,ID) VALUES ")
        sbInsert.Append("( '")
        sbInsert.Append(strErrDesc)
        sbInsert.Append("', ")
        sbInsert.Append("#SYSDATE# ")
        sbInsert.Append(", ")
        sbInsert.Append(strErrorId)
        sbInsert.Append(") ")

        Return sbInsert.ToString()
    End Function

#End Region

End Class
End Namespace

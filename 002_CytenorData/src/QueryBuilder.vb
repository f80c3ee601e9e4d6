''' <summary>
''' Collects the parts of one statement. GetQueryString hands them to the dialect and leaves the
''' builder empty for the next statement.
''' </summary>
Public Class QueryBuilder

    Public Enum RelOps
        Equals = 1
        NotEquals
        GreaterThan
        GreaterThanEqual
        LowerThan
        LowerThanEqual
        [Like]
        StartsWith
        EndWith
        [In]
        IsNull
        NotIsNull
    End Enum

    Public Enum LogOps
        [And] = 1
        [Or] = 2
    End Enum

    Public Enum SortDirection
        Ascending = 1
        Descendig = 2
    End Enum

    Public Enum WhereNodeTypes
        Open = 1
        Close = 2
        Text = 3
    End Enum

    Public Class WhereNode
        Public Type As WhereNodeTypes
        Public LogOp As LogOps
        Public Text As String
    End Class

    Public Class OrderByItem
        Public field As String
        Public direction As SortDirection
    End Class

    Public Class InsertItem
        Public field As ExpressionBuilder
        Public value As String
    End Class

    Friend DeleteActive As Boolean
    Friend SelectDistinct As Boolean
    Friend SelectList As New List(Of String)
    Friend FromList As New List(Of String)
    Friend JoinList As New List(Of String)
    Friend WhereList As New List(Of WhereNode)
    Friend GroupByList As New List(Of String)
    Friend OrderByList As New List(Of OrderByItem)
    Friend InsertList As New List(Of InsertItem)
    Friend UpdateList As New List(Of String)

    Private ReadOnly Manager As DBManager

    Friend Sub New(ByVal manager As DBManager)
        Me.Manager = manager
    End Sub

    Public Sub From(ByVal tableName As String, Optional ByVal [alias] As String = "")
        FromList.Add(Manager.SQLDialect.FromTable(tableName, [alias]))
    End Sub

    Public Sub [Select](ByVal field As String, Optional ByVal [alias] As String = "")
        SelectList.Add(Manager.SQLDialect.SelectField(String.Empty, New ExpressionBuilder(field, Manager), [alias]))
    End Sub

    Public Sub Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As String, Optional ByVal addQoutesToValue As Boolean = True)
        Dim node As New WhereNode
        node.Type = WhereNodeTypes.Text
        node.LogOp = LogOps.And
        node.Text = Manager.SQLDialect.WhereExpression(New ExpressionBuilder(field, Manager), relationalOperator, New ExpressionBuilder(value, Manager), addQoutesToValue)
        WhereList.Add(node)
    End Sub

    Public Sub Insert(ByVal field As String, ByVal value As Object)
        Dim item As New InsertItem
        item.field = New ExpressionBuilder(field, Manager)
        item.value = FormatValue(value)
        InsertList.Add(item)
    End Sub

    Public Sub Update(ByVal field As String, ByVal value As Object)
        UpdateList.Add(Manager.SQLDialect.UpdateField(New ExpressionBuilder(field, Manager), FormatValue(value)))
    End Sub

    Public Function GetQueryString() As String
        Dim sql As String = Manager.SQLDialect.BuildStatement(Me)
        DeleteActive = False
        SelectDistinct = False
        SelectList.Clear()
        FromList.Clear()
        JoinList.Clear()
        WhereList.Clear()
        GroupByList.Clear()
        OrderByList.Clear()
        InsertList.Clear()
        UpdateList.Clear()
        Return sql
    End Function

    Private Function FormatValue(ByVal value As Object) As String
        If TypeOf value Is Date Then Return Manager.Formatter.FormatDate(value)
        If TypeOf value Is Byte() Then Return Manager.Formatter.FormatByteArray(value)
        If value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Not TypeOf value Is String AndAlso IsNumeric(value) Then
            Return Manager.Formatter.FormatNumeric(value)
        End If
        Return Manager.Formatter.FormatString(value)
    End Function

End Class

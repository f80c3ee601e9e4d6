''' <summary>
''' Collects the parts of one statement. GetQueryString hands them to the dialect and leaves the
''' builder empty for the next statement, whether or not it could be built.
''' </summary>
Public Class QueryBuilder

    ''' <summary>
    ''' Where passes the chosen operator unchanged to the dialect's WhereExpression.
    ''' </summary>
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

    ''' <summary>
    ''' Where in this class only ever adds Text nodes.
    ''' </summary>
    Public Enum WhereNodeTypes
        Open = 1
        Close = 2
        Text = 3
    End Enum

    Public Class WhereNode
        Public Type As WhereNodeTypes
        ''' <summary>
        ''' Where always sets this to And.
        ''' </summary>
        Public LogOp As LogOps
        Public Text As String
    End Class

    Public Class OrderByItem
        Public field As String
        Public direction As SortDirection
    End Class

    Public Class InsertItem
        Public field As ExpressionBuilder
        ''' <summary>
        ''' Holds the finished literal from FormatValue, while field stays an ExpressionBuilder for
        ''' the dialect to render.
        ''' </summary>
        Public value As String
    End Class

    ' The parts of the statement that a thread is building: the program sends several packages at
    ' once, each on its own thread, through one manager.
    Private Class Partes
        Public DeleteActive As Boolean
        Public SelectDistinct As Boolean
        Public ReadOnly SelectList As New List(Of String)
        Public ReadOnly FromList As New List(Of String)
        Public ReadOnly JoinList As New List(Of String)
        Public ReadOnly WhereList As New List(Of WhereNode)
        Public ReadOnly GroupByList As New List(Of String)
        Public ReadOnly OrderByList As New List(Of OrderByItem)
        Public ReadOnly InsertList As New List(Of InsertItem)
        Public ReadOnly UpdateList As New List(Of String)
    End Class

    ''' <summary>
    ''' ThreadLocal makes a separate Partes for each thread on first access, so statements built at
    ''' the same time on different threads never mix, and every property below reads the calling
    ''' thread's parts.
    ''' </summary>
    Private ReadOnly PorHilo As New Threading.ThreadLocal(Of Partes)(Function() New Partes())

    Friend ReadOnly Property DeleteActive As Boolean
        Get
            Return PorHilo.Value.DeleteActive
        End Get
    End Property

    Friend ReadOnly Property SelectDistinct As Boolean
        Get
            Return PorHilo.Value.SelectDistinct
        End Get
    End Property

    ''' <summary>
    ''' The live list is returned, not a copy, so the dialect sees exactly what the calls added.
    ''' </summary>
    Friend ReadOnly Property WhereList As List(Of WhereNode)
        Get
            Return PorHilo.Value.WhereList
        End Get
    End Property

    Friend ReadOnly Property OrderByList As List(Of OrderByItem)
        Get
            Return PorHilo.Value.OrderByList
        End Get
    End Property

    Friend ReadOnly Property InsertList As List(Of InsertItem)
        Get
            Return PorHilo.Value.InsertList
        End Get
    End Property

    Friend ReadOnly Property SelectList As List(Of String)
        Get
            Return PorHilo.Value.SelectList
        End Get
    End Property

    Friend ReadOnly Property FromList As List(Of String)
        Get
            Return PorHilo.Value.FromList
        End Get
    End Property

    Friend ReadOnly Property JoinList As List(Of String)
        Get
            Return PorHilo.Value.JoinList
        End Get
    End Property

    Friend ReadOnly Property GroupByList As List(Of String)
        Get
            Return PorHilo.Value.GroupByList
        End Get
    End Property

    Friend ReadOnly Property UpdateList As List(Of String)
        Get
            Return PorHilo.Value.UpdateList
        End Get
    End Property

    Private ReadOnly Manager As DBManager

    Friend Sub New(ByVal manager As DBManager)
        Me.Manager = manager
    End Sub

    Public Sub From(ByVal tableName As String, Optional ByVal [alias] As String = "")
        ' Each call adds one table, and the dialect renders the name and alias; an empty alias is
        ' passed on as it is.
        FromList.Add(Manager.SQLDialect.FromTable(tableName, [alias]))
    End Sub

    Public Sub [Select](ByVal field As String, Optional ByVal [alias] As String = "")
        ' The dialect gets an empty table name together with the field.
        SelectList.Add(Manager.SQLDialect.SelectField(String.Empty, New ExpressionBuilder(field, Manager), [alias]))
    End Sub

    Public Sub Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As String, Optional ByVal addQoutesToValue As Boolean = True)
        Dim node As New WhereNode
        node.Type = WhereNodeTypes.Text
        node.LogOp = LogOps.And
        ' Each condition is stored already rendered, and Where always joins it with And.
        node.Text = Manager.SQLDialect.WhereExpression(New ExpressionBuilder(field, Manager), relationalOperator, New ExpressionBuilder(value, Manager), addQoutesToValue)
        WhereList.Add(node)
    End Sub

    Public Sub Insert(ByVal field As String, ByVal value As Object)
        Dim item As New InsertItem
        item.field = New ExpressionBuilder(field, Manager)
        ' The value is formatted at call time, so it uses the culture and formats in force at that
        ' moment.
        item.value = FormatValue(value)
        InsertList.Add(item)
    End Sub

    Public Sub Update(ByVal field As String, ByVal value As Object)
        UpdateList.Add(Manager.SQLDialect.UpdateField(New ExpressionBuilder(field, Manager), FormatValue(value)))
    End Sub

    Public Function GetQueryString() As String
        Try
            ' An exception from the dialect still reaches the caller, but only after Finally has
            ' reset the parts.
            Return Manager.SQLDialect.BuildStatement(Me)
        Finally
            ' Putting in a fresh Partes, rather than clearing the lists, leaves any list a caller
            ' took earlier from a property detached from the builder.
            PorHilo.Value = New Partes()
        End Try
    End Function

    Private Function FormatValue(ByVal value As Object) As String
        ' The order of checks decides the literal: dates and byte arrays first, then non-string
        ' numbers, so True becomes 1, and everything else goes to FormatString, so the string "42"
        ' becomes '42' and Nothing becomes NULL.
        If TypeOf value Is Date Then Return Manager.Formatter.FormatDate(value)
        If TypeOf value Is Byte() Then Return Manager.Formatter.FormatByteArray(value)
        If value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Not TypeOf value Is String AndAlso IsNumeric(value) Then
            Return Manager.Formatter.FormatNumeric(value)
        End If
        Return Manager.Formatter.FormatString(value)
    End Function

End Class

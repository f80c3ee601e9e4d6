Imports Cytenor.Data.Dialects

''' <summary>
''' A mutable fragment of SQL text that dialect-specific wrappers are applied to in place. Each
''' method replaces expression with the wrapped text and returns Me, so calls chain and nest outward
''' in call order. For example, "price", then AggSum, then IsNull("0") gives "NVL(SUM(price), '0')"
''' under Oracle.
''' </summary>
Public Class ExpressionBuilder
    ''' <summary>
    ''' Friend, so that the dialects can read the built text when they assemble clauses.
    ''' </summary>
    Friend expression As String
    Private DBManager As DBManager

    'expression
    Friend Sub New(ByVal athom As String, ByVal manager As DBManager)
        expression = athom
        Me.DBManager = manager
    End Sub

    Public Function IsNull(ByVal defaultValue As String) As ExpressionBuilder
        ' The dialect is read from the manager's SQLDialect on each call, so the output follows
        ' the dialect the manager returns at that moment.
        expression = DBManager.SQLDialect.FunctionIsNull(expression, defaultValue)

        Return Me
    End Function

    'FUNCTIONS
    Public Function ConvertToText() As ExpressionBuilder
        expression = DBManager.SQLDialect.FunctionConvertToText(expression)
        Return Me
    End Function

    Public Function ConvertToDate() As ExpressionBuilder
        expression = DBManager.SQLDialect.FunctionConvertToDate(expression)
        Return Me
    End Function

    ''' <summary>
    ''' Goes through FunctionConvertToText, whereas DateToStringFormat below uses the dialect's date
    ''' formatting with its DB format.
    ''' </summary>
    Public Function DateToString() As ExpressionBuilder
        expression = DBManager.SQLDialect.FunctionConvertToText(expression)
        Return Me
    End Function

    Public Function DateToStringFormat() As ExpressionBuilder
        expression = DBManager.SQLDialect.FunctionDateToString(expression)
        Return Me
    End Function

    Public Function AggMax() As ExpressionBuilder
        expression = Me.DBManager.SQLDialect.AggMax(expression)
        Return Me
    End Function

    Public Function AggSum() As ExpressionBuilder
        expression = Me.DBManager.SQLDialect.AggSum(expression)
        Return Me
    End Function

    Public Function AggCount() As ExpressionBuilder
        expression = Me.DBManager.SQLDialect.AggCount(expression)
        Return Me
    End Function

    Public Function AggMin() As ExpressionBuilder
        expression = DBManager.SQLDialect.AggMin(expression)
        Return Me
    End Function

    Public Function Add(ByVal number As Integer) As ExpressionBuilder
        expression = DBManager.SQLDialect.FunctionAdd(expression, number)
        Return Me
    End Function

    Public Function [Case](ByVal field As ExpressionBuilder, ByVal condition As String, ByVal valueTrue As String, ByVal valueFalse As String) As ExpressionBuilder
        ' Uses the other builder's text as the CASE subject and a three-element array, so the
        ' result is one WHEN/THEN pair plus an ELSE.
        Return Me.Case(field.expression, New String() {condition, valueTrue, valueFalse})
    End Function

    Public Function [Case](ByVal field As String, ByVal condition As String, ByVal valueTrue As String, ByVal valueFalse As String) As ExpressionBuilder
        Return Me.Case(field, New String() {condition, valueTrue, valueFalse})
    End Function


    ''' <summary>
    ''' Replaces the current expression with the CASE text instead of wrapping it, so this builder's
    ''' earlier contents are discarded.
    ''' </summary>
    Public Function [Case](ByVal field As String, ByVal ParamArray conditions As String()) As ExpressionBuilder
        expression = Me.DBManager.SQLDialect.FunctionCase(field, conditions)

        Return Me
    End Function

End Class

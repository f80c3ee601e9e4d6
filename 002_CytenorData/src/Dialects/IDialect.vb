Namespace Dialects

    ''' <summary>
    ''' Holds the SQL that differs per engine; DBCentinel returns the MSSQL or Oracle form, and
    ''' QueryBuilder and DBFormatter call it through the manager's SQLDialect.
    ''' </summary>
    Public Interface IDialect

        Function AggMax(ByVal expression As String) As String
        Function AggCount(ByVal expression As String) As String
        Function AggMin(ByVal expression As String) As String
        Function AggSum(ByVal expression As String) As String

        ''' <summary>
        ''' QueryBuilder passes value as a SQL literal already formatted by DBFormatter, as a
        ''' String.
        ''' </summary>
        Function UpdateField(ByVal field As ExpressionBuilder, ByVal value As Object) As String
        Function FromTable(ByVal tableName As String, ByVal [alias] As String) As String
        Function SelectField(ByVal tableName As String, ByVal field As ExpressionBuilder, ByVal [alias] As String) As String

        ''' <summary>
        ''' QueryBuilder.Where hands over the caller's field and value as ExpressionBuilders, with
        ''' addQoutesToValue True unless the caller says otherwise.
        ''' </summary>
        Function WhereExpression(ByVal field As ExpressionBuilder, ByVal relationalOperator As RelOps, ByVal value As ExpressionBuilder, ByVal addQoutesToValue As Boolean) As String
        Function WhereExpressionBetween(ByVal field As ExpressionBuilder, ByVal value1 As ExpressionBuilder, ByVal value2 As ExpressionBuilder) As String

        Function FunctionDateToString(ByVal expression As String) As String
        Function FunctionTrim(ByVal expression As String) As String
        ''' <summary>
        ''' DBFormatter passes the formatted value already quoted and uses the result as the
        ''' literal.
        ''' </summary>
        Function FunctionConvertToDate(ByVal value As String) As String
        Function FunctionConvertToTime(ByVal value As String) As String
        Function FunctionAdd(ByVal expression As String, ByVal number As Integer) As String
        Function FunctionConvertToText(ByVal expression As String) As String
        Function FunctionIsNull(ByVal expression As String, ByVal defaultValue As String) As String
        Function FunctionCase(ByVal field As String, ByVal ParamArray conditions() As String) As String

        ''' <summary>
        ''' Reads the builder's lists for the calling thread, and QueryBuilder clears them right
        ''' after, so the build must happen on the thread that filled them.
        ''' </summary>
        Function BuildStatement(ByVal qb As QueryBuilder) As String
        Function Transform(ByVal qry As String) As String

        ReadOnly Property DateDBFormat() As String
        ReadOnly Property TimeDBFormat() As String
        ReadOnly Property DateSystemFormat() As String
        ReadOnly Property TimeSystemFormat() As String

    End Interface

End Namespace

Imports Cytenor.Data.Dialects

Namespace Dialects

    ''' <summary>
    ''' SQL Server dialect. It forwards shared clause building to BaseDialect and supplies SQL
    ''' Server functions, alias quoting, date conversions and placeholder replacement through
    ''' IDialect.
    ''' </summary>
    Public Class MSSQL
        Inherits BaseDialect
        Implements IDialect

#Region "Agregadores"
        Function AggMax(ByVal expression As String) As String Implements IDialect.AggMax
            Return "MAX(" & expression & ")"
        End Function

        Function AggCount(ByVal expression As String) As String Implements IDialect.AggCount
            Return "COUNT(" & expression & ")"
        End Function

        Function AggMin(ByVal expression As String) As String Implements IDialect.AggMin
            Return "MIN(" & expression & ")"
        End Function

        Function AggSum(ByVal expression As String) As String Implements IDialect.AggSum
            Return "SUM(" & expression & ")"
        End Function

#End Region

#Region "STATEMENTS"
        Public Function UpdateField(ByVal field As ExpressionBuilder, ByVal value As Object) As String Implements IDialect.UpdateField
            Return _UpdateField(field, value)
        End Function

        ''' <summary>
        ''' VB string comparison treats Nothing as equal to an empty string, so a null alias is also
        ''' skipped. For example, "orders" with alias "o" gives "orders o".
        ''' </summary>
        Public Function FromTable(ByVal tableName As String, ByVal [alias] As String) As String Implements IDialect.FromTable
            Dim athom As String = String.Empty
            athom += tableName

            If [alias] <> String.Empty Then
                athom &= " " & [alias]
            End If

            Return athom
        End Function

        ''' <summary>
        ''' For example, table "o", field "total" and alias "Total" give "o.total AS 'Total'". SQL
        ''' Server accepts a single-quoted string as a column alias, and the alias is not escaped.
        ''' </summary>
        Public Function SelectField(ByVal tableName As String, ByVal field As ExpressionBuilder, ByVal [alias] As String) As String Implements IDialect.SelectField
            Dim athom As String = String.Empty

            If tableName <> String.Empty Then
                athom = tableName & "."
            End If

            athom &= field.expression

            If [alias] <> String.Empty Then
                athom &= " AS '" & [alias] & "'"
            End If

            Return athom
        End Function

#End Region

#Region "WHERE CLAUSES"
        Public Function WhereExpression(ByVal field As ExpressionBuilder, ByVal relationalOperator As RelOps, ByVal value As ExpressionBuilder, ByVal addQoutesToValue As Boolean) As String Implements IDialect.WhereExpression
            Return _WhereExpression(field, relationalOperator, value, addQoutesToValue)
        End Function

        Public Function WhereExpressionBetween(ByVal field As ExpressionBuilder, _
            ByVal value1 As ExpressionBuilder, _
            ByVal value2 As ExpressionBuilder) As String Implements IDialect.WhereExpressionBetween
            Return _WhereExpressionBetween(field, value1, value2)
        End Function

#End Region

#Region "FUNTIONS"


        Public Function FunctionDateToString(ByVal expression As String) As String Implements IDialect.FunctionDateToString
            ' DateDBFormat supplies the CONVERT style argument, so the result is "CONVERT(varchar,
            ' expr, 103) " with the style written unquoted.
            Return String.Format("CONVERT(varchar, {0}, {1}) ", expression, Me.DateDBFormat)
        End Function

        Public Function FunctionTrim(ByVal expression As String) As String Implements IDialect.FunctionTrim
            Return "trim(" & expression & ")"
        End Function

        ''' <summary>
        ''' value is inserted as given, so a literal date must arrive already quoted. The style
        ''' argument comes from DateDBFormat.
        ''' </summary>
        Public Function FunctionConvertToDate(ByVal value As String) As String Implements IDialect.FunctionConvertToDate
            Return " CONVERT(datetime, " & value & "," & DateDBFormat & ") "
        End Function

        ''' <summary>
        ''' Same shape as FunctionConvertToDate, but uses the TimeDBFormat style.
        ''' </summary>
        Public Function FunctionConvertToTime(ByVal value As String) As String Implements IDialect.FunctionConvertToTime
            Return " CONVERT(datetime, " & value & "," & TimeDBFormat & ") "
        End Function

        ''' <summary>
        ''' The override only delegates to the base text. Declaring it in this class is what lets
        ''' the inherited behaviour carry the Implements clause for IDialect.FunctionAdd.
        ''' </summary>
        Public Overrides Function FunctionAdd(ByVal expression As String, ByVal number As Integer) As String Implements IDialect.FunctionAdd
            Return MyBase.FunctionAdd(expression, number)
        End Function

        Public Function FunctionConvertToText(ByVal expression As String) As String Implements IDialect.FunctionConvertToText
            Return "CAST(" & expression & " as VARCHAR)"
        End Function

        ''' <summary>
        ''' The default is always emitted as a quoted string literal with its quotes doubled, so a
        ''' numeric default also becomes text, for example "ISNULL(x, '0')". A null default is
        ''' treated as no text.
        ''' </summary>
        Public Function FunctionIsNull(ByVal expression As String, ByVal defaultValue As String) As String Implements IDialect.FunctionIsNull
            Dim literal As String = String.Empty
            If defaultValue IsNot Nothing Then literal = defaultValue.Replace("'", "''")
            Return "ISNULL(" & expression & ", '" & literal & "')"
        End Function

        ''' <summary>
        ''' The ParamArray receives the caller's array and passes it on as one argument, so the
        ''' WHEN/THEN/ELSE layout of _FunctionCase applies unchanged.
        ''' </summary>
        Public Function FunctionCase(ByVal field As String, ByVal ParamArray conditions() As String) As String Implements IDialect.FunctionCase
            Return _FunctionCase(field, conditions)
        End Function

#End Region

#Region "BUILD STATEMENTS"

        Function BuildStatement(ByVal qb As QueryBuilder) As String Implements IDialect.BuildStatement
            Return Me._BuildStatement(qb)
        End Function

#End Region

#Region "TRANSFORMATIONS"
        ''' <summary>
        ''' Rewrites dialect-neutral #TOKEN# placeholders in handwritten SQL into SQL Server syntax.
        ''' String.Replace is case-sensitive, so only the exact upper and lower spellings listed are
        ''' replaced, and mixed case such as "#Nvl#" passes through unchanged. For example,
        ''' "#TRUNC_TO_DATE#(d#TTD_FORMAT#)" becomes "dbo.TRUNCATE_DATE(d)", because this dialect
        ''' drops the format token while Oracle turns it into ",'DD'".
        ''' </summary>
        Function Transform(ByVal qry As String) As String Implements IDialect.Transform

            'funçcões numericas
            qry = qry.Replace("#TO_CHAR#", "dbo.to_char")
            qry = qry.Replace("#to_char#", "dbo.to_char")
            qry = qry.Replace("#NVL#", "ISNULL")
            qry = qry.Replace("#nvl#", "ISNULL")
            qry = qry.Replace("#SUBSTR#", "SUBSTRING")
            qry = qry.Replace("#substr#", "SUBSTRING")
            ' SQL Server concatenates strings with +.
            qry = qry.Replace("#||#", "+")
            qry = qry.Replace("#TRUNC_TO_DATE#", "dbo.TRUNCATE_DATE")
            qry = qry.Replace("#TTD_FORMAT#", "")
            qry = qry.Replace("#trunc_to_date#", "dbo.TRUNCATE_DATE")

            'funcoes de data
            qry = qry.Replace("#SYSDATE#", "getdate()")
            qry = qry.Replace("#sysdate#", "getdate()")
            ' A constant SELECT here needs no FROM clause, so the FROM_DUAL tokens vanish. A bare
            ' DUAL token becomes a one-row subquery for queries that still select from it.
            qry = qry.Replace("#FROM_DUAL#", "")
            qry = qry.Replace("#from_dual#", "")
            qry = qry.Replace("#DUAL#", "(Select TOP 1 * from t_route)")
            qry = qry.Replace("#dual#", "(Select TOP 1 * from t_route)")
            qry = qry.Replace("#min_date#", "convert(datetime, 1, 103)")
            qry = qry.Replace("#MIN_DATE#", "convert(datetime, 1, 103)")
            qry = qry.Replace("#DATE_TO_STRING#", "dbo.DATE_TO_STRING")
            qry = qry.Replace("#date_to_string#", "dbo.DATE_TO_STRING")
            qry = qry.Replace("#date_to_string_format#", "103")
            qry = qry.Replace("#DATE_TO_STRING_FORMAT#", "103")
            qry = qry.Replace("#STRING_TO_DATE#", "dbo.STRING_TO_DATE")
            qry = qry.Replace("#string_to_date#", "dbo.STRING_TO_DATE")
            qry = qry.Replace("#STRING_TO_DATE_FORMAT#", "103")
            qry = qry.Replace("#string_to_date_format#", "103")

            'funcoes de string
            qry = qry.Replace("#TRIM#", "dbo.trim")
            qry = qry.Replace("#trim#", "dbo.trim")
            ' Only the lower-case spellings of these two tokens are recognised.
            qry = qry.Replace("#string_to_time_format#", "121")
            qry = qry.Replace("#to_hh24miss#", "dbo.TO_HH24MISS")


            qry = qry.Replace("#<>#", "<>")
            qry = qry.Replace("#FROMDUAL#", "")
            qry = qry.Replace("#fromdual#", "")
            ' The identifier-quoting tokens become square brackets, so "#I#col#D#" ends up as
            ' "[col]".
            qry = qry.Replace("#I#", "[")
            qry = qry.Replace("#D#", "]")

            Return qry
        End Function

        ''' <summary>
        ''' Returns a CONVERT style number, not a format mask. FunctionDateToString and
        ''' FunctionConvertToDate use it.
        ''' </summary>
        ReadOnly Property DateDBFormat() As String Implements IDialect.DateDBFormat
            Get
                Return "103"
            End Get
        End Property

        ''' <summary>
        ''' Style number used by FunctionConvertToTime.
        ''' </summary>
        ReadOnly Property TimeDBFormat() As String Implements IDialect.TimeDBFormat
            Get
                Return "114"
            End Get
        End Property

        ''' <summary>
        ''' A .NET custom date and time format pattern, identical to the Oracle dialect's, unlike
        ''' DateDBFormat, which is read on the database side.
        ''' </summary>
        ReadOnly Property DateSystemFormat() As String Implements IDialect.DateSystemFormat
            Get
                Return "dd/MM/yyyy HH:mm:ss"
            End Get
        End Property

        ReadOnly Property TimeSystemFormat() As String Implements IDialect.TimeSystemFormat
            Get
                Return "HH:mm:ss"
            End Get
        End Property

#End Region

    End Class

End Namespace

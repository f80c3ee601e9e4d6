Imports Cytenor.Data.Dialects

Namespace Dialects

    ''' <summary>
    ''' Oracle dialect, built like the SQL Server one. It reuses BaseDialect for clause building and
    ''' differs in alias quoting, the TO_CHAR, TO_DATE and NVL functions, format masks and
    ''' placeholder replacement.
    ''' </summary>
    Public Class Oracle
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
        ''' Appends the alias after a space without AS, a form Oracle accepts for table aliases. A
        ''' null or empty alias is skipped, as in the SQL Server dialect.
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
        ''' Double quotes make the alias a quoted identifier, which Oracle treats case-sensitively.
        ''' For example, table "o", field "total" and alias "Total" give o.total AS "Total".
        ''' </summary>
        Public Function SelectField(ByVal tableName As String, ByVal field As ExpressionBuilder, ByVal [alias] As String) As String Implements IDialect.SelectField
            Dim athom As String = String.Empty

            If tableName <> String.Empty Then
                athom = tableName & "."
            End If

            athom &= field.expression

            If [alias] <> String.Empty Then
                athom &= " AS """ & [alias] & """"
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
            ' The mask from DateDBFormat is quoted, giving for example "TO_CHAR(d, 'DD-MM-YYYY
            ' HH24:MI:SS') ", so the text includes the time as well as the date.
            Return String.Format("TO_CHAR({0}, '{1}') ", expression, Me.DateDBFormat)
        End Function

        Public Function FunctionTrim(ByVal expression As String) As String Implements IDialect.FunctionTrim
            Return "TRIM(" & expression & ")"
        End Function


        ''' <summary>
        ''' value is inserted unquoted, so a literal must arrive already quoted and must match the
        ''' full date-and-time mask of DateDBFormat.
        ''' </summary>
        Public Function FunctionConvertToDate(ByVal value As String) As String Implements IDialect.FunctionConvertToDate
            Return " TO_DATE(" & value & ",'" & Me.DateDBFormat & "') "
        End Function

        ''' <summary>
        ''' Uses the time-only mask from TimeDBFormat.
        ''' </summary>
        Public Function FunctionConvertToTime(ByVal value As String) As String Implements IDialect.FunctionConvertToTime
            Return " TO_DATE(" & value & ",'" & Me.TimeDBFormat & "') "
        End Function

        ''' <summary>
        ''' Declared here only so that the inherited text can satisfy IDialect.FunctionAdd.
        ''' </summary>
        Public Overrides Function FunctionAdd(ByVal expression As String, ByVal number As Integer) As String Implements IDialect.FunctionAdd
            Return MyBase.FunctionAdd(expression, number)
        End Function

        Public Function FunctionConvertToText(ByVal expression As String) As String Implements IDialect.FunctionConvertToText
            ' TO_CHAR without a mask uses the session's default conversion.
            Return "TO_CHAR(" & expression & ")"
        End Function

        ''' <summary>
        ''' As in the SQL Server dialect, the default is always a quoted literal with its quotes
        ''' doubled, for example "NVL(x, 'N/A')".
        ''' </summary>
        Public Function FunctionIsNull(ByVal expression As String, ByVal defaultValue As String) As String Implements IDialect.FunctionIsNull
            Dim literal As String = String.Empty
            If defaultValue IsNot Nothing Then literal = defaultValue.Replace("'", "''")
            Return "NVL(" & expression & ", '" & literal & "')"
        End Function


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
        ''' Maps the same #TOKEN# placeholders as the SQL Server dialect onto Oracle syntax, again
        ''' case-sensitively and only for the exact spellings listed. For example, "SELECT #SYSDATE#
        ''' #FROM_DUAL#" becomes "SELECT SYSDATE FROM DUAL".
        ''' </summary>
        Function Transform(ByVal qry As String) As String Implements IDialect.Transform
            'funçcões numericas
            qry = qry.Replace("#TO_CHAR#", "TO_CHAR")
            qry = qry.Replace("#to_char#", "TO_CHAR")
            qry = qry.Replace("#NVL#", "NVL")
            qry = qry.Replace("#nvl#", "NVL")
            qry = qry.Replace("#SUBSTR#", "SUBSTR")
            qry = qry.Replace("#substr#", "SUBSTR")
            ' Oracle concatenates strings with ||.
            qry = qry.Replace("#||#", "||")
            qry = qry.Replace("#TRUNC_TO_DATE#", "TRUNC")
            ' Supplies the second TRUNC argument, so "#TRUNC_TO_DATE#(d#TTD_FORMAT#)" becomes
            ' "TRUNC(d,'DD')", which cuts off the time part.
            qry = qry.Replace("#TTD_FORMAT#", ",'DD'")
            qry = qry.Replace("#trunc_to_date#", "TRUNC")

            'funcoes de data
            qry = qry.Replace("#SYSDATE#", "SYSDATE")
            qry = qry.Replace("#sysdate#", "SYSDATE")
            qry = qry.Replace("#DUAL#", "DUAL")
            qry = qry.Replace("#dual#", "DUAL")
            qry = qry.Replace("#FROM_DUAL#", "FROM DUAL")
            qry = qry.Replace("#from_dual#", "FROM DUAL")
            qry = qry.Replace("#min_date#", "TO_DATE('1','YYYY')")
            qry = qry.Replace("#MIN_DATE#", "TO_DATE('1','YYYY')")
            qry = qry.Replace("#DATE_TO_STRING#", "TO_CHAR")
            qry = qry.Replace("#date_to_string#", "TO_CHAR")
            ' These masks hold only the date, unlike DateDBFormat, which also carries the time.
            qry = qry.Replace("#date_to_string_format#", "'DD-MM-YYYY'")
            qry = qry.Replace("#DATE_TO_STRING_FORMAT#", "'DD-MM-YYYY'")
            qry = qry.Replace("#STRING_TO_DATE#", "TO_DATE")
            qry = qry.Replace("#string_to_date#", "TO_DATE")
            qry = qry.Replace("#STRING_TO_DATE_FORMAT#", "'DD-MM-YYYY'")
            qry = qry.Replace("#string_to_date_format#", "'DD-MM-YYYY'")

            'funcoes de string
            qry = qry.Replace("#string_to_time_format#", "'HH24:MI:SS'")
            qry = qry.Replace("#to_hh24miss#", "TO_CHAR")


            ' The replacement here is "!=", while the SQL Server dialect emits "<>". Both mean
            ' not-equal in Oracle.
            qry = qry.Replace("#<>#", "!=")
            qry = qry.Replace("#trim#", "TRIM")
            qry = qry.Replace("#TRIM#", "TRIM")
            qry = qry.Replace("#FROMDUAL#", "FROM DUAL")
            qry = qry.Replace("#fromdual#", "FROM DUAL")
            ' Both identifier tokens become double quotes, so "#I#col#D#" yields a quoted,
            ' case-sensitive col.
            qry = qry.Replace("#I#", """")
            qry = qry.Replace("#D#", """")


            Return qry
        End Function


        ''' <summary>
        ''' Oracle format mask that the functions using it wrap in quotes. It includes the time, so
        ''' converted dates keep their hours, minutes and seconds.
        ''' </summary>
        ReadOnly Property DateDBFormat() As String Implements IDialect.DateDBFormat
            Get
                Return "DD-MM-YYYY HH24:MI:SS"
            End Get

        End Property

        ''' <summary>
        ''' 24-hour time mask used by FunctionConvertToTime.
        ''' </summary>
        ReadOnly Property TimeDBFormat() As String Implements IDialect.TimeDBFormat
            Get
                Return "HH24:MI:SS"
            End Get
        End Property

        ''' <summary>
        ''' .NET pattern for formatting values on the application side, identical to the SQL Server
        ''' dialect's.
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

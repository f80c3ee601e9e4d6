Imports System.Globalization
Imports System.Threading

' SQL Server has no stand-in: both dialects are checked here as SQL text.
Public Class SqlTextTests

    ''' <summary>
    ''' One manager per dialect, so each pair of asserts compares the same expression under both
    ''' engines.
    ''' </summary>
    Private ReadOnly Ora As New OracleManager()
    Private ReadOnly Ms As New MssqlManager()

    ''' <summary>
    ''' The manager passed in decides the dialect, and with it the function names the chained calls
    ''' produce.
    ''' </summary>
    Private Shared Function Expr(ByVal m As DBManager, ByVal text As String) As ExpressionBuilder
        Return New ExpressionBuilder(text, m)
    End Function

    <Fact>
    Public Sub ExpressionFunctionsFollowTheDialect()
        ' Each call wraps the current text: "a" becomes "MAX(a)", then NVL of that with the
        ' literal, whose quote is doubled to 'x''y'.
        Assert.Equal("NVL(MAX(a), 'x''y')", Expr(Ora, "a").AggMax().IsNull("x'y").expression)
        Assert.Equal("ISNULL(MAX(a), 'x''y')", Expr(Ms, "a").AggMax().IsNull("x'y").expression)
        Assert.Equal("TO_CHAR(SUM(a))", Expr(Ora, "a").AggSum().ConvertToText().expression)
        Assert.Equal("CAST(COUNT(a) as VARCHAR)", Expr(Ms, "a").AggCount().DateToString().expression)
        Assert.Equal("(MIN(a) + 2)", Expr(Ora, "a").AggMin().Add(2).expression)
        ' Leading and trailing spaces differ from function to function, and the asserts fix them
        ' exactly.
        Assert.Equal("TO_CHAR(d, 'DD-MM-YYYY HH24:MI:SS') ", Expr(Ora, "d").DateToStringFormat().expression)
        Assert.Equal("CONVERT(varchar, d, 103) ", Expr(Ms, "d").DateToStringFormat().expression)
        Assert.Equal(" TO_DATE(d,'DD-MM-YYYY HH24:MI:SS') ", Expr(Ora, "d").ConvertToDate().expression)
        ' The value and result arguments go in as written, so 'A' must already carry its quotes.
        Assert.Equal("CASE (s)  WHEN 'A' THEN 1 ELSE 0 END ", Expr(Ora, "").Case("s", "'A'", "1", "0").expression)
    End Sub

    <Fact>
    Public Sub TransformReplacesTokens()
        ' Each #TOKEN# is replaced by the dialect's text; #TTD_FORMAT# becomes ",'DD'" on Oracle
        ' and nothing on SQL Server, and #FROM_DUAL# becomes "FROM DUAL" or nothing.
        Const qry As String = "select #NVL#(a,0) #||# #TRIM#(b) from t where c #<># 1 and d = #SYSDATE# and #TRUNC_TO_DATE#(e#TTD_FORMAT#) = f #FROM_DUAL#"
        Assert.Equal("select NVL(a,0) || TRIM(b) from t where c != 1 and d = SYSDATE and TRUNC(e,'DD') = f FROM DUAL",
                     Ora.SQLDialect.Transform(qry))
        Assert.Equal("select ISNULL(a,0) + dbo.trim(b) from t where c <> 1 and d = getdate() and dbo.TRUNCATE_DATE(e) = f ",
                     Ms.SQLDialect.Transform(qry))
    End Sub

    <Fact>
    Public Sub FormatterWritesLiteralsWhateverTheCulture()
        ' es-ES writes numbers with a decimal comma, so these asserts check that literals keep a
        ' point and a fixed day-month-year layout regardless of the thread culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Dim d As New Date(2026, 12, 16, 8, 5, 9)
        Assert.Equal(" TO_DATE('16/12/2026 08:05:09','DD-MM-YYYY HH24:MI:SS') ", Ora.Formatter.FormatDate(d))
        Assert.Equal(" CONVERT(datetime, '16/12/2026 08:05:09',103) ", Ms.Formatter.FormatDate(d))
        Assert.Equal(" TO_DATE('08:05:09','HH24:MI:SS') ", Ora.Formatter.FormatTime(d))
        Assert.Equal(" CONVERT(datetime, '08:05:09',114) ", Ms.Formatter.FormatTime(d))
        Assert.Equal("1234.5", Ora.Formatter.FormatNumeric(1234.5D))
        ' A numeric text with a comma is rewritten with a point, while a text that is not a
        ' number, such as "AMOUNT", passes through unchanged.
        Assert.Equal("1234.5", Ms.Formatter.FormatNumeric("1234,5"))
        Assert.Equal("AMOUNT", Ora.Formatter.FormatNumeric("AMOUNT"))
        Assert.Equal("'o''k'", Ms.Formatter.FormatString("o'k"))
        ' Both DBNull and Nothing become the literal NULL.
        Assert.Equal("NULL", Ora.Formatter.FormatString(DBNull.Value))
        Assert.Equal("NULL", Ms.Formatter.FormatNumeric(Nothing))
        ' The bytes 10 and 255 become hex 0A and FF; Oracle wraps them in HEXTORAW, while SQL
        ' Server prefixes them with 0x.
        Assert.Equal("HEXTORAW('0AFF')", Ora.Formatter.FormatByteArray(New Byte() {10, 255}))
        Assert.Equal("0x0AFF", Ms.Formatter.FormatByteArray(New Byte() {10, 255}))
    End Sub

    <Fact>
    Public Sub QueryBuilderStatementsAndReset()
        Ms.Query.From("t")
        ' The alias comes out in single quotes, IN wraps the list in parentheses, and NotIsNull
        ' ignores its value argument.
        Ms.Query.Select("a", "x")
        Ms.Query.Where("b", RelOps.In, "1,2")
        Ms.Query.Where("c", RelOps.NotIsNull, "")
        Assert.Equal("SELECT a AS 'x' FROM t WHERE  (b IN (1,2))  AND  (NOT c IS NULL ) ", Ms.Query.GetQueryString())
        ' A condition after a closed group is joined to it.
        Ms.Query.From("t")
        ' Open and Close nodes added straight to WhereList become the parentheses of a group.
        Ms.Query.WhereList.Add(New QueryBuilder.WhereNode With {.Type = QueryBuilder.WhereNodeTypes.Open})
        Ms.Query.Where("a", RelOps.Equals, "1")
        Ms.Query.WhereList.Add(New QueryBuilder.WhereNode With {.Type = QueryBuilder.WhereNodeTypes.Close})
        Ms.Query.Where("b", RelOps.Equals, "2")
        Assert.Equal("SELECT  *  FROM t WHERE (  (a = '1') )  AND  (b = '2') ", Ms.Query.GetQueryString())
        Ora.Query.From("t")
        ' The date goes through FormatDate and the number stays unquoted; EndWith puts % in front
        ' and doubles the trailing quote.
        Ora.Query.Update("a", New Date(2026, 1, 2))
        Ora.Query.Update("b", 3)
        Ora.Query.Where("c", RelOps.EndWith, "z'")
        Assert.Equal("UPDATE t SET a =  TO_DATE('02/01/2026 00:00:00','DD-MM-YYYY HH24:MI:SS') , b = 3 WHERE  (c LIKE '%z''') ",
                     Ora.Query.GetQueryString())
        ' Building a statement clears the builder, so the next call gives only the default select
        ' with no table.
        Assert.Equal("SELECT  * ", Ora.Query.GetQueryString())
        ' A statement that can't be built leaves nothing behind for the next one.
        Ora.Query.Update("name", "stale")
        ' Update without From cannot be built and throws, but the failure still clears the pending
        ' column, so the next From builds a plain select.
        Assert.ThrowsAny(Of Exception)(Function() Ora.Query.GetQueryString())
        Ora.Query.From("t")
        Assert.Equal("SELECT  *  FROM t", Ora.Query.GetQueryString())
    End Sub

    <Fact>
    Public Sub EachThreadBuildsItsOwnStatement()
        ' The barrier of two makes both threads call From before either calls Select, so any
        ' shared builder state would mix the two tables.
        Dim paso As New Barrier(2)
        Dim construir = Function(tabla As String) As String
                            Ora.Query.From(tabla)
                            paso.SignalAndWait()
                            Ora.Query.Select("id")
                            paso.SignalAndWait()
                            Return Ora.Query.GetQueryString()
                        End Function
        Dim otra = Tasks.Task.Run(Function() construir("b"))
        ' Each thread gets back its own table, which shows that Ora.Query keeps a separate
        ' statement per thread.
        Assert.Equal("SELECT id FROM a", construir("a"))
        Assert.Equal("SELECT id FROM b", otra.Result)
    End Sub

End Class

Namespace Dialects


    ''' <summary>
    ''' Shared SQL text generation for the concrete dialects. Every method only concatenates
    ''' strings. MSSQL and Oracle re-expose these members through IDialect and add or override only
    ''' the parts whose syntax differs.
    ''' </summary>
    Public MustInherit Class BaseDialect

        ''' <summary>
        ''' Dialect-neutral arithmetic. For example, expression "qty" and number 3 give "(qty + 3)",
        ''' and -3 gives "(qty + -3)" because number.ToString keeps the sign.
        ''' </summary>
        Public Overridable Function FunctionAdd(ByVal expression As String, ByVal number As Integer) As String
            Return "(" & expression & " + " & number.ToString & ")"
        End Function

        ''' <summary>
        ''' conditions is read as WHEN/THEN pairs followed by one ELSE value, so {"1","'A'","'B'"}
        ''' on expression "st" yields "CASE (st)  WHEN 1 THEN 'A' ELSE 'B' END ". The ELSE always
        ''' reads the last element, so the array needs at least one element or the index goes out of
        ''' range.
        ''' </summary>
        Public Overridable Function _FunctionCase(ByVal expression As String, ByVal ParamArray conditions As String()) As String
            Dim athom As String = "CASE (" & expression & ") "
            Dim a As Integer

            ' Step 2 with the upper bound Length - 2 stops before the trailing ELSE element when
            ' the count is odd.
            For a = 0 To conditions.Length - 2 Step 2
                athom &= " WHEN " & conditions(a) & " THEN " & conditions(a + 1)
            Next

            athom &= " ELSE " & conditions(conditions.Length - 1) & " END "

            Return athom
        End Function

        ''' <summary>
        ''' Only NotIsNull gets a prefix. _WhereExpression writes it before the field, so that
        ''' together with the IS NULL from GetRelationalOperator the condition reads "NOT field IS
        ''' NULL".
        ''' </summary>
        Public Overridable Function GetNotByRelationalOperator(ByVal op As RelOps) As String
            Select Case op
                Case RelOps.NotIsNull
                    Return "NOT "
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' StartsWith, EndWith and Like all map to LIKE, and _WhereExpression tells them apart by
        ''' where it places the % wildcards. IsNull and NotIsNull both map to IS NULL and differ
        ''' only through GetNotByRelationalOperator.
        ''' </summary>
        Public Overridable Function GetRelationalOperator(ByVal op As RelOps) As String

            Select Case op
                Case RelOps.EndWith
                    Return "LIKE"
                Case RelOps.Equals
                    Return "="
                Case RelOps.GreaterThan
                    Return ">"
                Case RelOps.GreaterThanEqual
                    Return ">="
                Case RelOps.Like
                    Return "LIKE"
                Case RelOps.LowerThan
                    Return "<"
                Case RelOps.LowerThanEqual
                    Return "<="
                Case RelOps.NotEquals
                    Return "<>"
                Case RelOps.StartsWith
                    Return "LIKE"
                Case RelOps.In
                    Return "IN"
                Case RelOps.IsNull, RelOps.NotIsNull
                    Return "IS NULL"
                Case Else
                    Return "ERRRRORRRRRR"
            End Select
        End Function

        ''' <summary>
        ''' _BuildStatementWhere uses this to join conditions. A LogOp that is neither And nor Or,
        ''' including 0, falls through to the text returned after the Select.
        ''' </summary>
        Public Overridable Function GetLogicalOperator(ByVal op As QueryBuilder.LogOps) As String
            Select Case op
                Case QueryBuilder.LogOps.And
                    Return "AND"
                Case QueryBuilder.LogOps.Or
                    Return "OR"
            End Select
            Return "ERRRRORRRRRR"
        End Function


        ''' <summary>
        ''' The field and both bounds are inserted as already-built expressions with no quoting, so
        ''' literal bounds must carry their own quotes.
        ''' </summary>
        Function _WhereExpressionBetween(ByVal field As ExpressionBuilder, _
       ByVal value1 As ExpressionBuilder, _
       ByVal value2 As ExpressionBuilder) As String
            Return String.Format("{0} BETWEEN {1} AND {2} ", _
            New String() {field.expression, value1.expression, value2.expression})
        End Function


        ''' <summary>
        ''' Builds one parenthesised condition. For example, field "name", StartsWith and value
        ''' "O'Br" give " (name LIKE 'O''Br%') ", and NotIsNull on "d" gives " (NOT d IS NULL ) ". A
        ''' null value expression leaves literal empty.
        ''' </summary>
        Function _WhereExpression(ByVal field As ExpressionBuilder, _
                                  ByVal relationalOperator As RelOps, _
                                  ByVal value As ExpressionBuilder, _
                                  ByVal addQoutesToValue As Boolean) As String
            Dim athom As String = String.Empty
            Dim values As String = value.expression
            Dim literal As String = String.Empty
            ' Doubling single quotes keeps a quoted value from closing the SQL string literal
            ' early. Only the quoted branches use literal.
            If values IsNot Nothing Then literal = values.Replace("'", "''")

            athom &= " ("
            athom &= GetNotByRelationalOperator(relationalOperator)
            athom &= field.expression
            athom &= " " & GetRelationalOperator(relationalOperator) & " "

            Select Case relationalOperator
                Case RelOps.EndWith
                    athom &= "'%" & literal & "'"
                Case RelOps.StartsWith
                    athom &= "'" & literal & "%'"
                Case RelOps.Like
                    athom &= "'%" & literal & "%'"
                Case RelOps.In
                    ' In uses the raw, unescaped value text, expected as a comma-separated list,
                    ' and only wraps it in parentheses.
                    athom &= "(" & values & ")"
                Case RelOps.IsNull, RelOps.NotIsNull
                    athom &= ""
                Case Else
                    ' Without addQoutesToValue the value is inserted raw, as for numbers, column
                    ' references or function calls.
                    If addQoutesToValue Then
                        athom &= "'" & literal & "'"
                    Else
                        athom &= values
                    End If

            End Select

            athom &= ") "

            Return athom
        End Function

        ''' <summary>
        ''' The value's ToString is inserted verbatim, so a string value must already be quoted. For
        ''' example, field "qty" and 5 give "qty = 5".
        ''' </summary>
        Protected Function _UpdateField(ByVal field As ExpressionBuilder, ByVal value As Object) As String
            Return field.expression & " = " & value.ToString
        End Function

        ''' <summary>
        ''' Chooses the statement kind by priority: the delete flag wins over update entries, which
        ''' win over insert entries. A builder with none of these produces a SELECT.
        ''' </summary>
        Protected Function _BuildStatement(ByVal qb As QueryBuilder) As String
            If qb.DeleteActive Then
                Return _BuildStatementDelete(qb)
            ElseIf qb.UpdateList.Count > 0 Then 'Faz SQL de Update
                Return (_BuildStatementUpdate(qb))

            ElseIf qb.InsertList.Count > 0 Then 'Faz SQL de Insert
                Return (_BuildStatementInsert(qb))

            Else 'Faz SQL de Select
                Return (_BuildStatementSelect(qb))

            End If

        End Function

#Region "Create SQL statements"

        ''' <summary>
        ''' Appends clauses in the order SELECT, FROM, joins, WHERE, GROUP BY, ORDER BY. Each list
        ''' is joined with ", " and left out when empty.
        ''' </summary>
        Private Function _BuildStatementSelect(ByVal qb As QueryBuilder) As String
            Dim sql As String = String.Empty

            ' build QUERY
            'QUERY SELECT
            sql += "SELECT "

            If qb.SelectDistinct Then sql += "DISTINCT "

            'FIELDS
            Dim i As Integer
            ' An empty select list means all columns.
            If qb.SelectList.Count = 0 Then
                sql += " * "
            Else
                For i = 0 To qb.SelectList.Count - 1
                    sql += qb.SelectList.Item(i)
                    If i < qb.SelectList.Count - 1 Then
                        sql += ", "
                    End If
                Next i
            End If

            'is table is informed, add it
            If qb.FromList.Count > 0 Then
                'QUERY FROM
                sql += " FROM "

                'TABLES LIST
                For i = 0 To qb.FromList.Count - 1
                    sql += qb.FromList.Item(i)
                    If i < qb.FromList.Count - 1 Then
                        sql += ", "
                    End If
                Next
            End If

            'JOINS
            If qb.JoinList.Count > 0 Then
                For i = 0 To qb.JoinList.Count - 1
                    ' Join texts are appended as given, each followed by a space and with nothing
                    ' before the first, so each text must carry its own keyword and leading
                    ' spacing.
                    sql += qb.JoinList.Item(i) & " "
                Next i
            End If

            'WHERE clause
            sql += _BuildStatementWhere(qb)

            'GROUP BY CLAUSE
            If qb.GroupByList.Count > 0 Then
                sql += " GROUP BY "

                'GROUP BY LIST
                For i = 0 To qb.GroupByList.Count - 1
                    sql += qb.GroupByList.Item(i)
                    If i < qb.GroupByList.Count - 1 Then
                        sql += ", "
                    End If
                Next
            End If

            'ORDER BY CLAUSE
            If qb.OrderByList.Count > 0 Then
                sql += " ORDER BY "

                'ORDERBY LIST
                For i = 0 To qb.OrderByList.Count - 1
                    sql += qb.OrderByList.Item(i).field
                    ' A direction other than the two listed adds no keyword, which leaves the
                    ' database's default order.
                    Select Case qb.OrderByList.Item(i).direction
                        Case QueryBuilder.SortDirection.Ascending
                            sql += " ASC "
                        Case QueryBuilder.SortDirection.Descendig
                            sql += " DESC "
                    End Select

                    If i < qb.OrderByList.Count - 1 Then
                        sql += ", "
                    End If
                Next
            End If

            Return sql
        End Function

        ''' <summary>
        ''' Uses only the first FromList entry as the target table, so at least one table must be
        ''' set. UpdateList entries are already "field = value" texts, such as those from
        ''' _UpdateField.
        ''' </summary>
        Private Function _BuildStatementUpdate(ByVal qb As QueryBuilder) As String
            Dim sql As String = String.Empty
            sql += "UPDATE "
            sql += qb.FromList.Item(0)
            sql += " SET "
            Dim i As Integer
            For i = 0 To qb.UpdateList.Count - 1
                sql += qb.UpdateList.Item(i)
                If i < qb.UpdateList.Count - 1 Then
                    sql += ", "
                End If

            Next
            sql += _BuildStatementWhere(qb)

            Return sql
        End Function

        ''' <summary>
        ''' String.Format below fills the placeholders: {0} is the column list, {1} the value list
        ''' and {2} the first FromList table. For example, fields a and b with values 1 and 'x' on
        ''' table t give "INSERT INTO t(a, b) VALUES (1, 'x')". Values are taken as stored, with no
        ''' quoting added.
        ''' </summary>
        Private Function _BuildStatementInsert(ByVal qb As QueryBuilder) As String
            Dim sql As String = String.Empty
            sql += "INSERT INTO {2}({0}) VALUES ({1})"
            Dim i As Integer
            Dim campos As String = String.Empty
            Dim valores As String = String.Empty

            For i = 0 To qb.InsertList.Count - 1
                campos += qb.InsertList.Item(i).field.expression
                valores += qb.InsertList.Item(i).value
                If i < qb.InsertList.Count - 1 Then
                    campos += ", "
                    valores += ", "
                End If
            Next

            sql = String.Format(sql, campos, valores, qb.FromList.Item(0))

            Return sql
        End Function


        Private Function _BuildStatementDelete(ByVal qb As QueryBuilder) As String
            Dim sql As String = String.Empty
            ' Like the update, this deletes from the first FromList table only. With no where
            ' nodes the statement gets no WHERE clause.
            sql += String.Format("DELETE FROM {0} ", _
            New Object() {qb.FromList.Item(0)})
            sql += _BuildStatementWhere(qb)

            Return sql
        End Function

        ''' <summary>
        ''' Walks a flat node list in which Open and Close mark parentheses and Text holds a
        ''' condition. For example, nodes Text a, Open(And), Text b, Text c(Or), Close give " WHERE
        ''' a AND ( b OR c) ". With no nodes the result is an empty string.
        ''' </summary>
        Private Function _BuildStatementWhere(ByVal qb As QueryBuilder) As String
            Dim whereSQL As String = String.Empty
            Dim myList As List(Of QueryBuilder.WhereNode)
            myList = qb.WhereList
            Dim i As Integer

            'WHERE cluase (if exist)
            If myList.Count > 0 Then
                whereSQL = " WHERE "

                'WHERE LIST
                For i = 0 To myList.Count - 1

                    Select Case myList(i).Type
                        Case QueryBuilder.WhereNodeTypes.Close
                            whereSQL += ") "
                        Case QueryBuilder.WhereNodeTypes.Open
                            ' An Open node carries the operator that links its group to what came
                            ' before. LogOp 0 marks a group with no preceding operator, such as
                            ' one at the start.
                            If Not myList(i).LogOp = 0 Then whereSQL += " " & GetLogicalOperator(myList(i).LogOp) & " "
                            whereSQL += "( "
                        Case QueryBuilder.WhereNodeTypes.Text

                            'IF PREVIOUS WAS A TEXT OR A CLOSED GROUP, MUST PUT A LOGICAL OPERATOR BEFORE
                            If (i - 1) >= 0 Then
                                If myList(i - 1).Type = QueryBuilder.WhereNodeTypes.Text OrElse myList(i - 1).Type = QueryBuilder.WhereNodeTypes.Close Then
                                    whereSQL += " " & GetLogicalOperator(myList(i).LogOp) & " "
                                End If
                            End If
                            whereSQL += qb.WhereList.Item(i).Text
                    End Select

                Next
            End If
            myList = Nothing

            Return whereSQL
        End Function

#End Region

    End Class


End Namespace

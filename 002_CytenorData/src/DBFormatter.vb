''' <summary>
''' Gives values as SQL literals of the manager's dialect. Text that is not a value of the asked
''' type (a column name, say) is returned as it is.
''' </summary>
Public Class DBFormatter

    Private ReadOnly Manager As DBManager

    Friend Sub New(ByVal manager As DBManager)
        Me.Manager = manager
    End Sub

    Private Shared Function IsEmpty(ByVal value As Object) As Boolean
        ' Nothing and DBNull both count as empty, and every Format method except FormatByteArray
        ' turns them into NULL.
        Return value Is Nothing OrElse IsDBNull(value)
    End Function

    Private Shared Function ToDate(ByVal value As Object, ByRef result As Date) As Boolean
        If TypeOf value Is Date Then
            result = CDate(value)
            Return True
        End If
        ' Values that are not already dates are parsed from their text, first in the current
        ' culture and then in the invariant one.
        Dim text As String = value.ToString()
        Return Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, result) OrElse
               Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    Public Function FormatDate(ByVal value As Object) As String
        ' The date is written with the manager's DateSystemFormat in the invariant culture,
        ' quoted, and then wrapped in the dialect's conversion function.
        Return FechaLiteral(value, Manager.DateSystemFormat, AddressOf Manager.SQLDialect.FunctionConvertToDate)
    End Function

    Public Function FormatTime(ByVal value As Object) As String
        Return FechaLiteral(value, Manager.TimeSystemFormat, AddressOf Manager.SQLDialect.FunctionConvertToTime)
    End Function

    Private Function FechaLiteral(ByVal value As Object, ByVal formato As String, ByVal convertir As Func(Of String, String)) As String
        If IsEmpty(value) Then Return "NULL"
        Dim d As Date
        ' Text that is not a date comes back unquoted and unchanged, so a column or expression can
        ' stand where a date is expected.
        If Not ToDate(value, d) Then Return value.ToString()
        Return convertir("'" & d.ToString(formato, CultureInfo.InvariantCulture) & "'")
    End Function

    Public Function FormatNumeric(ByVal value As Object) As String
        If IsEmpty(value) Then Return "NULL"
        ' Other non-string values go through Convert.ToDecimal and are printed with a dot and no
        ' grouping: 42 gives 42, and a value that cannot convert throws.
        If Not TypeOf value Is String Then Return Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture)
        Dim number As Decimal
        Dim styles As NumberStyles = NumberStyles.Float Or NumberStyles.AllowThousands
        ' The current culture is tried first, so its own decimal and group separators decide how
        ' text is read before the invariant culture is tried.
        If Decimal.TryParse(CStr(value), styles, CultureInfo.CurrentCulture, number) OrElse
           Decimal.TryParse(CStr(value), styles, CultureInfo.InvariantCulture, number) Then
            Return number.ToString(CultureInfo.InvariantCulture)
        End If
        ' Text that is not a number is returned unquoted.
        Return CStr(value)
    End Function

    Public Function FormatString(ByVal value As Object) As String
        If IsEmpty(value) Then Return "NULL"
        ' Each single quote is doubled so the value stays inside one literal: it's becomes
        ' 'it''s'.
        Return "'" & value.ToString().Replace("'", "''") & "'"
    End Function

    Public Function FormatByteArray(ByVal value As Object) As String
        ' Anything that is not a byte array, Nothing included, gives NULL.
        If Not TypeOf value Is Byte() Then Return "NULL"
        ' Hex digits are uppercase with no separators: bytes 1 and 255 give 01FF, which is written
        ' 0x01FF for MSSQL and HEXTORAW('01FF') for the others.
        Dim hex As String = BitConverter.ToString(CType(value, Byte())).Replace("-", "")
        If Manager.DatabaseEngine = DatabaseEngine.MSSQL Then Return "0x" & hex
        Return "HEXTORAW('" & hex & "')"
    End Function

End Class

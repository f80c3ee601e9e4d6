Imports System.Globalization
Imports System.Threading

''' <summary>
''' The "db" collection puts these tests in one xUnit collection, so they never run in parallel
''' against the shared tables and sequence.
''' </summary>
<Collection("db")>
Public Class DataLayerTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own manager and the
    ''' constructor below runs before each one.
    ''' </summary>
    Private ReadOnly Db As New OracleManager()

    Public Sub New()
        ' Every test starts with an empty t_test_item and a sequence whose next value is 1; "if
        ' exists" keeps the first run from failing when nothing is there yet.
        OracleManager.Run("drop table if exists t_test_item",
            "create table t_test_item (id number(10) primary key, name varchar2(50), amount number(12,2), created date)",
            "drop sequence if exists s_test_item", "create sequence s_test_item start with 1")
    End Sub

    <Fact>
    Public Sub QueryBuilderInsertsReadsAndUpdatesRows()
        ' Each array holds id, name and amount; the second name carries a quote, so the insert
        ' must escape it and the later read must return it intact.
        For Each row In {New Object() {1, "uno", 1.5D}, New Object() {2, "o'dos", 2.25D}}
            ' Each statement starts from From, and each Insert adds one column and value; the loop
            ' relies on the previous execution leaving no columns behind.
            Db.Query.From("t_test_item")
            Db.Query.Insert("id", row(0))
            Db.Query.Insert("name", row(1))
            Db.Query.Insert("amount", row(2))
            Db.Query.Insert("created", New Date(2026, 12, 16, 10, 30, 0))
            ' ExecuteNonQuery returns the affected row count as a Long, so one inserted row
            ' compares to 1L.
            Assert.Equal(1L, Db.ExecuteNonQuery())
        Next
        Db.Query.From("t_test_item")
        Db.Query.Update("amount", 9.75D)
        ' The id is given as the text "2" and is compared with the numeric column.
        Db.Query.Where("id", RelOps.Equals, "2")
        Assert.Equal(1L, Db.ExecuteNonQuery())

        Db.Query.From("t_test_item")
        Db.Query.Select("name")
        Db.Query.Where("amount", RelOps.GreaterThan, "5", False)
        ' After the update only row 2 has an amount above 5 (9.75 against 1.5), so GetString
        ' returns its name with the quote restored.
        Assert.Equal("o'dos", Db.GetString())

        Db.Query.From("t_test_item")
        ' With no Select the statement reads every column, and StartsWith "un" matches only the
        ' first row.
        Db.Query.Where("name", RelOps.StartsWith, "un")
        Dim dt As DataTable = Db.GetDatatable()
        Assert.Equal(1, dt.Rows.Count)
        ' Reading amount and created back checks that the decimal and the full date and time
        ' survive the round trip.
        Assert.Equal(1.5D, CDec(dt.Rows(0)("amount")))
        Assert.Equal(New Date(2026, 12, 16, 10, 30, 0), CDate(dt.Rows(0)("created")))

        Db.Query.From("t_test_item")
        ' From alone selects every row, and the update changed values but not the count of two.
        Assert.Equal(2, Db.GetDataset().Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub TransactionCommitKeepsAndRollbackDrops()
        ' Begin returns an integer handle, and statements passed that handle run inside its
        ' transaction; two handles can be open at once.
        Dim kept As Integer = Db.Transaction.Begin()
        Db.Query.From("t_test_item")
        Db.Query.Insert("id", 10)
        Db.ExecuteNonQuery(kept)
        Dim dropped As Integer = Db.Transaction.Begin()
        Db.Query.From("t_test_item")
        Db.Query.Insert("id", 11)
        Db.ExecuteNonQuery(dropped)
        ' Rolling back the second handle removes only id 11, and committing the first keeps id 10,
        ' so the two transactions stay separate.
        Db.Transaction.Rollback(dropped)
        Db.Transaction.Commit(kept)

        Db.Query.From("t_test_item")
        Db.Query.Select("id")
        Dim ids = Db.GetDatatable().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))).ToArray()
        Assert.Equal({10}, ids)
    End Sub

    <Fact>
    Public Sub OracleSequenceGivesSuccessiveValues()
        ' Two reads in a row must differ by exactly one, and asking for a sequence that does not
        ' exist must throw.
        Dim first As Long = CLng(Db.GetSequenceValue("s_test_item"))
        Assert.Equal(first + 1, CLng(Db.GetSequenceValue("s_test_item")))
        Assert.ThrowsAny(Of Exception)(Function() Db.GetSequenceValue("s_no_such_sequence"))
    End Sub

    <Fact>
    Public Sub TableSchemaRowsAreWrittenByUpdate()
        ' The schema table has the columns but no rows; names are compared in lower case, so the
        ' check does not depend on the case the engine reports.
        Dim dt As DataTable = Db.GetTableSchema("t_test_item")
        Assert.Equal(0, dt.Rows.Count)
        Assert.Equal({"id", "name", "amount", "created"}, dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName.ToLower()).ToArray())
        dt.Rows.Add(5, "cinco", 5D, DBNull.Value)
        Dim t As Integer = Db.Transaction.Begin()
        ' The added row is pending in dt, so Update inserts it inside transaction t and returns 1.
        Assert.Equal(1, Db.Update("select * from t_test_item", dt, t))
        ' The same table a second time writes only its new row.
        dt.Rows.Add(6, "seis", 6D, DBNull.Value)
        Assert.Equal(1, Db.Update("select * from t_test_item", dt, t))
        Db.Transaction.Commit(t)

        ' Both rows are visible only after the commit above; ordering by id gives 5 then 6.
        Assert.Equal({"cinco", "seis"}, Db.GetDatatableOf("select name from t_test_item order by id").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray())

        ' A data set asked for with commands comes with the adapter that writes its changes.
        Dim adapter As IDbDataAdapter = Nothing
        ' The ByRef adapter comes back filled in, so the same adapter can later write the edited
        ' row back to the table.
        Dim ds As DataSet = Db.GetDatasetOf("select id, name from t_test_item where id = 5", adapter)
        ds.Tables(0).Rows(0)("name") = "CINCO"
        Assert.Equal(1, adapter.Update(ds))
        Assert.Equal("CINCO", Db.GetDatatableOf("select name from t_test_item where id = 5").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ImportFileInsertsUpdatesAndDeletesRows()
        ' Rows 1 and 2 start with the password 'old' and the deleted flag '0'.
        OracleManager.Run("drop table if exists t_test_import",
            "create table t_test_import (id number(10) primary key, password varchar2(60), deleted varchar2(1))",
            "insert into t_test_import values (1, 'old', '0')", "insert into t_test_import values (2, 'old', '0')")
        ' After the header, row 1 changes its password, row 2 is flagged deleted with "1", and row
        ' 3 does not exist yet.
        Dim book As String = Workbook({"ID", "PASSWORD", "DELETED"}, {"1", "nueva", "0"}, {"2", "x", "1"}, {"3", "tres", "0"})

        ' import_file reports success as a "MSG|" text and failure as "ERR|", as the two asserts
        ' expect.
        Assert.Equal("MSG|Proceso Exitoso", Db.import_file(book, "t_test_import"))

        Dim dt As DataTable = Db.GetDatatableOf("select id, password from t_test_import order by id")
        ' Row 2 is gone because of its deleted flag, and row 3 has been inserted.
        Assert.Equal({1, 3}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("id"))).ToArray())
        ' Encrypt derives both the AES key and the IV from the key text alone, so the same
        ' password always gives the same Base64 and can be compared directly.
        Assert.Equal(cls_helper.Encrypt("nueva", cls_helper.encrypt_key), dt.Rows(0)("password"))
        Assert.Equal(cls_helper.Encrypt("tres", cls_helper.encrypt_key), dt.Rows(1)("password"))

        ' The non-numeric ID "uno" makes the import fail.
        Dim bad As String = Workbook({"ID", "PASSWORD", "DELETED"}, {"uno", "x", "0"})
        Assert.StartsWith("ERR|", Db.import_file(bad, "t_test_import"))
    End Sub

    ''' <summary>
    ''' Builds a one-sheet SpreadsheetML workbook in which every cell is a String, one Row per
    ''' array, the first array being the header.
    ''' </summary>
    Private Shared Function Workbook(ParamArray rows As String()()) As String
        Dim xml As New Text.StringBuilder("<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""S""><Table>")
        For Each r In rows
            xml.Append("<Row>")
            For Each c In r
                xml.Append("<Cell><Data ss:Type=""String"">" & c & "</Data></Cell>")
            Next
            xml.Append("</Row>")
        Next
        xml.Append("</Table></Worksheet></Workbook>")
        ' GetTempFileName creates an empty file and returns its path; the XML then overwrites it.
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, xml.ToString())
        Return path
    End Function

End Class

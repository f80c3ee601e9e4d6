' Stand-in for the CarlosAg.ExcelXmlWriter library: only the reading members the project calls.
' Reads Excel 2003 XML Spreadsheet (SpreadsheetML) workbooks with System.Xml.

''' <summary>
''' A workbook read from a SpreadsheetML file. Only cell text is kept; styles, formulas and types are not.
''' </summary>
Public Class Workbook
    Private Const SsNamespace As String = "urn:schemas-microsoft-com:office:spreadsheet"

    Public ReadOnly Property Worksheets As New List(Of Worksheet)

    ''' <summary>
    ''' Replaces the worksheets with those in fileName. A cell with ss:Index starts at that 1-based column;
    ''' the cells it skips are added empty. A cell without a Data element has Text Nothing.
    ''' </summary>
    Public Sub Load(ByVal fileName As String)
        Dim doc As New XmlDocument()
        doc.Load(fileName)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("ss", SsNamespace)
        Worksheets.Clear()
        For Each sheetNode As XmlNode In doc.SelectNodes("/ss:Workbook/ss:Worksheet", ns)
            Dim sheet As New Worksheet()
            For Each rowNode As XmlNode In sheetNode.SelectNodes("ss:Table/ss:Row", ns)
                Dim row As New WorksheetRow()
                For Each cellNode As XmlElement In rowNode.SelectNodes("ss:Cell", ns)
                    Dim index As String = cellNode.GetAttribute("Index", SsNamespace)
                    If index <> "" Then
                        Do While row.Cells.Count < CInt(index) - 1
                            row.Cells.Add(New WorksheetCell())
                        Loop
                    End If
                    Dim cell As New WorksheetCell()
                    Dim dataNode As XmlNode = cellNode.SelectSingleNode("ss:Data", ns)
                    If dataNode IsNot Nothing Then cell.Data.Text = dataNode.InnerText
                    row.Cells.Add(cell)
                Next
                sheet.Table.Rows.Add(row)
            Next
            Worksheets.Add(sheet)
        Next
    End Sub
End Class

Public Class Worksheet
    Public ReadOnly Property Table As New WorksheetTable
End Class

Public Class WorksheetTable
    Public ReadOnly Property Rows As New List(Of WorksheetRow)
End Class

Public Class WorksheetRow
    Public ReadOnly Property Cells As New List(Of WorksheetCell)
End Class

Public Class WorksheetCell
    Public ReadOnly Property Data As New WorksheetCellData
End Class

Public Class WorksheetCellData
    Public Property Text As String
End Class

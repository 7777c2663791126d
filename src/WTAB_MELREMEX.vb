Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' The accessory workbook data\accessories.xlsx: the MELREMEX sheets, and the reading of a range
''' of a sheet as text that the MELREMEX, JALRAREL and new-accessory sheets share.
''' </summary>
Module WTAB_MELREMEX

    Public Const ACC_XLSX_FILE As String = "accessories.xlsx"

    ''' <summary>
    ''' The rows MELREMEX_START_ROW..MELREMEX_END_ROW of the sheet, columns MELREMEX_START_COL..
    ''' MELREMEX_END_COL, each cell as text.
    ''' </summary>
    Public Function MELREMEX_CreateTable(ByVal SheetName As String) As String()()
        Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(DataFile(ACC_XLSX_FILE), False)
            Return XLSX_ReadTable(doc.WorkbookPart, SheetName, MELREMEX_START_COL, MELREMEX_END_COL, MELREMEX_START_ROW, MELREMEX_END_ROW)
        End Using
    End Function

    ''' <summary>
    ''' The rows StartRow..EndRow (sheet row numbers) and columns StartCol..EndCol (letters) of the
    ''' sheet, as table(row)(column) counted from 0; an empty cell gives "". A workbook without the
    ''' sheet gives no rows.
    ''' </summary>
    Friend Function XLSX_ReadTable(ByVal Workbook As WorkbookPart, ByVal SheetName As String, ByVal StartCol As String, ByVal EndCol As String, ByVal StartRow As Integer, ByVal EndRow As Integer) As String()()
        Dim sh As Sheet = Workbook.Workbook.Sheets.Elements(Of Sheet)().FirstOrDefault(Function(s) s.Name.Value = SheetName)
        If sh Is Nothing Then Return New String(-1)() {}
        Dim firstCol As Integer = Col_Idx_Base1(StartCol)
        Dim table(EndRow - StartRow)() As String
        For r As Integer = 0 To table.Length - 1
            table(r) = Enumerable.Repeat("", Col_Idx_Base1(EndCol) - firstCol + 1).ToArray()
        Next
        Dim sheetPart As WorksheetPart = CType(Workbook.GetPartById(sh.Id.Value), WorksheetPart)
        For Each c As Cell In sheetPart.Worksheet.Descendants(Of Cell)()
            Dim letters As String = c.CellReference.Value.TrimEnd("0123456789".ToCharArray())
            Dim row As Integer = CInt(c.CellReference.Value.Substring(letters.Length)) - StartRow
            Dim col As Integer = Col_Idx_Base1(letters) - firstCol
            If row >= 0 AndAlso row < table.Length AndAlso col >= 0 AndAlso col < table(row).Length Then
                table(row)(col) = CellText(Workbook, c)
            End If
        Next
        Return table
    End Function

    Private Function CellText(ByVal Workbook As WorkbookPart, ByVal c As Cell) As String
        If c.DataType IsNot Nothing AndAlso c.DataType.Value = CellValues.SharedString Then
            Return Workbook.SharedStringTablePart.SharedStringTable.Elements(Of SharedStringItem)().ElementAt(CInt(c.CellValue.Text)).InnerText
        End If
        If c.CellValue IsNot Nothing Then Return c.CellValue.Text
        Return c.InnerText
    End Function

End Module

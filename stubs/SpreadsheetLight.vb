' This file replaces the SpreadsheetLight library for this program. It is own code, written from the
' program's calls (vbvar.XlsxExport.vb, CalcGrid.XlsxExport.vb), and it holds only the members the program uses.
' SLDocument keeps the cells in memory, and SaveAs writes a real .xlsx file through
' DocumentFormat.OpenXml (SpreadsheetDocument).
Option Strict On

Imports System.Globalization
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports A = DocumentFormat.OpenXml.Drawing
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports SD = System.Drawing
Imports Math = System.Math

Namespace SpreadsheetLight

    ''' <summary>Theme colour slots. The value is the slot number in the theme.</summary>
    Public Enum SLThemeColorIndexValues
        Accent5Color = 8
    End Enum

    Public Class SLFont
        Friend Name As String = "Calibri"
        Public Property FontSize As Double = 11
        Public Property Bold As Boolean
        ''' <summary>Color.Empty keeps the default (automatic) text colour.</summary>
        Public Property FontColor As SD.Color = SD.Color.Empty
        Friend Function Copy() As SLFont
            Return DirectCast(MemberwiseClone(), SLFont)
        End Function
    End Class

    Public Class SLFill
        Friend Pattern As PatternValues = PatternValues.None
        Friend Fore, Back As SD.Color
        Public Sub SetPattern(pattern As PatternValues, foreground As SD.Color, background As SD.Color)
            Me.Pattern = pattern : Fore = foreground : Back = background
        End Sub
        Friend Function Copy() As SLFill
            Return DirectCast(MemberwiseClone(), SLFill)
        End Function
    End Class

    ''' <summary>The four sides are kept in the file's order: left, right, top, bottom.</summary>
    Public Class SLBorder
        Friend Styles(3) As BorderStyleValues
        Friend Colors(3) As SD.Color

        Public Sub SetLeftBorder(style As BorderStyleValues, color As SD.Color)
            SetSide(0, style, color)
        End Sub
        Public Sub SetRightBorder(style As BorderStyleValues, color As SD.Color)
            SetSide(1, style, color)
        End Sub
        Public Sub SetTopBorder(style As BorderStyleValues, color As SD.Color)
            SetSide(2, style, color)
        End Sub
        Public Sub SetBottomBorder(style As BorderStyleValues, color As SD.Color)
            SetSide(3, style, color)
        End Sub
        Public Sub SetLeftBorder(style As BorderStyleValues, theme As SLThemeColorIndexValues, tint As Double)
            SetSide(0, style, ThemeColor(theme, tint))
        End Sub
        Public Sub SetRightBorder(style As BorderStyleValues, theme As SLThemeColorIndexValues, tint As Double)
            SetSide(1, style, ThemeColor(theme, tint))
        End Sub
        Public Sub SetTopBorder(style As BorderStyleValues, theme As SLThemeColorIndexValues, tint As Double)
            SetSide(2, style, ThemeColor(theme, tint))
        End Sub
        Public Sub SetBottomBorder(style As BorderStyleValues, theme As SLThemeColorIndexValues, tint As Double)
            SetSide(3, style, ThemeColor(theme, tint))
        End Sub

        Private Sub SetSide(i As Integer, style As BorderStyleValues, color As SD.Color)
            Styles(i) = style : Colors(i) = color
        End Sub

        ''' <summary>
        ''' The file has no theme part, so a theme colour is written as RGB: accent 5 of the default
        ''' Office theme (#4472C4), darkened (tint below 0) or lightened (tint above 0) by the tint.
        ''' Accent5Color is the only slot the program uses. Tint -0.5 gives #223962.
        ''' </summary>
        Private Shared Function ThemeColor(theme As SLThemeColorIndexValues, tint As Double) As SD.Color
            Dim c = SD.Color.FromArgb(&H44, &H72, &HC4)
            Dim f = Function(v As Integer) CInt(If(tint < 0, v * (1 + tint), v + (255 - v) * tint))
            Return SD.Color.FromArgb(f(c.R), f(c.G), f(c.B))
        End Function

        Friend Function Copy() As SLBorder
            Dim b = DirectCast(MemberwiseClone(), SLBorder)
            b.Styles = CType(Styles.Clone(), BorderStyleValues()) : b.Colors = CType(Colors.Clone(), SD.Color())
            Return b
        End Function
    End Class

    Public Class SLAlignment
        Public Property Horizontal As HorizontalAlignmentValues?
        Public Property Vertical As VerticalAlignmentValues?
        Public Property WrapText As Boolean
        Friend Function Copy() As SLAlignment
            Return DirectCast(MemberwiseClone(), SLAlignment)
        End Function
    End Class

    Public Class SLStyle
        Public Property Font As New SLFont
        Public Property Fill As New SLFill
        Public Property Border As New SLBorder
        Public Property Alignment As New SLAlignment
        ''' <summary>An Excel number format such as "0.00". Empty means General.</summary>
        Public Property FormatCode As String = ""

        Public Sub SetFont(name As String, size As Double)
            Font.Name = name : Font.FontSize = size
        End Sub
        Public Sub SetHorizontalAlignment(value As HorizontalAlignmentValues)
            Alignment.Horizontal = value
        End Sub
        Public Sub SetVerticalAlignment(value As VerticalAlignmentValues)
            Alignment.Vertical = value
        End Sub
        Public Sub SetWrapText(value As Boolean)
            Alignment.WrapText = value
        End Sub

        ''' <summary>An independent copy: changing the copy leaves this style as it is.</summary>
        Public Function Clone() As SLStyle
            Return New SLStyle With {.Font = Font.Copy(), .Fill = Fill.Copy(), .Border = Border.Copy(),
                                     .Alignment = Alignment.Copy(), .FormatCode = FormatCode}
        End Function
    End Class

    ''' <summary>One cell: a String or Double value, or a formula (text after "="), and a style index.</summary>
    Friend Class SLCell
        Public Value As Object, Formula As String, Style As UInteger
    End Class

    Friend Class SLSheet
        Public Name As String
        Public Cells As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, SLCell))
        Public Merges As New List(Of Integer())               ' r1, c1, r2, c2
        Public Widths As New SortedDictionary(Of Integer, Double)
        Public Heights As New Dictionary(Of Integer, Double)
        Public Pictures As New List(Of SpreadsheetLight.Drawing.SLPicture)
    End Class

    ''' <summary>
    ''' A workbook in memory. Rows and columns are numbered from 1, so (1, 1) is cell A1. Cell calls
    ''' act on the current worksheet: "Sheet1" at first, then the one AddWorksheet last added.
    ''' </summary>
    Public Class SLDocument
        Private ReadOnly Sheets As New List(Of SLSheet)
        Private Cur As SLSheet
        ' The style tables of the file. Equal entries are kept once (compared by their XML).
        Private ReadOnly Fonts As New List(Of OpenXmlElement) From {MakeFont(New SLFont)}
        Private ReadOnly Fills As New List(Of OpenXmlElement) From {
            New Fill(New PatternFill With {.PatternType = PatternValues.None}),
            New Fill(New PatternFill With {.PatternType = PatternValues.Gray125})}
        Private ReadOnly Borders As New List(Of OpenXmlElement) From {MakeBorder(New SLBorder)}
        Private ReadOnly Xfs As New List(Of OpenXmlElement) From {New CellFormat With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI, .FormatId = 0UI}}
        Private ReadOnly NumFmts As New List(Of String)
        ' A copy of the style behind each cell format index, read by the auto-fit methods.
        Private ReadOnly XfStyles As New Dictionary(Of UInteger, SLStyle) From {{0UI, New SLStyle}}

        Public Sub New()
            AddWorksheet("Sheet1")
        End Sub

        ''' <summary>Adds a sheet (or selects the one of that name) and makes it current.</summary>
        Public Sub AddWorksheet(name As String)
            Cur = Sheets.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            If Cur Is Nothing Then Cur = New SLSheet With {.Name = name} : Sheets.Add(Cur)
        End Sub

        Public Function CreateStyle() As SLStyle
            Return New SLStyle
        End Function

        Private Function GetCell(row As Integer, col As Integer) As SLCell
            Dim r As SortedDictionary(Of Integer, SLCell) = Nothing
            If Not Cur.Cells.TryGetValue(row, r) Then r = New SortedDictionary(Of Integer, SLCell) : Cur.Cells(row) = r
            Dim c As SLCell = Nothing
            If Not r.TryGetValue(col, c) Then c = New SLCell : r(col) = c
            Return c
        End Function

        ''' <summary>Text starting with "=" becomes a formula, for example "=SUM(G8:G20)".</summary>
        Public Sub SetCellValue(row As Integer, col As Integer, value As String)
            Dim c = GetCell(row, col)
            If value IsNot Nothing AndAlso value.Length > 1 AndAlso value.StartsWith("=") Then
                c.Formula = value.Substring(1) : c.Value = Nothing
            Else
                c.Formula = Nothing : c.Value = If(value, "")
            End If
        End Sub

        ''' <summary>The Single is stored as the decimal it prints as, so 0.1! is 0.1 and not 0.100000001.</summary>
        Public Sub SetCellValue(row As Integer, col As Integer, value As Single)
            SetNumber(row, col, Double.Parse(value.ToString("R", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture))
        End Sub

        Public Sub SetCellValue(row As Integer, col As Integer, value As Integer)
            SetNumber(row, col, value)
        End Sub

        ''' <summary>Numbers are stored as numbers and anything else as its text.</summary>
        Public Sub SetCellValue(row As Integer, col As Integer, value As Object)
            If TypeOf value Is Single Then
                SetCellValue(row, col, DirectCast(value, Single))
            ElseIf value IsNot Nothing AndAlso Type.GetTypeCode(value.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(value.GetType()) <= TypeCode.Decimal Then
                SetNumber(row, col, Convert.ToDouble(value, CultureInfo.InvariantCulture))
            Else
                SetCellValue(row, col, If(value Is Nothing, "", value.ToString()))
            End If
        End Sub

        ''' <summary>The text is read with a dot as decimal separator ("12.5"). Text that is not a number is stored as text.</summary>
        Public Sub SetCellValueNumeric(row As Integer, col As Integer, value As String)
            Dim d As Double
            If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then SetNumber(row, col, d) Else SetCellValue(row, col, value)
        End Sub

        Private Sub SetNumber(row As Integer, col As Integer, value As Double)
            Dim c = GetCell(row, col)
            c.Formula = Nothing : c.Value = value
        End Sub

        ''' <summary>The style is taken as it is now; later changes to the SLStyle do not reach the cell.</summary>
        Public Sub SetCellStyle(row As Integer, col As Integer, style As SLStyle)
            SetCellStyle(row, col, row, col, style)
        End Sub

        ''' <summary>Styles every cell of the range (corners in any order). A style of Nothing changes nothing.</summary>
        Public Sub SetCellStyle(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, style As SLStyle)
            If style Is Nothing Then Exit Sub
            Dim index = StyleIndex(style)
            For r = Math.Max(1, Math.Min(row1, row2)) To Math.Max(row1, row2)
                For c = Math.Max(1, Math.Min(col1, col2)) To Math.Max(col1, col2)
                    GetCell(r, c).Style = index
                Next
            Next
        End Sub

        Public Sub RemoveCellStyle(row As Integer, col As Integer)
            GetCell(row, col).Style = 0
        End Sub

        ''' <summary>A merge that overlaps an earlier one replaces it. A single cell is not merged.</summary>
        Public Sub MergeWorksheetCells(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
            Dim m = {Math.Min(row1, row2), Math.Min(col1, col2), Math.Max(row1, row2), Math.Max(col1, col2)}
            If m(0) = m(2) AndAlso m(1) = m(3) Then Exit Sub
            Cur.Merges.RemoveAll(Function(o) o(0) <= m(2) AndAlso m(0) <= o(2) AndAlso o(1) <= m(3) AndAlso m(1) <= o(3))
            Cur.Merges.Add(m)
        End Sub

        Public Sub InsertPicture(picture As SpreadsheetLight.Drawing.SLPicture)
            Cur.Pictures.Add(picture)
        End Sub

        ''' <summary>
        ''' Sets each column's width from its longest text line, scaled by font size and bold. Cells
        ''' merged across columns are left out, and a column without text keeps its width.
        ''' </summary>
        Public Sub AutoFitColumn(col1 As Integer, col2 As Integer)
            For c = Math.Max(1, Math.Min(col1, col2)) To Math.Max(col1, col2)
                Dim width As Double = 0
                For Each row In Cur.Cells
                    Dim cell As SLCell = Nothing
                    If Not row.Value.TryGetValue(c, cell) OrElse InMerge(row.Key, c, True) Then Continue For
                    Dim st = XfStyles(cell.Style)
                    For Each line In ShownText(cell, st).Split(ChrW(10))
                        width = Math.Max(width, line.Length * CharWidth(st) + 1.5)
                    Next
                Next
                If width > 1.5 Then Cur.Widths(c) = Math.Min(255, width)
            Next
        End Sub

        ''' <summary>
        ''' Sets each row's height from its tallest cell: the text lines (line feeds, and wrapping
        ''' in the column width when the style wraps) times the font size. Cells merged across
        ''' rows are left out.
        ''' </summary>
        Public Sub AutoFitRow(row1 As Integer, row2 As Integer)
            For r = Math.Max(1, Math.Min(row1, row2)) To Math.Max(row1, row2)
                Dim height As Double = 15
                Dim cells As SortedDictionary(Of Integer, SLCell) = Nothing
                If Cur.Cells.TryGetValue(r, cells) Then
                    For Each kv In cells
                        If InMerge(r, kv.Key, False) Then Continue For
                        Dim st = XfStyles(kv.Value.Style)
                        Dim colWidth As Double
                        If Not Cur.Widths.TryGetValue(kv.Key, colWidth) Then colWidth = 8.43
                        Dim perLine = Math.Max(1, (colWidth - 1.5) / CharWidth(st))
                        Dim lines = 0
                        For Each line In ShownText(kv.Value, st).Split(ChrW(10))
                            lines += If(st.Alignment.WrapText, Math.Max(1, CInt(Math.Ceiling(line.Length / perLine))), 1)
                        Next
                        height = Math.Max(height, lines * st.Font.FontSize * 1.25 + 2)
                    Next
                End If
                Cur.Heights(r) = Math.Min(409, height)
            Next
        End Sub

        Private Function InMerge(row As Integer, col As Integer, acrossColumns As Boolean) As Boolean
            Return Cur.Merges.Exists(Function(m) m(0) <= row AndAlso row <= m(2) AndAlso m(1) <= col AndAlso col <= m(3) AndAlso
                                         If(acrossColumns, m(1) <> m(3), m(0) <> m(2)))
        End Function

        ''' <summary>Width of one character in Excel width units (1 = one Calibri 11 digit).</summary>
        Private Shared Function CharWidth(st As SLStyle) As Double
            Return st.Font.FontSize / 11 * If(st.Font.Bold, 1.1, 1)
        End Function

        ''' <summary>The text a cell shows. A formula's result is not known here, so it counts as ten characters.</summary>
        Private Shared Function ShownText(cell As SLCell, st As SLStyle) As String
            If cell.Formula IsNot Nothing Then Return New String("0"c, 10)
            If TypeOf cell.Value Is Double Then
                Return DirectCast(cell.Value, Double).ToString(If(st.FormatCode = "", "G10", st.FormatCode), CultureInfo.InvariantCulture)
            End If
            Return If(TryCast(cell.Value, String), "")
        End Function

        ''' <summary>Returns the cell format index of the style, adding it and its parts to the tables when new.</summary>
        Private Function StyleIndex(st As SLStyle) As UInteger
            Dim numFmt As UInteger = 0
            If st.FormatCode <> "" Then
                If Not NumFmts.Contains(st.FormatCode) Then NumFmts.Add(st.FormatCode)
                numFmt = CUInt(164 + NumFmts.IndexOf(st.FormatCode))
            End If
            Dim fill As New PatternFill With {.PatternType = st.Fill.Pattern}
            If st.Fill.Pattern <> PatternValues.None Then
                fill.Append(New ForegroundColor With {.Rgb = Argb(st.Fill.Fore)}, New BackgroundColor With {.Rgb = Argb(st.Fill.Back)})
            End If
            Dim xf As New CellFormat With {.NumberFormatId = numFmt, .FontId = Intern(Fonts, MakeFont(st.Font)),
                .FillId = Intern(Fills, New Fill(fill)), .BorderId = Intern(Borders, MakeBorder(st.Border)), .FormatId = 0UI,
                .ApplyNumberFormat = True, .ApplyFont = True, .ApplyFill = True, .ApplyBorder = True, .ApplyAlignment = True}
            Dim al = st.Alignment
            If al.Horizontal.HasValue OrElse al.Vertical.HasValue OrElse al.WrapText Then
                Dim align As New S.Alignment
                If al.Horizontal.HasValue Then align.Horizontal = al.Horizontal.Value
                If al.Vertical.HasValue Then align.Vertical = al.Vertical.Value
                If al.WrapText Then align.WrapText = True
                xf.Append(align)
            End If
            Dim index = Intern(Xfs, xf)
            If Not XfStyles.ContainsKey(index) Then XfStyles(index) = st.Clone()
            Return index
        End Function

        Private Shared Function Intern(list As List(Of OpenXmlElement), element As OpenXmlElement) As UInteger
            Dim i = list.FindIndex(Function(e) e.OuterXml = element.OuterXml)
            If i < 0 Then list.Add(element) : i = list.Count - 1
            Return CUInt(i)
        End Function

        Private Shared Function Argb(c As SD.Color) As HexBinaryValue
            Return New HexBinaryValue(c.ToArgb().ToString("X8"))
        End Function

        Private Shared Function MakeFont(f As SLFont) As OpenXmlElement
            Dim font As New S.Font
            If f.Bold Then font.Append(New Bold)
            font.Append(New FontSize With {.Val = f.FontSize})
            If Not f.FontColor.IsEmpty Then font.Append(New S.Color With {.Rgb = Argb(f.FontColor)})
            font.Append(New FontName With {.Val = f.Name})
            Return font
        End Function

        Private Shared Function MakeBorder(b As SLBorder) As OpenXmlElement
            Dim sides As BorderPropertiesType() = {New LeftBorder, New RightBorder, New TopBorder, New BottomBorder}
            For i = 0 To 3
                If b.Styles(i) <> BorderStyleValues.None Then
                    sides(i).Style = b.Styles(i)
                    sides(i).Color = New S.Color With {.Rgb = Argb(b.Colors(i))}
                End If
            Next
            Dim border As New S.Border(sides)
            border.Append(New DiagonalBorder)
            Return border
        End Function

        Private Shared Function CellRef(row As Integer, col As Integer) As String
            Dim name = ""
            Dim n = col
            Do While n > 0
                name = ChrW(65 + (n - 1) Mod 26) & name
                n = (n - 1) \ 26
            Loop
            Return name & row
        End Function

        ''' <summary>Writes the workbook to path as an .xlsx file, replacing any file there.</summary>
        Public Sub SaveAs(path As String)
            Using doc = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook)
                Dim wb = doc.AddWorkbookPart()
                wb.Workbook = New Workbook(New S.Sheets())
                wb.AddNewPart(Of WorkbookStylesPart)().Stylesheet = MakeStylesheet()
                For i = 0 To Sheets.Count - 1
                    Dim wsp = wb.AddNewPart(Of WorksheetPart)()
                    wsp.Worksheet = MakeWorksheet(Sheets(i), wsp)
                    wb.Workbook.Sheets.Append(New Sheet With {.Name = Sheets(i).Name, .SheetId = CUInt(i + 1), .Id = wb.GetIdOfPart(wsp)})
                Next
                ' Formulas are saved without results, so the reader computes them on opening.
                wb.Workbook.Append(New CalculationProperties With {.FullCalculationOnLoad = True})
            End Using
        End Sub

        Private Function MakeStylesheet() As Stylesheet
            Dim copy = Function(list As List(Of OpenXmlElement)) list.ConvertAll(Function(e) e.CloneNode(True))
            Dim ss As New Stylesheet
            If NumFmts.Count > 0 Then
                ss.Append(New NumberingFormats(NumFmts.ConvertAll(Of OpenXmlElement)(
                    Function(f) New NumberingFormat With {.NumberFormatId = CUInt(164 + NumFmts.IndexOf(f)), .FormatCode = f})))
            End If
            ss.Append(New S.Fonts(copy(Fonts)), New S.Fills(copy(Fills)), New S.Borders(copy(Borders)),
                      New CellStyleFormats(New CellFormat With {.NumberFormatId = 0UI, .FontId = 0UI, .FillId = 0UI, .BorderId = 0UI}),
                      New CellFormats(copy(Xfs)),
                      New CellStyles(New CellStyle With {.Name = "Normal", .FormatId = 0UI, .BuiltinId = 0UI}))
            Return ss
        End Function

        Private Shared Function MakeWorksheet(sh As SLSheet, wsp As WorksheetPart) As Worksheet
            Dim ws As New Worksheet
            If sh.Widths.Count > 0 Then
                Dim cols As New Columns
                For Each kv In sh.Widths
                    cols.Append(New Column With {.Min = CUInt(kv.Key), .Max = CUInt(kv.Key), .Width = kv.Value, .CustomWidth = True})
                Next
                ws.Append(cols)
            End If
            Dim data As New SheetData
            Dim rows As New SortedSet(Of Integer)(sh.Cells.Keys)
            rows.UnionWith(sh.Heights.Keys)
            For Each r In rows
                Dim xRow As New Row With {.RowIndex = CUInt(r)}
                Dim h As Double
                If sh.Heights.TryGetValue(r, h) Then xRow.Height = h : xRow.CustomHeight = True
                Dim cells As SortedDictionary(Of Integer, SLCell) = Nothing
                If sh.Cells.TryGetValue(r, cells) Then
                    For Each kv In cells
                        xRow.Append(MakeCell(CellRef(r, kv.Key), kv.Value))
                    Next
                End If
                data.Append(xRow)
            Next
            ws.Append(data)
            If sh.Merges.Count > 0 Then
                Dim merges As New MergeCells
                For Each m In sh.Merges
                    merges.Append(New MergeCell With {.Reference = CellRef(m(0), m(1)) & ":" & CellRef(m(2), m(3))})
                Next
                ws.Append(merges)
            End If
            If sh.Pictures.Count > 0 Then ws.Append(New S.Drawing With {.Id = AddPictures(sh, wsp)})
            Return ws
        End Function

        Private Shared Function MakeCell(reference As String, c As SLCell) As Cell
            Dim xCell As New Cell With {.CellReference = reference}
            If c.Style <> 0 Then xCell.StyleIndex = c.Style
            If c.Formula IsNot Nothing Then
                xCell.CellFormula = New CellFormula(c.Formula)
            ElseIf TypeOf c.Value Is Double Then
                xCell.CellValue = New CellValue(DirectCast(c.Value, Double).ToString("R", CultureInfo.InvariantCulture))
            ElseIf TypeOf c.Value Is String Then
                xCell.DataType = CellValues.InlineString
                xCell.InlineString = New InlineString(New S.Text(DirectCast(c.Value, String)) With {.Space = SpaceProcessingModeValues.Preserve})
            End If
            Return xCell
        End Function

        ''' <summary>Adds the sheet's pictures to a drawing part, each at its own size (96 dpi), and returns the part's id.</summary>
        Private Shared Function AddPictures(sh As SLSheet, wsp As WorksheetPart) As String
            Dim dp = wsp.AddNewPart(Of DrawingsPart)()
            Dim wd As New Xdr.WorksheetDrawing
            Dim n As UInteger = 1
            For Each p In sh.Pictures
                Dim ip = dp.AddImagePart(ImagePartType.Png)
                Using ms As New MemoryStream(p.Png)
                    ip.FeedData(ms)
                End Using
                Dim cx = p.WidthPx * 9525L, cy = p.HeightPx * 9525L
                wd.Append(New Xdr.OneCellAnchor(
                    New Xdr.FromMarker(New Xdr.ColumnId(CStr(p.Col - 1)), New Xdr.ColumnOffset("0"), New Xdr.RowId(CStr(p.Row - 1)), New Xdr.RowOffset("0")),
                    New Xdr.Extent With {.Cx = cx, .Cy = cy},
                    New Xdr.Picture(
                        New Xdr.NonVisualPictureProperties(
                            New Xdr.NonVisualDrawingProperties With {.Id = n + 1UI, .Name = "Picture " & n},
                            New Xdr.NonVisualPictureDrawingProperties(New A.PictureLocks With {.NoChangeAspect = True})),
                        New Xdr.BlipFill(New A.Blip With {.Embed = dp.GetIdOfPart(ip)}, New A.Stretch(New A.FillRectangle)),
                        New Xdr.ShapeProperties(
                            New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = cx, .Cy = cy}),
                            New A.PresetGeometry(New A.AdjustValueList) With {.Preset = A.ShapeTypeValues.Rectangle})),
                    New Xdr.ClientData))
                n += 1UI
            Next
            dp.WorksheetDrawing = wd
            Return wsp.GetIdOfPart(dp)
        End Function
    End Class

End Namespace

Namespace SpreadsheetLight.Drawing

    ''' <summary>A picture to insert into a worksheet with SLDocument.InsertPicture.</summary>
    Public Class SLPicture
        Friend Png As Byte(), WidthPx, HeightPx As Integer
        Friend Row As Integer = 1, Col As Integer = 1

        ''' <summary>
        ''' Any image format System.Drawing reads is accepted and stored as PNG, so the file part
        ''' always holds what its type says. (The program passes BMP bytes with ImagePartType.Png.)
        ''' </summary>
        Public Sub New(data As Byte(), imageType As ImagePartType)
            Using src As New MemoryStream(data), bmp As New SD.Bitmap(src), outStream As New MemoryStream()
                WidthPx = bmp.Width : HeightPx = bmp.Height
                bmp.Save(outStream, SD.Imaging.ImageFormat.Png)
                Png = outStream.ToArray()
            End Using
        End Sub

        ''' <summary>Puts the picture's top-left corner at the top-left corner of cell (row, col), numbered from 1 like the cell calls: (1, 1) is A1.</summary>
        Public Sub SetPosition(row As Integer, col As Integer)
            Me.Row = row : Me.Col = col
        End Sub
    End Class

End Namespace

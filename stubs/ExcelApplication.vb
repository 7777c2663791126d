' This file stands for Microsoft Excel as the program drives it through late-bound COM automation
' (CreateObject("Excel.Application"), vbvar.ExcelExport.vb). It is own code, written from the program's
' calls, and holds only the members the program uses. The workbook is kept in memory: the cells
' with their values and formulas (kept as text, not computed), number formats and fonts, the merged
' ranges, the column widths and the pictures. Where Excel would show the workbook (Visible = True)
' each sheet is written as CSV to the temp folder and handed to xdg-open.
Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace OfficeStandIns

    <ProgId("Excel.Application")>
    Public Class ExcelApplication
        Private shown As Boolean
        Private ReadOnly books As New List(Of ExcelWorkbook)

        ''' <summary>
        ''' This is a fixed "16.0" here, whereas Excel reports the version actually installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property DisplayAlerts As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public ReadOnly Property LanguageSettings As New ExcelLanguageSettings
        Public ReadOnly Property Workbooks As ExcelWorkbooks

        Public Sub New()
            Workbooks = New ExcelWorkbooks(books)
        End Sub

        ''' <summary>Setting True shows every workbook: each sheet is written as CSV and handed to xdg-open.</summary>
        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                shown = value
                If value Then
                    For Each b In books
                        For Each s In b.SheetList
                            Hand("xdg-open", s.Write(b.Name))
                        Next
                    Next
                End If
            End Set
        End Property
    End Class

    Public Class ExcelLanguageSettings
        ''' <summary>The language of the user interface (2, msoLanguageIDUI): 1033, English.</summary>
        Public ReadOnly Property LanguageID(Id As Integer) As Integer
            Get
                Return 1033
            End Get
        End Property
    End Class

    Public Class ExcelWorkbooks
        Private ReadOnly books As List(Of ExcelWorkbook)
        Friend Sub New(books As List(Of ExcelWorkbook))
            Me.books = books
        End Sub
        ''' <summary>A new workbook BookN with one sheet, Sheet1.</summary>
        Public Function Add(Optional Template As Object = Nothing) As ExcelWorkbook
            Dim b As New ExcelWorkbook("Book" & (books.Count + 1))
            books.Add(b)
            Return b
        End Function
    End Class

    Public Class ExcelWorkbook
        Friend ReadOnly Name As String
        Friend ReadOnly SheetList As New List(Of ExcelWorksheet) From {New ExcelWorksheet("Sheet1")}
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Sheets(Index As Integer) As ExcelWorksheet
            Get
                Return SheetList(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>What one cell holds.</summary>
    Friend Class ExcelCell
        Friend Value As Object
        Friend Formula As String
        Friend NumberFormat As String = "General"
        Friend Bold As Boolean
        Friend HorizontalAlignment As Integer
        Friend VerticalAlignment As Integer
        Friend WrapText As Boolean
        Friend BorderWeight As Integer
        Friend Color As Integer
        Friend MergedAway As Boolean
    End Class

    Public Class ExcelWorksheet
        Friend ReadOnly Name As String
        Friend ReadOnly CellData As New Dictionary(Of Tuple(Of Integer, Integer), ExcelCell)
        Friend ReadOnly Merged As New List(Of String)
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)
        Friend ReadOnly Pictures As New List(Of String)
        Public ReadOnly Property Shapes As ExcelShapes

        Friend Sub New(name As String)
            Me.Name = name
            Shapes = New ExcelShapes(Pictures)
        End Sub

        Friend Function CellAt(row As Integer, col As Integer) As ExcelCell
            Dim key = Tuple.Create(row, col)
            If Not CellData.ContainsKey(key) Then CellData(key) = New ExcelCell
            Return CellData(key)
        End Function

        Public ReadOnly Property Cells(RowIndex As Integer, ColumnIndex As Integer) As ExcelRange
            Get
                Return New ExcelRange(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
            End Get
        End Property

        ''' <summary>The whole column; only its width is used.</summary>
        Public ReadOnly Property Columns(Index As Integer) As ExcelRange
            Get
                Return New ExcelRange(Me, 1, Index, 1, Index)
            End Get
        End Property

        ''' <summary>From two corner cells, or from one address such as "B3:G3".</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As ExcelRange
            Get
                Dim a = Corner(Cell1, True), b = If(Cell2 Is Nothing, Corner(Cell1, False), Corner(Cell2, False))
                Return New ExcelRange(Me, a.Item1, a.Item2, b.Item1, b.Item2)
            End Get
        End Property

        Private Shared Function Corner(cell As Object, first As Boolean) As Tuple(Of Integer, Integer)
            If TypeOf cell Is ExcelRange Then
                Dim r = DirectCast(cell, ExcelRange)
                Return If(first, Tuple.Create(r.Row1, r.Col1), Tuple.Create(r.Row2, r.Col2))
            End If
            Dim parts = CStr(cell).Replace("$", "").Split(":"c)
            Dim address = If(first, parts(0), parts(parts.Length - 1))
            Dim col As Integer = 0, k As Integer = 0
            While k < address.Length AndAlso Char.IsLetter(address(k))
                col = col * 26 + (AscW(Char.ToUpperInvariant(address(k))) - AscW("A"c) + 1)
                k += 1
            End While
            Return Tuple.Create(Integer.Parse(address.Substring(k), CultureInfo.InvariantCulture), col)
        End Function

        ''' <summary>The sheet as CSV in the temp folder (formulas as their text), a line of each picture after it; returns its path.</summary>
        Friend Function Write(book As String) As String
            Dim maxRow As Integer = 0, maxCol As Integer = 0
            For Each key In CellData.Keys
                maxRow = Math.Max(maxRow, key.Item1) : maxCol = Math.Max(maxCol, key.Item2)
            Next
            Dim sb As New StringBuilder
            For r As Integer = 1 To maxRow
                Dim fields As New List(Of String)
                For c As Integer = 1 To maxCol
                    Dim cell As ExcelCell = Nothing
                    Dim text As String = ""
                    If CellData.TryGetValue(Tuple.Create(r, c), cell) Then
                        If cell.Formula IsNot Nothing Then
                            text = cell.Formula
                        ElseIf TypeOf cell.Value Is IFormattable Then
                            text = DirectCast(cell.Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
                        ElseIf cell.Value IsNot Nothing Then
                            text = cell.Value.ToString()
                        End If
                    End If
                    If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then text = """" & text.Replace("""", """""") & """"
                    fields.Add(text)
                Next
                sb.AppendLine(String.Join(",", fields))
            Next
            For Each p In Pictures
                sb.AppendLine(p)
            Next
            Dim file As String = Path.Combine(Path.GetTempPath(), book & "_" & Name & ".csv")
            IO.File.WriteAllText(file, sb.ToString())
            Return file
        End Function
    End Class

    Public Class ExcelShapes
        Private ReadOnly pictures As List(Of String)
        Friend Sub New(pictures As List(Of String))
            Me.pictures = pictures
        End Sub
        ''' <summary>
        ''' Excel returns the new Shape, but this Sub returns nothing. It also ignores LinkToFile,
        ''' SaveWithDocument, Left and Top, keeping only the file name and the size as a line of
        ''' text.
        ''' </summary>
        Public Sub AddPicture(Filename As String, LinkToFile As Object, SaveWithDocument As Object, Left As Single, Top As Single, Width As Single, Height As Single)
            pictures.Add(String.Format(CultureInfo.InvariantCulture, "[picture {0}, {1:0} x {2:0} pt]", Path.GetFileName(Filename), Width, Height))
        End Sub
    End Class

    ''' <summary>A rectangle of cells, Row1/Col1 to Row2/Col2; what is set on it goes to each of its cells.</summary>
    Public Class ExcelRange
        Private ReadOnly sheet As ExcelWorksheet
        Friend ReadOnly Row1, Col1, Row2, Col2 As Integer

        Friend Sub New(sheet As ExcelWorksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
            Me.sheet = sheet : Me.Row1 = row1 : Me.Col1 = col1 : Me.Row2 = row2 : Me.Col2 = col2
        End Sub

        Friend Sub Apply(action As Action(Of ExcelCell))
            For r As Integer = Row1 To Row2
                For c As Integer = Col1 To Col2
                    action(sheet.CellAt(r, c))
                Next
            Next
        End Sub

        Private ReadOnly Property First As ExcelCell
            Get
                Return sheet.CellAt(Row1, Col1)
            End Get
        End Property

        Public Property Value As Object
            Get
                ' Read back, this gives the first cell's stored value, never a computed formula
                ' result and never an array for a multi-cell range, unlike Excel.
                Return First.Value
            End Get
            Set(v As Object)
                Apply(Sub(c)
                          If Not c.MergedAway Then c.Value = v : c.Formula = Nothing
                      End Sub)
            End Set
        End Property

        ''' <summary>Kept as its text; the stand-in computes nothing.</summary>
        Public Property Formula As String
            Get
                ' For a cell that holds only a value, this returns Nothing here, whereas Excel
                ' returns that constant as text.
                Return First.Formula
            End Get
            Set(v As String)
                ' The cell's old Value stays in place beside the formula here, whereas in Excel
                ' the formula's result replaces it.
                Apply(Sub(c) c.Formula = v)
            End Set
        End Property

        ''' <summary>The formula in the user's language (function names such as SUMME are kept as written).</summary>
        Public Property FormulaLocal As String
            Get
                Return First.Formula
            End Get
            Set(v As String)
                Apply(Sub(c) c.Formula = v)
            End Set
        End Property

        Public Property NumberFormat As String
            Get
                Return First.NumberFormat
            End Get
            Set(v As String)
                Apply(Sub(c) c.NumberFormat = v)
            End Set
        End Property

        Public Property HorizontalAlignment As Integer
            Get
                Return First.HorizontalAlignment
            End Get
            Set(v As Integer)
                Apply(Sub(c) c.HorizontalAlignment = v)
            End Set
        End Property

        Public Property VerticalAlignment As Integer
            Get
                Return First.VerticalAlignment
            End Get
            Set(v As Integer)
                Apply(Sub(c) c.VerticalAlignment = v)
            End Set
        End Property

        Public Property WrapText As Boolean
            Get
                Return First.WrapText
            End Get
            Set(v As Boolean)
                Apply(Sub(c) c.WrapText = v)
            End Set
        End Property

        Public ReadOnly Property Font As ExcelFont
            Get
                Return New ExcelFont(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As ExcelBorders
            Get
                Return New ExcelBorders(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As ExcelInterior
            Get
                Return New ExcelInterior(Me)
            End Get
        End Property

        ''' <summary>The width of the range's first column, in characters (8.43 until set).</summary>
        Public Property ColumnWidth As Double
            Get
                Dim w As Double
                Return If(sheet.ColumnWidths.TryGetValue(Col1, w), w, 8.43)
            End Get
            Set(v As Double)
                For c As Integer = Col1 To Col2
                    sheet.ColumnWidths(c) = v
                Next
            End Set
        End Property

        ''' <summary>Kept as its address; the top-left cell keeps the content, the others are emptied.</summary>
        Public Sub Merge()
            ' No prompt is raised here, whatever DisplayAlerts is, whereas Excel asks before
            ' discarding the other cells' data unless DisplayAlerts is False.
            sheet.Merged.Add(Address)
            Apply(Sub(c)
                      If c IsNot First Then c.MergedAway = True : c.Value = Nothing : c.Formula = Nothing
                  End Sub)
        End Sub

        Private ReadOnly Property Address As String
            Get
                Return ColumnName(Col1) & Row1 & ":" & ColumnName(Col2) & Row2
            End Get
        End Property

        Private Shared Function ColumnName(col As Integer) As String
            Dim s As String = ""
            While col > 0
                s = ChrW(AscW("A"c) + (col - 1) Mod 26) & s
                col = (col - 1) \ 26
            End While
            Return s
        End Function
    End Class

    Public Class ExcelFont
        Private ReadOnly range As ExcelRange
        Friend Sub New(range As ExcelRange)
            Me.range = range
        End Sub
        Public Property Bold As Boolean
            Get
                ' Over several cells this gives the last cell's Bold, whereas Excel returns Null
                ' when the cells differ.
                Dim b As Boolean
                range.Apply(Sub(c) b = c.Bold)
                Return b
            End Get
            Set(v As Boolean)
                range.Apply(Sub(c) c.Bold = v)
            End Set
        End Property
    End Class

    Public Class ExcelBorders
        Private ReadOnly range As ExcelRange
        Friend Sub New(range As ExcelRange)
            Me.range = range
        End Sub
        Public WriteOnly Property Weight As Integer
            Set(v As Integer)
                range.Apply(Sub(c) c.BorderWeight = v)
            End Set
        End Property
    End Class

    Public Class ExcelInterior
        Private ReadOnly range As ExcelRange
        Friend Sub New(range As ExcelRange)
            Me.range = range
        End Sub
        Public WriteOnly Property Color As Integer
            Set(v As Integer)
                range.Apply(Sub(c) c.Color = v)
            End Set
        End Property
    End Class

End Namespace

' Replaces the PdfFileWriter library for this program: own code written from the way the program calls
' it (not the original library), drawing through PDFsharp 6. Units are inches, with the origin at the
' bottom-left corner of the page and Y going up. Drawing calls are recorded per contents layer and
' rendered, page by page and layer by layer, in PdfDocument.CreateFile.
Option Strict On
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Namespace PdfFileWriter

    Public Enum PaperType
        A4
    End Enum

    Public Enum UnitOfMeasure
        Inch
    End Enum

    Public Enum TextJustify
        Left
        Center
        Right
    End Enum

    Public Enum TextBoxJustify
        Left
        Center
        Right
    End Enum

    Public Enum DrawStyle
        Normal
        Underline
    End Enum

    Public Enum PaintOp
        Fill
        Stroke
    End Enum

    Public Class PdfDocument
        Friend ReadOnly Sharp As New PdfSharp.Pdf.PdfDocument()
        Friend ReadOnly Pages As New List(Of PdfPage)
        Friend ReadOnly Width, Height As Double
        Private ReadOnly FileName As String

        Public Sub New(Paper As PaperType, Landscape As Boolean, Unit As UnitOfMeasure, FileName As String)
            ' Without Windows fonts (Mono on Linux) PDFsharp's Core build would find no Arial:
            ' PDFsharp's own failsafe resolver then supplies its Segoe WP faces.
            If GlobalFontSettings.FallbackFontResolver Is Nothing Then
                GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
            End If
            Width = 210 / 25.4 ' A4, the only paper the program uses
            Height = 297 / 25.4
            If Landscape Then
                Width = Height
                Height = 210 / 25.4
            End If
            Me.FileName = FileName
        End Sub

        Public ReadOnly Property PageCount As Integer
            Get
                Return Pages.Count
            End Get
        End Property

        Public Function GetPage(Index As Integer) As PdfPage
            Return Pages(Index)
        End Function

        Public Sub CreateFile()
            For Each p In Pages
                Using g = XGraphics.FromPdfPage(p.Sharp)
                    For Each layer In p.Layers
                        For Each op In layer.Ops
                            op(g)
                        Next
                    Next
                End Using
            Next
            Sharp.Save(FileName)
        End Sub
    End Class

    Public Class PdfInfo
        Private ReadOnly Info As PdfSharp.Pdf.PdfDocumentInformation

        Private Sub New(Document As PdfDocument)
            Info = Document.Sharp.Info
        End Sub

        Public Shared Function CreatePdfInfo(Document As PdfDocument) As PdfInfo
            Return New PdfInfo(Document)
        End Function

        Public Sub Title(Text As String)
            Info.Title = Text
        End Sub

        Public Sub Author(Text As String)
            Info.Author = Text
        End Sub

        Public Sub Subject(Text As String)
            Info.Subject = Text
        End Sub
    End Class

    Public Class PdfFont
        Private Shared Measure As XGraphics
        Private ReadOnly Family As String
        Private ReadOnly Style As XFontStyleEx
        Private ReadOnly Sizes As New Dictionary(Of Double, XFont)

        Private Sub New(Family As String, Style As XFontStyleEx)
            Me.Family = Family
            Me.Style = Style
        End Sub

        Public Shared Function CreatePdfFont(Document As PdfDocument, FontFamilyName As String, Style As FontStyle, Embed As Boolean) As PdfFont
            Dim s = XFontStyleEx.Regular
            If Style.HasFlag(FontStyle.Bold) Then s = s Or XFontStyleEx.Bold
            If Style.HasFlag(FontStyle.Italic) Then s = s Or XFontStyleEx.Italic
            Return New PdfFont(FontFamilyName, s)
        End Function

        Friend Function XF(FontSize As Double) As XFont
            Dim f As XFont = Nothing
            If Not Sizes.TryGetValue(FontSize, f) Then
                f = New XFont(Family, FontSize, Style)
                Sizes(FontSize) = f
            End If
            Return f
        End Function

        Public Function TextWidth(FontSize As Double, Text As String) As Double
            If String.IsNullOrEmpty(Text) Then Return 0
            If Measure Is Nothing Then Measure = XGraphics.CreateMeasureContext(New XSize(2000, 2000), XGraphicsUnit.Point, XPageDirection.Downwards, Nothing)
            Return Measure.MeasureString(Text, XF(FontSize)).Width / 72
        End Function

        ' Distance between the base lines of two lines of text.
        Public Function LineSpacing(FontSize As Double) As Double
            Return XF(FontSize).GetHeight() / 72
        End Function

        Public Function CapHeight(FontSize As Double) As Double
            Dim m = XF(FontSize).Metrics
            Return m.CapHeight * FontSize / m.UnitsPerEm / 72
        End Function

        Friend Function Ascent(FontSize As Double) As Double
            Dim m = XF(FontSize).Metrics
            Return m.Ascent * FontSize / m.UnitsPerEm / 72
        End Function
    End Class

    Public Class PdfPage
        Friend ReadOnly Document As PdfDocument
        Friend ReadOnly Sharp As PdfSharp.Pdf.PdfPage
        Friend ReadOnly Height As Double
        Friend ReadOnly Layers As New List(Of PdfContents)

        ' Adds a page at the end of the document.
        Public Sub New(Document As PdfDocument)
            Me.Document = Document
            Sharp = Document.Sharp.AddPage()
            Sharp.Width = XUnit.FromInch(Document.Width)
            Sharp.Height = XUnit.FromInch(Document.Height)
            Height = Document.Height
            Document.Pages.Add(Me)
        End Sub

        ' The last contents layer added to the page (a new one if the page has none).
        Public Function GetCurrentContents() As PdfContents
            If Layers.Count = 0 Then Return New PdfContents(Me)
            Return Layers(Layers.Count - 1)
        End Function
    End Class

    Public Class PdfImageControl
        ' Accepted for the callers; the bitmap is embedded at its own pixel size.
        Public Property Resolution As Double
        ' JPEG quality 1-100; any other value embeds the bitmap losslessly (PNG).
        Public Property ImageQuality As Integer = -1
    End Class

    Public Class PdfImage
        Friend ReadOnly Image As XImage

        Public Sub New(Document As PdfDocument, Image As Bitmap, ImageControl As PdfImageControl)
            Dim ms As New MemoryStream()
            Dim q = If(ImageControl Is Nothing, -1, ImageControl.ImageQuality)
            If q >= 1 AndAlso q <= 100 Then
                Dim jpeg = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = System.Drawing.Imaging.ImageFormat.Jpeg.Guid)
                Dim prm As New System.Drawing.Imaging.EncoderParameters(1)
                prm.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(q))
                Image.Save(ms, jpeg, prm)
            Else
                Image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            End If
            ms.Position = 0
            Me.Image = XImage.FromStream(ms)
        End Sub
    End Class

    ' One layer of drawing on a page. Colours set here apply to the drawing calls that follow.
    Public Class PdfContents
        Friend ReadOnly Page As PdfPage
        Friend ReadOnly Ops As New List(Of Action(Of XGraphics))
        Private FillColor As Color = Color.Black
        Private StrokeColor As Color = Color.Black
        Private ReadOnly Saved As New Stack(Of Color())

        ' Adds a new layer on top of the page's existing ones.
        Public Sub New(Page As PdfPage)
            Me.Page = Page
            Page.Layers.Add(Me)
        End Sub

        Private Shared Function XC(C As Color) As XColor
            Return XColor.FromArgb(C.A, C.R, C.G, C.B)
        End Function

        Private Function PY(Y As Double) As Double ' inches from the bottom to points from the top
            Return (Page.Height - Y) * 72
        End Function

        Public Sub SaveGraphicsState()
            Saved.Push({FillColor, StrokeColor})
        End Sub

        Public Sub RestoreGraphicsState()
            If Saved.Count = 0 Then Return
            Dim c = Saved.Pop()
            FillColor = c(0)
            StrokeColor = c(1)
        End Sub

        Public Sub SetColorNonStroking(C As Color)
            FillColor = C
        End Sub

        Public Sub SetColorStroking(C As Color)
            StrokeColor = C
        End Sub

        Public Sub DrawLine(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, LineWidth As Double)
            Dim pen As New XPen(XC(StrokeColor), LineWidth * 72)
            Dim y1p = PY(Y1), y2p = PY(Y2)
            Ops.Add(Sub(g) g.DrawLine(pen, X1 * 72, y1p, X2 * 72, y2p))
        End Sub

        ' (X, Y) is the bottom-left corner. Fill uses the non-stroking colour, Stroke a thin line.
        Public Sub DrawRectangle(X As Double, Y As Double, Width As Double, Height As Double, Op As PaintOp)
            Dim top = PY(Y + Height)
            If Op = PaintOp.Fill Then
                Dim brush As New XSolidBrush(XC(FillColor))
                Ops.Add(Sub(g) g.DrawRectangle(brush, X * 72, top, Width * 72, Height * 72))
            Else
                Dim pen As New XPen(XC(StrokeColor), 0.72)
                Ops.Add(Sub(g) g.DrawRectangle(pen, X * 72, top, Width * 72, Height * 72))
            End If
        End Sub

        ' (X, Y) is the bottom-left corner.
        Public Sub DrawImage(Image As PdfImage, X As Double, Y As Double, Width As Double, Height As Double)
            Dim top = PY(Y + Height)
            Ops.Add(Sub(g) g.DrawImage(Image.Image, X * 72, top, Width * 72, Height * 72))
        End Sub

        ' Text on the base line Y; X is its left end, centre or right end. Returns the text width.
        Public Function DrawText(Font As PdfFont, FontSize As Double, PosX As Double, PosY As Double, Justify As TextJustify, Style As DrawStyle, TextColor As Color, Text As String) As Double
            Dim w = Font.TextWidth(FontSize, Text)
            If Justify = TextJustify.Center Then PosX -= w / 2
            If Justify = TextJustify.Right Then PosX -= w
            If w = 0 Then Return 0
            Dim f = Font.XF(FontSize), brush As New XSolidBrush(XC(TextColor)), x = PosX * 72, y = PY(PosY)
            Ops.Add(Sub(g) g.DrawString(Text, f, brush, x, y, XStringFormats.BaseLineLeft))
            If Style = DrawStyle.Underline Then
                Dim pen As New XPen(XC(TextColor), FontSize * 0.06)
                Ops.Add(Sub(g) g.DrawLine(pen, x, y + FontSize * 0.12, x + w * 72, y + FontSize * 0.12))
            End If
            Return w
        End Function

        ' As above, in the non-stroking colour.
        Public Function DrawText(Font As PdfFont, FontSize As Double, PosX As Double, PosY As Double, Justify As TextJustify, Text As String) As Double
            Return DrawText(Font, FontSize, PosX, PosY, Justify, DrawStyle.Normal, FillColor, Text)
        End Function

        ' Draws the text and makes it a link to WebLink.
        Public Function DrawWebLink(Page As PdfPage, Font As PdfFont, FontSize As Double, PosX As Double, PosY As Double, Justify As TextJustify, Style As DrawStyle, TextColor As Color, Text As String, WebLink As String) As Double
            Dim w = DrawText(Font, FontSize, PosX, PosY, Justify, Style, TextColor, Text)
            If Justify = TextJustify.Center Then PosX -= w / 2
            If Justify = TextJustify.Right Then PosX -= w
            AddLink(PosX, PosY, w, Font, FontSize, WebLink)
            Return w
        End Function

        ' Left-justified, underlined and blue.
        Public Function DrawWebLink(Page As PdfPage, Font As PdfFont, FontSize As Double, PosX As Double, PosY As Double, Text As String, WebLink As String) As Double
            Return DrawWebLink(Page, Font, FontSize, PosX, PosY, TextJustify.Left, DrawStyle.Underline, Color.Blue, Text, WebLink)
        End Function

        Private Sub AddLink(X As Double, Y As Double, Width As Double, Font As PdfFont, FontSize As Double, WebLink As String)
            If Width = 0 OrElse String.IsNullOrEmpty(WebLink) Then Return
            Dim low = Y - Font.LineSpacing(FontSize) + Font.Ascent(FontSize), high = Y + Font.Ascent(FontSize)
            ' Annotation rectangles are in PDF page space: points from the bottom-left corner.
            Page.Sharp.AddWebLink(New PdfSharp.Pdf.PdfRectangle(New XPoint(X * 72, low * 72), New XPoint((X + Width) * 72, high * 72)), WebLink)
        End Sub

        ' Draws the lines of Box from line LineNo on, the first one's top at PosYTop, while they stay
        ' above PosYBottom. PosYTop is moved under the last line drawn; the result is the number of
        ' the first line not drawn (the line count when all were drawn).
        Public Function DrawText(PosX As Double, ByRef PosYTop As Double, PosYBottom As Double, LineNo As Integer, Box As TextBox) As Integer
            Return DrawText(PosX, PosYTop, PosYBottom, LineNo, 0, 0, TextBoxJustify.Left, Box)
        End Function

        ' As above, with extra space after each line and each paragraph, and the lines justified
        ' inside the box width.
        Public Function DrawText(PosX As Double, ByRef PosYTop As Double, PosYBottom As Double, LineNo As Integer, LineExtraSpace As Double, ParagraphExtraSpace As Double, Justify As TextBoxJustify, Box As TextBox) As Integer
            Dim lines = Box.Layout()
            Dim n = LineNo
            While n < lines.Count AndAlso PosYTop - lines(n).Height >= PosYBottom - 0.000001
                Dim ln = lines(n), x = PosX
                If Justify = TextBoxJustify.Center Then x += (Box.Width - ln.Width) / 2
                If Justify = TextBoxJustify.Right Then x += Box.Width - ln.Width
                If Justify = TextBoxJustify.Left Then x += ln.Indent
                For Each r In ln.Runs
                    DrawText(r.Font, r.Size, x + r.X, PosYTop - ln.Ascent, TextJustify.Left, r.Style, r.Color, r.Text)
                    AddLink(x + r.X, PosYTop - ln.Ascent, r.Font.TextWidth(r.Size, r.Text.TrimEnd()), r.Font, r.Size, r.Link)
                Next
                PosYTop -= ln.Height + LineExtraSpace
                n += 1
                If ln.EndsParagraph AndAlso n < lines.Count Then PosYTop -= ParagraphExtraSpace + Box.ParagraphSpace * ln.Height
            End While
            Return n
        End Function

        ' As above; links in the box go on this contents' page.
        Public Function DrawText(PosX As Double, ByRef PosYTop As Double, PosYBottom As Double, LineNo As Integer, LineExtraSpace As Double, ParagraphExtraSpace As Double, Justify As TextBoxJustify, Box As TextBox, Page As PdfPage) As Integer
            Return DrawText(PosX, PosYTop, PosYBottom, LineNo, LineExtraSpace, ParagraphExtraSpace, Justify, Box)
        End Function
    End Class

    ' Text of several fonts and colours, broken into lines to fit a width.
    Public Class TextBox
        Friend Class Run
            Friend Font As PdfFont, Size As Double, Style As DrawStyle, Color As Color, Link As String
            Friend Text As String, X As Double
        End Class

        Friend Class Line
            Friend ReadOnly Runs As New List(Of Run)
            Friend Width, Indent, Ascent, Height As Double
            Friend EndsParagraph As Boolean
        End Class

        Friend ReadOnly Width, FirstLineIndent, ParagraphSpace As Double
        Friend NoWrap As Boolean
        Private ReadOnly Parts As New List(Of Run)
        Private Lines As List(Of Line)

        ' LineBreakFactor: extra space after a paragraph, as a fraction of its last line's height.
        Public Sub New(BoxWidth As Double, FirstLineIndent As Double, LineBreakFactor As Double)
            Width = BoxWidth
            Me.FirstLineIndent = FirstLineIndent
            ParagraphSpace = LineBreakFactor
        End Sub

        Public Sub AddText(Font As PdfFont, FontSize As Double, Text As String)
            AddText(Font, FontSize, DrawStyle.Normal, Color.Black, Text, Nothing)
        End Sub

        Public Sub AddText(Font As PdfFont, FontSize As Double, Style As DrawStyle, Text As String)
            AddText(Font, FontSize, Style, Color.Black, Text, Nothing)
        End Sub

        Public Sub AddText(Font As PdfFont, FontSize As Double, TextColor As Color, Text As String)
            AddText(Font, FontSize, DrawStyle.Normal, TextColor, Text, Nothing)
        End Sub

        Public Sub AddText(Font As PdfFont, FontSize As Double, Style As DrawStyle, TextColor As Color, Text As String)
            AddText(Font, FontSize, Style, TextColor, Text, Nothing)
        End Sub

        ' WebLink makes this text a link when the box is drawn.
        Public Sub AddText(Font As PdfFont, FontSize As Double, Style As DrawStyle, TextColor As Color, Text As String, WebLink As String)
            Parts.Add(New Run With {.Font = Font, .Size = FontSize, .Style = Style, .Color = TextColor, .Link = WebLink, .Text = If(Text, "")})
            Lines = Nothing
        End Sub

        ' Ends the text: lays out the lines.
        Public Sub Terminate()
            Layout()
        End Sub

        ' The number of lines the text is broken into.
        Public ReadOnly Property LineCount As Integer
            Get
                Return Layout().Count
            End Get
        End Property

        Public ReadOnly Property BoxHeight As Double
            Get
                Dim h = 0.0, ls = Layout()
                For i = 0 To ls.Count - 1
                    h += ls(i).Height
                    If ls(i).EndsParagraph AndAlso i < ls.Count - 1 Then h += ParagraphSpace * ls(i).Height
                Next
                Return h
            End Get
        End Property

        ' Breaks the text at spaces to fit the width, and at line feeds into paragraphs.
        Friend Function Layout() As List(Of Line)
            If Lines IsNot Nothing Then Return Lines
            Lines = New List(Of Line)
            Dim ln As Line = Nothing, paraStart = True, x = 0.0
            For Each p In Parts
                Dim text = p.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                For Each m As Match In Regex.Matches(text, "\n|[^\S\n]+|\S+")
                    Dim tok = m.Value, blank = tok.Trim() = ""
                    If ln Is Nothing Then
                        ln = New Line With {.Indent = If(paraStart, FirstLineIndent, 0)}
                        x = 0
                    End If
                    ln.Height = Math.Max(ln.Height, p.Font.LineSpacing(p.Size))
                    ln.Ascent = Math.Max(ln.Ascent, p.Font.Ascent(p.Size))
                    If tok = vbLf Then
                        ln.EndsParagraph = True
                        Lines.Add(ln)
                        ln = Nothing
                        paraStart = True
                        Continue For
                    End If
                    Dim w = p.Font.TextWidth(p.Size, tok)
                    If Not blank AndAlso Not NoWrap AndAlso ln.Width > 0 AndAlso ln.Indent + x + w > Width Then
                        Lines.Add(ln)
                        ln = New Line With {.Height = p.Font.LineSpacing(p.Size), .Ascent = p.Font.Ascent(p.Size)}
                        x = 0
                        paraStart = False
                    End If
                    If blank AndAlso x = 0 AndAlso Not paraStart Then Continue For ' no leading blanks on a wrapped line
                    Dim last = If(ln.Runs.Count = 0, Nothing, ln.Runs(ln.Runs.Count - 1))
                    If last IsNot Nothing AndAlso last.Font Is p.Font AndAlso last.Size = p.Size AndAlso last.Style = p.Style AndAlso last.Color = p.Color AndAlso last.Link = p.Link Then
                        last.Text &= tok
                    Else
                        ln.Runs.Add(New Run With {.Font = p.Font, .Size = p.Size, .Style = p.Style, .Color = p.Color, .Link = p.Link, .Text = tok, .X = x})
                    End If
                    x += w
                    If Not blank Then ln.Width = x
                    paraStart = paraStart AndAlso blank
                Next
            Next
            If ln IsNot Nothing Then
                ln.EndsParagraph = True
                Lines.Add(ln)
            End If
            Return Lines
        End Function
    End Class

    ' Left, Bottom, Right, Top in inches; with two values, the horizontal and vertical margins.
    Public Class PdfRectangle
        Public ReadOnly Property Left As Double
        Public ReadOnly Property Right As Double
        Friend ReadOnly Bottom, Top As Double

        Public Sub New(Horizontal As Double, Vertical As Double)
            Me.New(Horizontal, Vertical, Horizontal, Vertical)
        End Sub

        Public Sub New(Left As Double, Bottom As Double, Right As Double, Top As Double)
            Me.Left = Left
            Me.Bottom = Bottom
            Me.Right = Right
            Me.Top = Top
        End Sub
    End Class

    Public Class PdfTableStyle
        Public Property Alignment As ContentAlignment = ContentAlignment.MiddleLeft
        Public Property BackgroundColor As Color = Color.Empty ' empty: no fill
        Public Property ForegroundColor As Color = Color.Black
        Public Property Font As PdfFont
        Public Property FontSize As Double
        Public Property Margin As New PdfRectangle(0.02, 0.02)
        Public Property MultiLineText As Boolean
        Public Property TextBoxTextJustify As TextBoxJustify = TextBoxJustify.Left
        Public Property TextDrawStyle As DrawStyle = DrawStyle.Normal
        ' Accepted for the callers, who set it False; there is no custom draw event.
        Public Property RaiseCustomDrawCellEvent As Boolean

        Friend Function Clone() As PdfTableStyle
            Return DirectCast(MemberwiseClone(), PdfTableStyle)
        End Function
    End Class

    Public Class PdfTableBorderStyle
        Public ReadOnly Property Width As Double

        Friend Sub New(Width As Double)
            Me.Width = Width
        End Sub
    End Class

    ' Border lines are drawn in black.
    Public Class PdfTableBorder
        Public ReadOnly Property TopBorder As New PdfTableBorderStyle(0.01)
        Public ReadOnly Property BottomBorder As New PdfTableBorderStyle(0.01)
        Public ReadOnly Property HeaderHorBorder As New PdfTableBorderStyle(0.01)
        Public ReadOnly Property CellHorBorder As New PdfTableBorderStyle(0.005)
        Friend Vertical As PdfTableBorderStyle() = {}

        ' The line left of column Index; Index = Columns is the table's right edge.
        Public ReadOnly Property CellVertBorder(Index As Integer) As PdfTableBorderStyle
            Get
                Return Vertical(Index)
            End Get
        End Property
    End Class

    Public Class PdfTableCell
        Private ReadOnly Table As PdfTable
        Private ReadOnly Index As Integer
        Private ReadOnly IsHeader As Boolean
        Private OwnStyle As PdfTableStyle

        ' A String (or any object, drawn as text) or a TextBox from CreateTextBox.
        Public Property Value As Object

        Friend Sub New(Table As PdfTable, Index As Integer, IsHeader As Boolean)
            Me.Table = Table
            Me.Index = Index
            Me.IsHeader = IsHeader
        End Sub

        ' The cell's own style; until one is set, a copy of the table's default style.
        Public Property Style As PdfTableStyle
            Get
                If OwnStyle Is Nothing Then OwnStyle = DefaultStyle.Clone()
                Return OwnStyle
            End Get
            Set(value As PdfTableStyle)
                OwnStyle = value
            End Set
        End Property

        Private ReadOnly Property DefaultStyle As PdfTableStyle
            Get
                Return If(IsHeader, Table.DefaultHeaderStyle, Table.DefaultCellStyle)
            End Get
        End Property

        Friend ReadOnly Property DrawingStyle As PdfTableStyle
            Get
                Return If(OwnStyle, DefaultStyle)
            End Get
        End Property

        ' An empty text box as wide as the cell inside its margins; it becomes the cell's value.
        Public Function CreateTextBox() As TextBox
            Dim m = DrawingStyle.Margin
            Dim box As New TextBox(Table.ColumnPosition(Index + 1) - Table.ColumnPosition(Index) - m.Left - m.Right, 0, 0)
            Value = box
            Return box
        End Function

        Friend Sub Clear()
            Value = Nothing
            OwnStyle = Nothing
        End Sub
    End Class

    ' A table drawn row by row. When a row does not fit above TableArea's bottom, the table raises
    ' TableEndEvent on the full page, adds a new page with a new contents layer (Page, Contents),
    ' raises TableStartEvent there and repeats the header when HeaderOnEachPage is set.
    Public Class PdfTable
        Public Event TableStartEvent(Table As PdfTable, TableStartPos As Double)
        Public Event TableEndEvent(Table As PdfTable, TableEndPos As Double)

        Public ReadOnly Property Page As PdfPage
        Public ReadOnly Property Contents As PdfContents
        Public ReadOnly Property DefaultHeaderStyle As New PdfTableStyle
        Public ReadOnly Property DefaultCellStyle As New PdfTableStyle
        Public ReadOnly Property Borders As New PdfTableBorder
        ' Left and right edges, bottom limit, and top on pages after the first.
        Public Property TableArea As PdfRectangle
        ' Top of the table on its first page (TableArea's top when not set).
        Public Property RowTopPosition As Double
        Public Property HeaderOnEachPage As Boolean
        ' Accepted for the callers; the whole file is written by PdfDocument.CreateFile.
        Public Property CommitToPdfFile As Boolean
        Public Property CommitGCCollectFreq As Integer

        Private Widths As Single() = {}
        Private Headers As PdfTableCell() = {}
        Private Cells As PdfTableCell() = {}
        Private ReadOnly Rows As New List(Of Double)
        Private RowCount As Integer
        Private Started, Closed, HasHeaderOnPage As Boolean

        Public Sub New(Page As PdfPage, Contents As PdfContents, Font As PdfFont, FontSize As Double)
            Me.Page = Page
            Me.Contents = Contents
            For Each s In {DefaultHeaderStyle, DefaultCellStyle}
                s.Font = Font
                s.FontSize = FontSize
            Next
        End Sub

        ' Relative widths: the columns share TableArea's width in these proportions.
        Public Sub SetColumnWidth(Widths As Single())
            Me.Widths = Widths
            Headers = Enumerable.Range(0, Widths.Length).Select(Function(i) New PdfTableCell(Me, i, True)).ToArray()
            Cells = Enumerable.Range(0, Widths.Length).Select(Function(i) New PdfTableCell(Me, i, False)).ToArray()
            Borders.Vertical = Enumerable.Range(0, Widths.Length + 1).Select(Function(i) New PdfTableBorderStyle(If(i = 0 OrElse i = Widths.Length, 0.01, 0.005))).ToArray()
        End Sub

        Public ReadOnly Property Columns As Integer
            Get
                Return Widths.Length
            End Get
        End Property

        Public ReadOnly Property Header(Index As Integer) As PdfTableCell
            Get
                Return Headers(Index)
            End Get
        End Property

        Public ReadOnly Property Cell(Index As Integer) As PdfTableCell
            Get
                Return Cells(Index)
            End Get
        End Property

        ' A new copy of DefaultCellStyle, for one cell.
        Public ReadOnly Property CellStyle As PdfTableStyle
            Get
                Return DefaultCellStyle.Clone()
            End Get
        End Property

        ' Data rows drawn so far (the header is not counted).
        Public ReadOnly Property RowNumber As Integer
            Get
                Return RowCount
            End Get
        End Property

        ' Left edges of the columns, then the right edge of the table.
        Public ReadOnly Property ColumnPosition As Double()
            Get
                Dim total = Widths.Sum(Function(w) CDbl(w))
                Dim pos(Widths.Length) As Double
                pos(0) = TableArea.Left
                For i = 0 To Widths.Length - 1
                    pos(i + 1) = pos(i) + If(total > 0, Widths(i) / total, 0) * (TableArea.Right - TableArea.Left)
                Next
                Return pos
            End Get
        End Property

        ' Rows on the current page: the top of its first row (the header, when there is one), then
        ' the bottom of each row.
        Public ReadOnly Property RowPosition As Double()
            Get
                Return Rows.ToArray()
            End Get
        End Property

        ' Draws the row of Cell values and clears them. NewPage starts a new page first.
        Public Sub DrawRow(Optional NewPage As Boolean = False)
            If Not Started Then
                StartPage(If(RowTopPosition <> 0, RowTopPosition, TableArea.Top))
            ElseIf NewPage Then
                NextPage()
            End If
            Dim boxes = MakeBoxes(Cells), h = RowHeight(Cells, boxes)
            Dim freshPage = Rows.Count = If(HasHeaderOnPage, 2, 1) AndAlso Rows(0) >= TableArea.Top - 0.000001
            If Rows.Last() - h < TableArea.Bottom AndAlso Not freshPage Then NextPage()
            DrawCells(Cells, boxes, h)
            RowCount += 1
            For Each c In Cells
                c.Clear()
            Next
        End Sub

        ' Ends the table on the current page.
        Public Sub Close()
            If Closed Then Return
            If Not Started Then StartPage(If(RowTopPosition <> 0, RowTopPosition, TableArea.Top))
            EndPage()
            Closed = True
        End Sub

        Private Sub StartPage(Top As Double)
            Started = True
            Rows.Clear()
            Rows.Add(Top)
            RaiseEvent TableStartEvent(Me, Top)
            HasHeaderOnPage = Headers.Any(Function(c) c.Value IsNot Nothing) AndAlso (RowCount = 0 OrElse HeaderOnEachPage)
            If HasHeaderOnPage Then
                Dim boxes = MakeBoxes(Headers)
                DrawCells(Headers, boxes, RowHeight(Headers, boxes))
            End If
        End Sub

        Private Sub EndPage()
            Dim pos = ColumnPosition
            Contents.SaveGraphicsState()
            Contents.SetColorStroking(Color.Black)
            Contents.DrawLine(pos(0), Rows.Last(), pos(pos.Length - 1), Rows.Last(), Borders.BottomBorder.Width)
            Contents.RestoreGraphicsState()
            RaiseEvent TableEndEvent(Me, Rows.Last())
        End Sub

        Private Sub NextPage()
            EndPage()
            _Page = New PdfPage(Page.Document)
            _Contents = New PdfContents(Page)
            StartPage(TableArea.Top)
        End Sub

        Private Function MakeBoxes(Row As PdfTableCell()) As TextBox()
            Dim pos = ColumnPosition
            Return Row.Select(Function(c, i)
                                  Dim box = TryCast(c.Value, TextBox), st = c.DrawingStyle
                                  If box IsNot Nothing Then Return box
                                  box = New TextBox(pos(i + 1) - pos(i) - st.Margin.Left - st.Margin.Right, 0, 0) With {.NoWrap = Not st.MultiLineText}
                                  Dim text = If(c.Value Is Nothing, "", c.Value.ToString())
                                  If Not st.MultiLineText Then text = text.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
                                  box.AddText(st.Font, st.FontSize, st.TextDrawStyle, st.ForegroundColor, text)
                                  Return box
                              End Function).ToArray()
        End Function

        Private Shared Function RowHeight(Row As PdfTableCell(), Boxes As TextBox()) As Double
            Dim h = 0.0
            For i = 0 To Row.Length - 1
                Dim st = Row(i).DrawingStyle
                h = Math.Max(h, Math.Max(Boxes(i).BoxHeight, st.Font.LineSpacing(st.FontSize)) + st.Margin.Top + st.Margin.Bottom)
            Next
            Return h
        End Function

        Private Sub DrawCells(Row As PdfTableCell(), Boxes As TextBox(), Height As Double)
            Dim pos = ColumnPosition, top = Rows.Last(), bottom = top - Height
            Contents.SaveGraphicsState()
            For i = 0 To Row.Length - 1
                Dim st = Row(i).DrawingStyle, m = st.Margin, a = CInt(st.Alignment)
                If st.BackgroundColor.A > 0 Then
                    Contents.SetColorNonStroking(st.BackgroundColor)
                    Contents.DrawRectangle(pos(i), bottom, pos(i + 1) - pos(i), Height, PaintOp.Fill)
                End If
                ' ContentAlignment: Top* below 16, Middle* below 256, Bottom* above; *Left = 1, 16, 256.
                Dim y = top - m.Top
                If a >= 16 AndAlso a < 256 Then y = top - (Height - Boxes(i).BoxHeight) / 2
                If a >= 256 Then y = bottom + m.Bottom + Boxes(i).BoxHeight
                Dim justify = st.TextBoxTextJustify
                If Not st.MultiLineText Then
                    justify = If((a And 273) <> 0, TextBoxJustify.Left, If((a And 546) <> 0, TextBoxJustify.Center, TextBoxJustify.Right))
                End If
                Contents.DrawText(pos(i) + m.Left, y, 0, 0, 0, 0, justify, Boxes(i))
            Next
            ' Borders: the line above this row, then the column lines beside it.
            Dim hor = If(Rows.Count = 1, Borders.TopBorder, If(Rows.Count = 2 AndAlso HasHeaderOnPage, Borders.HeaderHorBorder, Borders.CellHorBorder))
            Contents.SetColorStroking(Color.Black)
            Contents.DrawLine(pos(0), top, pos(pos.Length - 1), top, hor.Width)
            For i = 0 To pos.Length - 1
                Contents.DrawLine(pos(i), top, pos(i), bottom, Borders.Vertical(i).Width)
            Next
            Contents.RestoreGraphicsState()
            Rows.Add(bottom)
        End Sub
    End Class

End Namespace

' Replaces the Novacode DocX library for this program. This is the project's own code, written from
' the program's calls (it is not the DocX source). The document is built in memory with
' DocumentFormat.OpenXml, and Save writes a real .docx file through WordprocessingDocument.
' Units: page sizes and margins in points (the page is A4); picture sizes and row heights in
' pixels at 96 dpi; cell margins in points; SetWidths takes relative column weights.
Option Strict On
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

Namespace Novacode

    Public Enum DocumentTypes
        Document
    End Enum

    Public Enum Orientation
        Portrait
        Landscape
    End Enum

    Public Enum Alignment
        left
        center
        right
    End Enum

    Public Enum VerticalAlignment
        Top
        Center
    End Enum

    ''' <summary>Window: the table fills the width. Contents: columns fit their text.</summary>
    Public Enum AutoFit
        Contents
        Window
    End Enum

    Public Enum TableDesign
        None
        TableGrid
    End Enum

    Public Enum UnderlineStyle
        none
        singleLine
    End Enum

    Public Enum PageNumberFormat
        normal
    End Enum

    Public Enum TableBorderType
        Top
    End Enum

    Public Enum BorderStyle
        Tcbs_single
    End Enum

    ''' <summary>The value is the line width in eighths of a point.</summary>
    Public Enum BorderSize
        one = 4
    End Enum

    Public Class DocX
        Private ReadOnly path As String
        Friend ReadOnly Body As New W.Body()
        Friend ReadOnly Images As New Dictionary(Of String, Image)
        Friend ReadOnly Links As New Dictionary(Of String, Uri)
        Private lastId As UInteger

        Private Sub New(path As String)
            Me.path = path
            PageLayout = New Novacode.PageLayout()
        End Sub

        ''' <summary>Nothing is written to disk before Save.</summary>
        Public Shared Function Create(path As String, type As DocumentTypes) As DocX
            Return New DocX(path)
        End Function

        Public ReadOnly Property PageLayout As PageLayout
        Public Property MarginTop As Single = 72
        Public Property MarginBottom As Single = 72
        Public Property MarginLeft As Single = 72
        Public Property MarginRight As Single = 72
        Public Property DifferentFirstPage As Boolean
        Public Property DifferentOddAndEvenPages As Boolean
        ''' <summary>The headers; their first and odd header are Nothing until AddHeaders.</summary>
        Public ReadOnly Property Headers As New Headers()
        Public ReadOnly Property Footers As Footers

        ''' <summary>A4 width in points, for the current orientation.</summary>
        Public ReadOnly Property PageWidth As Single
            Get
                ' The page size is fixed to A4 and derived only from the orientation, unlike DocX,
                ' whose PageWidth and PageHeight come from the document's section properties and
                ' can be set.
                Return If(PageLayout.Orientation = Orientation.Landscape, 16838, 11906) / 20.0F
            End Get
        End Property

        Public ReadOnly Property PageHeight As Single
            Get
                Return If(PageLayout.Orientation = Orientation.Landscape, 11906, 16838) / 20.0F
            End Get
        End Property

        Public Function InsertParagraph(text As String) As Paragraph
            Dim p = Paragraph.Create(Me, text)
            Body.Append(p.P)
            Return p
        End Function

        Public Function InsertTable(rows As Integer, cols As Integer) As Table
            Return New Table(Me, Body.AppendChild(NewTable(rows, cols)))
        End Function

        ''' <summary>A table not yet placed: see Paragraph.InsertTableAfterSelf(Table).</summary>
        Public Function AddTable(rows As Integer, cols As Integer) As Table
            Return New Table(Me, NewTable(rows, cols))
        End Function

        Public Sub AddHeaders()
            _Headers = New Novacode.Headers(Me)
        End Sub

        Public Sub AddFooters()
            _Footers = New Novacode.Footers(Me)
        End Sub

        Public Function AddHyperlink(text As String, uri As Uri) As Hyperlink
            Dim id = "lnk" & (Links.Count + 1)
            Links(id) = uri
            Return New Hyperlink(text, id)
        End Function

        ''' <summary>The stream is read at once, from its current position, so it may be closed after.</summary>
        Public Function AddImage(stream As Stream) As Image
            Dim img As New Image(Me, "img" & (Images.Count + 1), stream)
            Images(img.Id) = img
            Return img
        End Function

        Public Sub Save()
            Using pkg = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document)
                Dim main = pkg.AddMainDocumentPart()
                Dim body = CType(Me.Body.CloneNode(True), W.Body)
                main.Document = New W.Document(body)
                ' Every paragraph defaults to no space after and single line spacing. DocX's
                ' built-in template instead adds space after each paragraph with slightly wider
                ' line spacing, so text laid out here comes out more compact.
                main.AddNewPart(Of StyleDefinitionsPart)().Styles = New W.Styles(New W.DocDefaults(
                    New W.RunPropertiesDefault(New W.RunPropertiesBaseStyle(
                        New W.RunFonts With {.Ascii = "Calibri", .HighAnsi = "Calibri", .ComplexScript = "Calibri"},
                        New W.FontSize With {.Val = "22"})),
                    New W.ParagraphPropertiesDefault(New W.ParagraphPropertiesBaseStyle(
                        New W.SpacingBetweenLines With {.After = "0", .Line = "240", .LineRule = W.LineSpacingRuleValues.Auto}))))
                If DifferentOddAndEvenPages Then
                    main.AddNewPart(Of DocumentSettingsPart)().Settings = New W.Settings(New W.EvenAndOddHeaders())
                End If

                Dim sect As New W.SectionProperties()
                If Headers.odd IsNot Nothing Then
                    AddHeaderPart(main, sect, Headers.odd, W.HeaderFooterValues.Default)
                    If DifferentFirstPage Then AddHeaderPart(main, sect, Headers.first, W.HeaderFooterValues.First)
                End If
                If Footers IsNot Nothing Then
                    AddFooterPart(main, sect, Footers.odd, W.HeaderFooterValues.Default)
                    If DifferentFirstPage Then AddFooterPart(main, sect, Footers.first, W.HeaderFooterValues.First)
                End If
                Dim landscape = PageLayout.Orientation = Orientation.Landscape
                sect.Append(New W.PageSize With {
                    .Width = CUInt(PageWidth * 20), .Height = CUInt(PageHeight * 20),
                    .Orient = If(landscape, W.PageOrientationValues.Landscape, W.PageOrientationValues.Portrait)})
                sect.Append(New W.PageMargin With {
                    .Top = CInt(MarginTop * 20), .Bottom = CInt(MarginBottom * 20),
                    .Left = CUInt(MarginLeft * 20), .Right = CUInt(MarginRight * 20),
                    .Header = CUInt(MarginTop * 10), .Footer = CUInt(MarginBottom * 10), .Gutter = 0UI})
                If DifferentFirstPage Then sect.Append(New W.TitlePage())

                Finish(main, body)
                body.Append(sect)
                main.Document.Save()
            End Using
        End Sub

        Private Sub AddHeaderPart(main As MainDocumentPart, sect As W.SectionProperties, h As Header, type As W.HeaderFooterValues)
            Dim part = main.AddNewPart(Of HeaderPart)()
            part.Header = CType(h.Element.CloneNode(True), W.Header)
            Finish(part, part.Header)
            sect.Append(New W.HeaderReference With {.Type = type, .Id = main.GetIdOfPart(part)})
        End Sub

        Private Sub AddFooterPart(main As MainDocumentPart, sect As W.SectionProperties, f As Footer, type As W.HeaderFooterValues)
            Dim part = main.AddNewPart(Of FooterPart)()
            part.Footer = CType(f.Element.CloneNode(True), W.Footer)
            Finish(part, part.Footer)
            sect.Append(New W.FooterReference With {.Type = type, .Id = main.GetIdOfPart(part)})
        End Sub

        ''' <summary>
        ''' Gives every cell its width, ends every cell and the part with a paragraph (Word needs one),
        ''' and adds the images and hyperlinks that the part uses, under the ids its XML already names.
        ''' </summary>
        Private Sub Finish(part As OpenXmlPart, root As OpenXmlCompositeElement)
            For Each t In root.Descendants(Of W.Table)().ToList()
                SetCellWidths(t)
            Next
            For Each c In root.Descendants(Of W.TableCell)().ToList()
                If Not TypeOf c.LastChild Is W.Paragraph Then c.Append(New W.Paragraph())
            Next
            If Not TypeOf root.LastChild Is W.Paragraph Then root.Append(New W.Paragraph())
            For Each id In root.Descendants(Of A.Blip)().Select(Function(b) b.Embed.Value).Distinct().ToList()
                Dim type = Images(id).PartType
                Dim imagePart = If(TypeOf part Is HeaderPart, DirectCast(part, HeaderPart).AddImagePart(type, id),
                                If(TypeOf part Is FooterPart, DirectCast(part, FooterPart).AddImagePart(type, id),
                                   DirectCast(part, MainDocumentPart).AddImagePart(type, id)))
                Using ms As New MemoryStream(Images(id).Bytes)
                    imagePart.FeedData(ms)
                End Using
            Next
            For Each id In root.Descendants(Of W.Hyperlink)().Select(Function(h) h.Id.Value).Distinct().ToList()
                part.AddHyperlinkRelationship(Links(id), True, id)
            Next
        End Sub

        ''' <summary>Cell widths follow the grid: in fiftieths of a percent when the table fills the
        ''' window, automatic when it fits its contents, in twips otherwise.</summary>
        Private Shared Sub SetCellWidths(t As W.Table)
            Dim grid = t.GetFirstChild(Of W.TableGrid)().Elements(Of W.GridColumn)().Select(Function(g) Integer.Parse(g.Width.Value)).ToList()
            Dim total = System.Math.Max(1, grid.Sum())
            Dim type = t.GetFirstChild(Of W.TableProperties)().TableWidth.Type.Value
            For Each row In t.Elements(Of W.TableRow)()
                Dim k = 0
                For Each cell In row.Elements(Of W.TableCell)()
                    Dim span = If(cell.TableCellProperties.GridSpan Is Nothing, 1, cell.TableCellProperties.GridSpan.Val.Value)
                    Dim width = grid.Skip(k).Take(span).Sum()
                    k += span
                    Dim value = If(type = W.TableWidthUnitValues.Pct, 5000 * width \ total, If(type = W.TableWidthUnitValues.Auto, 0, width))
                    cell.TableCellProperties.TableCellWidth = New W.TableCellWidth With {.Width = value.ToString(), .Type = type}
                Next
            Next
        End Sub

        ''' <summary>Width between the margins, in twips.</summary>
        Friend ReadOnly Property UsableTwips As Integer
            Get
                Return CInt((PageWidth - MarginLeft - MarginRight) * 20)
            End Get
        End Property

        Friend Function NextId() As UInteger
            lastId += 1UI
            Return lastId
        End Function

        ''' <summary>A new table with equal columns over the usable width and a grid design.</summary>
        Friend Function NewTable(rows As Integer, cols As Integer) As W.Table
            Dim colWidth = UsableTwips \ cols
            Dim grid As New W.TableGrid()
            For i = 1 To cols
                grid.Append(New W.GridColumn With {.Width = colWidth.ToString()})
            Next
            Dim t As New W.Table(New W.TableProperties(New W.TableWidth With {.Width = (colWidth * cols).ToString(), .Type = W.TableWidthUnitValues.Dxa}), grid)
            Dim wrapper As New Table(Me, t)
            wrapper.Design = TableDesign.TableGrid
            For r = 1 To rows
                t.Append(NewRow(cols))
            Next
            Return t
        End Function

        Friend Shared Function NewRow(cols As Integer) As W.TableRow
            Dim row As New W.TableRow()
            For c = 1 To cols
                row.Append(New W.TableCell(New W.TableCellProperties(), New W.Paragraph()))
            Next
            Return row
        End Function
    End Class

    Public Class PageLayout
        Friend Sub New()
        End Sub

        Public Property Orientation As Orientation
    End Class

    Public Class Headers
        Friend Sub New()
        End Sub

        Friend Sub New(doc As DocX)
            first = New Header(doc)
            odd = New Header(doc)
        End Sub

        Public ReadOnly Property first As Header
        Public ReadOnly Property odd As Header
    End Class

    Public Class Footers
        Friend Sub New(doc As DocX)
            first = New Footer(doc)
            odd = New Footer(doc)
        End Sub

        Public ReadOnly Property first As Footer
        Public ReadOnly Property odd As Footer
    End Class

    Public Class Header
        Private ReadOnly doc As DocX
        Friend ReadOnly Element As New W.Header(New W.Paragraph())

        Friend Sub New(doc As DocX)
            Me.doc = doc
        End Sub

        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Paragraph.ListOf(doc, Element)
            End Get
        End Property

        Public ReadOnly Property Tables As List(Of Table)
            Get
                Return Element.Elements(Of W.Table)().Select(Function(t) New Table(doc, t)).ToList()
            End Get
        End Property

        Public Function InsertTable(rows As Integer, cols As Integer) As Table
            Return Table.AddTo(doc, Element, rows, cols)
        End Function
    End Class

    Public Class Footer
        Private ReadOnly doc As DocX
        Friend ReadOnly Element As New W.Footer(New W.Paragraph())

        Friend Sub New(doc As DocX)
            Me.doc = doc
        End Sub

        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Paragraph.ListOf(doc, Element)
            End Get
        End Property
    End Class

    ''' <summary>Text properties for InsertText. Unset properties are left to the document defaults.</summary>
    Public Class Formatting
        Public Property FontFamily As FontFamily
        Public Property Size As Double?
        Public Property Bold As Boolean
        ''' <summary>Raised (positive) or lowered text, in points.</summary>
        Public Property Position As Integer
        Public Property FontColor As Color
        Public Property UnderlineStyle As UnderlineStyle

        Public Function Clone() As Formatting
            Return CType(MemberwiseClone(), Formatting)
        End Function

        Friend Function ToRunProperties() As W.RunProperties
            Dim rp As New W.RunProperties()
            If FontFamily IsNot Nothing Then
                rp.RunFonts = New W.RunFonts With {.Ascii = FontFamily.Name, .HighAnsi = FontFamily.Name, .ComplexScript = FontFamily.Name}
            End If
            If Bold Then rp.Bold = New W.Bold()
            If Not FontColor.IsEmpty Then rp.Color = New W.Color With {.Val = HexColor(FontColor)}
            If Position <> 0 Then rp.Position = New W.Position With {.Val = (Position * 2).ToString()}
            If Size.HasValue Then rp.FontSize = New W.FontSize With {.Val = HalfPoints(Size.Value)}
            If UnderlineStyle = Novacode.UnderlineStyle.singleLine Then rp.Underline = New W.Underline With {.Val = W.UnderlineValues.Single}
            Return rp
        End Function

        Friend Shared Function HexColor(c As Color) As String
            Return c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
        End Function

        Friend Shared Function HalfPoints(points As Double) As String
            Return CInt(System.Math.Round(points * 2)).ToString()
        End Function
    End Class

    Public Class Paragraph
        Private ReadOnly doc As DocX
        Friend ReadOnly P As W.Paragraph
        ''' <summary>The runs added by the latest Append or Insert call: Bold, FontSize etc. change these.</summary>
        Private lastRuns As New List(Of W.Run)

        Friend Sub New(doc As DocX, p As W.Paragraph)
            Me.doc = doc
            Me.P = p
        End Sub

        Friend Shared Function Create(doc As DocX, text As String) As Paragraph
            Dim result As New Paragraph(doc, New W.Paragraph())
            If text <> "" Then result.Add(MakeRun(text, Nothing))
            Return result
        End Function

        Friend Shared Function ListOf(doc As DocX, container As OpenXmlElement) As List(Of Paragraph)
            Return container.Elements(Of W.Paragraph)().Select(Function(p) New Paragraph(doc, p)).ToList()
        End Function

        ''' <summary>One run holding the text; line breaks (CR, LF or both) and tabs become Word breaks and tabs.</summary>
        Friend Shared Function MakeRun(text As String, f As Formatting) As W.Run
            Dim run As New W.Run()
            If f IsNot Nothing Then run.RunProperties = f.ToRunProperties()
            Dim lines = text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Split(CChar(vbCr))
            For i = 0 To lines.Length - 1
                If i > 0 Then run.Append(New W.Break())
                Dim parts = lines(i).Split(CChar(vbTab))
                For j = 0 To parts.Length - 1
                    If j > 0 Then run.Append(New W.TabChar())
                    Dim clean = New String(parts(j).Where(Function(ch) AscW(ch) >= 32).ToArray())
                    If clean <> "" Then run.Append(New W.Text(clean) With {.Space = SpaceProcessingModeValues.Preserve})
                Next
            Next
            Return run
        End Function

        Private Sub Add(run As W.Run)
            P.Append(run)
            lastRuns = New List(Of W.Run) From {run}
        End Sub

        Public WriteOnly Property Alignment As Alignment
            Set(value As Alignment)
                If P.ParagraphProperties Is Nothing Then P.ParagraphProperties = New W.ParagraphProperties()
                P.ParagraphProperties.Justification = New W.Justification With {.Val =
                    If(value = Novacode.Alignment.center, W.JustificationValues.Center,
                    If(value = Novacode.Alignment.right, W.JustificationValues.Right, W.JustificationValues.Left))}
            End Set
        End Property

        ''' <summary>Adds the text at the end of the paragraph. trackChanges is not used.</summary>
        Public Sub InsertText(text As String, trackChanges As Boolean, formatting As Formatting)
            Add(MakeRun(text, formatting))
        End Sub

        Public Sub InsertText(c As Char)
            Add(MakeRun(c.ToString(), Nothing))
        End Sub

        Public Sub Append(text As String)
            Add(MakeRun(text, Nothing))
        End Sub

        Public Sub AppendLine()
            Add(New W.Run(New W.Break()))
        End Sub

        Public Sub AppendPicture(picture As Picture)
            Add(New W.Run(picture.NewDrawing()))
        End Sub

        Public Sub AppendHyperlink(link As Hyperlink)
            Dim run = MakeRun(link.Text, Nothing)
            P.Append(New W.Hyperlink(run) With {.Id = link.Id})
            lastRuns = New List(Of W.Run) From {run}
        End Sub

        ''' <summary>A PAGE field, which Word fills in with the page number.</summary>
        Public Sub AppendPageNumber(format As PageNumberFormat)
            Dim run = MakeRun("1", Nothing)
            P.Append(New W.SimpleField(run) With {.Instruction = " PAGE "})
            lastRuns = New List(Of W.Run) From {run}
        End Sub

        Private Function Apply(change As Action(Of W.RunProperties)) As Paragraph
            For Each run In lastRuns
                If run.RunProperties Is Nothing Then run.RunProperties = New W.RunProperties()
                change(run.RunProperties)
            Next
            Return Me
        End Function

        Public Function Bold() As Paragraph
            Return Apply(Sub(rp) rp.Bold = New W.Bold())
        End Function

        Public Function Italic() As Paragraph
            Return Apply(Sub(rp) rp.Italic = New W.Italic())
        End Function

        Public Function FontSize(points As Double) As Paragraph
            Return Apply(Sub(rp) rp.FontSize = New W.FontSize With {.Val = Formatting.HalfPoints(points)})
        End Function

        Public Function Color(c As Color) As Paragraph
            Return Apply(Sub(rp) rp.Color = New W.Color With {.Val = Formatting.HexColor(c)})
        End Function

        Public Function UnderlineStyle(style As UnderlineStyle) As Paragraph
            Return Apply(Sub(rp) rp.Underline = New W.Underline With {
                .Val = If(style = Novacode.UnderlineStyle.singleLine, W.UnderlineValues.Single, W.UnderlineValues.None)})
        End Function

        ''' <summary>Takes the paragraph out of the document. trackChanges is not used.</summary>
        Public Sub Remove(trackChanges As Boolean)
            P.Remove()
        End Sub

        ''' <summary>Adds, after this paragraph, a paragraph that holds only a page break.</summary>
        Public Sub InsertPageBreakAfterSelf()
            P.InsertAfterSelf(New W.Paragraph(New W.Run(New W.Break With {.Type = W.BreakValues.Page})))
        End Sub

        Public Function InsertParagraphAfterSelf(text As String) As Paragraph
            Dim result = Create(doc, text)
            P.InsertAfterSelf(result.P)
            Return result
        End Function

        Public Function InsertTableAfterSelf(rows As Integer, cols As Integer) As Table
            Return New Table(doc, P.InsertAfterSelf(doc.NewTable(rows, cols)))
        End Function

        Public Function InsertTableAfterSelf(t As Table) As Table
            Return New Table(doc, P.InsertAfterSelf(t.Unplaced()))
        End Function

        Public Function InsertTableBeforeSelf(t As Table) As Table
            Return New Table(doc, P.InsertBeforeSelf(t.Unplaced()))
        End Function
    End Class

    ''' <summary>A table. Its state is all kept in its XML, so any number of Table objects may share it.</summary>
    Public Class Table
        Private ReadOnly doc As DocX
        Friend ReadOnly T As W.Table

        Friend Sub New(doc As DocX, t As W.Table)
            Me.doc = doc
            Me.T = t
        End Sub

        ''' <summary>
        ''' Puts a new table at the end of a cell, header or footer. If that ends with an empty
        ''' paragraph (not one after a table), the table goes before it; otherwise a new empty
        ''' paragraph follows the table, so two tables never touch.
        ''' </summary>
        Friend Shared Function AddTo(doc As DocX, container As OpenXmlCompositeElement, rows As Integer, cols As Integer) As Table
            Dim t = doc.NewTable(rows, cols)
            Dim last = container.LastChild
            If TypeOf last Is W.Paragraph AndAlso Not last.Descendants(Of W.Run)().Any() AndAlso Not TypeOf last.PreviousSibling Is W.Table Then
                last.InsertBeforeSelf(t)
            Else
                container.Append(t, New W.Paragraph())
            End If
            Return New Table(doc, t)
        End Function

        ''' <summary>The table's XML, or a copy if it is already placed in the document.</summary>
        Friend Function Unplaced() As W.Table
            Return If(T.Parent Is Nothing, T, CType(T.CloneNode(True), W.Table))
        End Function

        Private ReadOnly Property Props As W.TableProperties
            Get
                Return T.GetFirstChild(Of W.TableProperties)()
            End Get
        End Property

        ''' <summary>A new list each time: adding to it changes nothing (InsertRow adds a row).</summary>
        Public ReadOnly Property Rows As List(Of Row)
            Get
                Return T.Elements(Of W.TableRow)().Select(Function(r) New Row(doc, r)).ToList()
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return T.GetFirstChild(Of W.TableGrid)().Elements(Of W.GridColumn)().Count()
            End Get
        End Property

        ''' <summary>None: no borders. TableGrid: single lines around and between all cells.</summary>
        Public WriteOnly Property Design As TableDesign
            Set(value As TableDesign)
                ' Borders are written directly onto the table's properties, whereas DocX names a
                ' table style that the styles part defines. Word therefore lists no table style
                ' for these tables, but the lines it draws are the same.
                Dim v = If(value = TableDesign.None, W.BorderValues.None, W.BorderValues.Single)
                Props.TableBorders = New W.TableBorders(
                    New W.TopBorder With {.Val = v, .Size = 4UI}, New W.LeftBorder With {.Val = v, .Size = 4UI},
                    New W.BottomBorder With {.Val = v, .Size = 4UI}, New W.RightBorder With {.Val = v, .Size = 4UI},
                    New W.InsideHorizontalBorder With {.Val = v, .Size = 4UI}, New W.InsideVerticalBorder With {.Val = v, .Size = 4UI})
            End Set
        End Property

        Public WriteOnly Property Alignment As Alignment
            Set(value As Alignment)
                Props.TableJustification = New W.TableJustification With {.Val =
                    If(value = Novacode.Alignment.center, W.TableRowAlignmentValues.Center,
                    If(value = Novacode.Alignment.right, W.TableRowAlignmentValues.Right, W.TableRowAlignmentValues.Left))}
            End Set
        End Property

        Public WriteOnly Property AutoFit As AutoFit
            Set(value As AutoFit)
                If value = Novacode.AutoFit.Window Then
                    Props.TableWidth = New W.TableWidth With {.Width = "5000", .Type = W.TableWidthUnitValues.Pct}
                Else
                    Props.TableWidth = New W.TableWidth With {.Width = "0", .Type = W.TableWidthUnitValues.Auto}
                End If
            End Set
        End Property

        ''' <summary>Shares the columns' present total width in proportion to the given weights.</summary>
        Public Sub SetWidths(widths As Single())
            Dim cols = T.GetFirstChild(Of W.TableGrid)().Elements(Of W.GridColumn)().ToList()
            Dim n = System.Math.Min(cols.Count, widths.Length)
            Dim sum = widths.Take(n).Sum()
            If sum <= 0 Then Return
            Dim total = cols.Take(n).Sum(Function(g) Integer.Parse(g.Width.Value))
            For i = 0 To n - 1
                cols(i).Width = CInt(total * widths(i) / sum).ToString()
            Next
        End Sub

        Public Sub SetBorder(type As TableBorderType, border As Border)
            If Props.TableBorders Is Nothing Then Props.TableBorders = New W.TableBorders()
            Props.TableBorders.TopBorder = New W.TopBorder With {.Val = W.BorderValues.Single,
                .Size = CUInt(border.Size), .Space = CUInt(border.Space), .Color = Formatting.HexColor(border.Color)}
        End Sub

        ''' <summary>Adds a row with one empty cell per column at the end of the table.</summary>
        Public Function InsertRow() As Row
            Return New Row(doc, T.AppendChild(DocX.NewRow(ColumnCount)))
        End Function

        Public Function InsertParagraphAfterSelf(text As String) As Paragraph
            Dim result = Paragraph.Create(doc, text)
            T.InsertAfterSelf(result.P)
            Return result
        End Function

        Public Function InsertTableAfterSelf(rows As Integer, cols As Integer) As Table
            Return New Table(doc, T.InsertAfterSelf(doc.NewTable(rows, cols)))
        End Function
    End Class

    Public Class Row
        Private ReadOnly doc As DocX
        Friend ReadOnly R As W.TableRow

        Friend Sub New(doc As DocX, r As W.TableRow)
            Me.doc = doc
            Me.R = r
        End Sub

        Public ReadOnly Property Cells As List(Of Cell)
            Get
                Return R.Elements(Of W.TableCell)().Select(Function(c) New Cell(doc, c)).ToList()
            End Get
        End Property

        ''' <summary>The paragraphs of all the row's cells, in order.</summary>
        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return R.Elements(Of W.TableCell)().SelectMany(Function(c) Paragraph.ListOf(doc, c)).ToList()
            End Get
        End Property

        ''' <summary>Least height, in pixels.</summary>
        Public WriteOnly Property Height As Integer
            Set(value As Integer)
                Dim trPr = R.GetFirstChild(Of W.TableRowProperties)()
                If trPr Is Nothing Then trPr = R.PrependChild(New W.TableRowProperties())
                trPr.RemoveAllChildren(Of W.TableRowHeight)()
                trPr.Append(New W.TableRowHeight With {.Val = CUInt(System.Math.Max(0, value) * 15), .HeightType = W.HeightRuleValues.AtLeast})
            End Set
        End Property

        ''' <summary>
        ''' Merges cells first to last (a last past the end means the last cell) into the first one.
        ''' The merged cells' paragraphs move into it, after its own.
        ''' </summary>
        Public Sub MergeCells(first As Integer, last As Integer)
            Dim cells = R.Elements(Of W.TableCell)().ToList()
            last = System.Math.Min(last, cells.Count - 1)
            If first < 0 OrElse first >= last Then Return
            Dim span = 0
            For i = first To last
                Dim gs = cells(i).TableCellProperties.GridSpan
                span += If(gs Is Nothing, 1, gs.Val.Value)
                If i > first Then
                    For Each e In cells(i).ChildElements.Where(Function(x) Not TypeOf x Is W.TableCellProperties).ToList()
                        e.Remove()
                        cells(first).Append(e)
                    Next
                    cells(i).Remove()
                End If
            Next
            cells(first).TableCellProperties.GridSpan = New W.GridSpan With {.Val = span}
        End Sub
    End Class

    Public Class Cell
        Private ReadOnly doc As DocX
        Friend ReadOnly C As W.TableCell

        Friend Sub New(doc As DocX, c As W.TableCell)
            Me.doc = doc
            Me.C = c
        End Sub

        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Paragraph.ListOf(doc, C)
            End Get
        End Property

        Public WriteOnly Property FillColor As Color
            Set(value As Color)
                C.TableCellProperties.Shading = New W.Shading With {.Val = W.ShadingPatternValues.Clear, .Color = "auto", .Fill = Formatting.HexColor(value)}
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As VerticalAlignment
            Set(value As VerticalAlignment)
                C.TableCellProperties.TableCellVerticalAlignment = New W.TableCellVerticalAlignment With {
                    .Val = If(value = Novacode.VerticalAlignment.Center, W.TableVerticalAlignmentValues.Center, W.TableVerticalAlignmentValues.Top)}
            End Set
        End Property

        ''' <summary>The cell's inner margins, in points.</summary>
        Private ReadOnly Property Margins As W.TableCellMargin
            Get
                If C.TableCellProperties.TableCellMargin Is Nothing Then C.TableCellProperties.TableCellMargin = New W.TableCellMargin()
                Return C.TableCellProperties.TableCellMargin
            End Get
        End Property

        Public WriteOnly Property MarginTop As Integer
            Set(value As Integer)
                Margins.TopMargin = New W.TopMargin With {.Width = (value * 20).ToString(), .Type = W.TableWidthUnitValues.Dxa}
            End Set
        End Property

        Public WriteOnly Property MarginBottom As Integer
            Set(value As Integer)
                Margins.BottomMargin = New W.BottomMargin With {.Width = (value * 20).ToString(), .Type = W.TableWidthUnitValues.Dxa}
            End Set
        End Property

        Public WriteOnly Property MarginLeft As Integer
            Set(value As Integer)
                Margins.LeftMargin = New W.LeftMargin With {.Width = (value * 20).ToString(), .Type = W.TableWidthUnitValues.Dxa}
            End Set
        End Property

        Public WriteOnly Property MarginRight As Integer
            Set(value As Integer)
                Margins.RightMargin = New W.RightMargin With {.Width = (value * 20).ToString(), .Type = W.TableWidthUnitValues.Dxa}
            End Set
        End Property

        Public Function InsertTable(rows As Integer, cols As Integer) As Table
            Return Table.AddTo(doc, C, rows, cols)
        End Function
    End Class

    Public Class Border
        Friend ReadOnly Style As BorderStyle
        Friend ReadOnly Size As BorderSize
        ''' <summary>Space between the line and the text, in points.</summary>
        Friend ReadOnly Space As Integer
        Friend ReadOnly Color As Color

        Public Sub New(style As BorderStyle, size As BorderSize, space As Integer, color As Color)
            Me.Style = style
            Me.Size = size
            Me.Space = space
            Me.Color = color
        End Sub
    End Class

    Public Class Hyperlink
        Friend ReadOnly Text As String
        Friend ReadOnly Id As String

        Friend Sub New(text As String, id As String)
            Me.Text = text
            Me.Id = id
        End Sub
    End Class

    ''' <summary>An image stored in the document; CreatePicture gives a sized use of it.</summary>
    Public Class Image
        Friend ReadOnly Doc As DocX
        Friend ReadOnly Id As String
        Friend ReadOnly Bytes As Byte()
        Friend ReadOnly PartType As ImagePartType
        Private ReadOnly pixelWidth, pixelHeight As Integer

        ''' <summary>JPEG, PNG and GIF are kept as they are; other formats are stored as PNG.</summary>
        Friend Sub New(doc As DocX, id As String, stream As Stream)
            Me.Doc = doc
            Me.Id = id
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                Bytes = ms.ToArray()
            End Using
            Using bmp = System.Drawing.Image.FromStream(New MemoryStream(Bytes))
                pixelWidth = bmp.Width
                pixelHeight = bmp.Height
                If bmp.RawFormat.Equals(Imaging.ImageFormat.Jpeg) Then
                    PartType = ImagePartType.Jpeg
                ElseIf bmp.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                    PartType = ImagePartType.Png
                ElseIf bmp.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                    PartType = ImagePartType.Gif
                Else
                    Using png As New MemoryStream()
                        bmp.Save(png, Imaging.ImageFormat.Png)
                        Bytes = png.ToArray()
                    End Using
                    PartType = ImagePartType.Png
                End If
            End Using
        End Sub

        ''' <summary>The picture at the image's own pixel size.</summary>
        Public Function CreatePicture() As Picture
            Return New Picture(Me, pixelHeight, pixelWidth)
        End Function

        ''' <summary>The picture at the given size in pixels, height first.</summary>
        Public Function CreatePicture(height As Integer, width As Integer) As Picture
            Return New Picture(Me, height, width)
        End Function
    End Class

    ''' <summary>
    ''' The size is fixed when the picture is created: Height is read-only and there is no Width
    ''' property, unlike DocX's Picture, which lets both be set afterwards.
    ''' </summary>
    Public Class Picture
        Private ReadOnly img As Image
        Private ReadOnly pixelWidth As Integer

        Friend Sub New(img As Image, h As Integer, w As Integer)
            Me.img = img
            Height = h
            pixelWidth = w
        End Sub

        ''' <summary>In pixels.</summary>
        Public ReadOnly Property Height As Integer

        ''' <summary>An inline drawing of the picture; its image is linked under the image's id.</summary>
        Friend Function NewDrawing() As W.Drawing
            Dim cx = pixelWidth * 9525L, cy = Height * 9525L
            Dim id = img.Doc.NextId()
            Return New W.Drawing(New DW.Inline(
                New DW.Extent With {.Cx = cx, .Cy = cy},
                New DW.EffectExtent With {.LeftEdge = 0L, .TopEdge = 0L, .RightEdge = 0L, .BottomEdge = 0L},
                New DW.DocProperties With {.Id = id, .Name = "Picture " & id},
                New DW.NonVisualGraphicFrameDrawingProperties(New A.GraphicFrameLocks With {.NoChangeAspect = True}),
                New A.Graphic(New A.GraphicData(
                    New PIC.Picture(
                        New PIC.NonVisualPictureProperties(
                            New PIC.NonVisualDrawingProperties With {.Id = 0UI, .Name = img.Id},
                            New PIC.NonVisualPictureDrawingProperties()),
                        New PIC.BlipFill(New A.Blip With {.Embed = img.Id}, New A.Stretch(New A.FillRectangle())),
                        New PIC.ShapeProperties(
                            New A.Transform2D(New A.Offset With {.X = 0L, .Y = 0L}, New A.Extents With {.Cx = cx, .Cy = cy}),
                            New A.PresetGeometry(New A.AdjustValueList()) With {.Preset = A.ShapeTypeValues.Rectangle}))
                ) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})
            ) With {.DistanceFromTop = 0UI, .DistanceFromBottom = 0UI, .DistanceFromLeft = 0UI, .DistanceFromRight = 0UI})
        End Function
    End Class

End Namespace

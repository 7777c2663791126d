' This file stands for Microsoft Word as the program drives it through late-bound COM automation
' (CreateObject("Word.Application"), vbvar.PrintHelpers.vb, .WordHeaderFooter.vb, .WordTables.vb
' and the Word lines of vbvar.TextOutput.vb). It is own code, written from the program's calls,
' and holds only the members the program uses.
' The document is kept in memory: its paragraphs with their text and fonts, tables and their cells,
' page breaks, pictures, headers and footers. Where Word would show the document (Visible = True)
' it is written as plain text to the temp folder and handed to xdg-open; PrintOut writes it and
' hands it to lp.
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace OfficeStandIns

    ''' <summary>Hands a written file to the viewer (xdg-open) or the printer (lp).</summary>
    Friend Module Desktop
        Friend Sub Hand(program As String, file As String)
            Dim info As New ProcessStartInfo(program, """" & file & """") With {.UseShellExecute = False}
            Process.Start(info)
        End Sub
    End Module

    <ProgId("Word.Application")>
    Public Class WordApplication
        Private shown As Boolean

        Public ReadOnly Property Version As String = "16.0"
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Integer
        Public Property PrintPreview As Boolean

        ''' <summary>Word's Application.Application is the application itself.</summary>
        Public ReadOnly Property Application As WordApplication
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Documents As New WordDocuments

        ''' <summary>The insertion point of the document opened last.</summary>
        Public ReadOnly Property Selection As WordSelection
            Get
                Return Documents.Last.Selection
            End Get
        End Property

        ''' <summary>Setting True shows every open document: each is written and handed to xdg-open.</summary>
        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                shown = value
                If value Then
                    For Each d In Documents.Open
                        Hand("xdg-open", d.Write())
                    Next
                End If
            End Set
        End Property

        Public Sub Quit(Optional SaveChanges As Object = Nothing)
            Documents.Open.Clear()
        End Sub
    End Class

    Public Class WordDocuments
        Private count As Integer
        Friend ReadOnly Open As New List(Of WordDocument)
        Friend ReadOnly Property Last As WordDocument
            Get
                Return Open(Open.Count - 1)
            End Get
        End Property
        ''' <summary>A new empty document named DocumentN, like Word's own.</summary>
        Public Function Add(Optional Template As Object = Nothing) As WordDocument
            count += 1
            Dim d As New WordDocument(Me, "Document" & count)
            Open.Add(d)
            Return d
        End Function
    End Class

    ''' <summary>One block of the document body: a paragraph, a table, a page break or a picture.</summary>
    Public Class WordDocument
        Private ReadOnly owner As WordDocuments
        Friend ReadOnly Name As String
        Friend ReadOnly Blocks As New List(Of Object)
        Friend Current As WordParagraph

        Public ReadOnly Property PageSetup As New WordPageSetup
        Friend ReadOnly Selection As WordSelection
        Public ReadOnly Property Shapes As WordShapes
        Public ReadOnly Property Styles As New WordStyles
        Private ReadOnly sectionList As New List(Of WordSection) From {New WordSection}

        Friend Sub New(owner As WordDocuments, name As String)
            Me.owner = owner : Me.Name = name
            Selection = New WordSelection(Me)
            Shapes = New WordShapes(Blocks)
            NewParagraph()
        End Sub

        Friend Sub NewParagraph()
            Current = New WordParagraph
            Blocks.Add(Current)
        End Sub

        Public ReadOnly Property Sections(Index As Integer) As WordSection
            Get
                Return sectionList(Index - 1)
            End Get
        End Property

        ''' <summary>The whole body; the program only collapses it to its end to add a table there.</summary>
        Public ReadOnly Property Content As WordRange
            Get
                Return New WordRange(Nothing)
            End Get
        End Property

        ''' <summary>Writes the document and hands it to lp.</summary>
        Public Sub PrintOut(Optional Background As Object = Nothing, Optional Append As Object = Nothing, Optional Range As Object = Nothing,
                            Optional Item As Object = Nothing, Optional Copies As Object = Nothing, Optional PageType As Object = Nothing,
                            Optional PrintToFile As Object = Nothing, Optional ManualDuplexPrint As Object = Nothing)
            Hand("lp", Write())
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            owner.Open.Remove(Me)
        End Sub

        ''' <summary>The document as plain text in the temp folder (headers, body, footers); returns its path.</summary>
        Friend Function Write() As String
            Dim sb As New StringBuilder
            Dim sec = sectionList(0)
            For Each h In {sec.Headers(2), sec.Headers(1)}
                h.WriteTo(sb)
            Next
            For Each b In Blocks
                If TypeOf b Is WordParagraph Then
                    sb.AppendLine(DirectCast(b, WordParagraph).Text)
                ElseIf TypeOf b Is WordTable Then
                    DirectCast(b, WordTable).WriteTo(sb)
                Else
                    sb.AppendLine(CStr(b))
                End If
            Next
            For Each f In {sec.Footers(2), sec.Footers(1)}
                f.WriteTo(sb)
            Next
            Dim file As String = Path.Combine(Path.GetTempPath(), Name & ".txt")
            IO.File.WriteAllText(file, sb.ToString())
            Return file
        End Function
    End Class

    Public Class WordPageSetup
        ' A4 with 2 cm margins, in points.
        Public Property PageWidth As Single = 595.3F
        Public Property PageHeight As Single = 841.9F
        Public Property LeftMargin As Single = 56.7F
        Public Property RightMargin As Single = 56.7F
        Public Property TopMargin As Single = 56.7F
        Public Property BottomMargin As Single = 56.7F
    End Class

    Public Class WordFont
        Public Property Name As String = "Calibri"
        Public Property Size As Single = 11
        Public Property Bold As Integer
        Public Property Italic As Integer
        Public Property Underline As Integer
        Friend Function Copy() As WordFont
            Return DirectCast(MemberwiseClone(), WordFont)
        End Function
    End Class

    ''' <summary>A piece of typed text with the font it was typed in.</summary>
    Friend Class WordRun
        Friend Text As String
        Friend Font As WordFont
    End Class

    Public Class WordParagraph
        Friend ReadOnly Runs As New List(Of WordRun)
        Friend TabStops As New WordTabStops
        Friend ReadOnly Property Text As String
            Get
                Return String.Concat(Runs.Select(Function(r) r.Text))
            End Get
        End Property
    End Class

    Public Class WordTabStops
        Friend ReadOnly Stops As New List(Of KeyValuePair(Of Single, Integer))
        Public Sub ClearAll()
            Stops.Clear()
        End Sub
        Public Sub Add(Position As Single, Optional Alignment As Integer = 0)
            Stops.Add(New KeyValuePair(Of Single, Integer)(Position, Alignment))
        End Sub
    End Class

    Public Class WordParagraphFormat
        Private ReadOnly para As WordParagraph
        Friend Sub New(para As WordParagraph)
            Me.para = para
        End Sub
        Public Property Alignment As Integer
        Public Property KeepWithNext As Boolean
        ''' <summary>The tab stops of the paragraph at the insertion point; the next paragraph inherits them.</summary>
        Public ReadOnly Property TabStops As WordTabStops
            Get
                Return para.TabStops
            End Get
        End Property
    End Class

    ''' <summary>The insertion point, always at the end of the document, where the program types.</summary>
    Public Class WordSelection
        Private ReadOnly doc As WordDocument
        Friend Sub New(doc As WordDocument)
            Me.doc = doc
            Tables = New WordTables(doc)
        End Sub

        Public ReadOnly Property Font As New WordFont

        Public ReadOnly Property ParagraphFormat As WordParagraphFormat
            Get
                Return New WordParagraphFormat(doc.Current)
            End Get
        End Property

        Public ReadOnly Property Tables As WordTables

        Public Sub TypeText(Text As String)
            doc.Current.Runs.Add(New WordRun With {.Text = Text, .Font = Font.Copy()})
        End Sub

        Public Sub TypeParagraph()
            Dim tabs = doc.Current.TabStops
            doc.NewParagraph()
            doc.Current.TabStops = tabs
        End Sub

        ''' <summary>Type 7 is a page break; it starts a new paragraph after the break.</summary>
        Public Sub InsertBreak(Optional Type As Integer = 7)
            doc.Blocks.Add(If(Type = 7, "---- page break ----", "---- section break ----"))
            doc.NewParagraph()
        End Sub

        ' The insertion point stays at the end of the document, where EndOf, Collapse and GoTo
        ' (to the first page, only to scroll the view before showing) leave it for the program.
        Public Sub EndOf(Optional Unit As Object = Nothing, Optional Extend As Object = Nothing)
        End Sub
        Public Sub Collapse(Optional Direction As Object = Nothing)
        End Sub
        Public Sub [GoTo](Optional What As Object = Nothing, Optional Which As Object = Nothing)
        End Sub

        ''' <summary>6 (wdVerticalPositionRelativeToPage): points from the page top, one 14 pt line per paragraph since the last break.</summary>
        Public Function Information(Type As Integer) As Single
            Dim lines As Integer = 0
            For k As Integer = doc.Blocks.Count - 1 To 0 Step -1
                If TypeOf doc.Blocks(k) Is String Then Exit For
                lines += If(TypeOf doc.Blocks(k) Is WordTable, DirectCast(doc.Blocks(k), WordTable).RowList.Count, 1)
            Next
            Return doc.PageSetup.TopMargin + 14 * (lines - 1)
        End Function
    End Class

    Public Class WordTables
        Private ReadOnly doc As WordDocument
        Friend Sub New(doc As WordDocument)
            Me.doc = doc
        End Sub
        ''' <summary>Adds the table at the end of the document, followed by an empty paragraph.</summary>
        Public Function Add(Range As Object, NumRows As Integer, NumColumns As Integer) As WordTable
            Dim t As New WordTable(NumRows, NumColumns)
            doc.Blocks.Add(t)
            doc.NewParagraph()
            Return t
        End Function
    End Class

    ''' <summary>A text holder with a font and a paragraph format: a header, a footer or a table cell.</summary>
    Friend Class WordStory
        Friend ReadOnly Text As New StringBuilder
        Friend ReadOnly Font As New WordFont
        Friend ReadOnly Format As New WordParagraphFormat(New WordParagraph)
    End Class

    Public Class WordRange
        Private ReadOnly story As WordStory
        Friend Sub New(story As WordStory)
            Me.story = story
        End Sub
        Public Property Text As String
            Get
                Return story.Text.ToString()
            End Get
            Set(value As String)
                story.Text.Clear().Append(value)
            End Set
        End Property
        Public ReadOnly Property Font As WordFont
            Get
                Return story.Font
            End Get
        End Property
        Public ReadOnly Property ParagraphFormat As WordParagraphFormat
            Get
                Return story.Format
            End Get
        End Property
        ''' <summary>Fields.Add puts the field at the end, where the program has collapsed the range.</summary>
        Public ReadOnly Property Fields As WordFields
            Get
                Return New WordFields(story)
            End Get
        End Property
        ' The ranges the program uses are whole stories, and it collapses or moves them only to their end.
        Public Sub Collapse(Optional Direction As Object = Nothing)
        End Sub
        Public Sub Move(Optional Unit As Object = Nothing)
        End Sub
        Public Sub InsertAfter(Text As String)
            story.Text.Append(Text)
        End Sub
    End Class

    Public Class WordFields
        Private ReadOnly story As WordStory
        Friend Sub New(story As WordStory)
            Me.story = story
        End Sub
        ''' <summary>Type 33 is the page-number field, kept as {PAGE}.</summary>
        Public Sub Add(Range As Object, Type As Integer)
            story.Text.Append(If(Type = 33, "{PAGE}", "{FIELD " & Type & "}"))
        End Sub
    End Class

    Public Class WordShapes
        Private ReadOnly blocks As List(Of Object)
        Friend Sub New(blocks As List(Of Object))
            Me.blocks = blocks
        End Sub
        ''' <summary>Fails, as Word does, on a file that is not there.</summary>
        Public Sub AddPicture(FileName As String, LinkToFile As Object, SaveWithDocument As Object, Left As Single, Top As Single, Width As Single, Height As Single)
            If Not File.Exists(FileName) Then Throw New FileNotFoundException("The picture file is not there.", FileName)
            blocks.Add(String.Format("[picture {0}, {1:0} x {2:0} pt]", Path.GetFileName(FileName), Width, Height))
        End Sub
    End Class

    Public Class WordSection
        Private ReadOnly heads As New Dictionary(Of Integer, WordHeaderFooter)
        Private ReadOnly foots As New Dictionary(Of Integer, WordHeaderFooter)
        ''' <summary>1 is the primary header, 2 the first-page one.</summary>
        Public ReadOnly Property Headers(Index As Integer) As WordHeaderFooter
            Get
                If Not heads.ContainsKey(Index) Then heads(Index) = New WordHeaderFooter(If(Index = 2, "first-page header", "header"))
                Return heads(Index)
            End Get
        End Property
        Public ReadOnly Property Footers(Index As Integer) As WordHeaderFooter
            Get
                If Not foots.ContainsKey(Index) Then foots(Index) = New WordHeaderFooter(If(Index = 2, "first-page footer", "footer"))
                Return foots(Index)
            End Get
        End Property
    End Class

    Public Class WordHeaderFooter
        Private ReadOnly kind As String
        Private ReadOnly story As New WordStory
        Private ReadOnly pictures As New List(Of Object)
        Friend Sub New(kind As String)
            Me.kind = kind
            Shapes = New WordShapes(pictures)
            PageNumbers = New WordPageNumbers(story)
        End Sub
        Public ReadOnly Property Range As WordRange
            Get
                Return New WordRange(story)
            End Get
        End Property
        Public ReadOnly Property Shapes As WordShapes
        Public ReadOnly Property PageNumbers As WordPageNumbers
        Friend Sub WriteTo(sb As StringBuilder)
            If story.Text.Length = 0 AndAlso pictures.Count = 0 Then Exit Sub
            sb.AppendLine("[" & kind & "] " & story.Text.ToString().Replace(vbCr, Environment.NewLine))
            For Each p In pictures
                sb.AppendLine(CStr(p))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Word puts the page number in a frame of the header or footer text, which a later Text of the
    ''' whole range replaces; here it is {PAGE} in that text.
    ''' </summary>
    Public Class WordPageNumbers
        Private ReadOnly story As WordStory
        Friend Sub New(story As WordStory)
            Me.story = story
        End Sub
        ''' <summary>Adds the page number at the given alignment (2 = right).</summary>
        Public Sub Add(Optional PageNumberAlignment As Integer = 2)
            story.Text.Append("{PAGE}")
        End Sub
    End Class

    Public Class WordStyles
        Private ReadOnly list As New Dictionary(Of String, WordStyle)
        Public Function Add(Name As String, Optional Type As Integer = 1) As WordStyle
            list(Name) = New WordStyle
            Return list(Name)
        End Function
    End Class

    Public Class WordStyle
        Public ReadOnly Property Table As New WordTableStyle
    End Class

    Public Class WordTableStyle
        Private ReadOnly conditions As New Dictionary(Of Integer, WordConditionalStyle)
        Public ReadOnly Property Condition(ConditionCode As Integer) As WordConditionalStyle
            Get
                If Not conditions.ContainsKey(ConditionCode) Then conditions(ConditionCode) = New WordConditionalStyle
                Return conditions(ConditionCode)
            End Get
        End Property
    End Class

    Public Class WordConditionalStyle
        Public ReadOnly Property ParagraphFormat As New WordParagraphFormat(New WordParagraph)
    End Class

    Public Class WordTable
        Friend ReadOnly RowList As New List(Of WordRow)
        Friend ReadOnly ColumnCount As Integer
        Public Property Style As Object
        Public Property LeftPadding As Single
        Public Property RightPadding As Single
        Public Property TopPadding As Single
        Public Property BottomPadding As Single
        Public Property Spacing As Single
        Public ReadOnly Property Borders As New WordBorders
        Public ReadOnly Property Rows As WordRows
        Public ReadOnly Property Columns As WordColumns

        Friend Sub New(rowCount As Integer, columnCount As Integer)
            Me.ColumnCount = columnCount
            Rows = New WordRows(Me)
            Columns = New WordColumns(columnCount)
            For r As Integer = 1 To rowCount
                Rows.Add()
            Next
        End Sub

        Public Function Cell(Row As Integer, Column As Integer) As WordCell
            Return RowList(Row - 1).CellList(Column - 1)
        End Function

        ''' <summary>One line per row, the cells parted by " | "; a merged cell shows once.</summary>
        Friend Sub WriteTo(sb As StringBuilder)
            For Each r In RowList
                sb.AppendLine(String.Join(" | ", r.CellList.Where(Function(c) Not c.MergedAway).Select(Function(c) c.Story.Text.ToString().Trim())))
            Next
        End Sub
    End Class

    Public Class WordBorders
        Public Property Enable As Integer
        Public Property InsideLineStyle As Integer
        Public Property OutsideLineStyle As Integer
    End Class

    Public Class WordRows
        Private ReadOnly table As WordTable
        Friend Sub New(table As WordTable)
            Me.table = table
        End Sub
        Default Public ReadOnly Property Item(Index As Integer) As WordRow
            Get
                Return table.RowList(Index - 1)
            End Get
        End Property
        Public Property AllowBreakAcrossPages As Boolean = True
        ''' <summary>Sets the alignment of every row.</summary>
        Public Property Alignment As Integer
            Get
                Return table.RowList(0).Alignment
            End Get
            Set(value As Integer)
                For Each r In table.RowList
                    r.Alignment = value
                Next
            End Set
        End Property
        Public Function Add() As WordRow
            Dim r As New WordRow(table.ColumnCount)
            table.RowList.Add(r)
            Return r
        End Function
    End Class

    Public Class WordRow
        Friend ReadOnly CellList As New List(Of WordCell)
        Public Property HeadingFormat As Boolean
        Public Property Alignment As Integer
        Public ReadOnly Property Shading As New WordShading
        Friend Sub New(columnCount As Integer)
            For c As Integer = 1 To columnCount
                CellList.Add(New WordCell(Me))
            Next
        End Sub
    End Class

    Public Class WordShading
        Public Property BackgroundPatternColor As Integer
    End Class

    Public Class WordColumns
        Private ReadOnly list As New List(Of WordColumn)
        Friend Sub New(count As Integer)
            For c As Integer = 1 To count
                list.Add(New WordColumn)
            Next
        End Sub
        Default Public ReadOnly Property Item(Index As Integer) As WordColumn
            Get
                Return list(Index - 1)
            End Get
        End Property
    End Class

    Public Class WordColumn
        Public Property Width As Single
    End Class

    Public Class WordCell
        Private ReadOnly row As WordRow
        Friend ReadOnly Story As New WordStory
        Friend MergedAway As Boolean
        Public Property BottomPadding As Single
        Friend Sub New(row As WordRow)
            Me.row = row
        End Sub
        Public ReadOnly Property Range As WordRange
            Get
                Return New WordRange(Story)
            End Get
        End Property
        ''' <summary>Merges this cell with the cells of its row up to MergeTo; their text joins this one's.</summary>
        Public Sub Merge(MergeTo As WordCell)
            Dim first As Integer = row.CellList.IndexOf(Me), last As Integer = row.CellList.IndexOf(MergeTo)
            For k As Integer = first + 1 To last
                Story.Text.Append(row.CellList(k).Story.Text)
                row.CellList(k).MergedAway = True
            Next
        End Sub
    End Class

End Namespace

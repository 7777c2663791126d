' Exports the calculation grid to a Word document with the Novacode DocX library and prepares the
' grid form when it loads. The export picks a free file name in the temp folder and builds one
' borderless outer table. That table holds a header row (text on the left, optional logo on the
' right) and then a data table that DOCX_PrintOneLin fills one row at a time. A footnote follows,
' then the file is saved and opened. The helpers share class fields (documentDocX, Paragraph1,
' data_table, Wd_Tbl_row, Previous_Is_Header and the Format_* objects), so the export must set
' these before the helpers write through them. _Load sets button visibility, the row order in
' Pos1, the sort marker and the selected row, and only then clears CLICKSTOP so the export can
' run.
Option Strict Off
Option Explicit On
Imports Novacode
Imports System.Reflection

Partial Friend Class CalcGrid
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Bold size-10 formatting used by DOCX_Print_TEXT for header lines; DOCX_PRINT_FOOT_NOTE
    ''' reassigns it with the same settings.
    ''' </summary>
    Dim Format_f As Formatting
    Dim documentDocX As DocX

    ''' <summary>
    ''' Target of DOCX_Print_TEXT; the export points it at the left cell of the header row before
    ''' anything writes to it.
    ''' </summary>
    Dim Paragraph1 As Paragraph
    Dim data_table As Table
    ''' <summary>
    ''' Per-line text colours chosen in DOCX_PrintOneLin: black for header lines, blue when Fun is
    ''' 2, red otherwise.
    ''' </summary>
    Dim Format_red, Format_blue, Format_black As Formatting

    ''' <summary>
    ''' The single cell of the outer 1x1 table; both the header row table and data_table are nested
    ''' inside it.
    ''' </summary>
    Dim FULL_DOC_CELL As Cell

    ''' <summary>
    ''' True after a header line has been written but its row not yet closed, so a following header
    ''' line is merged into the same row.
    ''' </summary>
    Dim Previous_Is_Header As Boolean
    Dim x_SHOW_DETAILS_3SPEEDS As Boolean
    Dim AllowSelectionOfRows As Boolean
    ''' <summary>
    ''' Copied from LastTxts in _Load; upper bound of every column loop over TextAtCol and Col_Wid.
    ''' </summary>
    Dim LastTxtsPrint As Short
    Dim ClosingBy As Integer
    Dim i As Short
    Dim a As String
    Dim r As Short
    Dim Fun As Short
    Dim IsAirRh As Short
    Dim IsAirTh As Short
    Dim GlycolConcIdx As Short
    Dim ExtPressIdx As Short
    Dim FunzNam(0 To 2) As String
    Dim OutType As Short
    ''' <summary>
    ''' Set to -1 at the start of _Load and to 0 near its end; the export does nothing while it is
    ''' non-zero.
    ''' </summary>
    Dim CLICKSTOP As Short
    Dim gRows As Short
    Dim GRow As Short
    Dim pRow As Short
    Dim XLS_Bold As Boolean
    Dim FanType As Short
    Dim ByCouples As Boolean
    ''' <summary>
    ''' Index of the currently sorted grid column, shared across instances; _Load colours this
    ''' column and marks its header ascending.
    ''' </summary>
    Private Shared oldColumn As Integer
    Private Shared grd_SortOrder As Integer
    ''' <summary>
    ''' Row order used when filling the grid, indexed from 0 to NumOfRows and filled by
    ''' SetInitialOrder.
    ''' </summary>
    Dim Pos1() As Integer
    Dim CodS() As String
    Dim CodF() As Single
    Dim ColorSorted As System.Drawing.Color = System.Drawing.Color.Wheat
    Dim PDF2_USE_TABS As Boolean
    Dim Document As PdfFileWriter.PdfDocument
    Dim Contents As PdfFileWriter.PdfContents
    ''' <summary>
    ''' Zero-based index of the data_table row that DOCX_PrintOneLin writes next.
    ''' </summary>
    Dim Wd_Tbl_row As Integer

    Public WithEvents Cmd_BACK As System.Windows.Forms.Button
    Public WithEvents Cmd_NEXT As System.Windows.Forms.Button
    Public WithEvents Cmd_EXIT As System.Windows.Forms.Button
    Public WithEvents CmdExport As System.Windows.Forms.Button
    Friend WithEvents grd As System.Windows.Forms.DataGridView
    Public WithEvents CMD_print As System.Windows.Forms.Button
    Public WithEvents CmdClearAll As System.Windows.Forms.Button
    Public WithEvents CmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GrupLinesByFunction As System.Windows.Forms.RadioButton
    Friend WithEvents ORIEN_LANDSCAPE As System.Windows.Forms.RadioButton
    Friend WithEvents ORIEN_PORTRAIT As System.Windows.Forms.RadioButton
    Public WithEvents Cmd_Trane_View_3Speeds As System.Windows.Forms.Button
    Public WithEvents Cmd_Diagram As System.Windows.Forms.Button


    Private Sub DOCX_EXPORT_ON_Click()

        ' Blocks the export while _Load is still running, or after a load that exited early.
        If CLICKSTOP <> 0 Then Exit Sub
        Try
            Me.Cursor = Cursors.WaitCursor

            OutType = OUT_TYPE.DOCX

            'http://www.codeproject.com/Tips/285525/DOCX-without-Word


            SetPseudoColWidths()


            Dim TempDir As String
            Dim FILE_ID As Short


            FILE_ID = 0

            ' Tries suffixes 0 to 9 and keeps the first file FileInUse reports free; if suffix 9
            ' is also in use, it shows a message and returns before any document is created.
            Do
                TempDir = My.Computer.FileSystem.SpecialDirectories.Temp
                Dim FilePref_EXT As String
                If IsUser("CARRIER") Then
                    FilePref_EXT = "\" & ProgramVersionEUROVENT
                ElseIf IsUser("VENTERRA") Then
                    FilePref_EXT = "\SYSTEMAIR_FC_"
                ElseIf IsUser("JALRAREL") And PROG_USER2 = "HITACHI" Then
                    FilePref_EXT = "\" & PROG_USER2 & "_FC_"
                Else
                    FilePref_EXT = "\" & PROG_USER & "_FC_"
                End If
                ' Str puts a leading space before positive numbers, which Trim$ removes, so
                ' FILE_ID 3 gives a name ending in "__3.docx" when the prefix itself ends in "_".
                ProjArchiv = TempDir & FilePref_EXT & "_" & Trim$(Str(FILE_ID)) & ".docx"
                If FileInUse(ProjArchiv) Then
                Else
                    Exit Do
                End If

                If FILE_ID = 9 Then
                    MsgBox("Cannot open the ouput file:" & Chr(13) &
                            "Please close some of the open " & ProjArchiv & " files")
                    Exit Sub
                End If

                FILE_ID = FILE_ID + 1
            Loop While (FILE_ID <= 9)

            documentDocX = DocX.Create(ProjArchiv, DocumentTypes.Document)

            ' The orientation comes from the radio buttons that _Load sets from
            ' CalcGrid_LandScape.
            If ORIEN_LANDSCAPE.Checked = True Then
                documentDocX.PageLayout.Orientation = Novacode.Orientation.Landscape
            Else
                documentDocX.PageLayout.Orientation = Novacode.Orientation.Portrait
            End If

            documentDocX.MarginTop = 50
            documentDocX.MarginRight = 40
            documentDocX.MarginBottom = 50
            documentDocX.MarginLeft = 50


            Dim FontSize_For_CRC As Single = 10
            Format_f = New Formatting
            With Format_f
                .FontFamily = New System.Drawing.FontFamily("Calibri")
                .Size = FontSize_For_CRC
                .Bold = True
                .Position = 0

            End With


            Dim Image_File As String = ""
            Dim Scale_Factor As Single

            Excel_DOCX_Logo_Parameters(Image_File, Scale_Factor)

            Dim Img_Wd As Integer = 0
            Dim Img_Ht As Integer = 0

            ' The full-width borderless 1x1 table keeps the header row and the data table in one
            ' container cell.
            Dim Table_1_Row_1_column = documentDocX.InsertTable(1, 1)
            FULL_DOC_CELL = Table_1_Row_1_column.Rows(0).Cells(0)

            Table_1_Row_1_column.Design = Novacode.TableDesign.None
            Table_1_Row_1_column.Alignment = Novacode.Alignment.left
            Table_1_Row_1_column.AutoFit = Novacode.AutoFit.Window

            ' The header row is split 70/30: the left cell takes the text lines and the right cell
            ' the logo.
            Dim Table_1_Row_2_column = FULL_DOC_CELL.InsertTable(1, 2)
            Dim Weights(1) As Single

            Weights(0) = 70
            Weights(1) = 30

            Table_1_Row_2_column.SetWidths(Weights)
            Table_1_Row_2_column.Design = Novacode.TableDesign.None


            ' The logo is skipped only when a disk file name is empty or not found; names
            ' containing "PELNEDOR." go through to Novacode_Picture, which returns Nothing if the
            ' resource is missing.
            If Not Image_File.Contains("PELNEDOR.") And (Image_File = "" Or Dir(Image_File, FileAttribute.Normal) = "") Then
            Else
                Dim Paragraph_2 = Table_1_Row_2_column.Rows(0).Cells(1).Paragraphs.First
                Table_1_Row_2_column.Rows(0).Cells(1).VerticalAlignment = VerticalAlignment.Top

                Dim P As Picture = Novacode_Picture(Image_File, Scale_Factor, Img_Wd, Img_Ht)
                If P Is Nothing Then
                Else
                    Paragraph_2.AppendPicture(P)

                    ' Right-aligned in portrait; landscape overrides this to left.
                    Paragraph_2.Alignment = Alignment.right

                    If ORIEN_LANDSCAPE.Checked = True Then
                        Paragraph_2.Alignment = Alignment.left
                    End If
                End If
            End If

            Table_1_Row_2_column.Rows(0).Cells(0).VerticalAlignment = VerticalAlignment.Center
            ' Paragraph1 must point at this cell before DOCX_Header and PRINT_OPT_DATS, because
            ' DOCX_Print_TEXT appends to it.
            Paragraph1 = Table_1_Row_2_column.Rows(0).Cells(0).Paragraphs.First

            If IsUser("CARRIER") Then
                DOCX_Header()
            End If

            PRINT_OPT_DATS()
            Table_1_Row_2_column.AutoFit = Novacode.AutoFit.Window

            Def_Widths_of_Strings_in_Columns()

            Wd_Tbl_row = 0

            ' Columns whose Col_Wid is 0 are not exported; with widths 5, 0, 8 LastCols becomes 2.
            ' DOCX_PrintOneLin applies the same test, so its cell index K never goes past LastCols
            ' - 1.
            Dim LastCols As Short = 0
            For i = 1 To LastTxtsPrint

                If Col_Wid(i) > 0 Then
                    LastCols = LastCols + 1
                End If
            Next i


            ' The table starts with NumOfRows rows; DOCX_PrintOneLin appends more only when
            ' Wd_Tbl_row reaches the current count.
            data_table = FULL_DOC_CELL.InsertTable(NumOfRows, LastCols)


            Format_blue = New Formatting
            Format_black = New Formatting
            Format_red = New Formatting
            With Format_red
                .FontFamily = New System.Drawing.FontFamily("Calibri")
                .FontColor = System.Drawing.Color.Red
                .Size = 10
                .Bold = True
            End With
            ' Blue and black are clones of red, so all three share font, size and bold and differ
            ' only in colour.
            Format_blue = Format_red.Clone
            Format_blue.FontColor = System.Drawing.Color.Blue

            Format_black = Format_red.Clone
            Format_black.FontColor = System.Drawing.Color.Black

            ' Reset so the first header line of this export is not merged with state left over
            ' from an earlier export.
            Previous_Is_Header = False
            PRINT_TABLE_VALUES()

            ' Runs after the table is filled because one footnote variant inserts its table
            ' directly after data_table.
            DOCX_PRINT_FOOT_NOTE()

            data_table.Design = Novacode.TableDesign.TableGrid
            data_table.Alignment = Novacode.Alignment.center
            data_table.AutoFit = Novacode.AutoFit.Contents
            data_table.InsertParagraphAfterSelf(" ")

            documentDocX.Save()

            My.Application.DoEvents()
            OPEN_APPLICATION_TO_SHOW_FILE("docx")
        Catch ex As Exception
            MsgBox(ex.ToString)
            Exit Sub
        Finally
            Me.Cursor = Cursors.Default
        End Try


    End Sub

    ''' <summary>
    ''' Loads an embedded resource when the name contains "PELNEDOR.", otherwise a disk file. It
    ''' re-encodes the image as PNG and adds it to documentDocX, and returns Nothing when the
    ''' resource is missing. With Scale_Factor 0 the picture keeps its pixel size. Otherwise each
    ''' destination size left at 0 becomes the pixel size divided by Scale_Factor, so 600 x 240 with
    ''' factor 4 gives 150 x 60. Non-zero sizes passed in are kept, and the final sizes are returned
    ''' ByRef.
    ''' </summary>
    Private Function Novacode_Picture(ByVal Image_File As String, Optional ByVal Scale_Factor As Single = 0,
                                      Optional ByRef Dest_Width As Integer = 0,
                                      Optional ByRef Dest_Height As Integer = 0) As Picture 'Dest_Height = 0 if you wnat to maintain original picture

        Dim bmp As System.Drawing.Image
        ' The PNG bytes go into memStream, and AddImage and CreatePicture both run inside the
        ' Using block, before the stream is disposed.
        Using memStream As New System.IO.MemoryStream 'OK NON RIMUOVERE IL "Using memStream As New System.IO.MemoryStream"

            If Image_File.Contains("PELNEDOR.") Then
                ' The whole Image_File string is used as the manifest resource name.
                Dim s As Object = Assembly.GetExecutingAssembly.GetManifestResourceStream(Image_File)
                If s Is Nothing Then
                    Return Nothing
                Else
                    bmp = System.Drawing.Image.FromStream(s)
                End If
            Else
                bmp = System.Drawing.Image.FromFile(Image_File)
            End If

            If Scale_Factor = 0 Then
                'Metto le dimensioni originarie dell'immagine
                Dest_Width = bmp.Width
                Dest_Height = bmp.Height
            Else
                If Dest_Width = 0 Then
                    'Calcolo le dimensioni dell'immagine in funzione della larghezza della tabella e Scale_Factor
                    Dest_Width = bmp.Width / Scale_Factor
                End If

                If Dest_Height = 0 Then
                    'Calcolo le dimensioni dell'immagine in funzione dell'altezza della tabella e Scale_Factor
                    Dest_Height = bmp.Height / Scale_Factor
                End If

            End If


            ' Every source format is re-encoded as PNG; disposing bmp right away releases the file
            ' that Image.FromFile keeps open.
            bmp.Save(memStream, System.Drawing.Imaging.ImageFormat.Png)
            bmp.Dispose()

            ' Rewinds the stream, because the Save left its position at the end and AddImage reads
            ' from the current position.
            memStream.Seek(0, System.IO.SeekOrigin.Begin)

            ' Add Image in Document.
            Dim image = documentDocX.AddImage(memStream)

            ' If either size is 0 the picture keeps its default size; otherwise CreatePicture
            ' takes height first, then width.
            If Scale_Factor = 0 Or Dest_Height = 0 Or Dest_Width = 0 Then
                Return image.CreatePicture
            Else
                Return image.CreatePicture(Dest_Height, Dest_Width) 'ok qui la sequenza può essere diversa
            End If
        End Using

    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Each call adds one line of header text in Format_f to Paragraph1, ending with a line break.
    ''' </summary>
    Private Sub DOCX_Print_TEXT(ByVal a As String)
        Paragraph1.InsertText(a, False, Format_f)
        Paragraph1.AppendLine()
    End Sub


    ''' <summary>
    ''' Writes the current TextAtCol values into row Wd_Tbl_row of data_table, one cell per column
    ''' whose Col_Wid is non-zero.
    ''' </summary>
    Private Sub DOCX_PrintOneLin(ByVal Is_Header As Boolean)

        Dim Format As Formatting
        If Is_Header = True Then
            Format = Format_black
        ElseIf Fun = 2 Then
            'HR
            Format = Format_blue 'TEXT DONE BY SOFTWARE WITH DATA ENTERED OR DEFAULT STANDARD VALUE FOR HEATING
        Else
            'Sensible
            Format = Format_red 'TEXT DONE BY SOFTWARE WITH DATA ENTERED OR DEFAULT STANDARD VALUE FOR COOL
        End If

        ' Two header calls in a row share one table row: the first writes the cells and leaves the
        ' row open, and the second appends its text after a vbCr.
        Dim This_Line_Is_SAME_HEADER As Boolean = False
        If Is_Header = True And Previous_Is_Header = True Then
            This_Line_Is_SAME_HEADER = True
        End If

        If Not This_Line_Is_SAME_HEADER Then
            'Add a row
            If Wd_Tbl_row >= data_table.Rows.Count Then
                Dim new_row As Row = data_table.InsertRow()
                'Add the row
                data_table.Rows.Add(new_row)
            End If
        End If


        ' K counts only the exported columns, starting at 0, so it follows the same numbering the
        ' export used for LastCols.
        Dim K As Integer = -1
        For i = 1 To LastTxtsPrint
            If Col_Wid(i) > 0 Then
                K = K + 1
                Dim C As Cell = data_table.Rows(Wd_Tbl_row).Cells(K)

                If This_Line_Is_SAME_HEADER = True Then
                    ' In a merged header the second text goes under the first inside the same
                    ' cell; cell alignment and margins stay as the first line set them.
                    C.Paragraphs.First().InsertText(vbCr & Trim(TextAtCol(i)), False, Format)
                Else
                    C.Paragraphs.First().InsertText(Trim(TextAtCol(i)), False, Format)

                    C.VerticalAlignment = VerticalAlignment.Center
                    C.Paragraphs.First().Alignment = Alignment.center

                    ' A 3-point margin on each side of every newly written cell.
                    C.MarginBottom = 3
                    C.MarginLeft = 3
                    C.MarginRight = 3
                    C.MarginTop = 3

                End If
            End If
        Next i

        ' Trace: header A writes row n and sets Previous_Is_Header; header B merges into row n,
        ' clears the flag and moves to n+1; a data line then writes row n+1 and moves to n+2.
        If Is_Header = True And Previous_Is_Header = True Then
            'E' dopo una Line_Header

            Previous_Is_Header = False
            Wd_Tbl_row = Wd_Tbl_row + 1
        Else
            If Is_Header = True Then
                Previous_Is_Header = True
            Else
                Wd_Tbl_row = Wd_Tbl_row + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Under the tested user key the footnote becomes a table after the data table instead of a
    ''' page footer.
    ''' </summary>
    Private Sub DOCX_PRINT_FOOT_NOTE()


        If IsUser("CARRIER") Then
            DOCX_PRINT_FOOT_NOTE_CARRIER()
            Exit Sub
        End If

        ' Both first-page and odd/even variants are turned off, so filling only the odd footer
        ' covers every page.
        documentDocX.AddFooters()

        documentDocX.DifferentFirstPage = False
        documentDocX.DifferentOddAndEvenPages = False

        Dim footer_odd As Novacode.Footer = documentDocX.Footers.odd

        Dim Font_Size_For_CRC As Single = 10

        Format_f = New Formatting
        With Format_f
            .FontFamily = New System.Drawing.FontFamily("Calibri")
            .Size = Font_Size_For_CRC
            .Bold = True
            .Position = 0
        End With

        Dim Paragraph As Paragraph = footer_odd.Paragraphs.First()
        Paragraph.Alignment = Alignment.center

        Dim S As String = ""
        ' The message line with its link is added only outside ATLAS_PROGRAM_VERSION, and only
        ' when Certif_Message_EUROVENT is non-empty.
        If ATLAS_PROGRAM_VERSION Then
            S = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
        Else
            S = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
            If Certif_Message_EUROVENT <> "" Then
                S = S & Chr(13) & Certif_Message_EUROVENT & " http://" & Certif_Link_EUROVENT
            End If
        End If

        Paragraph.InsertText(S, False, Format_f)
        ' One rule goes after the footer text and one before it, framing the text between two
        ' lines.
        DOCX_INSERT_H_LINE(Paragraph, False)
        DOCX_INSERT_H_LINE(Paragraph, True)
    End Sub


    ''' <summary>
    ''' Draws a horizontal rule as a borderless 1x1 table with only a single black top border and
    ''' row height 1, placed just before or after the given paragraph.
    ''' </summary>
    Private Sub DOCX_INSERT_H_LINE(ByVal paragraph As Paragraph, Optional ByVal BEFORE As Boolean = False)
        Dim t As Table
        Dim Table_1Row_1_column As Table = documentDocX.AddTable(1, 1)
        Table_1Row_1_column.Alignment = Novacode.Alignment.center

        If BEFORE Then
            t = paragraph.InsertTableBeforeSelf(Table_1Row_1_column) 'Inserts this table into the document before this paragraph
        Else
            t = paragraph.InsertTableAfterSelf(Table_1Row_1_column) 'Inserts this table into the document after this paragraph
        End If

        t.AutoFit = Novacode.AutoFit.Window
        t.Design = Novacode.TableDesign.None

        Dim Border As New Novacode.Border(Novacode.BorderStyle.Tcbs_single, Novacode.BorderSize.one, 1, System.Drawing.Color.Black)
        t.SetBorder(TableBorderType.Top, Border)
        t.Rows(0).Height = 1
    End Sub

    Private Sub DOCX_PRINT_FOOT_NOTE_CARRIER()

        ' A 30/70 two-column table directly after the data table: logo on the left, certification
        ' text and link on the right.
        Dim Table_FOOT_1row_2Cols As Table = data_table.InsertTableAfterSelf(1, 2)

        Dim Weights(1) As Single

        Weights(0) = 30
        Weights(1) = 70
        Table_FOOT_1row_2Cols.SetWidths(Weights)

        Table_FOOT_1row_2Cols.AutoFit = Novacode.AutoFit.Contents
        Table_FOOT_1row_2Cols.Design = Novacode.TableDesign.None
        Table_FOOT_1row_2Cols.Alignment = Novacode.Alignment.center


        Dim Font_Size_For_CRC As Single = 9

        Dim Format As New Formatting
        With Format
            .FontFamily = New System.Drawing.FontFamily("Calibri")
            .Size = Font_Size_For_CRC
            .Bold = False
            .Position = 0
        End With

        Dim Paragraph As Paragraph = Table_FOOT_1row_2Cols.Rows(0).Cells(0).Paragraphs.First

        Table_FOOT_1row_2Cols.Rows(0).Cells(0).VerticalAlignment = VerticalAlignment.Top


        'LOGO importare da codice
        a = "PELNEDOR.CARRIER EUROVENT Verde2.jpg"

        ' The logo is read from an embedded resource; GetManifestResourceStream returns Nothing
        ' for an unknown name, and the Bitmap constructor then fails, which the export's Catch
        ' reports.
        Dim stream As System.IO.Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(a)



        ' Add Image in Document Cell.
        Dim bitm As New Bitmap(stream)
        ' The logo is written to the user's application data folder, overwritten on each export,
        ' and read back from there. The path has no "PELNEDOR.", so Novacode_Picture loads it from
        ' disk.
        Dim image_path As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "CARRIER_EUROVENT_Verde2.jpg")
        bitm.Save(image_path, System.Drawing.Imaging.ImageFormat.Jpeg)
        bitm.Dispose() : stream.Dispose()
        ' Scale factor 4 shrinks each side of the saved logo to a quarter of its pixel size.
        Dim Scale_Factor As Single = 4

        Dim Img_Wd As Integer = 0
        Dim Img_Ht As Integer = 0


        Dim P As Picture = Novacode_Picture(image_path, Scale_Factor, Img_Wd, Img_Ht)
        Paragraph.AppendPicture(P)

        Paragraph.Alignment = Alignment.left


        Dim Para_2 As Paragraph = Table_FOOT_1row_2Cols.Rows(0).Cells(1).Paragraphs.First

        Para_2.InsertText("CARRIER participates in the ECP program for Fan Coil Units (Ducted and non Ducted). The certified performances, conditions and the certification of the software must be verified at: ", False, Format)

        Dim h As New System.Uri("http://www.eurovent-Certification.com")

        Dim HyperLink As Hyperlink = documentDocX.AddHyperlink("http://www.eurovent-Certification.com", h)

        Dim P_Hyper As Novacode.Paragraph
        ' The hyperlink gets its own paragraph after the text, styled 9 pt, blue and underlined.
        P_Hyper = Para_2.InsertParagraphAfterSelf("")
        P_Hyper.AppendHyperlink(HyperLink)

        P_Hyper.FontSize(9).Color(System.Drawing.Color.Blue).UnderlineStyle(Novacode.UnderlineStyle.singleLine)

        If IsUser("CARRIER") Then
            P_Hyper.InsertParagraphAfterSelf("").InsertText(EUROVENT_CERTIFIED, False, Format)
        End If

    End Sub
    ''' <summary>
    ''' PrintOneLin0 reads the shared field a, so a is set before each call; this writes a date line
    ''' and a certification/version line.
    ''' </summary>
    Private Sub DOCX_Header()

        a = "Date: " & Date.Today.ToShortDateString
        PrintOneLin0()

        a = EUROVENT_CERTIFIED + " - Software " + ProgramVersionEUROVENT
        PrintOneLin0()

    End Sub
    ''' <summary>
    ''' Its backing field is read in _Load: when true, the three-speed button is not shown and the
    ''' form is shifted by 20, 10 from the centre.
    ''' </summary>
    Public Property SHOW_DETAILS_3SPEEDS() As Boolean
        Get
            SHOW_DETAILS_3SPEEDS = x_SHOW_DETAILS_3SPEEDS
        End Get
        Set(ByVal value As Boolean)
            x_SHOW_DETAILS_3SPEEDS = value
        End Set
    End Property
    Private Sub _Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Parm.PressedKey = 31111   'ALTRIMENTI MI COMPARE IL MESSAGGio ESC SU RESAGRID
        PDF2_USE_TABS = False

        ' Keeps the export disabled until the grid is filled and the selection is shown.
        CLICKSTOP = -1

        ' The three-speed button appears only for the tested user under IS_CRC, with ResaMax 0 and
        ' the details view not already active.
        If IsUser("TRANE") And IS_CRC() Then
            If inp(ActualPos).ResaMax = 0 Then
                If Not x_SHOW_DETAILS_3SPEEDS Then
                    Cmd_Trane_View_3Speeds.Visible = True
                    Cmd_Trane_View_3Speeds.Width = 150
                    Cmd_Trane_View_3Speeds.Left = grd.Left + 4
                End If
            End If
        End If


        ' ByCouples ends up False on both branches, so SetInitialOrder uses the one-to-one order;
        ' only the group box visibility changes.
        If y2max < ymax Then
            GroupBox1.Visible = False
            ByCouples = False

        Else
            GroupBox1.Visible = True

            ByCouples = False

            GrupLinesByFunction.Checked = True

        End If
        ' The progress display is shown only for more than 20 rows and is removed again after
        ' FillData.
        If NumOfRows > 20 Then
            Load_PROGRESS_OF_CALC(False)
        Else
            Unload_PROGRESS_OF_CALC()
        End If


        'dimensiono i controlli che hanno nome casuale
        ToolStripStatusLabel1.Text = ""
        ToolStripStatusLabel1.ForeColor = System.Drawing.Color.Red
        ToolStripStatusLabel1.Font = New System.Drawing.Font(ToolStripStatusLabel1.Font, System.Drawing.FontStyle.Bold)

        If CalcGrid_LandScape Then
            ORIEN_LANDSCAPE.Checked = True
        Else
            ORIEN_PORTRAIT.Checked = True
        End If

        XLS_Bold = False

        SetFormIcon(Me)
        Me.KeyPreview = True
        ClosingBy = 0
        FanType = inp(ActualPos).FanType

        Dim C As Short

        grd.EnableHeadersVisualStyles = False

        ' The grid is emptied before COLUMN_WIDS and FORMAT_GRID rebuild its columns.
        grd.RowCount = 0
        grd.ColumnCount = 1

        AllowSelectionOfRows = False
        ' Row selection and its Select All / Clear All buttons are offered only for the tested
        ' user when ResaMax is -2.
        If IsUser("LENNOX") And inp(ActualPos).ResaMax = -2 Then
            AllowSelectionOfRows = True
            CmdClearAll.Visible = True
            CmdSelectAll.Visible = True
        Else
            CmdClearAll.Visible = False
            CmdSelectAll.Visible = False
        End If

        COLUMN_WIDS()
        FORMAT_GRID()

        GRow = 0
        ' ReDim upper bounds are inclusive, so each array has NumOfRows + 1 slots (0 to
        ' NumOfRows), matching the 0-based loop in SetInitialOrder.
        ReDim CodF(NumOfRows)
        ReDim CodS(NumOfRows)
        ReDim Pos1(NumOfRows)
        ReDim selecteds(NumOfRows)


        'CREO UN ARRAY DI Pos1 da 1..n
        'LO RIORDINO/DERIVO PER IDX A SECONDO DELLE COLONNE SELEZIONATE DALL'UTENTE
        'GIRO SOLO SULLE UNIT.. POI CON MERGE GLI TROVO AUTOMATICAMENTE ANCHE IL DUAL

        oldColumn = CCols.Num
        ' Pos1 must be filled before FillData, which fills the grid in that order.
        SetInitialOrder()

        FillData()


        Unload_PROGRESS_OF_CALC()
        gRows = GRow

        FrameParm(29)
        FunzNam(1) = FramLin()
        FunzNam(2) = FramLin()
        ' Under Option Strict Off the Boolean comparison is stored in a Short, so IsAirRh is -1
        ' when AirDat is 1 and 0 otherwise.
        IsAirRh = (inp(ActualPos).AirDat = 1)
        IsAirTh = (inp(ActualPos).AirDat = 2)
        GlycolConcIdx = inp(ActualPos).GlycolConcIdx
        ExtPressIdx = inp(ActualPos).ExtPressIdx
        LastTxtsPrint = LastTxts

        ' Returning here leaves CLICKSTOP at -1, so the export stays inactive for this form.
        If Parm.PressedKey = 10 Then Exit Sub

        If IsUser("ROCA") Then
            MsgBox(FramLin() & " " & FramLin() & " " & FramLin())

        Else
            C = gRows
        End If

        Cmd_NEXT.TabIndex = 0
        Cmd_BACK.TabIndex = 0
        Cmd_EXIT.TabIndex = 0
        CmdExport.TabIndex = 0
        CMD_print.TabIndex = 0

        SetColorsByFunction()

        Cmd_NEXT.Select()

        ' Clamps the selected unit into ymin..ymax before it is turned into a grid row.
        If inp(ActualPos).SelectedUnit < ymin Then inp(ActualPos).SelectedUnit = ymin
        If inp(ActualPos).SelectedUnit > ymax Then inp(ActualPos).SelectedUnit = ymax

        ' In paired mode each unit takes two rows, so unit 3 maps to row 5.
        If ByCouples Then
            GRow = inp(ActualPos).SelectedUnit * 2 - 1
        Else
            GRow = inp(ActualPos).SelectedUnit
        End If

        pRow = GRow

        Dim Num_Of_Speeds As Short
        Dim ResaMax As Short = inp(ActualPos).ResaMax

        Num_Of_Speeds = 0
        ' Speed count: 0 when ResaMax is 0, the helper's value for the ALL range, 10 for the 1-10
        ' V range, and still 0 for volts from performance.
        If ResaMax <> 0 Then
            If Selected_Speed_Range = InpPosSpeed_ALL Then
                Num_Of_Speeds = NumOfSpeeds_for_Speed_Range_ALL(FanType, 1)
            Else
                If Selected_Speed_Range = InpPosSpeed_1_TO_10V Then
                    Num_Of_Speeds = 10
                Else
                    'InpPosSpeed_VOLTS_From_Performance 
                End If
            End If
        End If


        ' Next is hidden for the listed user keys and for ATLAS_PROGRAM_VERSION. Otherwise it is
        ' shown for 1-10 V, hidden for volts from performance, and for other ranges shown only up
        ' to 6 speeds.
        If IsUser("HITACHI CLIMAVEN RHOSS KAMPMANN CARRIER ALARKO AIRWELL HIDRIA LENNOX MTA") Then
            Cmd_NEXT.Visible = False
        ElseIf ATLAS_PROGRAM_VERSION Then
            Cmd_NEXT.Visible = False
        Else
            If Selected_Speed_Range = InpPosSpeed_1_TO_10V Then
                Cmd_NEXT.Visible = True
            Else
                If Selected_Speed_Range = InpPosSpeed_VOLTS_From_Performance Then
                    Cmd_NEXT.Visible = False
                Else
                    If Num_Of_Speeds > 6 Then
                        Cmd_NEXT.Visible = False
                    Else
                        Cmd_NEXT.Visible = True

                    End If

                End If
            End If
        End If

        ' Marks oldColumn as sorted ascending and tints it; the loop assumes the grid holds at
        ' least NumOfRows rows after FillData.
        grd.Columns(oldColumn).HeaderCell.SortGlyphDirection = SortOrder.Ascending
        CLICKSTOP = 0
        grd_SortOrder = 1
        For C = 0 To NumOfRows - 1
            grd.Rows(C).Cells(oldColumn).Style.BackColor = ColorSorted
        Next C
        grd.Columns(oldColumn).HeaderCell.Style.BackColor = ColorSorted


        ShowSel()

        grd.Select()
        grd.Focus()

        Dim xAdd, yAdd As Single
        xAdd = 0
        yAdd = 0

        If x_SHOW_DETAILS_3SPEEDS Then
            xAdd = 20
            yAdd = 10
        End If

        Dim x, y As Integer


        ' Centres the form on its screen; a 1920-wide screen and an 800-wide form give x = 560, or
        ' 580 when the details offset applies.
        x = (System.Windows.Forms.Screen.GetBounds(Me).Width / 2) _
         - (Me.Width / 2) + xAdd

        y = (System.Windows.Forms.Screen.GetBounds(Me).Height / 2) _
        - (Me.Height / 2) + yAdd

        Me.SetBounds(x, y, Me.Width, Me.Height, BoundsSpecified.Location)
        If DPW_CHART Then
            Cmd_Diagram.Visible = True
            Cmd_Diagram.Text = "DPW"

        End If

        ' In the 1-10 V range the diagram button is shown at the Exit button's height and width,
        ' aligned 4 pixels inside the grid's left edge.
        If Selected_Speed_Range = InpPosSpeed_1_TO_10V Then
            Cmd_Diagram.Visible = True
            Cmd_Diagram.Width = Cmd_EXIT.Width
            Cmd_Diagram.Top = Cmd_EXIT.Top
            Cmd_Diagram.Left = grd.Left + 4

        End If

    End Sub

    ''' <summary>
    ''' Fills Pos1 with the initial row order before the grid is filled.
    ''' </summary>
    Private Sub SetInitialOrder()

        ' Paired mode puts units 1, 2, 3… on odd rows and the same unit plus ymax + 1 on the
        ' following even row. With ymax 10: Pos1(1)=1, Pos1(2)=12, Pos1(3)=2, Pos1(4)=13. An odd
        ' NumOfRows leaves the last unit without a partner.
        If ByCouples Then
            Dim C As Integer = 1
            For N As Short = 1 To NumOfRows Step 2
                Pos1(N) = C

                If N < NumOfRows Then
                    Pos1(N + 1) = C + ymax + 1
                End If
                C = C + 1

            Next
        Else

            ' Otherwise each position maps to itself, from 0 to NumOfRows.
            For N As Short = 0 To NumOfRows
                Pos1(N) = N
            Next

        End If

    End Sub

End Class

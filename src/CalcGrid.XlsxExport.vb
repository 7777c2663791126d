' Builds an XLSX report of the calculation grid with SpreadsheetLight, saves it to the temp folder
' and opens it. DO_EXCEL_XLSX fixes the order: optional header lines and logo, option data, the
' results table, then the footnote. Each step writes at the shared row cursor XlsRow and advances
' it. Excel_DOCX_Logo_Parameters picks a per-user embedded logo, may extract it to disk through
' Save_Bitmap, and resets XlsRow to leave room above the data. The same per-user rules also drive
' on-screen row colours in SetColorsByFunction and column widths in COLUMN_WIDS, whose zero widths
' hide a column on screen and drop it from the sheet.
Imports System.drawing.printing
Imports System.IO
Imports System.Drawing
Imports SpreadsheetLight
Imports SpreadsheetLight.Drawing
Imports DocumentFormat.OpenXml.Packaging

Partial Friend Class CalcGrid

#Region "Declarations"


    ''' <summary>
    ''' First sheet row below the logo area. Excel_DOCX_Logo_Parameters starts it at 4 and adds a
    ''' per-user amount, then sets XlsRow one below it so that the next pre-incrementing writer
    ''' lands exactly on it.
    ''' </summary>
    Dim XlsFirstRow As Int16

    ''' <summary>
    ''' Workbook under construction, created anew on each export in DO_EXCEL_XLSX. Every XLSX_*
    ''' method writes into it, so none may run before that assignment.
    ''' </summary>
    Dim XLSX_Document As SLDocument
    ''' <summary>
    ''' Rebuilt on every XLSX_PRINT_TABLE call as a black, wrapping copy of the table cell style.
    ''' </summary>
    Dim STYLE_HEADER As SLStyle
    ''' <summary>
    ''' Created lazily by XLSX_PrintLine0 on its first non-empty line, together with the bold
    ''' variant, and kept afterwards.
    ''' </summary>
    Dim OPT_DATS_STYLE As SLStyle
    Dim OPT_DATS_STYLE_BOLD As SLStyle

#End Region

#Region "XLSX"

    ''' <summary>
    ''' Exits at once while CLICKSTOP is nonzero. The logo step must come first because it positions
    ''' XlsRow for every later writer.
    ''' </summary>
    Private Sub DO_EXCEL_XLSX()
        Dim Counter As Int16

        If CLICKSTOP <> 0 Then Exit Sub

        ' OutType EXCEL_xlsx matters downstream: any value other than DOCX makes
        ' Excel_DOCX_Logo_Parameters extract the logo resource to disk before it is loaded.
        OutType = OUT_TYPE.EXCEL_xlsx

        SetPseudoColWidths()

        DisableExports()

        XLSX_Document = New SLDocument
        XLSX_InsertLogo()
        ' Leaves one blank row between the logo or header block and the option data.
        XlsRow = XlsRow + 1
        PRINT_OPT_DATS()
        XLSX_PRINT_TABLE()
        XLSX_FOOT_NOTE()
        EnableExports()

        ' Tries up to ten file names ending _0 to _9 and saves to the first one not in use, so a
        ' copy still open from an earlier export does not block a new one. For example, with _0
        ' and _1 open, the save goes to _2. If all ten are busy, a message is shown and the file
        ' is neither saved nor opened.
        For Counter = 0 To 9

            Dim nomedir As String = My.Computer.FileSystem.SpecialDirectories.Temp
            Dim nomegen As String

            ' The prefix depends on the current user and the secondary user. It starts with a
            ' backslash so that it joins directly onto the temp folder path.
            If IsUser("CARRIER") Then
                nomegen = "\" & PUBLIC_DEFS.ProgramVersionEUROVENT
            ElseIf IsUser("GARRINIX") Then
                nomegen = "\" & "OBREVEL_FC_"
            ElseIf IsUser("JALRAREL") And PROG_USER2 = "DRAVIRIA" Then
                nomegen = "\" & PROG_USER2 & "_FC_"
            Else
                nomegen = "\" & PUBLIC_DEFS.PROG_USER & "_FC_"
            End If


            ' With a prefix such as "X_FC_" and Counter 3, the name becomes "X_FC__3.XLSX",
            ' because another underscore is added before the counter.
            ProjArchiv = nomedir & nomegen & "_" & Counter & ".XLSX"

            If Not FileInUse(ProjArchiv) Then
                ' Exit For keeps ProjArchiv pointing at the file that was actually saved.
                XLSX_Document.SaveAs(ProjArchiv)
                Exit For
            Else
                If Counter = 9 Then
                    MsgBox("Cannot open the ouput file:" & vbCr & "Please close some of the open " & ProjArchiv & " files")
                    Exit Sub
                End If
            End If


        Next
        ' Reached only after a successful save, because the all-busy case returns above.
        UTILS_NO_DLL.OPEN_APPLICATION_TO_SHOW_FILE("xlsx")

    End Sub


    ''' <summary>
    ''' Writes PUBLIC_DEFS.Txts row by row, rows 0 to NumOfRows, keeping only columns whose Col_Wid
    ''' is at least 2. Kept columns are packed leftwards into sheet columns 1, 2 and so on. It then
    ''' styles the header row and the top and bottom result blocks according to QualiFun, and
    ''' auto-fits the used area.
    ''' </summary>
    Private Sub XLSX_PRINT_TABLE()

        Dim ST As SpreadsheetLight.SLStyle
        Dim STR As SpreadsheetLight.SLStyle

        Dim STYLE_STD As SpreadsheetLight.SLStyle
        Dim STYLE_RES As SpreadsheetLight.SLStyle

        ' Base cell style: bold, centred Calibri 12 in dark blue, with thin borders on all four
        ' sides. The borders use the Accent5 theme colour with a tint of -0.5, which darkens it.
        ST = XLSX_Document.CreateStyle()
        ST.SetFont("Calibri", 12)
        ST.Font.Bold = True
        ST.Alignment.Horizontal = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Center
        ST.Alignment.Vertical = DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center
        ST.Border.SetLeftBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, SLThemeColorIndexValues.Accent5Color, -0.5)
        ST.Border.SetTopBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, SLThemeColorIndexValues.Accent5Color, -0.5)
        ST.Border.SetBottomBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, SLThemeColorIndexValues.Accent5Color, -0.5)
        ST.Border.SetRightBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, SLThemeColorIndexValues.Accent5Color, -0.5)
        ST.Font.FontColor = Color.DarkBlue

        STR = ST.Clone()
        STR.Font.FontColor = Color.DarkRed
        STYLE_HEADER = ST.Clone()
        STYLE_HEADER.Font.FontColor = Color.Black

        STYLE_HEADER.Alignment.WrapText = True

        Dim il As Int16
        Dim jl As Int16
        Dim kl As Int16

        Dim FIRST_TOP_ROW As Integer
        Dim FINAL_BOT_ROW As Integer
        Dim COL_NOME As Integer
        Dim LAST_TEXT_COL As Integer

        ' Example: with XlsRow 10 and NumOfRows 5, the header lands on row 11 and the data on rows
        ' 12 to 16, six rows in all for il 0 to 5.
        FIRST_TOP_ROW = XlsRow + 1
        FINAL_BOT_ROW = XlsRow + PUBLIC_DEFS.NumOfRows + 1

        COL_NOME = 1
        LAST_TEXT_COL = 0

        For il = 0 To PUBLIC_DEFS.NumOfRows
            XlsRow = XlsRow + 1

            ' kl counts only kept columns. If grid column 2 has width 0, grid column 3 goes to
            ' sheet column 2.
            kl = 0
            For jl = 1 To LastTxtsPrint
                If CalcGrid_Util.Col_Wid(jl) >= 2 Then
                    a = Trim(PUBLIC_DEFS.Txts(jl, il))
                    ' In the header row, spaces become line feeds so that multi-word headings
                    ' stack; STYLE_HEADER wraps text to show them.
                    If XlsRow = FIRST_TOP_ROW Then
                        a = a.Replace(" ", vbLf)
                    End If
                    kl = kl + 1
                    ' An empty value writes nothing, but its column position has already been
                    ' consumed by kl.
                    If a <> "" Then
                        ' Numeric text has commas turned into dots before being stored as a
                        ' number, so "1,5" becomes "1.5".
                        If IsNumeric(a) Then
                            a = a.Replace(",", ".")
                            XLSX_Document.SetCellValueNumeric(XlsRow, kl, a)
                        Else
                            ' Only text cells move LAST_TEXT_COL, so columns to the right of the
                            ' last text cell get no styling.
                            XLSX_Document.SetCellValue(XlsRow, kl, a)
                            ' LAST_TEXT_COL ends as the rightmost sheet column holding text. Every
                            ' style range below stops at that column.
                            If kl > LAST_TEXT_COL Then
                                LAST_TEXT_COL = kl
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' STYLE_STD is the dark red copy and STYLE_RES the dark blue base style.
        STYLE_STD = STR
        STYLE_RES = ST

        'VAi che si chà. REVALIDARE I COLORI NON PUO' ESSERE PEGGIO.....
        Dim TopStyle As SLStyle = Nothing
        Dim BotStyle As SLStyle = Nothing

        If inp(ActualPos).QualiFun = 1 Then
            TopStyle = STYLE_STD
        End If

        If inp(ActualPos).QualiFun = 2 Then
            TopStyle = STYLE_RES
        End If

        If inp(ActualPos).QualiFun = 3 Then
            TopStyle = STYLE_RES
            BotStyle = STYLE_STD
        End If

        If inp(ActualPos).QualiFun = 4 Then
            TopStyle = STYLE_STD
            BotStyle = STYLE_RES
        End If

        If inp(ActualPos).QualiFun = 5 Then
            TopStyle = STYLE_RES
            BotStyle = STYLE_STD
        End If

        If inp(ActualPos).QualiFun = 6 Then
            TopStyle = STYLE_STD
            BotStyle = STYLE_RES
        End If

        ' The second call covers the first call's range plus column 1, so the whole header row
        ' from column 1 to LAST_TEXT_COL ends up in STYLE_HEADER.
        XLSX_Document.SetCellStyle(FIRST_TOP_ROW, COL_NOME + 1, FIRST_TOP_ROW, LAST_TEXT_COL, STYLE_HEADER)
        XLSX_Document.SetCellStyle(FIRST_TOP_ROW, COL_NOME, FIRST_TOP_ROW, LAST_TEXT_COL, STYLE_HEADER)

        ' The top block spans ymax rows under the header, from column 2 onwards, so the name
        ' column keeps its default style. Example: with the header on row 11 and ymax 3, this
        ' styles rows 12 to 14.
        XLSX_Document.SetCellStyle(FIRST_TOP_ROW + 1, COL_NOME + 1, FIRST_TOP_ROW + PUBLIC_DEFS.ymax, LAST_TEXT_COL, TopStyle)

        If BotStyle IsNot Nothing Then
            ' The bottom block takes the remaining rows. Continuing the example with NumOfRows 5,
            ' it styles rows 15 and 16.
            XLSX_Document.SetCellStyle(FIRST_TOP_ROW + 1 + PUBLIC_DEFS.ymax, COL_NOME + 1, FINAL_BOT_ROW, LAST_TEXT_COL, BotStyle)
        End If

        ' Auto-fit runs after all values are written so that the widest entries count.
        XLSX_Document.AutoFitColumn(COL_NOME, LAST_TEXT_COL)
        XLSX_Document.AutoFitRow(FIRST_TOP_ROW, FINAL_BOT_ROW)
    End Sub


    ''' <summary>
    ''' For one particular user, three header lines go into merged columns 10 to 18 on rows 2 to 4.
    ''' That user's XlsFirstRow is 7, so the reset of XlsRow to 6 inside Excel_DOCX_Logo_Parameters
    ''' keeps later rows below these lines.
    ''' </summary>
    Private Sub XLSX_InsertLogo()
        If IsUser("CARRIER") Then
            XlsRow = 1
            a = "Date: " & DateTime.Today.ToShortDateString()
            XLSX_PrintLine0(10, 18)
            a = "Software " & PUBLIC_DEFS.ProgramVersionEUROVENT
            XLSX_PrintLine0(10, 18)
            a = PUBLIC_DEFS.EUROVENT_CERTIFIED
            XLSX_PrintLine0(10, 18)
        End If

        Dim LogoPath As String = ""
        Dim ScaleFactor As Single = 1
        ' LogoPath stays empty and ScaleFactor stays 1 when no user branch matches.
        Excel_DOCX_Logo_Parameters(LogoPath, ScaleFactor)

        Dim SourceBmp As Bitmap
        Dim ImageBytes() As Byte
        Dim ScaledBmp As Bitmap
        Dim LogoPicture As SLPicture

        ' With no logo path, nothing is inserted and the rows reserved by XlsFirstRow stay empty.
        If LogoPath <> "" Then
            ' The existence check is skipped while the path still holds the resource-name prefix.
            ' Otherwise a missing disk file shows a message and skips the logo.
            If Not LogoPath.Contains("PELNEDOR.") AndAlso Dir(LogoPath, FileAttribute.Normal) = "" Then
                MsgBox("MISSING file for LOGO")
                Exit Sub
            End If
            ' Softens the reduction. A factor of 5 becomes about 3.57, so a 700-pixel-wide logo is
            ' scaled to 196 pixels.
            ScaleFactor = CSng(ScaleFactor / 1.4)
            SourceBmp = New Bitmap(LogoPath)
            ScaledBmp = New Bitmap(CInt(SourceBmp.Width / ScaleFactor), CInt(SourceBmp.Height / ScaleFactor))
            Using gr As Graphics = Graphics.FromImage(ScaledBmp)
                gr.DrawImage(SourceBmp, 0, 0, ScaledBmp.Width + 1, ScaledBmp.Height + 1)
            End Using
            Using ms As New MemoryStream()
                ' The image is stored as PNG bytes. MemoryStream.ToArray still returns the data
                ' after Close.
                ScaledBmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                ms.Close()
                ImageBytes = ms.ToArray()
            End Using
            SourceBmp.Dispose() : ScaledBmp.Dispose()
            LogoPicture = New SLPicture(ImageBytes, ImagePartType.Png)
            ' Anchors the picture at the top-left cell, over the rows reserved above XlsFirstRow.
            LogoPicture.SetPosition(1, 1)
            XLSX_Document.InsertPicture(LogoPicture)
        End If
    End Sub


    ''' <summary>
    ''' Always advances one row, so an empty "a" leaves a blank line. Non-empty text goes into cells
    ''' Col to col_end, merged, in Lucida Console, bold when XLS_Bold is set.
    ''' </summary>
    Private Sub XLSX_PrintLine0(Optional ByVal Col As Integer = 2, Optional ByVal col_end As Integer = 16)
        XlsRow = XlsRow + 1
        If a <> "" Then
            XLSX_Document.MergeWorksheetCells(XlsRow, Col, XlsRow, col_end)
            XLSX_Document.SetCellValue(XlsRow, Col, a)
            ' Both Lucida Console styles are built together the first time, so the bold one is
            ' never Nothing when the plain one exists.
            If OPT_DATS_STYLE Is Nothing Then
                OPT_DATS_STYLE = XLSX_Document.CreateStyle()
                OPT_DATS_STYLE.SetFont("Lucida Console", 12)
                OPT_DATS_STYLE_BOLD = XLSX_Document.CreateStyle()
                OPT_DATS_STYLE_BOLD.SetFont("Lucida Console", 12)
                OPT_DATS_STYLE_BOLD.Font.Bold = True
            End If
            If XLS_Bold Then
                ' Style is applied only to the first cell of the merged range, which is the cell
                ' that holds the text.
                XLSX_Document.SetCellStyle(XlsRow, Col, OPT_DATS_STYLE_BOLD)
                Exit Sub
            End If
            XLSX_Document.SetCellStyle(XlsRow, Col, OPT_DATS_STYLE)
        End If
    End Sub


    ''' <summary>
    ''' Adds a blank row, then the certification line. The message line and the link line follow
    ''' only when the certification message is non-empty.
    ''' </summary>
    Private Sub XLSX_FOOT_NOTE()
        XlsRow = XlsRow + 1
        a = PUBLIC_DEFS.EUROVENT_CERTIFIED & " - Software " & PUBLIC_DEFS.ProgramVersionEUROVENT
        PrintOneLin0()
        If PUBLIC_DEFS.Certif_Message_EUROVENT <> "" Then
            a = PUBLIC_DEFS.Certif_Message_EUROVENT
            PrintOneLin0()
            ' The stored link has a web scheme prefixed before it is printed.
            a = "http://" & PUBLIC_DEFS.Certif_Link_EUROVENT
            PrintOneLin0()
        End If
    End Sub


    ''' <summary>
    ''' Takes a manifest resource name and, on success, replaces it with the path of a JPEG written
    ''' as LOGO.jpg under the user's application data folder. Every logo overwrites that same file,
    ''' and a BMP resource is re-encoded as JPEG. If the resource is not found, the path becomes
    ''' empty, which callers treat as no logo.
    ''' </summary>
    Private Sub Save_Bitmap(ByRef File_Path As String)
        Dim ResStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(File_Path)
        If ResStream Is Nothing Then
            File_Path = ""
            Exit Sub
        End If
        Dim LogoBmp As New Bitmap(ResStream)
        File_Path = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "LOGO.jpg")
        LogoBmp.Save(File_Path, System.Drawing.Imaging.ImageFormat.Jpeg)
        LogoBmp.Dispose() : ResStream.Dispose()
    End Sub


    ''' <summary>
    ''' Picks the logo resource, scale divisor and reserved rows for the first matching user in this
    ''' ElseIf chain. The image is extracted to disk except when OutType is DOCX. Example: a branch
    ''' with scale 5 and +4 rows gives XlsFirstRow 8 and XlsRow 7. If no branch matches, the path is
    ''' empty and XlsRow is 3.
    ''' </summary>
    Private Sub Excel_DOCX_Logo_Parameters(ByRef File_Path As String, ByRef Scale_Factor As Single)
        File_Path = ""
        XlsFirstRow = 4
        If IsUser("ZENVORO") Then
            File_Path = "PELNEDOR.logo_medio.jpg"
            ' When OutType is DOCX, File_Path is left as the resource name and nothing is written to
            ' disk.
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 5
            XlsFirstRow += 4
        ElseIf IsUser("QUAVEVEL") Then
            File_Path = "PELNEDOR.logo.bmp"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 2
        ElseIf IsUser("MILAZO") Then
            File_Path = "PELNEDOR.HO_Logo_4c_rot.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 2
            XlsFirstRow += 2
        ElseIf IsUser("WELNOTIA") Then
            File_Path = "PELNEDOR.Logo_Welnotia_nr_4.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 2
        ElseIf IsUser("SYTANIX") Then
            File_Path = "PELNEDOR.MARCHIO_SYTANIX.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 12.5
            XlsFirstRow += 6
        ElseIf IsUser("MTA") Then
            File_Path = "PELNEDOR.MTA_logo.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 10
            XlsFirstRow += 2
        ElseIf IsUser("ZENROBEX") Then
            File_Path = "PELNEDOR.Logo_Zenrobex.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 2
        ElseIf IsUser("RENSALIO") Then
            File_Path = "PELNEDOR.Logo Rensalio Yatay.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 3
        ElseIf IsUser("CARRIER") Then
            File_Path = "PELNEDOR.Carrier_Standard_CMYK.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 6
            XlsFirstRow += 3
        ElseIf IsUser("CYBETEC") Then
            File_Path = "PELNEDOR.Logo_CYBETEC.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 5
            XlsFirstRow += 2
        ElseIf IsUser("GARREREL") Then
            File_Path = "PELNEDOR.LOGO_CATALOGO.JPG"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 2
        ElseIf IsUser("SYROTOR") Then
            File_Path = "PELNEDOR.Syrotor.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 2
        ElseIf IsUser("MELREMEX") Then
            File_Path = "PELNEDOR.LOGO_MELREMEX.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 4
            XlsFirstRow += 2
        ElseIf IsUser("GARRINIX") Then
            File_Path = "PELNEDOR.Logo_Obrevel.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 3
            XlsFirstRow += 2
        ElseIf IsUser("FAIR") Then
            File_Path = "PELNEDOR.ELTEDOR-logo FA Quadri noir.jpg"
            Scale_Factor = 8
            XlsFirstRow += 3
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
        ElseIf IsUser("JALRAREL") Then
            ' The secondary user decides which of two logos this user gets.
            If PROG_USER2 = "DRAVIRIA" Then
                File_Path = "PELNEDOR.logo DRAVIRIA.jpg"
            Else
                File_Path = "PELNEDOR.MarchioJALRAREL-1.jpg"
            End If
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 9.090909F
            XlsFirstRow += 4
        ElseIf IsUser("DRAVIRIA") Then
            File_Path = "PELNEDOR.logo DRAVIRIA.jpg"
            If OutType <> OUT_TYPE.DOCX Then
                Save_Bitmap(File_Path)
            End If
            Scale_Factor = 9.090909F
            XlsFirstRow += 4
        End If
        ' Set after every branch, so any caller's earlier row position is discarded.
        XlsRow = XlsFirstRow - 1
    End Sub

#End Region

    Private Sub PDF_RESET_ORIENTATION()
    End Sub


    ''' <summary>
    ''' Sets on-screen row colours with the same QualiFun mapping as the XLSX export, using red and
    ''' blue for the sheet's dark red and dark blue. An unmatched QualiFun leaves the colours at
    ''' their default value.
    ''' </summary>
    Private Sub SetColorsByFunction()
        Dim ColRed As Color
        Dim ColBlue As Color = Color.Blue
        ColRed = Color.Red

        Dim TopColor As Color
        If inp(ActualPos).QualiFun = 1 Then
            TopColor = ColRed
        End If
        If inp(ActualPos).QualiFun = 2 Then
            TopColor = ColBlue
        End If

        Dim BotColor As Color
        If inp(ActualPos).QualiFun = 3 Then
            TopColor = ColBlue
            BotColor = ColRed
        End If
        If inp(ActualPos).QualiFun = 4 Then
            TopColor = ColRed
            BotColor = ColBlue
        End If
        If inp(ActualPos).QualiFun = 5 Then
            TopColor = ColBlue
            BotColor = ColRed
        End If
        If inp(ActualPos).QualiFun = 6 Then
            TopColor = ColRed
            BotColor = ColBlue
        End If

        Dim RowColor As Color

        ' In paired mode, rows alternate between top and bottom colours. With NumOfRows 5, i takes
        ' 1, 3 and 5, so rows 0, 2 and 4 get the top colour and rows 1 and 3 the bottom colour;
        ' row 5 gets none, since 5 is not less than 5.
        If ByCouples Then
            For i = 1 To PUBLIC_DEFS.NumOfRows Step 2
                grd.Rows(i - 1).DefaultCellStyle.ForeColor = TopColor
                If i < PUBLIC_DEFS.NumOfRows Then
                    grd.Rows(i).DefaultCellStyle.ForeColor = BotColor
                End If
            Next
            Exit Sub
        End If

        ' Otherwise the first ymax grid rows take the top colour and every later row the bottom
        ' colour. With ymax 3, rows 0 to 2 are top.
        For i = 1 To grd.RowCount
            If i <= PUBLIC_DEFS.ymax Then
                RowColor = TopColor
            Else
                RowColor = BotColor
            End If
            grd.Rows(i - 1).DefaultCellStyle.ForeColor = RowColor
        Next
    End Sub


    ''' <summary>
    ''' Fills Col_Wid for each column. A zero hides the column, and XLSX_PRINT_TABLE drops any width
    ''' below 2. Later assignments override earlier ones, so order matters: Listino starts at 690
    ''' and can be zeroed by the no-prices flag, the user lists, the secondary user or the final
    ''' version flag.
    ''' </summary>
    Private Sub COLUMN_WIDS()
        If IsUser("LENNOX") And inp(ActualPos).ResaMax = -2 Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Selection) = 160
        Else
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Selection) = 0
        End If

        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.num) = 400
        If IsUser("SYTANIX") And inp(ActualPos).ResaMax = -2 Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.num) = 0
        End If
        If IsUser("QUAVEVEL") Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.num) = 0
        End If

        ' Base width is 1200, raised to 1400 for one fan family, then possibly replaced by the
        ' user-specific branches below.
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1200
        If IS_CRSL_ECM() Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1400
        End If

        If IsUser("MELREMEX") Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1800
        ElseIf IsUser("SYROTOR MILAZO") Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1400
            If IS_CVP() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1600
            End If
        ElseIf IsUser("WELNOTIA") Then
            If IS_CVP() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 2700
            ElseIf IS_CVP_ECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 2600
            ElseIf FanType = srs.SK Or FanType = srs.SKECM Or IS_SKJECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 3500
            End If
        ElseIf IsUser("CYBETEC") Then
            If IS_CCN_ECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1600
            ElseIf IS_CRC_ECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1400
            ElseIf IS_CRSO() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1600
            ElseIf IS_CRS_ECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1800
            End If
        ElseIf IsUser("RENSALIO OEM MTA") Then
            If FanType = srs.CVP_ECM Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1600
            End If
        ElseIf IsUser("SYTANIX") Then
            If FanType = srs.CFR Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1600
            End If
        ElseIf IsUser("FAIR") Then
            If FanType = srs.CFR Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1800
            ElseIf FanType = srs.SK Or FanType = srs.SKECM Or IS_SKJECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 2000
            ElseIf IS_CCN() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 2200
            ElseIf IS_CCN_ECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 2400
            Else
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Modello) = 1600
            End If
        End If

        ' The margin column is shown only when ResaMax is 0 and the selected speed range is not
        ' the one derived from performance.
        If inp(ActualPos).ResaMax = 0 Then
            If Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_VOLTS_From_Performance Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Marg) = 0
            Else
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Marg) = 750
            End If
        Else
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Marg) = 0
        End If

        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.AcquaTu) = 690
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Acquadm3s) = 750
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.AcquakPa) = 720
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Ariam3s) = 660
        ' This column is sized only when its index is positive, and the four in/out noise columns
        ' below likewise only when LWdBA_in has a positive index.
        If CalcGrid_Util.CCols.Ext_Press > 0 Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Ext_Press) = 500
        End If
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.TotaleW) = 720
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.SensibW) = 660
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.AirLeavingT) = 690
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.mgm3) = 0
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.LWdBA) = 540
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.LpdBA) = 540
        If CalcGrid_Util.CCols.LWdBA_in > 0 Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.LWdBA_in) = 440
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.LpdBA_in) = 440
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.LWdBA_out) = 440
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.LpdBA_out) = 440
        End If

        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Listino) = 690
        If PUBLIC_DEFS.WITHOUT_PRICES Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Listino) = 0
        End If
        If IsUser("SYROTOR DRAVIRIA CARRIER TALTAVIO ZENROBEX WELNOTIA ZENVORO SYTANIX ROVER QUAVEVEL FAIR GARRINIX MTA") Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Listino) = 0
        End If
        If PROG_USER2 = "DRAVIRIA" Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Listino) = 0
        End If

        ' Hidden by default. For one particular user it is 1300 when ResaMax is 0 and 1200
        ' otherwise.
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.DIMENSION) = 0
        If IsUser("CARRIER") Then
            If inp(ActualPos).ResaMax = 0 Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.DIMENSION) = 1300
            Else
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.DIMENSION) = 1200
            End If
        End If

        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Speed) = 650
        If FanType = srs.CRS_ECM Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Speed) = 750
        End If

        ' For one user, noise and throw columns get 360 each, with throw distance hidden again for
        ' two fan families. All other users have all three hidden.
        If IsUser("MELREMEX") Then
            If IS_CRC() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Speed) = 900
            End If
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.NoiseCriteria) = 360
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.NoiseRating) = 360
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.ThrowDistance) = 360
            If IS_CRC() Or IS_CRC_ECM() Then
                CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.ThrowDistance) = 0
            End If
        Else
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.NoiseCriteria) = 0
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.NoiseRating) = 0
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.ThrowDistance) = 0
        End If

        ' Runs near the end, so this flag overrides every earlier width for these three columns.
        If PUBLIC_DEFS.ATLAS_PROGRAM_VERSION Then
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.SensibW) = 0
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Listino) = 0
            CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.DIMENSION) = 0
        End If

        ' The motor power column is always hidden.
        CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.motorW) = 0
    End Sub

End Class

' Exports the calculation grid to a PDF, either saved or sent to a printer, and also holds several
' grid and button handlers. PDF_Cmd_OnClick picks the output file, then PDF2_EXPORT builds the
' document in order: orientation, fonts and the first page, the page size fields, the option text,
' the logo, the column widths, the table rows and the footnote. The methods share state held in
' fields: Page and Contents are the drawing target, PDF_Y is the vertical text cursor, and
' PDF2_PageWidth and PDF2_PageHeight are the page size. PDF2_PageWidth must be set before the logo
' and column widths are computed, and box must be sized before any row is drawn.
' Cmd_Trane_View_3Speeds_Click saves the position's selection globals, recalculates for the unit
' on the active row, shows a second grid, and then restores and recalculates.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Imaging
Imports PdfFileWriter
Imports System.Reflection

Partial Friend Class CalcGrid

    ''' <summary>
    ''' The page that text, the logo and the table draw on. PDF2_START_TABLE replaces it when a new
    ''' page is needed, and PDF2_Table_TableEndEvent takes over the table's last page.
    ''' </summary>
    Private Page As PdfPage
    Private ArialNormal As PdfFont
    Private ArialBold As PdfFont
    ''' <summary>
    ''' A4 sizes in inches. PDF2_EXPORT swaps them into the PDF2 fields for landscape, so landscape
    ''' gives a width of 11.69 and a height of 8.27.
    ''' </summary>
    Private A4_PageHeight As Double = 11.69 ' in INCH
    Private A4_PageWidth As Double = 8.27 ' in INCH
    Private PDF2_PageHeight As Double ' in INCH
    Private PDF2_PageWidth As Double ' in INCH
    Private PDF2_Landscape As Boolean
    ''' <summary>
    ''' WithEvents is needed so that PDF2_Table_TableEndEvent receives the table's end event.
    ''' </summary>
    Private WithEvents PDF2_Table As PdfTable
    ''' <summary>
    ''' Holds one text box per visible column for the current row, indexed by the compacted column
    ''' index. PDF2_EXPORT sizes it to LastTxtsPrint entries.
    ''' </summary>
    Private box() As PdfFileWriter.TextBox
    ''' <summary>
    ''' Vertical text cursor in inches, measured up from the page bottom. It starts half an inch
    ''' below the top, and each text line moves it down by one line spacing.
    ''' </summary>
    Private PDF_Y As Single
    Private PDF_X As Single

    ''' <summary>
    ''' A nonzero CLICKSTOP makes the handler return at once. The unit number of the active row is
    ''' read before the grid is refilled. With couples the row becomes 2*unit-1 (unit 3 gives row
    ''' 5), otherwise the row equals the unit number.
    ''' </summary>
    Private Sub GrupLinesByFunction_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If CLICKSTOP <> 0 Then Exit Sub
        Cursor = Cursors.WaitCursor
        HideSel()
        'RADIO BUTTON UNITS
        If GrupLinesByFunction.Checked Then
            ByCouples = False
        Else
            ByCouples = True
        End If
        Dim UnitNum As Double = Val(grd.Rows(GRow - 1).Cells(CCols.num).Value)
        If ByCouples Then
            GRow = CShort(UnitNum * 2 - 1)
        Else
            GRow = CShort(UnitNum)
        End If
        pRow = GRow
        SetInitialOrder()
        FillData()
        SetColorsByFunction()
        ' After the refill, sorting is reset to ascending on the num column. If another column was
        ' sorted before, its glyph and highlight are cleared, and the num cells of all NumOfRows
        ' rows get ColorSorted.
        nCol = CCols.num
        direction = 1
        grd_SortOrder = direction
        grd.Columns(nCol).HeaderCell.SortGlyphDirection = Windows.Forms.SortOrder.Ascending
        If oldColumn <> nCol Then
            grd.Columns(oldColumn).HeaderCell.SortGlyphDirection = System.Windows.Forms.SortOrder.None
            For i = 0 To PUBLIC_DEFS.NumOfRows - 1
                grd.Rows(i).Cells(oldColumn).Style.BackColor = Color.White
                grd.Rows(i).Cells(nCol).Style.BackColor = ColorSorted
            Next i
            grd.Columns(oldColumn).HeaderCell.Style.BackColor = grd.ColumnHeadersDefaultCellStyle.BackColor
            grd.Columns(nCol).HeaderCell.Style.BackColor = ColorSorted
        End If
        oldColumn = nCol
        ShowSel()
        grd.Select()
        grd.Focus()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' These click handlers only give focus back to the grid, so keyboard navigation stays in it.
    ''' </summary>
    Private Sub GrupLinesByModel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        grd.Select()
        grd.Focus()
    End Sub

    Private Sub ORIEN_LANDSCAPE_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        grd.Select()
        grd.Focus()
    End Sub

    Private Sub ORIEN_PORTRAIT_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        grd.Select()
        grd.Focus()
    End Sub

    Private Sub GrupLinesByFunction_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        grd.Select()
        grd.Focus()
    End Sub


    ''' <summary>
    ''' Every global changed below is saved first. If reading the active row throws, unit 1 is
    ''' selected.
    ''' </summary>
    Private Sub Cmd_Trane_View_3Speeds_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) 'STANDARD SPEED ONLY VERSION
        Dim SAVE_UnitIdx_YPrimFun, SAVE_CoilType, SAVE_Coil_Type, SAVE_mdIdx, SAVE_md, SAVE_ResaMax, SAVE_ResaMaxModel, SAVE_speed As Integer
        Dim SAVE_Selected_Speed_Range, SAVE_CoilOption, SAVE_ExtPressIdx As Integer
        Try
            inp(ActualPos).SelectedUnit = CShort(Val(grd.Rows(GRow - 1).Cells(CCols.num).Value))
        Catch ex As Exception
            inp(ActualPos).SelectedUnit = 1
        End Try
        Try
            'active row in the data grid
            SAVE_UnitIdx_YPrimFun = yPrimFun
            SAVE_CoilType = CoilType
            SAVE_Coil_Type = inp(ActualPos).CoilType
            SAVE_mdIdx = mdIdx
            SAVE_md = inp(ActualPos).mdIdx
            SAVE_ResaMax = inp(ActualPos).ResaMax
            SAVE_ResaMaxModel = inp(ActualPos).ResaMaxModel
            SAVE_speed = inp(ActualPos).speed
            SAVE_Selected_Speed_Range = Selected_Speed_Range
            SAVE_CoilOption = inp(ActualPos).CoilOption
            SAVE_ExtPressIdx = inp(ActualPos).ExtPressIdx


            ' Selection globals are set for the chosen unit: its coil type, its model index from
            ' the calculated values, and the standard speed only. CoilOption is the 1-based
            ' position of the coil type in ThisSizeCoilTypes. If none of the three matches,
            ' CoilOption keeps its current value.
            yPrimFun = inp(ActualPos).SelectedUnit
            CoilType = CoilTypeTab1(yPrimFun)
            AirFlowAtSelectionPoint = Values_From_Calc(yPrimFun).AirFlowReal 'contains the air flow selected for this selection point
            Adapt_Ext_Press_With_Air_Flow = True  'HIDDEN
            inp(ActualPos).CoilType = CoilType
            mdIdx = Values_From_Calc(yPrimFun).md
            inp(ActualPos).mdIdx = mdIdx
            inp(ActualPos).ResaMax = -1
            inp(ActualPos).ResaMaxModel = mdIdx
            inp(ActualPos).speed = InpPosSpeed_3Standard    'only standard speed
            Selected_Speed_Range = inp(ActualPos).speed
            If CoilType = ThisSizeCoilTypes(1) Then
                inp(ActualPos).CoilOption = 1
            ElseIf CoilType = ThisSizeCoilTypes(2) Then
                inp(ActualPos).CoilOption = 2
            ElseIf CoilType = ThisSizeCoilTypes(3) Then
                inp(ActualPos).CoilOption = 3
            End If
            ' The detail grid opens modally only when the calculation leaves no error message. It
            ' is disposed when it closes.
            Call ExeCalc()
            'TO FORCE KEEPING OF ACTIVE ROW
            If FANCOIL_SELECTION_ERROR_MESSAGE = "" Then
                Dim NEW_Calc_Grid_THREE_SPEEDS = New CalcGrid()
                NEW_Calc_Grid_THREE_SPEEDS.SHOW_DETAILS_3SPEEDS = True
                NEW_Calc_Grid_THREE_SPEEDS.ShowDialog()
                NEW_Calc_Grid_THREE_SPEEDS.Dispose()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The Finally block restores every saved value even after an exception. It then runs
            ' ExeCalc again with air-flow adaptation off, so the position's results match the
            ' restored choice.
            yPrimFun = SAVE_UnitIdx_YPrimFun
            CoilType = SAVE_CoilType
            inp(ActualPos).CoilType = SAVE_Coil_Type
            mdIdx = SAVE_mdIdx
            inp(ActualPos).mdIdx = SAVE_md
            inp(ActualPos).ResaMax = SAVE_ResaMax
            inp(ActualPos).ResaMaxModel = SAVE_ResaMaxModel
            inp(ActualPos).speed = SAVE_speed
            Selected_Speed_Range = SAVE_Selected_Speed_Range
            inp(ActualPos).CoilOption = SAVE_CoilOption
            inp(ActualPos).ExtPressIdx = SAVE_ExtPressIdx

            Adapt_Ext_Press_With_Air_Flow = False
            ' The results of the position are calculated again, for the choice kept at the close.
            Call ExeCalc()


            ClosingBy = 12
            SetReqNextStep(2, Me)
        End Try
    End Sub


    Private Sub PRINT_FOOT_NOTE()

        ' The footnote is written only for OutType FILE. The link line is added only when a
        ' certification message exists and this is not the ATLAS version.
        If OutType = OUT_TYPE.FILE Then
            ' Each footnote line is placed in the shared field a and written by PrintOneLin0. The
            ' blank first line separates the footnote from the text above it.
            a = ""
            PrintOneLin0()

            a = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
            PrintOneLin0()

            If Not ATLAS_PROGRAM_VERSION Then
                If Certif_Message_EUROVENT <> "" Then
                    a = Certif_Message_EUROVENT
                    PrintOneLin0()
                    a = "http://" & Certif_Link_EUROVENT
                    PrintOneLin0()
                End If
            End If


        End If
    End Sub

    Private Sub grd_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
        ' Data errors raised by the grid are swallowed, so a bad cell value does not throw out of
        ' the grid.
        e.ThrowException = False
    End Sub

    Private Sub Cmd_Diagram_Click(sender As Object, e As EventArgs)
        ' When DPW_CHART is set, no chart is shown.
        If DPW_CHART Then Exit Sub

        Dim diagram As New CalcGrid_Chart()
        ' PRINT_OPT_DATS runs with OutType LABEL after LABEL_OF_DIAGRAMS has been pointed at the
        ' chart's notes label and cleared.
        OutType = OUT_TYPE.LABEL
        LABEL_OF_DIAGRAMS = diagram.lbl_NOTES

        LABEL_OF_DIAGRAMS.Text = ""
        LABEL_OF_DIAGRAMS.Dock = System.Windows.Forms.DockStyle.Fill
        LABEL_OF_DIAGRAMS.TextAlign = ContentAlignment.BottomCenter

        PRINT_OPT_DATS()

        diagram.ShowDialog()
        diagram.Dispose()
        diagram = Nothing
    End Sub

    Private Sub PDF2_Set_Column_Widths()
        ' Col_Wid values are scaled so that they fill the page width less two half-inch margins.
        ' For example, portrait width 8.27 leaves 7.27; widths 2,1,1 become 3.635, 1.8175 and
        ' 1.8175.
        Dim Available_Width As Single = PDF2_PageWidth - 1.0
        Dim W As Single
        Dim Total_Reshaped_Widths As Single
        Dim Wid As Integer
        Total_Reshaped_Widths = 0
        For i = 1 To LastTxtsPrint
            Total_Reshaped_Widths += Col_Wid(i)
        Next
        Wid = 0
        For i = 1 To LastTxtsPrint
            W = Available_Width * Col_Wid(i) / Total_Reshaped_Widths
            ' PDF_ColumnWidth keeps one slot per text column, zeros included. PDF2_ColumnWidth
            ' keeps only the positive widths, so its indices are compacted and match the table's
            ' column indices.
            PDF_ColumnWidth(i) = W
            If W > 0 Then
                ReDim Preserve PDF2_ColumnWidth(Wid)
                PDF2_ColumnWidth(Wid) = W
                Wid += 1
            End If
        Next
    End Sub


    ''' <summary>
    ''' In header mode, each visible column's text is appended to the existing header cell value
    ''' with a space in front, so repeated calls stack text in the same header cells. In row mode,
    ''' the cells are filled and the row is drawn at once.
    ''' </summary>
    Private Sub PDF2_PrintOneLin(Is_Header As Boolean)
        Dim Color_of_Txt As Drawing.Color
        Dim Cell_Color As Drawing.Color
        Dim FontSize As Single
        Dim W As Integer
        Dim Row_Idx As Integer = PDF2_Table.RowNumber
        Dim DrawingStyle As DrawStyle
        Dim Font As PdfFont = ArialBold
        DrawingStyle = DrawStyle.Normal


        ' Text is dark blue when Fun is 2 and dark red otherwise.
        If Fun = 2 Then
            Color_of_Txt = Drawing.Color.DarkBlue
        Else
            Color_of_Txt = Drawing.Color.DarkRed
        End If

        FontSize = 10

        If Is_Header Then
            W = 0
            For i As Short = 1 To LastTxtsPrint
                If PDF_ColumnWidth(i) > 0.01 Then
                    PDF2_Table.Header(W).Value = PDF2_Table.Header(W).Value + " " + TextAtCol(i)
                    W += 1
                End If

            Next
        Else

            W = 0
            For i As Short = 1 To LastTxtsPrint
                If PDF_ColumnWidth(i) > 0.01 Then

                    ' Rows alternate by table row number: even rows are white and odd rows are
                    ' gainsboro.
                    If (Row_Idx Mod 2) = 0 Then Cell_Color = System.Drawing.Color.White Else Cell_Color = System.Drawing.Color.Gainsboro

                    PDF2_Table.Cell(W).Style.BackgroundColor = Cell_Color

                    box(W) = PDF2_Table.Cell(W).CreateTextBox()
                    Dim TXT As String = Trim(TextAtCol(i))
                    ' A blank cell gets a single space, so each visible column still receives a
                    ' text box with some text.
                    If TXT = "" Then TXT = " "
                    box(W).AddText(Font, FontSize, DrawingStyle, Color_of_Txt, TXT)
                    W += 1
                End If
            Next


            PDF2_Table.DrawRow(False)
        End If
    End Sub ' OF PDF2_PrintOneLin


    Private Sub PDF2_EXPORT()

        OutType = OUT_TYPE.PDF2
        Dim P As Drawing.Printing.PrintDocument
        P = New Drawing.Printing.PrintDocument()

        ' When printing, the orientation follows the default printer's page setting, if a printer
        ' is installed, rather than the user's choice. DoEvents lets the radio buttons update
        ' before they are read below.
        If PDFVIEW = PDF_VIEW.PRINT Then
            ' This single-line If is nested: the landscape check runs only when the printer
            ' settings are valid. Without a valid printer, the radio buttons stay as the user set
            ' them.
            If P.PrinterSettings.IsValid Then If P.DefaultPageSettings.Landscape Then ORIEN_LANDSCAPE.Checked = True Else ORIEN_PORTRAIT.Checked = True
            System.Windows.Forms.Application.DoEvents()
        End If


        PDF2_Landscape = False
        If ORIEN_LANDSCAPE.Checked Then PDF2_Landscape = True

        ' The document uses A4 in inches and is written to ProjArchiv.
        Document = New PdfDocument(PaperType.A4, PDF2_Landscape, UnitOfMeasure.Inch, ProjArchiv)

        Dim docInfo As PdfInfo = PdfInfo.CreatePdfInfo(Document)
        docInfo.Title(PROGRAM_VERSION_TO_PRINTER)
        docInfo.Author("A.M.")
        docInfo.Subject(PROG_USER)

        Dim FN As String
        FN = "Arial"

        ArialNormal = PdfFont.CreatePdfFont(Document, FN, Drawing.FontStyle.Regular, True)
        ArialBold = PdfFont.CreatePdfFont(Document, FN, Drawing.FontStyle.Bold, True)

        Page = New PdfPage(Document)
        'Create the content on the page.
        Contents = New PdfContents(Page)

        If PDF2_Landscape Then
            PDF2_PageHeight = A4_PageWidth ' 11.6929 Inchs
            PDF2_PageWidth = A4_PageHeight
        Else
            PDF2_PageHeight = A4_PageHeight ' 11.6929 Inchs
            PDF2_PageWidth = A4_PageWidth
        End If
        ' Text starts half an inch from the top and left edges.
        PDF_Y = PDF2_PageHeight - 0.5
        PDF_X = 0.5

        ' The option data is printed with OutType PDF2, which was set at the start, and moves
        ' PDF_Y down the page.
        PRINT_OPT_DATS()

        ' The logo is placed from the page width and height, so it must come after the page size
        ' fields are set.
        PDF2_Insert_Image()

        Def_Widths_of_Strings_in_Columns()
        PDF2_Set_Column_Widths()
        ' box must hold one entry per visible column before the first row is drawn. LastTxtsPrint
        ' entries cover even the case where all columns are visible.
        ReDim box(0 To LastTxtsPrint - 1)
        PDF2_START_TABLE()
        PRINT_TABLE_VALUES()
        ' Table_Closed is set before Close. This lets PDF2_Table_TableEndEvent draw the final
        ' out-of-scope note instead of the footnote.
        Table_Closed = True
        PDF2_Table.Close()

        PDF2_Print_Foot_Note()
        ' The file is written only after the table and the footnote are complete.
        Document.CreateFile()

        If PDFVIEW = PDF_VIEW.SAVE_AND_VIEW Then
            OPEN_APPLICATION_TO_SHOW_FILE("pdf")
        End If

        If PDFVIEW = PDF_VIEW.PRINT Then
            ' In print mode the fixed file named in PDF_Cmd_OnClick is passed as the argument to
            ' lp.
            Dim objPsi = New ProcessStartInfo()
            objPsi.UseShellExecute = False
            objPsi.Arguments = FileArgument(ProjArchiv)

            objPsi.WindowStyle = ProcessWindowStyle.Hidden
            objPsi.FileName = "lp"
            objPsi.CreateNoWindow = True
            Dim objProcess = New System.Diagnostics.Process
            objProcess.StartInfo = objPsi
            objProcess.Start()
            ' The print command lp hands the file to the printer. The wait is at most 20
            ' tries of one second, after which the process is killed.
            For Tentm = 1 To 20
                If objProcess.WaitForExit(1000) = True OrElse objProcess.HasExited Then Exit For
            Next
            If objProcess.HasExited = False Then
                objProcess.Kill()
            Else
                objProcess.Close()
            End If
        End If

    End Sub ' of PDF2_EXPORT


    ''' <summary>
    ''' The logo resource and its width pc, as a percent of the page width (default 25), are chosen
    ''' by user. The JALRAREL branch picks the DRAVIRIA logo when PROG_USER2 says so.
    ''' </summary>
    Private Sub PDF2_Insert_Image()

        Dim uiImage As System.Drawing.Bitmap = Nothing
        Dim pc As Integer = 25
        a = ""


        Dim oPdfImg As PdfFileWriter.PdfImage
        Dim pci As PdfFileWriter.PdfImageControl

        If IsUser("ZENVORO") Then
            a = "PELNEDOR.logo_medio.jpg"
            pc = 20
        ElseIf IsUser("QUAVEVEL") Then
            a = "PELNEDOR.logo.bmp"
        ElseIf IsUser("RENSALIO") Then
            a = "PELNEDOR.Logo Rensalio Yatay.jpg"
        ElseIf IsUser("CARRIER") Then
            a = "PELNEDOR.Carrier_Standard_CMYK.jpg"
            pc = 15
        ElseIf IsUser("MILAZO") Then
            a = "PELNEDOR.HO_Logo_4c_rot.jpg"
            pc = 15
        ElseIf IsUser("WELNOTIA") Then
            a = "PELNEDOR.Logo_Welnotia_nr_4.jpg"
        ElseIf IsUser("SYTANIX") Then
            a = "PELNEDOR.MARCHIO_SYTANIX.jpg"
        ElseIf IsUser("CYRODOR") Then
            a = "PELNEDOR.CYRODOR_logo.jpg"
        ElseIf IsUser("ZENROBEX") Then
            a = "PELNEDOR.Logo_Zenrobex.jpg"
        ElseIf IsUser("GARREREL") Then
            a = "PELNEDOR.LOGO_CATALOGO.JPG"
        ElseIf IsUser("CYBETEC") Then
            a = "PELNEDOR.Logo_CYBETEC.jpg"
            pc = 15
        ElseIf IsUser("SYROTOR") Then
            a = "PELNEDOR.Syrotor.jpg"
            If ORIEN_LANDSCAPE.Checked Then pc = 15 Else pc = 25
        ElseIf IsUser("MELREMEX") Then
            a = "PELNEDOR.LOGO_MELREMEX.jpg"
        ElseIf IsUser("GARRINIX") Then
            a = "PELNEDOR.Logo_Obrevel.jpg"
        ElseIf IsUser("FAIR") Then
            a = "PELNEDOR.ELTEDOR-logo FA Quadri noir.jpg"
        ElseIf IsUser("JALRAREL") Then
            If PROG_USER2 = "DRAVIRIA" Then
                a = "PELNEDOR.logo DRAVIRIA.jpg"
            Else
                a = "PELNEDOR.MarchioJALRAREL-1.jpg"
            End If

        ElseIf IsUser("DRAVIRIA") Then
            a = "PELNEDOR.logo DRAVIRIA.jpg"
        End If

        ' Logos are embedded resources named with the PELNEDOR. prefix. With no matching user, or
        ' a missing resource, no logo is drawn and no error is raised.
        If a.Contains("PELNEDOR.") Then
            Dim stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(a)
            If stream Is Nothing Then Exit Sub
            ' Get the bitmap stored in the stream
            uiImage = New Bitmap(stream)
        Else
            If uiImage IsNot Nothing Then
            Else

                If a = "" Then Exit Sub
                If Dir(a) = "" Then Exit Sub
                uiImage = New Bitmap(a)
            End If
        End If


        ' The height follows the image's height/width ratio. The logo sits in the top-right corner
        ' with half-inch margins. For example, portrait width 8.27 and pc 25 give a width of
        ' 2.0675; a ratio of 0.25 gives a height of 0.517, X = 5.7025 and Y ≈ 10.673.
        Dim ImageAspectRatio As Single = CSng(uiImage.Height / uiImage.Width)

        pci = New PdfFileWriter.PdfImageControl
        ' ImageQuality is the compression quality used for the embedded image.
        pci.ImageQuality = 75

        oPdfImg = New PdfFileWriter.PdfImage(Document, uiImage, pci)

        Dim im_w As Single
        Dim im_H As Single
        Dim im_X, im_Y As Single
        im_w = PDF2_PageWidth * pc * 0.01
        im_H = im_w * ImageAspectRatio

        im_X = PDF2_PageWidth - im_w - 0.5
        im_Y = PDF2_PageHeight - im_H - 0.5
        Contents.DrawImage(oPdfImg, im_X, im_Y, im_w, im_H)
        uiImage.Dispose()
    End Sub

    Private Sub PDF2_START_TABLE()
        ' The table begins a quarter inch below the text cursor. If that is under 2 inches from
        ' the bottom, the footnote goes on the current page and the table starts at the top of a
        ' new page. Otherwise it continues on the last page.
        Dim Next_line_Y_POS As Single = PDF_Y - 0.25
        Dim TopOfPage As Single = PDF2_PageHeight - 0.6
        If Next_line_Y_POS < 2 Then
            PDF2_PRINT_FOOT_NOTE()
            Next_line_Y_POS = TopOfPage
            Page = New PdfPage(Document)
            'Create the content on the page.
            Contents = New PdfContents(Page)
        Else
            Page = Document.GetPage(Document.PageCount - 1)
            Contents = Page.GetCurrentContents()

        End If


        ' The table's own default font is Arial Bold at 11 points. The header and cell styles
        ' below set it to 10.
        PDF2_Table = New PdfTable(Page, Contents, ArialBold, 11)


        ' Each cell has a 0.02-inch margin inside its borders.
        Dim Mrg As New PdfRectangle(0.02, 0.02)
        Dim TopMargin As Single = 0.8
        ' The bottom limit of the table area is 0.8 inch, or 1.4 for one user. This leaves room
        ' for the footnote. The top of each continuation page is 0.6 inch below the page top.
        If IsUser("CARRIER") Then TopMargin = 1.4
        PDF2_Table.TableArea = New PdfRectangle(0.5, TopMargin, PDF2_PageWidth - 0.5, TopOfPage)
        PDF2_Table.RowTopPosition = Next_line_Y_POS

        PDF2_Table.CommitToPdfFile = True
        'Commit the table content to disk after every row.
        PDF2_Table.CommitGCCollectFreq = 1
        'Set the column widths.
        PDF2_Table.SetColumnWidth(PDF2_ColumnWidth)

        'Header on each page, default is false.
        PDF2_Table.HeaderOnEachPage = True

        'The default table style for all cells in the header row.
        PDF2_Table.DefaultHeaderStyle.MultiLineText = True
        PDF2_Table.DefaultHeaderStyle.Alignment = ContentAlignment.MiddleCenter
        PDF2_Table.DefaultHeaderStyle.TextBoxTextJustify = TextBoxJustify.Center
        PDF2_Table.DefaultHeaderStyle.BackgroundColor = Drawing.Color.Bisque
        PDF2_Table.DefaultHeaderStyle.Margin = Mrg
        PDF2_Table.DefaultHeaderStyle.ForegroundColor = Drawing.Color.Blue
        PDF2_Table.DefaultHeaderStyle.Font = ArialBold
        PDF2_Table.DefaultHeaderStyle.FontSize = 10
        PDF2_Table.DefaultHeaderStyle.TextDrawStyle = DrawStyle.Normal


        'The default table style for all cells in the non-header row.
        PDF2_Table.DefaultCellStyle.Margin = Mrg
        PDF2_Table.DefaultCellStyle.MultiLineText = True
        PDF2_Table.DefaultCellStyle.Alignment = ContentAlignment.MiddleCenter
        PDF2_Table.DefaultCellStyle.TextBoxTextJustify = TextBoxJustify.Center

        PDF2_Table.DefaultCellStyle.Font = ArialBold
        PDF2_Table.DefaultCellStyle.FontSize = 10
        PDF2_Table.DefaultCellStyle.TextDrawStyle = DrawStyle.Normal

    End Sub
    Private Sub PDF2_Print_TEXT(a As String)
        'write texts at the beginning starting from the upper left corner
        Dim FontSize As Single = 10

        ' With tabs on, text before the first colon is drawn left-aligned as a label, and text
        ' after it is right-aligned ending 5 inches right of PDF_X. Double spaces in the label are
        ' collapsed in up to 10 passes. For example, "Air  flow   : 500" gives "Air flow" and
        ' "500".
        If PDF2_USE_TABS And a.Contains(":") Then
            Dim LnBeforeDots As Integer = a.IndexOf(":")
            Dim Remainder As String = Trim(a.Substring(0, LnBeforeDots))
            For NumOfTries = 1 To 10
                If Not Remainder.Contains("  ") Then Exit For
                Remainder = Remainder.Replace("  ", " ")
            Next
            Dim Values As String = Trim(a.Substring(LnBeforeDots + 1))
            Contents.DrawText(ArialBold, FontSize, PDF_X, PDF_Y, TextJustify.Left, DrawStyle.Normal, Drawing.Color.DarkBlue, Remainder)
            Contents.DrawText(ArialBold, FontSize, PDF_X + 5, PDF_Y, TextJustify.Right, DrawStyle.Normal, Drawing.Color.DarkBlue, Values)
        Else
            'Change the Y position and print one line
            Contents.DrawText(ArialBold, FontSize, PDF_X, PDF_Y, TextJustify.Left, DrawStyle.Normal, Drawing.Color.DarkBlue, a)
        End If


        ' Every call moves the cursor down one 10-point line, whether one or two texts were drawn.
        PDF_Y = PDF_Y - ArialBold.LineSpacing(FontSize)
    End Sub


    Private Sub PDF_Cmd_OnClick()

        DisableExports()
        ' These flags mark the coming export as a PDF rather than a text file.
        File_Is_for_Save_TEXTS = 0
        File_Is_for_Save_PDF = -1
        SetPseudoColWidths()

        If PDFVIEW = PDF_VIEW.PRINT Then
            ' In print mode the file is always PROVA.PDF in the current directory, and no dialog
            ' is shown.
            ProjArchiv = CurDir() + "\" + "PROVA.PDF"
        Else
            SelectExportFile("(*.pdf)|*.pdf")
        End If

        ' If the key code is 10 after the file choice, no export runs and the code is set to 4.
        ' Exports are re-enabled in both cases.
        If Parm.PressedKey = 10 Then
            Parm.PressedKey = 4
        Else
            PDF2_EXPORT()
        End If


        EnableExports()

    End Sub

    Private Sub PDF2_Table_TableEndEvent(ByVal Table As PdfTable, ByVal TableEndPos As Double) Handles PDF2_Table.TableEndEvent
        ' The table may have added pages, so later drawing takes over the table's own page and
        ' contents. The text cursor goes half an inch below the table end.
        Contents = Table.Contents
        Page = Table.Page
        PDF_Y = TableEndPos - 0.5
        Dim FontSize As Single = 10
        Dim PDFX As Single = Table.TableArea.Left
        Dim Text_Y As Single = TableEndPos - ArialBold.LineSpacing(FontSize)

        ' While Table_Closed is False, only the footnote is drawn for this page.
        If Table_Closed = False Then
            PDF2_PRINT_FOOT_NOTE()
            Exit Sub
        End If
        ' After the final close, the out-of-scope text goes one line below the table end, at the
        ' table's left edge, when the out-of-scope flag is set.
        If out_of_scope_of_Eurovent Then
            Contents.DrawText(ArialBold, FontSize, PDFX, Text_Y, TextJustify.Left, DrawStyle.Normal, System.Drawing.Color.Black, out_of_scope_text)
        End If

    End Sub

End Class

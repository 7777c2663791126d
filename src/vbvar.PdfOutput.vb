Imports PdfFileWriter
Imports System.IO
Imports System.Drawing.Color
Imports PELNEDOR.Utils

Partial Module vbvar

   Private WithEvents PDF2_Table As PdfFileWriter.PdfTable

    ''' <summary>The height of the next line on the PDF page, in inches from the bottom edge.</summary>
    Private Property PDF_Y As Single
        Get
            Return x_PDF_Y
        End Get
        Set(value As Single)
            x_PDF_Y = value
        End Set
    End Property

    ''' <summary>
    ''' Ends the page: its foot note, then a new page with the page header, under which the text
    ''' goes on.
    ''' </summary>
    Private Sub PDF2_PAGE_BREAK()
        PDF2_PRINT_FOOT_NOTE()
        Page = New PdfPage(Document)
        PDF_Page_Num += 1S
        Contents = New PdfContents(Page)
        PDF2_PAGE_HEADER()
    End Sub

    ''' <summary>
    ''' Draws the text box built so far under the text already on the page, down to 1 inch above
    ''' the bottom edge; the lines left go on in the right-hand column (two-column text) or at the
    ''' top of a new page. The box is then cleared, so the next text starts a new one.
    ''' </summary>
    Private Sub PDF2_Commit_TextBox()
        If IsNothing(box2) Then Exit Sub
        Dim columnWidth As Double = (PDF2_PageWidth - 1.2 - PDF2_CentralGap) * 0.5
        Dim lineNo As Integer = 0
        Dim column As Integer = 0
        Dim top As Double = PDF_Y
        Dim lowest As Double = PDF_Y
        Do While lineNo < box2.LineCount
            Dim y As Double = top
            lineNo = Contents.DrawText(LeftPrintPos + column * (columnWidth + PDF2_CentralGap), y, 1, lineNo, box2)
            lowest = Math.Min(lowest, y)
            If lineNo >= box2.LineCount Then Exit Do
            If PDF2_2COLUMNS_TEXT And column = 0 Then
                column = 1
            Else
                PDF2_PAGE_BREAK()
                column = 0
                top = PDF_Y
                lowest = PDF_Y
            End If
        Loop
        PDF_Y = CSng(lowest)
        box2 = Nothing
    End Sub

    ''' <summary>
    ''' The price table of the position, as DOCX_PrtPrez writes it: the title across the columns,
    ''' the column headings from three template lines, the unit row, one row per selected accessory
    ''' and the totals, in the columns the gross and net flags keep (all six, gross only 1-4, net
    ''' only 1, 3 and 6).
    ''' </summary>
    Private Sub PDF2_PrtPrez()
        Dim keep As New List(Of Integer)
        For c As Integer = 1 To 6
            If (InOff.StampoPrezNet And InOff.StampoPrezGross) <> 0 Then
                keep.Add(c)
            ElseIf InOff.StampoPrezGross <> 0 Then
                If c <= 4 Then keep.Add(c)
            ElseIf InOff.StampoPrezNet <> 0 Then
                If c <> 2 And c <> 4 And c <> 5 Then keep.Add(c)
            Else
                keep.Add(c)
            End If
        Next
        Dim allWidths() As Single = {50, 10, 6, 12, 10, 12}
        PDF2_SET_TABLE_COLUMNS(keep.Select(Function(c) allWidths(c - 1)).ToArray(), keep.Select(Function(c) If(c = 1, -1, 1)).ToArray())
        ' Sends the cells of columns 1 to 6 that are kept as one table row.
        Dim drawRow = Sub(cells() As String)
                          For k As Integer = 0 To keep.Count - 1
                              PDF2_Table.Cell(k).Value = cells(keep(k) - 1)
                          Next
                          PDF2_Table_Draw_Row()
                      End Sub
        Const S2 As String = "0.00"

        Wtabelle2.FrameParm(33)
        F = Wtabelle2.FramLin() + " " + Valuta
        Dim NetTitle As String = Wtabelle2.FramLin() + " " + Valuta
        If InOff.StampoPrezNet <> 0 Then F = NetTitle
        F = F.Replace("\", "").Replace("!", "")

        PDF2_SECTION_TYPE = PDF2_SECTION.Table_Box_AddText
        TableAreaRight = PDF2_PageWidth - 0.6
        PDF2_Create_TABLE()
        PDF2_Table.Header(0).Value = F
        PDF2_start_col = 0
        PDF2_end_col = keep.Count - 1
        PDF2_MERGE_text = F

        ' The headings: a field ending in "-" runs on into the next line's field.
        Dim headings(5) As String
        For Rig As Integer = 1 To 3
            F = Wtabelle2.FramLin()
            If Rig = 3 Then F = REPLACE_CURRENCY_SYMBOLS(F)
            Dim Split_F() As String = Split(F, "@")
            For c As Integer = 2 To 6
                Dim txt As String = Trim(Split_F(c - 1))
                If txt.EndsWith("-") Then
                    headings(c - 1) &= txt.Substring(0, txt.Length - 1)
                ElseIf txt <> "" Then
                    headings(c - 1) &= txt & If(Rig < 3, vbCr, "")
                End If
            Next
        Next
        PDF2_FONT = ArialBold
        drawRow(headings.Select(Function(h) Trim(h & "").TrimEnd(CChar(vbCr))).ToArray())
        PDF2_FONT = ArialNormal

        Dim S, Pcs, Tot, TotNet As Single
        If AccesoriesSelection Then
            PREZ_TOT_LIST = 0
            PREZ_TOT_NET = 0
        Else
            F = MODEL_NAME_TO_PREZ()
            GiveModelPrice()
            If IsUser("JALRAREL MELREMEX") = False Then F = F & " (" & CodiceMagaz & ")"
            S = ValToPrint
            Pcs = NumUnit
            Tot = S * Pcs
            TotNet = SetDecimals(Tot * Sconto)
            PREZ_TOT_LIST = Tot
            PREZ_TOT_NET = TotNet
            drawRow({F, Format(S, S2), Format(Pcs, "0"), Format(Tot, S2), Format(100 - (Sconto * 100), S2), Format(TotNet, S2)})
        End If

        Dim imax As Short = GET_Num_Acc()
        For CodAcc = 1 To imax
            Dim Accepted As Boolean = IsAccSelected(CodAcc)
            If IS_NEW_ACC() Then
                AcsryRecNum = CodAcc + 2
            ElseIf IsUser("GARRINIX") Then
                AcsryRecNum = AcsoryRecno(CodAcc)
                Accepted = True
            Else
                AcsryRecNum = CodAcc
            End If
            If Accepted Then
                ValToPrint = AcsrPrice(CodAcc)
                If IS_MTL() = False AndAlso (IS_CCN() Or IS_CCN_ECM()) = False Then ValToPrint = ValToPrint * FattPrezzo
                ValToPrint = Set_CHANGE(ValToPrint)
                ValToPrint = SetDecimals(ValToPrint)
                GetFileAcsry()
                F = accNam(2)
                S = ValToPrint
                Pcs = Give_Acc_Pieces(CodAcc)
                Tot = S * Pcs
                TotNet = SetDecimals(Tot * Sconto)
                PREZ_TOT_LIST += Tot
                PREZ_TOT_NET += TotNet
                drawRow({F, Format(S, S2), Format(Pcs, "0"), Format(Tot, S2), Format(100 - (Sconto * 100), S2), Format(TotNet, S2)})
            End If
        Next

        F = Wtabelle2.FramLin()
        PDF2_FONT = ArialBold
        drawRow({F, "", "", Format(PREZ_TOT_LIST, S2), "", Format(PREZ_TOT_NET, S2)})
        PDF2_FONT = ArialNormal

        Table_Closed = True
        PDF2_Table.Close()
        PDF2_Table = Nothing
    End Sub

    ''' <summary>
    ''' The technical data of the position (DatiTec_Rows) as a table: the title across the columns,
    ''' one column per speed, the selected one in bold when all speeds are shown, the dimensions and
    ''' connections across the speed columns and the note under the table.
    ''' </summary>
    Private Sub PDF2_PrintDatiTec()
        Dim title As String = "", note As String = ""
        Dim rows As List(Of String()) = DatiTec_Rows(title, note)
        Dim n As Integer = rows(0).Length - 1
        Dim widths(n) As Single
        Dim aligns(n) As Integer
        widths(0) = 40
        aligns(0) = PDF_TAB_ALIGN.Left
        For k As Integer = 1 To n
            widths(k) = 10
        Next
        PDF2_SET_TABLE_COLUMNS(widths, aligns)
        TableAreaRight = PDF2_PageWidth - If(n <= 3, 2, 0.6)
        PDF2_SECTION_TYPE = PDF2_SECTION.Table_Box_AddText
        PDF2_TABLE_CENTER_PAGE_WIDTH = True
        PDF2_Create_TABLE()
        If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then COLUMN_SELECTED = SELECTED_COLUMN - FIRST_POS_OF_SPEEDS_SAVED + 1
        PDF2_TABLE_BOTTOM_NOTE = Trim(note)
        PDF2_Table.Header(0).Value = title
        PDF2_start_col = 0
        PDF2_end_col = n
        PDF2_MERGE_text = title
        Dim textRows As Integer = 0
        For Each r As String() In rows
            ' A label with one text: the text goes across the speed columns, merged when the
            ' page ends.
            If r.Length = 2 And n > 1 Then
                textRows += 1
                If textRows = 1 Then DIMENSIONS_row = PDF2_Table.RowNumber + 1 : PDF2_DIMENSION_text = r(1)
                If textRows = 2 Then CONNECTION_row = PDF2_Table.RowNumber + 1 : PDF2_CONNECTION_text = r(1)
                If textRows = 3 Then CONNECTION2_row = PDF2_Table.RowNumber + 1 : PDF2_CONNECTION2_text = r(1)
            End If
            For c As Integer = 0 To Math.Min(n, UBound(r))
                PDF2_Table.Cell(c).Value = r(c)
            Next
            PDF2_Table_Draw_Row()
        Next
        Table_Closed = True
        PDF2_Table.Close()
        PDF2_Table = Nothing
    End Sub

    Private Sub PDF2_Create_TABLE()
    Dim cl As Short, Cols As Integer
    Cols = PDF_X_TABS.GetUpperBound(0)
    ReDim CalcGrid_Util.PDF2_ColumnWidth(Cols)
    For cl = 0 To Cols
      CalcGrid_Util.PDF2_ColumnWidth(cl) = PDF_X_TABS(cl)
    Next

    ' Bold column and foot note apply only to the table being created.
    COLUMN_SELECTED = -1
    PDF2_TABLE_BOTTOM_NOTE = ""

    Dim Row_Start_y, Row_End_m As Single
    Row_Start_y = PDF_Y - 0.25
    ' Top of the table area on following pages, just under the page header. With a line spacing of
    ' 0.16 on a height of 11.69 it is 11.69 - 0.6 - 0.24 = 10.85.
    Row_End_m = PDF2_PageHeight - 0.6 - PDF2_FONT.LineSpacing(PDF2_FONT_SIZE) * 1.505 '2 parametro e' lo spazio occupato dalle note a piede pagina, 1.505 e' un fattore che da il miglior risultato
    ' Less than 2 inches left above the bottom: the table starts on a new page at Row_End_m.
    If Row_Start_y < 2 Then
      Row_Start_y = Row_End_m
      PDF2_PAGE_BREAK()
    Else
      ' Otherwise the table continues on the last page, after the text already drawn there.
      Page = Document.GetPage(Document.PageCount - 1)
      Contents = Page.GetCurrentContents()
    End If

    Dim Margin As PdfRectangle = New PdfRectangle(0.02, 0.02)
    Table_Rows_In_Previous_pages = 0
    PDF2_start_col = -1
    PDF2_end_col = -1
    PDF2_MERGE_text = ""
    DIMENSIONS_row = -1
    CONNECTION_row = -1
    CONNECTION2_row = -1
    PDF2_Table = New PdfFileWriter.PdfTable(Page, Contents, ArialBold, 11)
    Dim LeftPrintPos_Table As Single = LeftPrintPos
    ' One-shot centring: the width is kept and shifted, e.g. width 6 on a page 8.27 wide gives
    ' left 1.135 and right 7.135. TableAreaRight stays changed afterwards.
    If PDF2_TABLE_CENTER_PAGE_WIDTH Then
      Dim width As Single = TableAreaRight - LeftPrintPos_Table
      TableAreaRight = CSng(PDF2_PageWidth / 2 + width / 2)
      LeftPrintPos_Table = CSng(PDF2_PageWidth / 2 - width / 2)
      PDF2_TABLE_CENTER_PAGE_WIDTH = False
    End If
    PDF2_Table.TableArea = New PdfFileWriter.PdfRectangle(LeftPrintPos_Table, 1, TableAreaRight, Row_End_m)
    PDF2_Table.RowTopPosition = Row_Start_y
    PDF2_Table.CommitToPdfFile = True
    PDF2_Table.CommitGCCollectFreq = 1
    PDF2_Table.SetColumnWidth(CalcGrid_Util.PDF2_ColumnWidth)
    ' Repeating the header on each page is what raises TableStartEvent, where the page header is
    ' drawn.
    PDF2_Table.HeaderOnEachPage = True

    PDF2_Table.DefaultHeaderStyle.MultiLineText = True
    PDF2_Table.DefaultHeaderStyle.Alignment = System.Drawing.ContentAlignment.MiddleLeft
    PDF2_Table.DefaultHeaderStyle.TextBoxTextJustify = PdfFileWriter.TextBoxJustify.Left
    PDF2_Table.DefaultHeaderStyle.BackgroundColor = Bisque
    PDF2_Table.DefaultHeaderStyle.Margin = Margin
    PDF2_Table.DefaultHeaderStyle.ForegroundColor = Blue
    PDF2_Table.DefaultHeaderStyle.Font = ArialBold
    PDF2_Table.DefaultHeaderStyle.FontSize = 10
    PDF2_Table.DefaultHeaderStyle.TextDrawStyle = PdfFileWriter.DrawStyle.Normal

    PDF2_Table.DefaultCellStyle.Margin = Margin
    PDF2_Table.DefaultCellStyle.MultiLineText = True
    PDF2_Table.DefaultCellStyle.Alignment = ContentAlignment.MiddleRight
    PDF2_Table.DefaultCellStyle.TextBoxTextJustify = PdfFileWriter.TextBoxJustify.Right
    PDF2_Table.DefaultCellStyle.Font = ArialNormal
    PDF2_Table.DefaultCellStyle.FontSize = 10
    PDF2_Table.DefaultCellStyle.TextDrawStyle = PdfFileWriter.DrawStyle.Normal
    PDF2_Table.DefaultCellStyle.RaiseCustomDrawCellEvent = False
  End Sub

  Private Sub PDF2_Table_Draw_Row()
    With PDF2_Table
      Dim rn As Integer = .RowNumber
      Dim font As PdfFileWriter.PdfFont
      Dim TableCell As PdfFileWriter.PdfTableCell
      Dim cl As Integer
      For cl = 0 To .Columns - 1
        TableCell = .Cell(cl)
        Dim background As System.Drawing.Color
        ' Even rows white, odd rows grey. PDF2_Merge_Cells must keep its fill in step with this
        ' striping.
        If rn Mod 2 = 0 Then
          background = White
        Else
          background = Gainsboro
        End If
        If cl = COLUMN_SELECTED Then
          font = ArialBold
        Else
          font = PDF2_FONT
        End If
        Dim justify As PdfFileWriter.TextBoxJustify
        Dim align As System.Drawing.ContentAlignment
        ' PDF_TABS_ALIGN needs an entry for every column: -1 left, 1 right, anything else centred.
        If PDF_TABS_ALIGN(cl) = PDF_TAB_ALIGN.Left Then 'sx
          align = ContentAlignment.MiddleLeft
          justify = PdfFileWriter.TextBoxJustify.Left
        ElseIf PDF_TABS_ALIGN(cl) = PDF_TAB_ALIGN.Right Then 'dx
          align = ContentAlignment.MiddleRight
          justify = PdfFileWriter.TextBoxJustify.Right
        Else 'center
          align = ContentAlignment.MiddleCenter
          justify = PdfFileWriter.TextBoxJustify.Center
        End If
        ' The default style is changed before the cell takes its style, so font, colour and size
        ' must be set first. Justification and alignment then go on the cell's own style.
        .DefaultCellStyle.Font = font
        .DefaultCellStyle.BackgroundColor = background
        .DefaultCellStyle.ForegroundColor = Black
        .DefaultCellStyle.FontSize = PDF2_FONT_SIZE
        TableCell.Style = .CellStyle
        TableCell.Style.TextBoxTextJustify = justify
        TableCell.Style.Alignment = align
      Next
    End With
    PDF2_Table.DrawRow()
  End Sub

  Private Sub PDF2_CREATE_TEXTBOX()
    If PDF2_2COLUMNS_TEXT Then
      ' 1.2 is the two 0.6 margins. With width 8.27 and gap 0.3 each column is (8.27 - 1.2 - 0.3)
      ' / 2 = 3.385.
      box2 = New PdfFileWriter.TextBox((PDF2_PageWidth - 1.2 - PDF2_CentralGap) * 0.5 + PDF2_TEXTBOX_INDENT, PDF2_TEXTBOX_INDENT, 0.1)
    Else
      box2 = New PdfFileWriter.TextBox(PDF2_PageWidth - 1.2 + PDF2_TEXTBOX_INDENT, PDF2_TEXTBOX_INDENT, 0.1)
    End If
  End Sub

  Private Sub PDF2_TypeText(ByVal txt As String)
    Try
      If PDF2_SECTION_TYPE = PDF2_SECTION.Simple_Text Then
        Contents.DrawText(PDF2_FONT, PDF2_FONT_SIZE, PDF_X, PDF_Y, TextJustify.Left, PDF2_DrawStyle, Black, txt)
        ' The added space keeps consecutive calls one space apart.
        PDF_X = PDF_X + PDF2_FONT.TextWidth(PDF2_FONT_SIZE, txt + " ")
      ElseIf PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText Then
        If IsNothing(box2) Then PDF2_CREATE_TEXTBOX()
        box2.AddText(PDF2_FONT, PDF2_FONT_SIZE, PDF2_DrawStyle, txt + " ")
      ElseIf PDF2_SECTION_TYPE = PDF2_SECTION.Table_Box_AddText Then
        If IsNothing(PDF2_Table) Then
          PDF2_Create_TABLE()
        End If
        Dim M() As String = Split(txt, vbTab)
        Dim maxi As Integer = UBound(M)
        ' Fields beyond the table's column count are dropped.
        If maxi >= PDF2_Table.Columns Then maxi = PDF2_Table.Columns - 1
        For s As Short = 0 To maxi
          PDF2_Table.Cell(s).Value = M(s)
        Next
        PDF2_Table_Draw_Row()


      ElseIf PDF2_SECTION_TYPE = PDF2_SECTION.Simple_Text_With_Tabs Then
        Do
          ' Each tab moves to the next stop. Text before the first tab after PDF2_ACapo is
          ' left-justified at LeftPrintPos.
          i = InStr(txt, vbTab)
          If i > 0 Then
            a = Left(txt, i - 1)
            txt = Mid(txt, i + 1)
          Else
            a = txt
            txt = ""
          End If
          If Len(a) > 0 Then
            Dim justify As TextJustify
            If Tab_Index < 0 Then
              justify = TextJustify.Left
            ElseIf PDF_TABS_ALIGN(Tab_Index) = PDF_TAB_ALIGN.Left Then
              justify = TextJustify.Left
            ElseIf PDF_TABS_ALIGN(Tab_Index) = PDF_TAB_ALIGN.Right Then
              justify = TextJustify.Right
            Else
              justify = TextJustify.Center
            End If
            Contents.DrawText(PDF2_FONT, PDF2_FONT_SIZE, PDF_X, PDF_Y, justify, PDF2_DrawStyle, Black, a)
          End If
          If i > 0 Then
            Tab_Index = Tab_Index + 1
            ' Tabs past the last stop end the loop, and any remaining text is not drawn.
            If Tab_Index > UBound(PDF_X_TABS) Then Exit Do
            PDF_X = PDF_X_TABS(Tab_Index)
          End If
        Loop Until txt = ""
      End If


    Catch ex As Exception
      ' Errors are shown and the rest of the document is still produced.
      MsgBox(ex.ToString)
    End Try

  End Sub

  Private Sub PDF2_Add_Picture()
    If PUBLIC_DEFS.AccesoriesSelection Then Exit Sub
    If PUBLIC_DEFS.InOff.StampoDISE = 0 Then Exit Sub ' = 0 se solo accessori, niente dimensioni dei pulsanti voce menu stampa
    b = Get_Drawing_File_Name()
    If b = "" Then Exit Sub
    Dim s As String = b
    ' Names containing "PELNEDOR." are embedded resources. Any other name is a file path, and a
    ' missing file means no picture.
    If s.Contains("PELNEDOR.") Then
    ElseIf Not File.Exists(s) Then
      Exit Sub
    End If
    Dim Photo As System.Drawing.Bitmap
    If s.Contains("PELNEDOR.") Then
      Dim StreamToImage As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(s)
      Photo = New System.Drawing.Bitmap(StreamToImage)
    Else
      Photo = New System.Drawing.Bitmap(s)
    End If
    Dim imageControl As PdfFileWriter.PdfImageControl = New PdfFileWriter.PdfImageControl
    imageControl.Resolution = 300
    imageControl.ImageQuality = 50
    Dim IMAGE As PdfFileWriter.PdfImage = New PdfImage(Document, Photo, imageControl)
    Dim W, H, AS_Side As Double
    Dim L, T As Single

    AS_Side = Photo.Width / Photo.Height
    W = PDF2_PageWidth / PDF2_PageHeight
    ' The image is wider in proportion than the page, so it is fitted to the width inside the 0.6
    ' margins. Example: a 2:1 image on 8.27 x 11.69 gives W 7.07 and H 3.535.
    If W < AS_Side Then ' la larghezza di pagina va bene, i lati si riferimento sono le larghezze
      W = PDF2_PageWidth - 1.2
      H = W / AS_Side
    Else ' la larghezza di pagina e' piu larga rispetto all'immagine, i lati si riferimento sono le altezze
      ' Otherwise it is fitted to the height, leaving 1.6 for header and foot note.
      H = PDF2_PageHeight - 1.6
      W = H * AS_Side
    End If
    L = CSng((PDF2_PageWidth - W) / 2)
    ' Centred, then moved 0.4 down, since Y grows upwards.
    T = CSng((PDF2_PageHeight - H) / 2 - 0.4)
    ' The drawing always goes on a page of its own.
    PDF2_PAGE_BREAK()
    Contents.SaveGraphicsState()
    Contents.DrawImage(IMAGE, L, T, W, H)
    Contents.DrawRectangle(L, T, W, H, PdfFileWriter.PaintOp.Stroke)
    Contents.RestoreGraphicsState()
    Photo.Dispose()
  End Sub

  Private Sub PDF2_END_DOC()
    If Utils.IsUser("MELREMEX") Then
      ' no foto
    Else
      PDF2_Add_Picture()
    End If
    PDF2_PRINT_FOOT_NOTE()
  End Sub

  Private Sub PDF2_PAGE_HEADER()
    Dim ContTextDataPos As Short
    ' TextsActualPos and the end of its text group are put back on exit, so whatever FrameParm and
    ' FramLin do to them, the caller's position in the text data is unchanged.
    ContTextDataPos = PUBLIC_DEFS.TextsActualPos
    Dim ContTextGroupEnd As Integer = Wtabelle2.StartOfNextTextGrup
    FrameParm(39)
    F = FramLin()
    F = F & " " & PUBLIC_DEFS.InOff.NumOff + "  "
    If Utils.IsUser("GARRINIX") Then
      ' For this user the left header keeps its length but shows only spaces.
      F = Space(Len(F))
    End If

    PDF_Y = PDF_Y_START
    PDF_X = LeftPrintPos
    Contents.DrawText(PDF2_FONT, PDF2_FONT_SIZE, PDF_X, PDF_Y, TextJustify.Left, PdfFileWriter.DrawStyle.Normal, Black, F)
    ' PDF2_TABLE_STARTEVENT compares this with PageCount to detect new pages, so it must be set on
    ' every header.
    PDF2_PAGE_NUMBER = Document.PageCount
    F = FramLin() & " " & PDF2_PAGE_NUMBER
    Contents.DrawText(PDF2_FONT, PDF2_FONT_SIZE, PDF2_PageWidth - 0.6, PDF_Y, TextJustify.Right, PdfFileWriter.DrawStyle.Normal, Black, F)
    PDF_Y = PDF_Y - 0.05
    Contents.DrawLine(0.6, PDF_Y, PDF2_PageWidth - 0.6, PDF_Y, 0.005)

    ' The drop of 0.05 plus 1.5 line spacings must match PDF_Y_UNDER_HEADER in PDF2_EXPORT_OFFER.
    PDF_Y = PDF_Y - PDF2_FONT.LineSpacing(PDF2_FONT_SIZE) * 1.5
    PUBLIC_DEFS.TextsActualPos = ContTextDataPos
    Wtabelle2.StartOfNextTextGrup = ContTextGroupEnd
  End Sub

  Private Function PDF2_LOGO_PATH() As String
    Dim s As String
    s = ""
    If Utils.IsUser("JALRAREL") Then
      If PUBLIC_DEFS.PROG_USER2 = "DRAVIRIA" Then
        s = "PELNEDOR.logo DRAVIRIA.jpg"
      Else
        s = "PELNEDOR.MarchioJALRAREL-1.jpg"
      End If
    ElseIf Utils.IsUser("FAIR") Then
      s = "PELNEDOR.ELTEDOR-logo FA Quadri noir.jpg"
    ElseIf Utils.IsUser("MELREMEX") Then
      s = "PELNEDOR.LOGO_MELREMEX.jpg"
    ElseIf Utils.IsUser("GARRINIX") Then
      s = "PELNEDOR.Logo_Obrevel.jpg"
    ElseIf Utils.IsUser("GARREREL") Then
      s = "PELNEDOR.LOGO_CATALOGO.JPG"
    ElseIf Utils.IsUser("QUAVEVEL") Then
      s = "PELNEDOR.logo.bmp"
    ElseIf Utils.IsUser("SYROTOR") Then
      s = "PELNEDOR.Syrotor.jpg"
    ElseIf Utils.IsUser("MILAZO") Then
      s = "PELNEDOR.HO_Logo_4c_rot.jpg"
    End If
    Return s
  End Function

  Public Sub PDF2_EXPORT_OFFER()
    Try

      PDF2_Landscape = False
      Document = New PdfFileWriter.PdfDocument(PdfFileWriter.PaperType.A4, PDF2_Landscape, PdfFileWriter.UnitOfMeasure.Inch, PUBLIC_DEFS.ProjArchiv)
      Dim pdfInfo As PdfFileWriter.PdfInfo = PdfFileWriter.PdfInfo.CreatePdfInfo(Document)
      pdfInfo.Title(MainProg.PROGRAM_VERSION_TO_PRINTER)
      pdfInfo.Author("V.C.")
      pdfInfo.Subject(PUBLIC_DEFS.PROG_USER)
      Dim fontName As String = "Arial"
      ArialNormal = PdfFileWriter.PdfFont.CreatePdfFont(Document, _
                                                         fontName, _
                                                         System.Drawing.FontStyle.Regular, _
                                                         True)
      ArialBold = PdfFileWriter.PdfFont.CreatePdfFont(Document, _
                                                      fontName, _
                                                      System.Drawing.FontStyle.Bold, _
                                                      True)

      PDF2_FONT = ArialNormal

      Page = New PdfPage(Document)
      PDF_Page_Num = 1
      Contents = New PdfContents(Page)
      If PDF2_Landscape Then
        PDF2_PageHeight = A4_PageWidth
        PDF2_PageWidth = A4_PageHeight
      Else
        PDF2_PageHeight = A4_PageHeight
        PDF2_PageWidth = A4_PageWidth
      End If

      PDF2_FONT_SIZE = 10
      PDF_Y_START = PDF2_PageHeight - 0.6
      PDF_Y_UNDER_HEADER = PDF_Y_START - 0.05 - PDF2_FONT.LineSpacing(PDF2_FONT_SIZE) * 1.5

      PDF_Y = PDF_Y_START
      LeftPrintPos = 0.6
      PDF2_TEXTBOX_INDENT = 0

      PDF_X = LeftPrintPos
      FaiTestoStampa(OUT_TYPE.PDF2)

      Dim sel_logo_path As String
      sel_logo_path = PDF2_LOGO_PATH()

      Dim Photo As System.Drawing.Bitmap
      Dim StreamToImage As Stream = Nothing
      If sel_logo_path <> "" Then
        StreamToImage = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(sel_logo_path)
      End If
      ' The logo is drawn last, on a new contents layer of the first page, over everything already
      ' written there.
      If StreamToImage IsNot Nothing Then
        Page = Document.GetPage(0)
        Contents = New PdfContents(Page)
        Contents.SaveGraphicsState()
        Photo = New System.Drawing.Bitmap(StreamToImage)
        Dim imageControl As PdfFileWriter.PdfImageControl = New PdfFileWriter.PdfImageControl
        imageControl.Resolution = 300
        imageControl.ImageQuality = 50
        Dim IMAGE As PdfFileWriter.PdfImage = New PdfImage(Document, Photo, imageControl)
        Dim AS_Side As Double = Photo.Width / Photo.Height
        ' 15 percent of the page width, e.g. 1.24 on 8.27, placed 0.6 from the right edge and 0.4
        ' from the top.
        Dim W As Double = PDF2_PageWidth * 0.15
        Dim H As Double = W / AS_Side
        Dim L As Single = CSng(PDF2_PageWidth - W - 0.6)
        Dim T As Single = CSng(PDF2_PageHeight - H - 0.4)

        Contents.DrawImage(IMAGE, L, T, W, H)
        Contents.RestoreGraphicsState()
        Photo.Dispose() : StreamToImage.Dispose()
      End If
      ' The file must be complete before it is opened or printed.
      Document.CreateFile()

      If PDFVIEW = PDF_VIEW.SAVE_AND_VIEW Then
        UTILS_NO_DLL.OPEN_APPLICATION_TO_SHOW_FILE("pdf")
      ElseIf PDFVIEW = PDF_VIEW.PRINT Then
        Dim Info As new System.Diagnostics.ProcessStartInfo()
        Info.UseShellExecute = False
        Info.Verb  = "print"
        Info.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
        Info.FileName = "lp"
        Info.Arguments = UTILS_NO_DLL.FileArgument(PUBLIC_DEFS.ProjArchiv)
        Info.CreateNoWindow = true
        
        Dim ObjProc As New System.Diagnostics.Process()
        ObjProc.StartInfo = Info
        ObjProc.Start()
        Dim i As Short

        ' Waits at most 20 seconds, one second per check. A print process still running after that
        ' is killed.
        For i = 1 To 20 '20 seconds wait
          If ObjProc.WaitForExit(1000) = True Then 'Exit if print complete
            Exit For
          ElseIf ObjProc.HasExited = True Then
            Exit For
          End If
        Next i

        If ObjProc.HasExited = False Then
          ObjProc.Kill()
        End If
      End If
    Catch ex As Exception
      DoMsgBox(ex.ToString, 30000)
    End Try
  End Sub

  ''' <summary>
  ''' The table raises this at the end of each page it fills and when it closes. Row indices stored
  ''' for merging are table-wide, so subtracting Table_Rows_In_Previous_pages turns them into rows
  ''' of the page just finished.
  ''' </summary>
  Private Sub PDF2_Table_TableEndEvent(ByVal Table As PdfFileWriter.PdfTable, ByVal TableEndPos As Double) Handles PDF2_Table.TableEndEvent

    PDF_Y = CSng(TableEndPos)

    Page = Document.GetPage(Document.PageCount() - 1)
    Contents = Page.GetCurrentContents()

    ' Print FOOT note
    If PDF2_TABLE_BOTTOM_NOTE <> "" Then
      Dim X As Single = CSng(Table.TableArea.Left)
      Dim Y As Single = CSng(TableEndPos)
      Dim width As Single = CSng(Table.TableArea.Right - Table.TableArea.Left)
      Dim box1 As PdfFileWriter.TextBox = New PdfFileWriter.TextBox(width, 0, 0.5)
      box1.AddText(PDF2_FONT, PDF2_FONT_SIZE - 1, PDF2_TABLE_BOTTOM_NOTE)
      Contents.DrawText(X, Y, 0, 0, box1)
      PDF2_TABLE_BOTTOM_NOTE = ""
    End If

    ' While the table is open, each page it ends on gets the certification foot note here.
    If Not Table_Closed Then PDF2_PRINT_FOOT_NOTE()

    If PDF2_start_col >= 0 Then
      Dim t As String = PDF2_MERGE_text
      ' On a continuation page the repeated header's merged text is prefixed with dots.
      If Table_Rows_In_Previous_pages > 0 Then t = ".... " + t
      PDF2_Merge_Cells(0, PDF2_start_col, PDF2_end_col, t)
    End If

    If DIMENSIONS_row > 0 And PDF2_end_col > 1 Then
      PDF2_Merge_Cells(DIMENSIONS_row - Table_Rows_In_Previous_pages, 1, PDF2_end_col, PDF2_DIMENSION_text)
      ' Resetting to -1 makes each merge happen only once, on the page where that row was drawn.
      DIMENSIONS_row = -1
    End If

    If CONNECTION_row > 0 And PDF2_end_col > 1 Then
      PDF2_Merge_Cells(CONNECTION_row - Table_Rows_In_Previous_pages, 1, PDF2_end_col, PDF2_CONNECTION_text)
      CONNECTION_row = -1
    End If

    If CONNECTION2_row > 0 And PDF2_end_col > 1 Then
      PDF2_Merge_Cells(CONNECTION2_row - Table_Rows_In_Previous_pages, 1, PDF2_end_col, PDF2_CONNECTION2_text)
      CONNECTION2_row = -1
    End If

    ' Must stay last: every merge above needs the count of rows on earlier pages, not including
    ' this page.
    Table_Rows_In_Previous_pages = Table.RowNumber 'CONTEGGIO RIGHE TOTALI NELLE PAGINE PRECEDENTI

  End Sub

  Private Sub PDF2_Merge_Cells(ByVal row As Integer, ByVal start_col As Integer, ByVal end_col As Integer, ByVal txt As String)
    PDF2_Table.Contents.SaveGraphicsState()

    Dim ColPositions() As Double = PDF2_Table.ColumnPosition
    Dim RowPositions() As Double = PDF2_Table.RowPosition

    ' Determine the horizontal border style for the bottom of the top row.
    Dim TopBorderStyle As PdfFileWriter.PdfTableBorderStyle = PDF2_Table.Borders.CellHorBorder
    If row = 0 Then TopBorderStyle = PDF2_Table.Borders.TopBorder
    If row = 1 Then TopBorderStyle = PDF2_Table.Borders.HeaderHorBorder

    ' Determine the horizontal border style for the bottom of the cell.
    Dim BottomBorderStyle As PdfFileWriter.PdfTableBorderStyle = PDF2_Table.Borders.CellHorBorder
    If row = 0 Then BottomBorderStyle = PDF2_Table.Borders.HeaderHorBorder
    ' The last row drawn on this page gets the table's bottom border.
    If row = PDF2_Table.RowNumber - Table_Rows_In_Previous_pages Then BottomBorderStyle = PDF2_Table.Borders.BottomBorder

    ' We need the vertical border to the left of the cell.
    Dim LeftBorderStyle As PdfFileWriter.PdfTableBorderStyle = PDF2_Table.Borders.CellVertBorder(start_col)

    ' We need the vertical border to the right of the cell.
    ' end_col + 1 must not exceed the column count, since the right border lies after the last
    ' merged column.
    Dim RightBorderStyle As PdfFileWriter.PdfTableBorderStyle = PDF2_Table.Borders.CellVertBorder(end_col + 1)

    ' Calculate the top and bottom of the merged cell.
    Dim Bottom As Single = CSng(RowPositions(row + 1))
    Dim Top As Single = CSng(RowPositions(row))
    Dim Left As Single = CSng(ColPositions(start_col))
    Dim Right As Single = CSng(ColPositions(end_col + 1))
    Dim Width As Single = Right - Left
    Dim Height As Single = Top - Bottom


    ' Set the background and foreground colours to the defaults for
    ' the first row of the table.
    Dim ForegroundColor As System.Drawing.Color
    Dim FontToUse As PdfFileWriter.PdfFont
    If row = 0 Then
      FontToUse = ArialBold
      ForegroundColor = PDF2_Table.DefaultHeaderStyle.ForegroundColor
      PDF2_Table.Contents.SetColorNonStroking(PDF2_Table.DefaultHeaderStyle.BackgroundColor)
      PDF2_Table.Contents.SetColorStroking(System.Drawing.Color.Black)

      ' Draw the background rectangle to cover all the cells it
      ' is going to replace. When the rectangle is stroked it
      ' looks exactly the same as a merged cell.
      PDF2_Table.Contents.DrawRectangle(Left, Bottom, Width, Height, PdfFileWriter.PaintOp.Fill)
    Else

      FontToUse = PDF2_FONT
      ForegroundColor = Black

      Dim background As System.Drawing.Color
      ' Parity uses the table-wide row index so the fill matches the stripe drawn for that row.
      If (row + Table_Rows_In_Previous_pages) Mod 2 <> 0 Then
        background = White
      Else
        background = Gainsboro
      End If

      PDF2_Table.Contents.SetColorNonStroking(background)
      PDF2_Table.Contents.SetColorStroking(ForegroundColor)
      ' The fill hides the inner cell lines, so the area looks like one cell once the borders are
      ' redrawn.
      PDF2_Table.Contents.DrawRectangle(Left, Bottom, Width, Height, PdfFileWriter.PaintOp.Fill)
    End If


    ' Create a text box to hold the text we are to display,
    ' as wide as the merged cell.
    Dim box1 As PdfFileWriter.TextBox = New PdfFileWriter.TextBox(Width, 0, 0.5)
    box1.AddText(FontToUse, 10, ForegroundColor, txt)
    box1.Terminate()
    Dim boxHeight As Single = CSng(box1.BoxHeight)
    ' Vertical centring, e.g. a cell 0.4 high with a box 0.16 high gives an offset of 0.12 below
    ' Top.
    Dim TextOffset As Single = (Height - boxHeight) / 2
    Dim TextPos As Single = Top - TextOffset
    Contents.DrawText(Left, TextPos, 0, 0, 0, 0, PdfFileWriter.TextBoxJustify.Center, box1)

    ' Finally, draw the borders around the merged cell.
    PDF2_Table.Contents.DrawLine(Left, Bottom, Right, Bottom, BottomBorderStyle.Width)
    ' Right side
    PDF2_Table.Contents.DrawLine(Right, Bottom, Right, Top, RightBorderStyle.Width)
    'Top side
    PDF2_Table.Contents.DrawLine(Right, Top, Left, Top, TopBorderStyle.Width)
    'Left side
    PDF2_Table.Contents.DrawLine(Left, Top, Left, Bottom, LeftBorderStyle.Width)

    PDF2_Table.Contents.RestoreGraphicsState()

  End Sub

  Private Sub PDF2_PRINT_FOOT_NOTE()
    Contents.SaveGraphicsState()
    Contents.SetColorNonStroking(Gray)
    Dim x As Single = CSng(PDF2_PageWidth / 2)
    Dim y As Single = 0.6
    Dim SFont_size As Single = 9
    Dim s As String = PUBLIC_DEFS.EUROVENT_CERTIFIED + " - Software " + PUBLIC_DEFS.ProgramVersionEUROVENT
    If PUBLIC_DEFS.Certif_Message_EUROVENT <> "" Then
      s = s + " - " + PUBLIC_DEFS.Certif_Message_EUROVENT()
    End If
    Contents.DrawText(ArialBold, SFont_size, x, y, PdfFileWriter.TextJustify.Center, s)
    If PUBLIC_DEFS.Certif_Message_EUROVENT <> "" Then
      ' The link goes one line below the certification text, still 0.6 from the bottom for the
      ' first line.
      y = y - ArialBold.LineSpacing(SFont_size)
      'link
      Contents.DrawWebLink(Page, ArialBold, SFont_size, x, y, PdfFileWriter.TextJustify.Center, PdfFileWriter.DrawStyle.Underline, Gray, _
                         "http://" + PUBLIC_DEFS.Certif_Link_EUROVENT, "http://" + PUBLIC_DEFS.Certif_Link_EUROVENT)
    End If
    Contents.RestoreGraphicsState()

  End Sub

  Private Sub PDF2_Table_TableStartEvent(ByVal Table As PdfFileWriter.PdfTable, ByVal TableStartPos As Double) Handles PDF2_Table.TableStartEvent
    Table_Closed = False
    ' A new header is drawn only when pages were added after the last header, i.e. the table has
    ' continued onto a fresh page.
    If PDF2_PAGE_NUMBER < Document.PageCount Then
      ' Save the page and graphics context since it will be needed when
      ' the table is closed.
      Page = Table.Page
      Contents = Table.Contents
      PDF2_PAGE_HEADER()
    End If

  End Sub

  Private Sub PDF2_SET_TABLE_COLUMNS(ByVal PERC() As Single, ByVal ALIGN() As Integer)
    ' PERC is not copied, so the caller's array is converted in place. Passing the same array
    ' twice scales it twice.
    PDF_X_TABS = PERC
    PDF_TABS_ALIGN = ALIGN
    Dim i As Integer
    For i = 0 To UBound(PDF_X_TABS)
      ' Percent of the width inside the left margin, e.g. 25 on a page 8.27 wide gives 25 * 7.67 /
      ' 100 = 1.9175. The same values serve as tab stops and as column widths.
      PDF_X_TABS(i) = CSng(PDF_X_TABS(i) * (PDF2_PageWidth - 0.6) / 100)
    Next

  End Sub

  Private Sub PDF2_ACapo()
    If PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText Then
      If IsNothing(box2) Then PDF2_CREATE_TEXTBOX()
      ' In box mode a line break, never underlined, is appended to the text box instead of moving PDF_Y.
      box2.AddText(PDF2_FONT, PDF2_FONT_SIZE, PdfFileWriter.DrawStyle.Normal, " " + vbLf)
    Else
      PDF_Y = PDF_Y - PDF2_FONT.LineSpacing(PDF2_FONT_SIZE)
      PDF_X = LeftPrintPos
      ' -1 means no tab stop has been reached on the new line yet.
      Tab_Index = -1
    End If


  End Sub

End Module

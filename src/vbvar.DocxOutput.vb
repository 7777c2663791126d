' Builds the DOCX offer through the Novacode library: the price table of the unit and its
' accessories, the technical-data table, page breaks, the drawing of the unit, and the headers and
' footers, then saves the file. The tables share module-level state: DOCX_Current_Table,
' DOCX_TABLE_ROW, DOCX_TABS_ALIGN, DOCX_SECTION_TYPE and DOCX_Current_Paragraph. A table writer
' sets these, writes rows as tab-separated text through DOCX_TypeText, and ends with
' DOCX_REFINE_TABLE, which moves writing to a plain paragraph after the table. DOCX_END_DOC runs
' last: it adds the drawing and the headers and footers, then saves and opens the document.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module vbvar

    ''' <summary>
    ''' Writes the price table: a title row merged across all columns, a header row built from three
    ''' template lines, a row for the unit (left out when AccesoriesSelection is set), a row per
    ''' accepted accessory, and a totals row. The column set follows InOff.StampoPrezGross and
    ''' InOff.StampoPrezNet: gross only keeps four columns (name, unit price, pieces, total), net
    ''' only keeps three (name, pieces, net total), and otherwise all six print, adding discount and
    ''' net total.
    ''' </summary>
    Private Sub DOCX_PrtPrez()
        tb = vbTab
        Dim tabs_perc() As Single

        Dim i As Short
        ' Selects text group 33; each later Wtabelle2.FramLin call reads its next line, so the
        ' order of the FramLin calls below decides which template line each part of the table
        ' uses.
        Wtabelle2.FrameParm(33)

        DOCX_ACapo()
        DOCX_ACapo()

        '------------------------------------------22.01.08
        U = "########0,0" 'LIT
        If InStr(UCase$(Valuta), "LIT") < 1 Then
            U = "#######0.00" 'EURO
        End If

        ' Column widths in percent, one array per layout; each sums to 100 (six, four and three
        ' columns).
        Dim tabs1_perc() As Single = {61, 9, 5, 9, 7, 9}
        Dim tabs2_perc() As Single = {74, 10, 6, 10}
        Dim tabs3_perc() As Single = {83, 7, 10}

        ' The template lines and the value loops always have six fields; columns that the layout
        ' drops are skipped one by one below.
        Dim NumOfColumns As Short = 6

        tabs_perc = tabs1_perc
        ' The empty Then branch keeps the six-column widths when the And of both flags holds; the
        ' same width array also stays when neither flag is set.
        If InOff.StampoPrezNet And InOff.StampoPrezGross Then
        Else
            If InOff.StampoPrezGross Then
                tabs_perc = tabs2_perc
            ElseIf InOff.StampoPrezNet Then
                tabs_perc = tabs3_perc
            End If
        End If

        ' The first column (the name) is left-aligned and the rest right-aligned; with four or
        ' three columns only the leading entries are used.
        Dim Tabs_Orientation() As Integer = {-1, 1, 1, 1, 1, 1}
        COLUMN_SELECTED = -1
        DOCX_TABS_ALIGN = Tabs_Orientation
        DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs

        ' The table starts with one row; because DOCX_TABLE_ROW is 0, the first DOCX_TypeText call
        ' fills this row, and later calls add rows.
        DOCX_Current_Table = DOCX_Current_Paragraph.InsertTableAfterSelf(1, tabs_perc.Length)
        DOCX_Current_Table.Design = Novacode.TableDesign.TableGrid
        DOCX_Current_Table.Alignment = Novacode.Alignment.center
        DOCX_TABLE_ROW = 0

        'First Line
        F = Wtabelle2.FramLin() + " " + Valuta
        ' The second FramLin call reads the next template line, the title used when net prices are
        ' printed; otherwise the first line's title stays. Both lines are read every time, so the
        ' later reads stay in step.
        Dim NetTitle = Wtabelle2.FramLin() + " " + Valuta
        If InOff.StampoPrezNet <> 0 Then
            F = NetTitle
        End If
        F = F.Replace("\", "")
        F = F.Replace("!", "")
        Dim write_phrase As String = F
        ' The title has no tab, so it goes into cell 0 of row 0 and DOCX_TABLE_ROW moves to 1; the
        ' row is merged only afterwards.
        DOCX_TypeText(write_phrase)
        '.................................

        DOCX_Current_Table.Rows(0).MergeCells(0, tabs_perc.Length - 1)
        DOCX_Current_Table.Rows(0).Cells(0).FillColor = System.Drawing.Color.Bisque

        ' Merging leaves the paragraphs of the merged cells in the row. Removing from the last one
        ' down to index 1 keeps only the title, and counting down keeps the indices of the
        ' paragraphs not yet removed valid.
        For i = DOCX_Current_Table.Rows(0).Paragraphs.Count - 1 To 1 Step -1
            DOCX_Current_Table.Rows(0).Paragraphs(i).Remove(False)
        Next

        DOCX_Current_Table.Rows(0).Cells(0).VerticalAlignment = Novacode.VerticalAlignment.Center
        DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.Alignment = Novacode.Alignment.center

        Dim LineText(,) As String

        write_phrase = ""

        ' LineText(printed column, template line), read from index 1; index 0 of both dimensions
        ' stays unused.
        ReDim LineText(NumOfColumns, 3)
        Dim Rig As Short
        Dim j As Short
        Dim NumOfPrintedColumns As Short
        ' Each of the three lines is split at "@" into six fields, one per column. Only kept
        ' columns are stored, packed to the left: with net only, fields 1, 3 and 6 become
        ' LineText(1..3, Rig).
        For Rig = 1 To 3
            F = Wtabelle2.FramLin()
            If Rig = 3 Then
                F = REPLACE_CURRENCY_SYMBOLS(F)
            End If
            ' Each line needs at least six "@"-separated fields, because Split_F(i - 1) reads
            ' fields 0 to 5.
            Dim Split_F() As String = Split(F, "@")
            NumOfPrintedColumns = 0
            For i = 1 To NumOfColumns
                Dim print_column As Boolean = True
                If InOff.StampoPrezNet And InOff.StampoPrezGross Then
                Else
                    If InOff.StampoPrezGross <> 0 Then
                        '1	GROSS PRICE (EURO)@-02-     @PCS-  @UNIT GROSS PRICE (EURO)@-02-     @TOT. GROSS PRICE (EURO)@-02-
                        If i > 4 Then
                            print_column = False
                        End If
                    ElseIf InOff.StampoPrezNet <> 0 Then
                        If i = 2 Then
                            print_column = False
                        End If

                        If i = 4 Then
                            print_column = False
                        End If

                        If i = 5 Then
                            print_column = False
                        End If
                    End If
                End If

                If print_column Then
                    NumOfPrintedColumns += 1
                    LineText(NumOfPrintedColumns, Rig) = Trim(Split_F(i - 1))
                End If
            Next
        Next Rig

        ' Stacks the three parts of each column heading. A part ending in "-" loses the dash and
        ' joins the next part with no break; any other non-blank part is followed by vbCr, except
        ' on the third line. For example, "AB-", "CD", "EF" give "ABCD", vbCr, "EF".
        For i = 2 To NumOfPrintedColumns
            F = ""
            For Rig = 1 To 3
                Dim txt As String = LineText(i, Rig)
                If txt.EndsWith("-") Then
                    txt = txt.Substring(0, txt.Length - 1)
                    F = F & txt
                Else
                    If Trim(txt) <> "" Then
                        F = F & txt
                        If Rig < 3 Then
                            F = F & vbCr
                        End If
                    End If
                End If
            Next
            ' write_phrase starts empty and each column adds a leading tab, so the heading row's
            ' first cell (over the names) stays blank.
            write_phrase = write_phrase & vbTab & F
        Next i
        '1	GROSS PRICE (EURO)@-02-@PCS@UNIT GROSS PRICE (EURO)@-02-@TOT. GROSS PRICE (EURO)@-02-
        '1	NET PRICE (EURO)@-02-   @ PCS-@UNIT NET PRICE (EURO)@-02-   @TOT. NET PRICE (EURO)@-02-

        DOCX_TypeText(write_phrase)

        ' Colour and centring are set after typing; this overrides the right alignment that
        ' DOCX_TypeText gave the value columns.
        For i = 0 To DOCX_Current_Table.ColumnCount - 1
            DOCX_Current_Table.Rows(1).Cells(i).FillColor = System.Drawing.Color.Bisque
            DOCX_Current_Table.Rows(1).Cells(i).VerticalAlignment = Novacode.VerticalAlignment.Center
            DOCX_Current_Table.Rows(1).Cells(i).Paragraphs.First.Alignment = Novacode.Alignment.center
        Next

        DOCX_NUM_OF_HEAD_ROWS = 2


        ' Two decimals for prices and totals.
        Dim S2 As String = "0.00"
        ' With an accessory selection the unit row is skipped and the totals start from 0, since
        ' the accessory loop only adds to them.
        If AccesoriesSelection Then
            PREZ_TOT_LIST = 0
            PREZ_TOT_NET = 0
            GoTo Stampa_Accessori
        End If

Stampa_Unit:

        'Stampa UNIT.......................................................................
        F = MODEL_NAME_TO_PREZ()

        GiveModelPrice()

        If IsUser("ALVARIX") = False Then
            F = F + " (" + CodiceMagaz + ")"
        End If

        write_phrase = F

        Dim S, Pcs, Tot As Single
        S = ValToPrint
        Pcs = NumUnit
        Tot = S * Pcs
        ' Sconto is the factor from list to net price: the net total is Tot * Sconto, rounded by
        ' SetDecimals, and the discount column shows 100 - Sconto * 100. For example, S = 120, Pcs
        ' = 2, Sconto = 0.85 gives a total of 240.00, a discount of 15.00 and a net total of
        ' 204.00.
        Dim TotNet = SetDecimals(Tot * Sconto)
        ' The unit row sets the running totals; each accessory row adds to them.
        PREZ_TOT_LIST = Tot
        PREZ_TOT_NET = TotNet

        ' Uses the same column test as the heading row, so each value lands under its heading. j
        ' starts at 2 because the name is already in write_phrase.
        For j = 2 To NumOfColumns
            If j = 2 Then F = Format$(S, S2)
            If j = 3 Then F = Format$(Pcs, "0")
            If j = 4 Then F = Format$(Tot, S2)
            If j = 5 Then F = Format$(100 - (Sconto * 100), S2)
            If j = 6 Then F = Format$(TotNet, S2)

            Dim print_column As Boolean = True
            If InOff.StampoPrezNet And InOff.StampoPrezGross Then
            Else

                If InOff.StampoPrezGross <> 0 Then
                    '1	GROSS PRICE (EURO)@-02-     @PCS-  @UNIT GROSS PRICE (EURO)@-02-     @TOT. GROSS PRICE (EURO)@-02-
                    If j > 4 Then
                        print_column = False
                    End If
                ElseIf InOff.StampoPrezNet <> 0 Then
                    If j = 2 Then
                        print_column = False
                    End If

                    If j = 4 Then
                        print_column = False
                    End If

                    If j = 5 Then
                        print_column = False
                    End If
                End If
            End If

            If print_column Then
                write_phrase = write_phrase & vbTab & F
            End If
        Next

        '1	GROSS PRICE (EURO)@-02-@PCS@UNIT GROSS PRICE (EURO)@-02-@TOT. GROSS PRICE (EURO)@-02-
        '1	NET PRICE (EURO)@-02-@ PCS-@UNIT NET PRICE (EURO)@-02-@TOT. NET PRICE (EURO)@-02-
        DOCX_TypeText(write_phrase)


' Also reached by GoTo when only accessories are listed.
Stampa_Accessori:
        Dim imax As Short
        imax = GET_Num_Acc()
        CodAcc = 1
        ' For new accessory data the record number is offset by 2. For the GARRINIX user every
        ' accessory is printed, whatever IsAccSelected returned.
        Do While CodAcc <= imax
            Dim Accepted As Boolean = IsAccSelected(CodAcc)
            If IS_NEW_ACC() Then
                AcsryRecNum = CodAcc + 2
            Else
                If IsUser("GARRINIX") Then
                    AcsryRecNum = AcsoryRecno(CodAcc)
                    Accepted = True
                Else
                    AcsryRecNum = CodAcc
                End If
            End If
            If Accepted Then
                ValToPrint = AcsrPrice(CodAcc)

                ' Unless IS_MTL or either CCN check holds, the accessory price is scaled by
                ' FattPrezzo. Set_CHANGE and SetDecimals then give the converted, rounded price
                ' used for the row and the totals.
                If IS_MTL() = False AndAlso (IS_CCN() Or IS_CCN_ECM) = False Then
                    ValToPrint = ValToPrint * FattPrezzo
                End If

                ValToPrint = Set_CHANGE(ValToPrint)
                ValToPrint = SetDecimals(ValToPrint)

                GetFileAcsry()

                F = accNam(2)

                write_phrase = F

                S = ValToPrint
                Pcs = Give_Acc_Pieces(CodAcc)
                Tot = S * Pcs
                TotNet = SetDecimals(Tot * Sconto)
                ' The list total adds the unrounded product S * Pcs; the net total adds the
                ' rounded net value.
                PREZ_TOT_LIST += Tot
                PREZ_TOT_NET += TotNet

                For j = 2 To NumOfColumns
                    If j = 2 Then F = Format$(S, S2)
                    If j = 3 Then F = Format$(Pcs, "0")
                    If j = 4 Then F = Format$(Tot, S2)
                    If j = 5 Then F = Format$(100 - (Sconto * 100), S2)
                    If j = 6 Then F = Format$(TotNet, S2)

                    Dim print_column As Boolean = True
                    If InOff.StampoPrezNet And InOff.StampoPrezGross Then
                    Else
                        If InOff.StampoPrezGross <> 0 Then
                            '1	GROSS PRICE (EURO)@-02-     @PCS-  @UNIT GROSS PRICE (EURO)@-02-     @TOT. GROSS PRICE (EURO)@-02-
                            If j > 4 Then
                                print_column = False
                            End If
                        ElseIf InOff.StampoPrezNet <> 0 Then
                            If j = 2 Then
                                print_column = False
                            End If

                            If j = 4 Then
                                print_column = False
                            End If

                            If j = 5 Then
                                print_column = False
                            End If
                        End If
                    End If

                    If print_column Then
                        write_phrase = write_phrase & vbTab & F
                    End If
                Next

                '1	GROSS PRICE (EURO)@-02-@PCS@UNIT GROSS PRICE (EURO)@-02-@TOT. GROSS PRICE (EURO)@-02-
                '1	NET PRICE (EURO)@-02-@ PCS-@UNIT NET PRICE (EURO)@-02-@TOT. NET PRICE (EURO)@-02-
                DOCX_TypeText(write_phrase)
            End If
            ' Advances whether or not the accessory was accepted, so every code from 1 to imax is
            ' tested once; if imax is below 1, the loop does not run.
            CodAcc += 1
        Loop

        ' The totals row holds the next template line as its label, then the totals placed by
        ' counting tabs from the label cell. Gross: 3 tabs put the list total in cell 3. Both
        ' flags: 2 more tabs put the net total in cell 5. Net only: 2 tabs from the label put it
        ' in cell 2.
        F = Wtabelle2.FramLin()
        Dim ii As Short = 0
        write_phrase = F
        Dim a As String = vbTab
        Dim y As Integer = ii
        'Tot
        If InOff.StampoPrezGross <> 0 Then
            ii = 3
            a = New String(vbTab, ii - y)
            y = ii
            write_phrase = write_phrase & a & Format$(PREZ_TOT_LIST, S2)
        End If

        'Net
        If InOff.StampoPrezNet And InOff.StampoPrezGross Then
            ii = 5
            a = New String(vbTab, ii - y)
        ElseIf InOff.StampoPrezNet <> 0 Then
            ii = 2
            a = New String(vbTab, ii - y)
        End If

        If InOff.StampoPrezNet <> 0 Then
            write_phrase = write_phrase & a & Format$(PREZ_TOT_NET, S2)
        End If

        DOCX_TypeText(write_phrase)

        ' Column widths are fitted to the contents once all rows are written.
        DOCX_Current_Table.AutoFit = Novacode.AutoFit.Contents

        ' Ends the table, so text that follows goes into a plain paragraph after it.
        DOCX_REFINE_TABLE()
    End Sub

    ''' <summary>
    ''' Names containing "PELNEDOR." are read as embedded resources, and a missing resource returns
    ''' Nothing. Any other name is loaded from disk.
    ''' </summary>
    Private Function Novacode_Picture(Image_File As String, Optional ByVal Scale_Factor As Single = 0, Optional ByRef Dest_Width As Int32 = 0, Optional ByRef Dest_Height As Int32 = 0) As Novacode.Picture
        Using stream As New System.IO.MemoryStream()
            Dim img As System.Drawing.Image
            If Image_File.Contains("PELNEDOR.") Then
                Dim resourceStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(Image_File)
                If resourceStream Is Nothing Then
                    Return Nothing
                Else
                    img = System.Drawing.Image.FromStream(resourceStream)
                End If
            Else
                img = System.Drawing.Image.FromFile(Image_File)
            End If

            ' Dest_Width and Dest_Height are ByRef. With Scale_Factor 0 they return the image's
            ' own size. Otherwise each one left at 0 becomes the image size divided by the factor
            ' (a 600 x 300 image with factor 1.2 gives 500 x 250), and nonzero values passed in
            ' are kept.
            If Scale_Factor = 0 Then
                Dest_Width = img.Width
                Dest_Height = img.Height
            Else
                If Dest_Width = 0 Then Dest_Width = img.Width / Scale_Factor
                If Dest_Height = 0 Then Dest_Height = img.Height / Scale_Factor
            End If

            ' Both sources are re-encoded as PNG in memory and the stream is rewound, so AddImage
            ' reads a whole PNG from the start.
            img.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
            img.Dispose()
            stream.Seek(0, System.IO.SeekOrigin.Begin)

            Dim Image_disk = documentDocX.AddImage(stream)
            ' CreatePicture takes height before width. The picture keeps its default size when
            ' there is no factor or either size is 0.
            If Scale_Factor = 0 Or Dest_Height = 0 Or Dest_Width = 0 Then
                Return Image_disk.CreatePicture()
            Else
                Return Image_disk.CreatePicture(Dest_Height, Dest_Width)
            End If

        End Using
    End Function

    ''' <summary>
    ''' Builds the headers and footers. Odd and even pages are not told apart, so the odd header
    ''' serves the pages after the first: a borderless two-column table with the logo on the left
    ''' and the offer text and page number on the right. The first-page header holds only the logo,
    ''' right-aligned; both footers carry the same certification text.
    ''' </summary>
    Private Sub DOCX_HeaderFooter()
        XLS_Define_Logo()
        Dim myImage As Novacode.Picture = Nothing
        ' The logo is dropped (the path is emptied) when the name is not an embedded resource and
        ' the path is blank or names no existing file. Later code tests only LOGO_FILE_PATH, so
        ' myImage is never used as Nothing.
        If LOGO_FILE_PATH.Contains("PELNEDOR.") = False And (LOGO_FILE_PATH = "" OrElse Dir$(LOGO_FILE_PATH) = "") Then
            LOGO_FILE_PATH = ""
        Else
            ' Size is image size divided by the factor, so a factor 1.2 times larger draws the
            ' logo smaller by the same ratio.
            LOGO_SCALE_FACTOR = LOGO_SCALE_FACTOR * 1.2
            myImage = Novacode_Picture(LOGO_FILE_PATH, LOGO_SCALE_FACTOR)
            If myImage Is Nothing Then
                LOGO_FILE_PATH = ""
            End If
        End If

        Wtabelle2.FrameParm(39)
        ' 19 spaces, a template line, the offer number, then, after the GARRINIX step, a second
        ' template line read from group 39.
        Dim OptStr$ = Space$(19) + Wtabelle2.FramLin()
        OptStr = OptStr + " " + InOff.NumOff + "  "
        If IsUser("GARRINIX") Then
            ' For GARRINIX the text and offer number become blanks of the same length, so the
            ' following text keeps its position.
            OptStr = Space$(Len(OptStr))
        End If
        OptStr = OptStr + "    " + Wtabelle2.FramLin() + " "

        documentDocX.AddHeaders() 'Print-Preview
        documentDocX.AddFooters()
        documentDocX.DifferentFirstPage = True
        documentDocX.DifferentOddAndEvenPages = False
        Dim headerPage_Odd = documentDocX.Headers.odd

        Dim t = headerPage_Odd.InsertTable(1, 2)
        ' The logo cell gets 20% of the page width and the text cell 80%.
        Dim TabsWid() As Single = {0.2, 0.8}
        TabsWid(0) = TabsWid(0) * documentDocX.PageWidth
        TabsWid(1) = TabsWid(1) * documentDocX.PageWidth
        t.SetWidths(TabsWid)
        t.Design = Novacode.TableDesign.None
        t.AutoFit = Novacode.AutoFit.Window

        Dim ROW As Novacode.Row = headerPage_Odd.Tables(0).Rows(0)
        Dim logoCell_par As Novacode.Paragraph = ROW.Cells(0).Paragraphs.First
        ROW.Cells(0).VerticalAlignment = Novacode.VerticalAlignment.Top
        If LOGO_FILE_PATH <> "" Then
            ' The row is made as tall as the logo so the picture fits the cell.
            ROW.Height = myImage.Height
            logoCell_par.AppendPicture(myImage)
        End If
        logoCell_par.Alignment = Novacode.Alignment.left

        ROW.Cells(1).VerticalAlignment = Novacode.VerticalAlignment.Top
        Dim p2 = ROW.Cells(1).Paragraphs.First
        p2.InsertText(OptStr, False, DOCX_Formatting_BIG)
        p2.Bold()
        p2.FontSize(11)
        p2.Italic()
        p2.Alignment = Novacode.Alignment.right
        ' The page number follows the offer text, then " -".
        p2.AppendPageNumber(Novacode.PageNumberFormat.normal)
        p2.Append(" -")

        t.InsertParagraphAfterSelf("")

        Dim firstHeader_par As Novacode.Paragraph = documentDocX.Headers.first.Paragraphs.First
        If LOGO_FILE_PATH <> "" Then
            firstHeader_par.AppendPicture(myImage)
        End If
        firstHeader_par.Alignment = Novacode.Alignment.right

        Dim footerPage_First = documentDocX.Footers.first
        Dim footerPage_Odd = documentDocX.Footers.odd

        Dim footer As Novacode.Footer = footerPage_First
        ' Two passes: the first writes the first-page footer, the second the odd footer, with the
        ' same text.
        For i As Short = 1 To 2
            If i = 2 Then
                footer = footerPage_Odd
            End If
            Dim footer_par = footer.Paragraphs.First
            footer_par.Alignment = Novacode.Alignment.center

            OptStr = EUROVENT_CERTIFIED + " - Software " + ProgramVersionEUROVENT
            If Certif_Message_EUROVENT <> "" Then
                ' Chr(13) puts the certification message and link on a second footer line.
                OptStr = OptStr + Chr(13) + Certif_Message_EUROVENT + " " + "http://" + Certif_Link_EUROVENT
            End If

            footer_par.InsertText(OptStr, False, DOCX_Current_Formatting)
        Next
    End Sub
    Private Sub DOCX_PAGE_BREAK()
        DOCX_Current_Paragraph.InsertPageBreakAfterSelf()
        ' The new paragraph becomes DOCX_Current_Paragraph, so later text and tables are placed
        ' after the break.
        DOCX_Current_Paragraph = documentDocX.InsertParagraph("")
    End Sub

    ''' <summary>
    ''' Writes text to the document. In a section of tabbed text it is one row of the current table,
    ''' split into its cells at the tabs and aligned as DOCX_TABS_ALIGN says (-1 left, 1 right, 0
    ''' centred); the row is added when the table has no row DOCX_TABLE_ROW yet. Otherwise the text
    ''' goes on in the current paragraph.
    ''' </summary>
    Private Sub DOCX_TypeText(ByVal txt As String)
        If DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs AndAlso DOCX_Current_Table IsNot Nothing Then
            ' Adds at most one row per call, so rows must be typed in order, with DOCX_TABLE_ROW
            ' never more than one past the last row.
            If DOCX_TABLE_ROW >= DOCX_Current_Table.Rows.Count Then DOCX_Current_Table.InsertRow()
            Dim cellTexts() As String = Split(txt, vbTab)
            Dim cells As List(Of Novacode.Cell) = DOCX_Current_Table.Rows(DOCX_TABLE_ROW).Cells
            ' Tab fields beyond the cell count are dropped; with fewer fields, the remaining cells
            ' stay empty.
            For c As Integer = 0 To Math.Min(UBound(cellTexts), cells.Count - 1)
                Dim p As Novacode.Paragraph = cells(c).Paragraphs.First
                p.InsertText(Trim(cellTexts(c)), False, DOCX_Current_Formatting)
                If c <= UBound(DOCX_TABS_ALIGN) Then
                    p.Alignment = If(DOCX_TABS_ALIGN(c) = -1, Novacode.Alignment.left, If(DOCX_TABS_ALIGN(c) = 1, Novacode.Alignment.right, Novacode.Alignment.center))
                End If
            Next
            DOCX_TABLE_ROW += 1
        Else
            DOCX_Current_Paragraph.InsertText(txt, False, DOCX_Current_Formatting)
        End If
    End Sub

    ''' <summary>
    ''' Ends the current table: the text that follows goes into a new paragraph after it, as plain
    ''' text.
    ''' </summary>
    Private Sub DOCX_REFINE_TABLE()
        ' The " " paragraph after the table becomes the place for the text that follows; clearing
        ' DOCX_Current_Table also sends DOCX_TypeText to its plain-text branch.
        DOCX_Current_Paragraph = DOCX_Current_Table.InsertParagraphAfterSelf(" ")
        DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text
        DOCX_Current_Table = Nothing
    End Sub

    ''' <summary>
    ''' The technical data of the position (DatiTec_Rows) as a table, as PrtOpDat3Speed writes its
    ''' DOCX table: the title merged across the row, one column per speed, the dimensions and
    ''' connections merged across the speed columns, and the note after the table.
    ''' </summary>
    Private Sub DOCX_PrintDatiTec()
        Dim title As String = "", note As String = ""
        ' The first row fixes the column count (n + 1 columns), so DatiTec_Rows must return at
        ' least one row.
        Dim rows As List(Of String()) = DatiTec_Rows(title, note)
        Dim n As Integer = rows(0).Length - 1
        Dim Tabs_Orientation(n) As Integer
        ' Only the label column is left-aligned; the other entries stay 0, so their cells are
        ' centred.
        Tabs_Orientation(0) = -1
        DOCX_TABS_ALIGN = Tabs_Orientation
        DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs
        DOCX_Current_Table = DOCX_Current_Paragraph.InsertTableAfterSelf(1, n + 1)
        DOCX_Current_Table.Design = Novacode.TableDesign.TableGrid
        DOCX_Current_Table.Alignment = Novacode.Alignment.center
        DOCX_TABLE_ROW = 0
        ' The title has no tab, so it fills cell 0 of row 0 and the rows follow from row 1.
        DOCX_TypeText(title)
        For Each r As String() In rows
            DOCX_TypeText(String.Join(vbTab, r))
            ' A row of two fields (label and one value) has its value cell merged across the speed
            ' columns 1 to n, for example cells 1 to 3 when n is 3. DOCX_TABLE_ROW - 1 is the row
            ' just typed.
            If r.Length = 2 And n > 1 Then DOCX_MergeRow(DOCX_TABLE_ROW - 1, 1, n)
        Next
        DOCX_MergeRow(0, 0, n)
        DOCX_Current_Table.Rows(0).Cells(0).FillColor = System.Drawing.Color.Bisque
        DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.Alignment = Novacode.Alignment.center
        DOCX_Current_Table.AutoFit = Novacode.AutoFit.Contents
        DOCX_REFINE_TABLE()
        ' Written after DOCX_REFINE_TABLE, so the note goes into the paragraph after the table, as
        ' plain text.
        If note <> "" Then DOCX_TypeText(Trim(note))
    End Sub

    ''' <summary>
    ''' Merges the cells First to Last of row Row of the current table, keeping only the first
    ''' cell's paragraph, as the price table's title row is merged.
    ''' </summary>
    Private Sub DOCX_MergeRow(ByVal Row As Integer, ByVal First As Integer, ByVal Last As Integer)
        DOCX_Current_Table.Rows(Row).MergeCells(First, Last)
        ' Counting down keeps the indices of the paragraphs not yet removed valid.
        For k As Integer = DOCX_Current_Table.Rows(Row).Cells(First).Paragraphs.Count - 1 To 1 Step -1
            DOCX_Current_Table.Rows(Row).Cells(First).Paragraphs(k).Remove(False)
        Next
    End Sub

    ''' <summary>
    ''' Finishes the DOCX offer as WORD_END_DOC finishes the Word one, with the drawing of the last
    ''' unit (not for MELREMEX) and the headers and footers; then saves it to ProjArchiv, named by
    ''' DOCX_START, and shows it.
    ''' </summary>
    Private Sub DOCX_END_DOC()
        If Not IsUser("MELREMEX") Then
            DOCX_Add_Picture()
        End If
        ' Headers and footers are added after all content, just before saving.
        DOCX_HeaderFooter()
        documentDocX.Save()
        UTILS_NO_DLL.OPEN_APPLICATION_TO_SHOW_FILE("docx")
    End Sub

    ''' <summary>The embedded drawing of the unit of the position being printed.</summary>
    Private DRAWING_FNM As String

    Private Sub DOCX_SetFontName()
    End Sub

    ''' <summary>
    ''' When drawings are requested, puts the unit's drawing on a page of its own, unless the
    ''' listing is only an accessory selection. After it comes another page break, unless this is
    ''' the last position.
    ''' </summary>
    Private Sub DOCX_Add_Picture()
        If AccesoriesSelection Then
            Return
        End If

        If InOff.StampoDISE Then
            DRAWING_FNM = Get_Drawing_File_Name()
            ' The drawing must be an embedded resource name or an existing file; otherwise
            ' nothing, not even a page break, is added.
            If DRAWING_FNM <> "" AndAlso (DRAWING_FNM.Contains("PELNEDOR.") OrElse Dir$(DRAWING_FNM) <> "") Then

                DOCX_Current_Paragraph.InsertPageBreakAfterSelf()

                DOCX_Current_Paragraph = documentDocX.InsertParagraph(" ")
                Dim myImage As Novacode.Picture
                Dim r_width = documentDocX.PageWidth - 7
                Dim r_height = documentDocX.PageHeight - 7
                ' With factor 1 and both sizes nonzero, Novacode_Picture keeps r_width and
                ' r_height, so the picture takes the page size less 7 whatever the image's own
                ' size.
                myImage = Novacode_Picture(DRAWING_FNM, 1, r_width, r_height)
                If myImage IsNot Nothing Then DOCX_Current_Paragraph.AppendPicture(myImage)
                DOCX_Current_Paragraph.Alignment = Novacode.Alignment.center

                ' The extra break puts the next position on a fresh page.
                If ActualPos <> InOff.NumOfPositions Then
                    DOCX_Current_Paragraph.InsertPageBreakAfterSelf()
                End If
            End If
        End If
    End Sub

End Module

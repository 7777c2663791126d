Partial Module vbvar

    '---------------------------------------------------------------------------------------------------
    Private Sub WORD_PrtPrez()
        '---------------------------------------------------------------------------------------------------
        Dim CellPad As Integer = 0
        Dim RowCount As Integer = 1
        Dim ColDesc As Int32()
        Dim NumColum As Int16
        ' Widths are percentages of the text width between the margins. The full layout sums to
        ' 100, gross only to 98 and net only to 88.
        Dim NORMColumns As Int32() = {50, 10, 6, 12, 10, 12}        '20/09/2012
        Dim GROSColumns As Int32() = {70, 10, 6, 12}
        Dim MINIColumns As Int32() = {70, 6, 12}
        NumColum = 6
        Dim ColMain As Integer = 6                                  ' Number of columns
        Dim CondPrint As Boolean
        Dim CPROG As Single
        Dim TitPrez2 As String
        Dim Parts As String()
        Dim CodeTableCondition, CodeTableHeader As Integer
        '-----------------
        Dim ARR_appo(,) As String
        Dim JJ, j, k, SpareLin As Int16
        Dim HeaderPiece As String
        Dim FmtPrice As String
        Dim VLPr, VLMt, VLTot, VLTotN As Single
        Dim FLAG_NET_OR_GROSS As Boolean
        '
        ColDesc = NORMColumns
        ' The flags are combined bitwise. When both are set, all six columns stay; gross only
        ' gives four columns, net only gives three. When neither is set, the six-column layout
        ' also stays.
        If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
            If InOff.StampoPrezGross <> 0 Then          ' Gross only
                ColDesc = GROSColumns
                NumColum = 4
            ElseIf InOff.StampoPrezNet <> 0 Then        ' Net only
                ColDesc = MINIColumns
                NumColum = 3
            End If
        End If

        ' This moves to the end of the document and adds a paragraph holding a space, so the table
        ' is inserted after the existing text.
        Selection.EndOf(wdSection, wdMove)      ' Was wdLine
        Selection.Collapse(Direction:=wdCollapseEnd)
        Selection.TypeParagraph()
        Selection.TypeText(" ")
        ' ---
        rng = ThisDocument.Content
        rng.Collapse(wdCollapseEnd)
        ' ----- Prepare table -----
        tbl = Selection.Tables.Add(rng, 1, NumColum)

        tbl.Rows(1).HeadingFormat = True
        tbl.Rows.AllowBreakAcrossPages = False

        ' The style is created only once, while the name is still empty, and is then reused by
        ' later tables.
        If MyTableStyleName = "" Then           'Initial preparation - 02/05/2011
            MyTableStyleName = "MyTableStyle"                   'Initial preparation - 10/11/2010
            MyTableStyle = ThisDocument.Styles.Add(Name:=MyTableStyleName, Type:=3)
            CodeTableCondition = 4
            MyTableStyle.Table.Condition(CodeTableCondition).ParagraphFormat.KeepWithNext = True      ' Really needed.... I think so.. 20/09/2011
            ' -----
            CodeTableHeader = 0
            MyTableStyle.Table.Condition(CodeTableHeader).ParagraphFormat.KeepWithNext = True  ' Really needed.... I think so.. 20/09/2011
        End If

        tbl.Style = MyTableStyleName            'Final - 10/11/2010
        tbl.LeftPadding = 4
        tbl.RightPadding = 4
        tbl.BottomPadding = 1
        tbl.TopPadding = 1
        With tbl.Borders
            .Enable = 1                         '-1   
            .InsideLineStyle = 1                'V1 = 0, 1, 2 definiscono lo spessore: zero e' nulla, 1 e 2 diverso spessore. Ma solo 1 esce con lo scanner !
            .OutsideLineStyle = 7
        End With
        '-----
        ' This is one percent of the printable width in points. For example, with a 595 pt page
        ' and 72 pt margins each side, it is 4.51 pt, so a 50 column is about 225 pt wide.
        CPROG = (ThisDocument.PageSetup.PageWidth - ThisDocument.PageSetup.LeftMargin - ThisDocument.PageSetup.RightMargin) / 100

        tbl.Spacing = 0

        For i = 1 To NumColum
            ' ColDesc is zero-based while Word columns start at 1.
            tbl.Columns(i).Width = CPROG * ColDesc(i - 1)
        Next
        ' ----- Prezzi -----
        tbl.Cell(RowCount, 1).Range.ParagraphFormat.Alignment = 0   ' Revert to "justify" !

        For i = 2 To NumColum
            tbl.Cell(RowCount, i).Range.ParagraphFormat.Alignment = 1
        Next

        Wtabelle2.FrameParm(33)
        u = "0.00"

        F = Wtabelle2.FramLin() & " " & Valuta                  '"Prezzo listino" - 30/03/2012
        TitPrez2 = Wtabelle2.FramLin() & " " & Valuta           '"Prezzo netto" - 04/09/2014
        ' Both header lines are always read, even when only one is used, so later FramLin reads
        ' start on the same line in every mode.
        If InOff.StampoPrezNet <> 0 Then F = TitPrez2

        If Left(F, 1) = "!" Then F = Mid(F, 2)
        ' ----- Prezzo unitario di listino -----
        tbl.Cell(RowCount, 1).Range.Text = F
        tbl.Rows.Add()
        RowCount += 1
        ReDim ARR_appo(ColMain, 3)  '20/09/2012
        For JJ = 1 To 3

            F = Wtabelle2.FramLin()                     'MODIF 20/09/2012

            If JJ = 3 Then F = REPLACE_CURRENCY_SYMBOLS(F)    '10/07/2015

            ' Each header line must hold at least six "@"-separated fields, otherwise Parts(j - 1)
            ' goes out of range.
            Parts = Split(F, "@")
            k = 0
            For j = 1 To ColMain
                ' This maps the six source columns onto the visible ones. Gross only drops 5 and
                ' 6; net only keeps 1, 3 and 6. k then ends equal to NumColum, so the header cells
                ' line up with ColDesc.
                FLAG_NET_OR_GROSS = 1                                       ' OR NET or GROSS (20/09/2012)
                If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
                    If InOff.StampoPrezGross <> 0 Then          ' Gross
                        If j > 4 Then FLAG_NET_OR_GROSS = 0
                    ElseIf InOff.StampoPrezNet <> 0 Then        ' Net
                        If j = 2 Then FLAG_NET_OR_GROSS = 0
                        If j = 4 Then FLAG_NET_OR_GROSS = 0
                        If j = 5 Then FLAG_NET_OR_GROSS = 0
                    End If
                End If
                If FLAG_NET_OR_GROSS Then
                    k += 1
                    ARR_appo(k, JJ) = Trim(Parts(j - 1))
                End If
            Next
        Next
        ' ----- -----
        For j = 2 To k
            F = ""
            For JJ = 1 To 3
                HeaderPiece = ARR_appo(j, JJ)

                ' A piece ending in "-" joins the next piece without the hyphen or a space. Other
                ' pieces are separated by a space.
                If HeaderPiece.EndsWith("-") Then
                    HeaderPiece = HeaderPiece.Substring(0, HeaderPiece.Length - 1)
                    F = F & HeaderPiece
                Else
                    F = F & HeaderPiece & " "
                End If
            Next
            tbl.Cell(RowCount, j).Range.Text = F
        Next
        ' ---- PREZZI DI LISTINO -----

        FmtPrice = "0.00"    '20/09/2012
        ' ----- Acquisito il codice ---- 
        If AccesoriesSelection = True Then
            ' For an accessories-only quotation there is no model row, and the totals start from
            ' zero.
            PREZ_TOT_LIST = 0
            PREZ_TOT_NET = 0
        Else
            F = MODEL_NAME_TO_PREZ() ' Get model name for price quote
            GiveModelPrice()
            If Not IsUser("JALRAREL MELREMEX") Then
                F = F & " (" & CodiceMagaz & ")"
            End If

            tbl.Rows.Add()
            RowCount += 1
            tbl.Cell(RowCount, 1).Range.Text = F                          ' valore messo a capo (simbolo [@] -> CR/LF)
            ' ----- Decrease space between rows - new - 10/11/2010 -----
            tbl.Cell(RowCount, 1).BottomPadding = CellPad

            VLPr = ValToPrint
            VLMt = NumUnit
            VLTot = VLPr * VLMt     ' Calc Total amount
            ' Sconto is the net multiplier, not the discount. For example, with 120.50 × 3 =
            ' 361.50 and Sconto 0.85, the net is 307.275 before SetDecimals, and the discount
            ' column shows 15.00.
            VLTotN = SetDecimals(VLTot * Sconto)
            PREZ_TOT_LIST = VLTot
            PREZ_TOT_NET = VLTotN

            SpareLin = 1
            For i = 2 To 6
                If i = 2 Then F = Format(VLPr, FmtPrice)                    '20/09/2012
                If i = 3 Then F = Format(VLMt, "0")
                If i = 4 Then F = Format(VLTot, FmtPrice)
                If i = 5 Then F = Format(((100 - (Sconto * 100))), FmtPrice)
                If i = 6 Then F = Format(VLTotN, FmtPrice)

                FLAG_NET_OR_GROSS = 1                                       ' OR NET or GROSS (20/09/2012)
                If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
                    If InOff.StampoPrezGross <> 0 Then          ' Gross
                        If i > 4 Then FLAG_NET_OR_GROSS = 0
                    ElseIf InOff.StampoPrezNet <> 0 Then        ' Net
                        If i = 2 Then FLAG_NET_OR_GROSS = 0
                        If i = 4 Then FLAG_NET_OR_GROSS = 0
                        If i = 5 Then FLAG_NET_OR_GROSS = 0
                    End If
                End If

                If FLAG_NET_OR_GROSS Then
                    SpareLin += 1
                    tbl.Cell(RowCount, SpareLin).Range.Text = F
                End If
            Next
        End If

        For CodAcc = 1 To GET_Num_Acc()
            CondPrint = AccessoriesCalcs.IsAccSelected(CodAcc)
            ' Which record an accessory reads, and whether unselected accessories are printed,
            ' depends on these checks. The second branch prints every accessory.
            If IS_NEW_ACC() Then                ' EXISTING ACCESSORIES
                AcsryRecNum = CodAcc + 2
            ElseIf IsUser("GARRINIX") Then
                AcsryRecNum = AccessoriesCalcs.AcsoryRecno(CodAcc) '  09/09/2014 - fix problem on recno for OFF (now also NEW accessories have been stored)
                CondPrint = True
            Else
                AcsryRecNum = CodAcc
            End If

            If CondPrint = True Then
                ValToPrint = AcsrPrice(CodAcc) '    New Accessory
                ' These product lines skip the price factor. The currency change is applied before
                ' rounding, so the unit price shown is the one multiplied below.
                If IS_MTL() OrElse IS_CCN() Or IS_CCN_ECM() Then
                    ' NESSUN fattore di prezzo
                Else
                    ValToPrint *= FattPrezzo
                End If
                ValToPrint = Set_CHANGE(ValToPrint)
                ValToPrint = SetDecimals(ValToPrint)
                tbl.Rows.Add()
                RowCount += 1   '28/10/2014
                tbl.Cell(RowCount, 1).BottomPadding = CellPad
                GetFileAcsry()
                F = accNam(2)                                       ' Write 'Apice - 02
                tbl.Cell(RowCount, 1).Range.Text = F
                VLPr = ValToPrint
                VLMt = AccessoriesCalcs.Give_Acc_Pieces(CodAcc)

                VLTot = VLPr * VLMt     ' Calc Total amount
                VLTotN = SetDecimals(VLTot * Sconto)
                PREZ_TOT_LIST += VLTot
                PREZ_TOT_NET += VLTotN

                SpareLin = 1
                For i = 2 To 6
                    ' -----
                    If i = 2 Then F = Format(VLPr, FmtPrice)                    '20/09/2012
                    If i = 3 Then F = Format(VLMt, "0")
                    If i = 4 Then F = Format(VLTot, FmtPrice)
                    If i = 5 Then F = Format(((100 - (Sconto * 100))), FmtPrice)
                    If i = 6 Then F = Format(VLTotN, FmtPrice)

                    FLAG_NET_OR_GROSS = 1                                       ' OR NET or GROSS (20/09/2012)
                    If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
                        If InOff.StampoPrezGross <> 0 Then          ' Gross
                            If i > 4 Then FLAG_NET_OR_GROSS = 0
                        ElseIf InOff.StampoPrezNet <> 0 Then        ' Net
                            If i = 2 Then FLAG_NET_OR_GROSS = 0
                            If i = 4 Then FLAG_NET_OR_GROSS = 0
                            If i = 5 Then FLAG_NET_OR_GROSS = 0
                        End If
                    End If

                    If FLAG_NET_OR_GROSS Then
                        SpareLin += 1
                        tbl.Cell(RowCount, SpareLin).Range.Text = F    '20/09/2012
                    End If
                    ' ----- 
                Next
            End If
        Next
        ' ----- Totali -----
        tbl.Rows.Add()
        RowCount += 1   '28/10/2014
        tbl.Cell(RowCount, 1).Range.Text = Wtabelle2.FramLin()
        ' The gross total always goes to column 4, which is the total column in both the full and
        ' the gross layouts. The net total goes to column 6 when both are printed, and to column 3
        ' when only net is printed.
        SpareLin = 4 ' GROSS PRICE    '20/09/2012
        If InOff.StampoPrezGross <> 0 Then tbl.Cell(RowCount, SpareLin).Range.Text = Format(PREZ_TOT_LIST, u)
        If (InOff.StampoPrezNet And InOff.StampoPrezGross) <> 0 Then
            SpareLin = 6 ' NET PRICE
        ElseIf InOff.StampoPrezNet <> 0 Then
            SpareLin = 3
        End If
        If InOff.StampoPrezNet <> 0 Then tbl.Cell(RowCount, SpareLin).Range.Text = Format(PREZ_TOT_NET, u)

        ' --- Sfondo sulla prima linea e righe alternate, tutte allineate ---
        tbl.Rows(1).Shading.BackgroundPatternColor = 12903679          ' RGB(255, 228, 196)
        ' ----
        For JJ = 2 To RowCount
            ' Only odd rows from 3 onward are shaded, which gives alternating bands below the
            ' header.
            If (JJ Mod 2) Then ' Riga Intera
                tbl.Rows(JJ).Shading.BackgroundPatternColor = 14737632  ' RGB(224, 224, 224)
            End If
            tbl.Rows(JJ).Alignment = 1
        Next

        ' ------------------------------
        tbl.Cell(1, 1).merge(tbl.Cell(1, NumColum))
        ' ------------------------------
        tbl.Cell(1, 1).Range.ParagraphFormat.Alignment = 1      ' 0 = Left
        tbl.Cell(1, 1).Range.Font.Bold = True
        tbl.Rows.Alignment = 1                                  ' bug fix

        ' Fix bug on last table [o5]
        Selection.EndOf(wdSection, wdMove)      ' Was wdLine
        Selection.Collapse(Direction:=wdCollapseEnd)

    End Sub

    ''' <summary>
    ''' The three-speed performance table in Word: the rows of text group 84 with one tab-aligned value
    ''' per saved speed, written as for the other speed ranges (PrtOpDat6Speed).
    ''' </summary>
    Private Sub WORD_PrtOpDat3Speed()
        PrtOpDatSpeeds(FIRST_POS_OF_SPEEDS_SAVED, LAST_POS_OF_SPEEDS_SAVED, SELECTED_COLUMN, H_SPEED_NAME, H_VOLT, H_TU, H_qw,
            H_Power, H_PSE, H_dpw, H_LAT, H_Condensed_water)
    End Sub

    ''' <summary>
    ''' The technical data of the position (DatiTec_Rows) as a Word table: the labels in a 40% column,
    ''' one column per speed, the title across the first row; the note follows the table.
    ''' </summary>
    Private Sub WORD_PrintDatiTec()
        Dim Title As String = "", Note As String = ""
        Dim Rows As List(Of String()) = DatiTec_Rows(Title, Note)
        Dim n As Integer = Rows(0).Length - 1
        Dim Widths(n) As Single
        Widths(0) = If(n > 0, 40, 100)
        For k As Integer = 1 To n
            Widths(k) = 60 / n
        Next
        WORD_PrintTable(Title, Widths, Rows)
        If Trim(Note) <> "" Then
            F = "\" & Trim(Note) : SendPrn()
        End If
    End Sub

    ''' <summary>
    ''' The selected accessories of the position as a Word table, as PrintAccessor writes the PDF and
    ''' DOCX ones: the title of text group 38 across the first row, then the number and name of each
    ''' accessory. Accessories without a name are left out.
    ''' </summary>
    Private Sub WORD_PrintAccessor()
        Dim b As Boolean, s As String
        Dim Rows As New List(Of String())
        FrameParm(38)
        Dim TABLE4 As String = FramLin()
        If TABLE4.StartsWith("!") Then TABLE4 = TABLE4.Substring(1)
        ' The column titles are read as PrintAccessor reads them, so the group is read to its end.
        a2 = FramLin() : a3 = FramLin() : a4 = FramLin() : a5 = FramLin() : a6 = FramLin() : a7 = FramLin()
        For CodAcc = 1 To GET_Num_Acc()
            If IS_NEW_ACC() Then
                b = AccessoriesCalcs.IsAccSelected(CodAcc)
                AcsryRecNum = CodAcc + 2
            ElseIf IsUser("GARRINIX") Then
                AcsryRecNum = AccessoriesCalcs.AcsoryRecno(CodAcc)
                b = True
            Else
                AcsryRecNum = CodAcc
                b = AccessoriesCalcs.IsAccSelected(CodAcc)
            End If
            If b Then
                GetFileAcsry()
                s = accNam(2)
                If s <> "" Then Rows.Add({Format(Rows.Count + 1, "0") & ".", s})
            End If
        Next CodAcc
        WORD_PrintTable(TABLE4, {5, 95}, Rows)
    End Sub

    ''' <summary>
    ''' Writes a table at the end of the document as WORD_PrtPrez writes the price table: bordered, its
    ''' columns Widths percent of the text width, Title merged across the shaded first row, then one row
    ''' per entry of Rows, filled from the left; a row with fewer cells than columns has its last cell
    ''' merged across the rest.
    ''' </summary>
    Private Sub WORD_PrintTable(ByVal Title As String, ByVal Widths() As Single, ByVal Rows As List(Of String()))
        Dim NumColum As Integer = Widths.Length
        Selection.EndOf(wdSection, wdMove)
        Selection.Collapse(Direction:=wdCollapseEnd)
        Selection.TypeParagraph()
        rng = ThisDocument.Content
        rng.Collapse(wdCollapseEnd)
        tbl = Selection.Tables.Add(rng, 1, NumColum)
        tbl.Rows(1).HeadingFormat = True
        tbl.Rows.AllowBreakAcrossPages = False
        With tbl.Borders
            .Enable = 1
            .InsideLineStyle = 1
            .OutsideLineStyle = 7
        End With
        Dim CPROG As Single = (ThisDocument.PageSetup.PageWidth - ThisDocument.PageSetup.LeftMargin - ThisDocument.PageSetup.RightMargin) / 100
        For k As Integer = 1 To NumColum
            tbl.Columns(k).Width = CPROG * Widths(k - 1)
        Next
        tbl.Cell(1, 1).Range.Text = Title
        For r As Integer = 0 To Rows.Count - 1
            tbl.Rows.Add()
            For k As Integer = 1 To Math.Min(Rows(r).Length, NumColum)
                tbl.Cell(r + 2, k).Range.Text = Rows(r)(k - 1)
            Next
        Next
        ' The merges come last, as in WORD_PrtPrez: a row added after a merged one would take its shape.
        For r As Integer = 0 To Rows.Count - 1
            If Rows(r).Length < NumColum Then tbl.Cell(r + 2, Rows(r).Length).merge(tbl.Cell(r + 2, NumColum))
        Next
        tbl.Rows(1).Shading.BackgroundPatternColor = 12903679          ' RGB(255, 228, 196)
        tbl.Cell(1, 1).merge(tbl.Cell(1, NumColum))
        tbl.Cell(1, 1).Range.ParagraphFormat.Alignment = 1
        tbl.Cell(1, 1).Range.Font.Bold = True
        Selection.EndOf(wdSection, wdMove)
        Selection.Collapse(Direction:=wdCollapseEnd)
    End Sub

End Module

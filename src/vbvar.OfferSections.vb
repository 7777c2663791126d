' Builds the printed sections of an offer for one output target at a time (PDF2, DOCX, Word,
' rtf_BOX or the plain SendPrn stream). These sections are the page header, each position's
' description, model, design conditions, accessories, prices and closing conditions. Each section
' selects a frame with FrameParm and then reads its lines in a fixed order with FramLin, so
' skipping a read would shift every later line. DoOnePos orders the sections for the current
' position, ActualPos, and the result depends on AccesoriesSelection, IsCommonDescr, the InOff
' print flags and IsUser checks. Shared module state carries layout between calls, such as the
' section types, USE_TABS, Is_First_Page_And_Descr_Printed and the open PDF2 or DOCX table.
Partial Module vbvar

    Private Application As Object

    Private Sub Titolo() 'method to print the header 
        PDF2_SECTION_TYPE = PDF2_SECTION.Simple_Text
        DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text

        ' Page numbering for PDF2 restarts at 1 each time the header routine runs.
        PDF2_PAGE_NUMBER = 1

        FrameParm(29)
        FunzNam(1) = FramLin()
        FunzNam(2) = FramLin()
        ' Computed as 66 minus BottomMarg, so a BottomMarg of 6 gives 60.
        NLM = CShort(66 - BottomMarg)
        ' PG, the value printed after TPag on the offer line, is reset only when a header is
        ' printed.
        If InOff.StampoIntestaz = True Then PG = 1
        Indent = IndentStart
        Paragraf = 0
        ' Builds a run of TopMarg1 backslashes, so 3 gives "\\\". Only outputs other than PDF2 and
        ' DOCX send it; PDF2 lowers PDF_Y by 0.4 instead, and DOCX does neither.
        F = New String("\"c, TopMarg1)
        If OutType = OUT_TYPE.PDF2 Then
            PDF_Y = PDF_Y - 0.4
        ElseIf OutType <> OUT_TYPE.DOCX Then
            SendPrn()
        End If
        If InOff.StampoIntestaz Then 'print the header only if header permission is true
            If OutType <> OUT_TYPE.DOCX Then
                F = "" : SendPrn() 'L'intestazione tende a "scendere" di mezza linea!
                F = "\" : SendPrn()
            End If
            ' The first header line is sent and the second is read but not sent, which keeps the
            ' later reads in frame order.
            F = FramLin() : SendPrn()
            F = FramLin()
            If OutType = OUT_TYPE.PDF2 Then
                F = "\" : SendPrn()
                PDF2_SECTION_TYPE = PDF2_SECTION.Simple_Text_With_Tabs
                ' PDF2 uses two columns, left then right aligned. DOCX builds a borderless one-row
                ' table of 25/55/20 whose last column is right aligned, so the date and page
                ' number sit on the right.
                PDF2_SET_TABLE_COLUMNS({25, 100}, {-1, 1})
            ElseIf OutType = OUT_TYPE.DOCX Then
                DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs
                Dim colWidths() As Single = New Single() {25, 55, 20}
                DOCX_TABS_ALIGN = {-1, -1, 1} '-1: Left, 1: Right, 0: Centred
                DOCX_Current_Table = DOCX_Current_Paragraph.InsertTableAfterSelf(1, colWidths.Length)
                DOCX_Current_Table.SetWidths(colWidths)
                DOCX_Current_Table.Design = Novacode.TableDesign.None
                DOCX_TABLE_ROW = 0
            ElseIf OutType = OUT_TYPE.rtf_BOX Then
                SetTabStops_RTFBox({20, 80})
            Else
                ' Word output gets a left tab at 20 and a right tab at 95; the remaining stops are
                ' all left at 100.
                SetTabStops_WORD(20, "l", 95, "r", 100, "l", 100, "l", 100, "l", 100, "l", 100, "l", 100, "l")
            End If
            ' USE_TABS stays on only while the tabbed header rows are sent and is switched off
            ' again before the routine returns.
            USE_TABS = True

            F = "\" : SendPrn()
            ' The five labels are read in frame order, and a trailing space separates each label
            ' from its value.
            TCustomer = FramLin() + " "
            TAgente = FramLin() + " "
            TJob = FramLin() + " "
            TOff = FramLin() + " "
            TPag = FramLin()

            ' Each Replace turns a run of n spaces into ceil(n/2) spaces, so five passes reduce
            ' any run of up to 32 spaces to one. For example, 8 spaces become 4, then 2, then 1.
            For i As Integer = 1 To 5
                TCustomer = Replace(TCustomer, "  ", " ")
                TAgente = Replace(TAgente, "  ", " ")
                TJob = Replace(TJob, "  ", " ")
                TOff = Replace(TOff, "  ", " ")
            Next i
            ' For GARRINIX the header lines are still read, but customer, agent, job and offer are
            ' not printed.
            If IsUser("GARRINIX") = False Then

                ' Customer and date share one tabbed row; the offer number and the page value
                ' share another.
                F = TCustomer & vbTab & InOff.Customer _
                  & vbTab & InOff.Dat
                SendPrn() : F = "\" : SendPrn()
                F = TAgente & vbTab & InOff.Agente : SendPrn() : F = "\" : SendPrn()

                F = TJob & vbTab & InOff.Job : SendPrn() : F = "\" : SendPrn()
                F = TOff & vbTab & InOff.NumOff _
                  & vbTab & TPag & Str(PG)
                SendPrn() : F = "\" : SendPrn()

                Insert_Separation_Line()
            End If

            USE_TABS = False
            ' DOCX closing step: the table is fitted to the window, and a new paragraph after it
            ' becomes the current one so that later text lands below the table. The table
            ' reference is then cleared.
            If OutType = OUT_TYPE.DOCX Then
                DOCX_Current_Table.AutoFit = Novacode.AutoFit.Window
                DOCX_Current_Paragraph = DOCX_Current_Table.InsertParagraphAfterSelf(" ")
                DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text
                DOCX_Current_Table = Nothing
            End If

        End If

    End Sub


    Private Sub DoOnePos() 'method to print each position
        ' Position data must be loaded first because every later section reads from it.
        SetDataOfOnePos()

        ' Resets the PDF2 column mode, draw style and fonts, which earlier sections or positions
        ' may have changed.
        PDF2_2COLUMNS_TEXT = False
        PDF2_DrawStyle = PdfFileWriter.DrawStyle.Normal
        PDF2_FONT = ArialNormal
        SelFontName = SelFontNameProp

        ' In the accessories phase only accessories, prices and the MELREMEX drawing are printed.
        If AccesoriesSelection = False Then ' Not Acccesories calculations phase.

            '>>>>>>>>>>>>>>>>>>>> STAMPO LE DESCRIZIONI DELLA SCHEDA <<<<<<<<<<<<<<<<<
            If InOff.StampoDescr Then
                ' Shared descriptions print once, before the model of position 1. The flag set
                ' here makes PrintModel start the model on a new page.
                If IsCommonDescr Then
                    If ActualPos = 1 Then
                        PrtDescr()
                        Is_First_Page_And_Descr_Printed = True
                    End If
                End If
            End If
            ' Lets the user interface process pending messages between sections of a long print
            ' run.
            System.Windows.Forms.Application.DoEvents()

            '>>>>>>>>>>>>>>>>>>>> STAMPO IL MODELLO <<<<<<<<<<<<<<<<<
            PrintModel()

            '>>>>>>>>>>>>>>>>>>>> STAMPO LE CONDIZIONI DI PROGETTO <<<<<<<<<<<<<<<<<
            If SCELTA() Then
                PrintReqCondit()
            End If
        End If
        ' Accessories are printed in both phases; PrintAccessor itself decides whether there is
        ' anything to list.
        PrintAccessor()

        System.Windows.Forms.Application.DoEvents()
        If AccesoriesSelection = False Then ' not accessories calculations phase
            '>>>>>> STAMPA IL NUMERO DI FUNZIONI CICLO - RISCALDAMENTO 
            'NelCiclo, Fun=1 è il Raffrescamento e Fun=2 è il Riscaldamento
            If QFun = 1 Then Fun = 1 : PrtOpDat()
            ' QFun 1 prints only Fun 1 and QFun 2 only Fun 2. Values 3 and 5 print Fun 2 before
            ' Fun 1, values 4 and 6 print Fun 1 first, and any other value prints no operating
            ' data.
            If QFun = 2 Then Fun = 2 : PrtOpDat()
            If QFun = 3 Or QFun = 5 Then Fun = 2 : PrtOpDat() : Fun = 1 : PrtOpDat() 'QFun == 3, BOTH COOLING AND HEATING
            If QFun = 4 Or QFun = 6 Then Fun = 1 : PrtOpDat() : Fun = 2 : PrtOpDat() 'QFun == 4, COOLING AND 2HEATINGS

            System.Windows.Forms.Application.DoEvents()

            If InOff.PrintDatiTec Then PrintDatiTec()

            '>>>>>>>>>>>>>>>>>>>> STAMPO I PREZZI <<<<<<<<<<<<<<<<<
        End If 'Not Acccesories calculations phase
        ' ROVER offers never print prices or closing conditions.
        If IsUser("ROVER") = False Then
            If InOff.StampoPrezGross Or InOff.StampoPrezNet Then PrtPrez()
        End If

        System.Windows.Forms.Application.DoEvents()
        '>>>>>>>>>>>>>>>>>>>> STAMPO LE DESCRIZIONI DELLA SCHEDA <<<<<<<<<<<<<<<<< 
        If AccesoriesSelection = False Then 'Not Acccesories calculations phase
            If InOff.StampoDescr Then
                ' Descriptions that are not shared print for every position, after its prices,
                ' unlike the shared ones printed before position 1's model.
                If IsCommonDescr = 0 Then
                    PrtDescr()

                End If
            End If


            If IsUser("ROVER") = False Then StampoCondiz()
        End If

        System.Windows.Forms.Application.DoEvents()

        If IsUser("MELREMEX") Then
            ' Drawings are added only for MELREMEX positions flagged in DRAWING_at_Position.
            ' rtf_BOX and the plain stream get none.
            If DRAWING_at_Position(ActualPos) Then
                If OutType = OUT_TYPE.MS_WORD_INVISIB Or OutType = OUT_TYPE.MS_WORD_VISIB Then

                    WORD_Add_Picture()
                ElseIf OutType = OUT_TYPE.PDF2 Then
                    PDF2_Add_Picture()
                    ' No page break follows the drawing of the last position, so the document does
                    ' not end with an empty page.
                    If ActualPos < InOff.NumOfPositions Then
                        PDF2_PAGE_BREAK() 'Add a page break
                    End If
                ElseIf OutType = OUT_TYPE.DOCX Then
                    DOCX_Add_Picture()
                End If
            End If
        End If


    End Sub

    Private Sub StampoCondiz()
        If IsUser("GARRINIX") = False Then
            ' Closing conditions are printed once, after the last position, and never for
            ' GARRINIX.
            If ActualPos = InOff.NumOfPositions Then

                ' FAIR French offers use their own bottom text, which does not depend on
                ' InOff.StampoCondiz.
                If IsUser("FAIR") And Lang_Name_Code = "FR" Then
                    BOTTOM_TEXT_FAIR()


                Else
                    If InOff.StampoCondiz = True Then
                        ' Frame 20 supplies six condition lines. Outside PDF2 each line gets an
                        ' extra "\" after it; PDF2 collects them in a text box that is committed
                        ' at the end.
                        PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText
                        If OutType = OUT_TYPE.DOCX Then DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text
                        FrameParm(20)
                        F = "\" : SendPrn()

                        If IsUser("MELREMEX") Then
                            ' MELREMEX reads this line without sending it, so the following
                            ' FramLin calls still get the same lines as for other users.
                            F = FramLin()
                        Else

                            F = FramLin() : SendPrn()
                            If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()
                        End If

                        F = "\" : SendPrn()
                        F = FramLin() : SendPrn()
                        If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()

                        F = "\" : SendPrn()
                        F = FramLin() : SendPrn()
                        If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()

                        F = "\" : SendPrn()
                        F = FramLin() : SendPrn()
                        If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()

                        F = "\" : SendPrn()
                        F = FramLin() : SendPrn()
                        If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()

                        F = "\" : SendPrn()
                        F = FramLin() : SendPrn()
                        If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()

                        F = "\" : SendPrn() 'EMPTY LINE
                        If OutType = OUT_TYPE.PDF2 Then PDF2_Commit_TextBox()
                    End If
                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' Reads seven lines of frame 20. Each assignment overwrites F, so only the seventh line
    ''' reaches SendPrn.
    ''' </summary>
    Private Sub BOTTOM_TEXT_FAIR()
        PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText
        If OutType = OUT_TYPE.DOCX Then DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text

        FrameParm(20)
        F = "\" : SendPrn()
        F = FramLin()
        F = FramLin()
        F = FramLin()
        F = FramLin()
        F = FramLin()
        F = FramLin()
        F = FramLin()
        SendPrn()

        ' As in StampoCondiz, the extra "\" is for outputs other than PDF2, while PDF2 commits its
        ' text box instead.
        If OutType <> OUT_TYPE.PDF2 Then F = "\" : SendPrn()
        If OutType = OUT_TYPE.PDF2 Then PDF2_Commit_TextBox()
    End Sub

    Private Sub PrtDescr()
        PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText

        If OutType = OUT_TYPE.DOCX Then
            DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text
            DOCX_Current_Paragraph.Alignment = Novacode.Alignment.left
        End If
        ' SYROTOR uses a two-column PDF2 box and one description block chosen by product family,
        ' then jumps past the general family handling.
        If IsUser("SYROTOR") Then
            PDF2_2COLUMNS_TEXT = True
            ' The PDF2 text box is created only if none is open yet.
            If OutType = OUT_TYPE.PDF2 AndAlso box2 Is Nothing Then PDF2_CREATE_TEXTBOX()
            Paragraf = -1

            If IS_CVP() Or IS_CVP_ECM() Then X = 110 'cort                      
            If IS_SK() Or IS_SKECM() Then X = 111 'syrotor                      
            If IS_SKJECM() Then X = 129
            If IS_CRC() Or IS_CRC_ECM() Then X = 112 'cr                        
            If IS_CRT() Or IS_CRTECM() Then X = 113 'cr                         
            If IS_MTL() Or IS_MTL_ECM() Then X = 114 'mtc                       
            If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Then X = 115

            PrintAll()
            GoTo STAMPO_PUNTI
        End If

        ' Every other user first gets the offered product line (block 21) and then family-specific
        ' blocks.
        TYPE_OFFERED_PRODUCT_LINE()
        Paragraf = -1 'OFFERED PRODUCT LINE. In Output_Tabelle.vb
        X = 21 : PrintAll() 'PRINTS Offered Product line in Model descriptions file for each model.
        If IS_SKJECM() Then '
            ' SKJ ECM picks block 127 when SK_Version_MB is positive, otherwise 126, and then
            ' always adds block 128.
            If inp(ActualPos).SK_Version_MB > 0 Then X = 127 Else X = 126
            PrintAll()
            'Solo SKJ
            X = 128 'STRAP GUARD
            Paragraf = -1
            PrintAll()
        ElseIf IS_CFF_ECM() Then
            ' Blocks 118 and 122 are skipped, so 117, 119, 120, 121, 123, 124 and 125 are printed:
            ' seven blocks.
            For X = 117 To 125
                If X = 118 OrElse X = 122 Then Continue For
                Paragraf = -1
                PrintAll()
            Next X
        ElseIf IS_CVP() Or IS_CVP_ECM() Then
            Paragraf = -1
            X = 106 : PrintAll() 'POWER SUPPLY 
            ' Plain CVP units get block 107 and CVP ECM units block 108, between blocks 106 and
            ' 109.
            If Utils.IS_CVP Then X = 107 Else X = 108
            Paragraf = -1
            PrintAll() 'NOMINAL VOLTAGE

            Paragraf = -1
            X = 109 : PrintAll() 'number of phases             
        ElseIf IS_MTL() Or IS_MTL_ECM() Then

            PrtDescrMT()
        ElseIf IS_CCN() Or IS_CCN_ECM() Then
            PrtDescrCCN()
        Else

            PrtOneDescr()
        End If


' Both the SYROTOR jump and the normal path end here, so the PDF2 text box is committed once per
' description.
STAMPO_PUNTI: If OutType = OUT_TYPE.PDF2 Then PDF2_Commit_TextBox()

    End Sub

    Private Sub PrintModel()
        PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText
        Dim pageBreakAdded As Boolean
        FrameParm(30)

        pageBreakAdded = False
        ' A page break needs two things: a shared description was printed first, and for PDF2 the
        ' cursor has moved more than 0.1 below the header position. Each branch clears the flag so
        ' the break happens only once. rtf_BOX and the plain stream never break and leave the flag
        ' set.
        If OutType = OUT_TYPE.PDF2 And PDF_Y < PDF_Y_UNDER_HEADER - 0.1F Then
            If Is_First_Page_And_Descr_Printed Then
                PDF2_PAGE_BREAK() 'Add a page break
                pageBreakAdded = True
            End If
            Is_First_Page_And_Descr_Printed = False
        ElseIf OutType = OUT_TYPE.MS_WORD_VISIB Or OutType = OUT_TYPE.MS_WORD_INVISIB Then
            If Is_First_Page_And_Descr_Printed Then
                ' In the Word object model, break type 7 is a page break.
                Selection.InsertBreak(7) 'Add a page break
                pageBreakAdded = True
            End If
            Is_First_Page_And_Descr_Printed = False
        ElseIf OutType = OUT_TYPE.DOCX Then
            If Is_First_Page_And_Descr_Printed Then
                DOCX_PAGE_BREAK() 'Add a page break
                pageBreakAdded = True
            End If
            Is_First_Page_And_Descr_Printed = False
            DOCX_Current_Paragraph.Alignment = Novacode.Alignment.left
        End If
        ' Without a page break, two "\" lines separate the model from the preceding section.
        If pageBreakAdded = False Then
            F = "\" : SendPrn()
            F = "\" : SendPrn()
        End If
        ' The position name follows the first line of frame 30; the second line is sent on its
        ' own.
        F = FramLin() & " " & inp(ActualPos).Posiz : SendPrn()
        'modello var P implicito
        F = "\" : SendPrn()
        F = "\" : SendPrn()

        F = FramLin() : SendPrn() 'modello figura 
        F = "\" : SendPrn()
        'modello selezionato
        ModelP = ActualModelName_1speed 'TAKES MODEL NAME
        If IsUser("QUAVEVEL") Then
            ModelDescrQuavevel()
        Else
            ModelDescr()
        End If

        If OutType = OUT_TYPE.PDF2 Then
            PDF2_Commit_TextBox()
        End If
    End Sub

    Private Sub PrintReqCondit()
        PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText
        USE_TABS = False 'added 20161108
        ' Frame 31 is used whenever heating is involved (QFun 2, 3 or 5) and frame 32 otherwise.
        If QFun = 2 Or QFun = 3 Or QFun = 5 Then
            FrameParm(31)
        Else
            FrameParm(32)
        End If
        F = FramLin() : a2 = FramLin()
        ' Both title lines are always read so the frame stays aligned. CRS and MTL families send
        ' the second one instead of the first.
        If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Or IS_MTL() Then F = a2
        SendPrn()
        If QFun = 2 Or QFun = 3 Or QFun = 5 Then
            ' The cooling line is always read, but it is sent only when sensible power is
            ' requested. CoolingPower takes Raff.PS in that case and Raff.PR otherwise.
            F = FramLin()
            If inp(ActualPos).IsSensPower Then
                CoolingPower = inp(ActualPos).Raff.PS
                SendPrn() 'Cooling line'
            Else
                CoolingPower = inp(ActualPos).Raff.PR
            End If

            F = FramLin() : SendPrn()
            ' The power is divided by F860 and formatted with no decimals. The unit shown depends
            ' on UniMis.
            u = "#####0" : ValToPrint = CoolingPower / F860 : Print2()
            If UniMis Then F = "W" Else F = "kcal/h"
            SendPrn()
        Else
            F = FramLin() : SendPrn() 'OPTIONAL FIELD IN REQUIRED CONDITIONS
            u = "#####0"
            ValToPrint = inp(ActualPos).Risc.PS / F860
            Print2()
            If UniMis Then F = "W" Else F = "kcal/h"
            SendPrn()
        End If
        ' The speed range names are inserted between the last frame line and the closing ".\".
        F = Speed_Range_Names_in_input_2(False)
        F = FramLin() & " " & F & ".\" : SendPrn() 'End paragraph
        If OutType = OUT_TYPE.PDF2 Then
            PDF2_Commit_TextBox()
        End If
    End Sub

    Private Sub PrintAccessor()
        Dim lastCode As Integer, isSelected As Boolean
        ' For GARRINIX nothing is scanned. Accessories print only when StampoCondiz is nonzero, and
        ' every listed record is treated as selected.
        If IsUser("GARRINIX") = True Then
            If InOff.StampoCondiz = 0 Then GoTo NO_ACCESSORIES
        Else
            ' The scan stops at the first selected code, and trov becomes -1, which is True in
            ' Visual Basic. With no selected code the routine prints nothing.
            trov = 0
            lastCode = GET_Num_Acc()
            ' For these families the selection scan runs to 1000 codes instead of GET_Num_Acc().
            If IS_SKJECM() Or IS_CFR() Or IS_CFF_ECM() Then lastCode = 1000

            For CodAcc = 1 To lastCode
                isSelected = AccessoriesCalcs.IsAccSelected(CodAcc)
                If isSelected Then trov = -1 : Exit For
            Next CodAcc
            If Not trov Then GoTo NO_ACCESSORIES
        End If
        ' Word output is built by WORD_PrintAccessor, so the frame reads below are skipped.
        If OutType = OUT_TYPE.MS_WORD_INVISIB Or OutType = OUT_TYPE.MS_WORD_VISIB Then WORD_PrintAccessor() : Exit Sub

        ' Frame 38 begins with the table title, TABLE4, followed by six lines stored in a2 to a7.
        FrameParm(38)
        Dim TABLE4 As String
        TABLE4 = FramLin() 'LINE WITH FONT TYPE 4
        If OutType <> OUT_TYPE.PDF2 AndAlso OutType <> OUT_TYPE.DOCX Then
            F = "\" : SendPrn()
            Paragraf = -1
            F = TABLE4 : SendPrn()
        End If

        a2 = FramLin()
        a3 = FramLin()

        a4 = FramLin()
        a5 = FramLin()
        a6 = FramLin()
        a7 = FramLin()

        PDF_JUSTIFY = True
        If OutType = OUT_TYPE.PDF2 Then
            PDF2_SECTION_TYPE = PDF2_SECTION.Table_Box_AddText
            ' PDF2 uses a two-column table of 5/95 with a centred number column and a left-aligned
            ' text column. The title goes in a bold centred header, without a leading "!".
            PDF2_SET_TABLE_COLUMNS({5, 95}, {0, -1})
            TableAreaRight = PDF2_PageWidth - 0.6
            PDF2_TABLE_CENTER_PAGE_WIDTH = True
            PDF2_Create_TABLE()

            If TABLE4.StartsWith("!") Then TABLE4 = TABLE4.Substring(1)


            PDF2_Table.DefaultHeaderStyle.Alignment = ContentAlignment.MiddleCenter
            PDF2_Table.DefaultHeaderStyle.TextBoxTextJustify = PdfFileWriter.TextBoxJustify.Center
            PDF2_Table.DefaultHeaderStyle.Font = ArialBold
            PDF2_Table.Header(1).Value = TABLE4

            PDF2_start_col = 0
            PDF2_end_col = 1
            PDF2_MERGE_text = TABLE4
            CONNECTION2_row = -1
            CONNECTION_row = -1
            DIMENSIONS_row = -1

        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs
            ' DOCX uses the same 5/95 split. The title sits in row 0 with both cells merged and a
            ' bisque fill, and DOCX_TABLE_ROW is set to 1 so that the first accessory gets number
            ' 1.
            Dim colWidths() As Single = New Single() {5, 95}
            DOCX_TABS_ALIGN = {0, -1} '-1: Left, 1: Right, 0: Centred
            DOCX_Current_Table = DOCX_Current_Paragraph.InsertTableAfterSelf(1, colWidths.Length)
            DOCX_Current_Table.SetWidths(colWidths)
            DOCX_Current_Table.Design = Novacode.TableDesign.TableGrid
            DOCX_TABLE_ROW = 0
            If TABLE4.StartsWith("!") Then TABLE4 = TABLE4.Substring(1)
            'Insert the title
            DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.InsertText(TABLE4, False, DOCX_Current_Formatting)
            DOCX_Current_Table.Rows(0).MergeCells(0, 1)
            DOCX_TABLE_ROW = 1
            ' Removes the row's second paragraph after the merge, leaving only the title
            ' paragraph.
            DOCX_Current_Table.Rows(0).Paragraphs(1).Remove(False)
            DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.Alignment = Novacode.Alignment.center
            DOCX_Current_Table.Rows(0).Cells(0).FillColor = Color.Bisque
        End If
        For CodAcc = 1 To GET_Num_Acc()
            ' New-style accessory codes sit two records later, so code 1 reads record 3. GARRINIX
            ' maps codes through AcsoryRecno and treats every code as selected. Otherwise the
            ' record number equals the code.
            If IS_NEW_ACC() Then
                isSelected = AccessoriesCalcs.IsAccSelected(CodAcc)
                AcsryRecNum = CShort(CodAcc + 2)
            ElseIf IsUser("GARRINIX") Then
                AcsryRecNum = AccessoriesCalcs.AcsoryRecno(CodAcc)
                isSelected = True
            Else
                AcsryRecNum = CodAcc
                isSelected = AccessoriesCalcs.IsAccSelected(CodAcc)
            End If
            If isSelected Then
                GetFileAcsry()
                Dim s As String = accNam(2)
                ' Records with an empty name are skipped and do not use up a number, because PDF2
                ' numbers rows by RowNumber + 1 and DOCX by DOCX_TABLE_ROW.
                If s = "" Then Continue For
                If OutType = OUT_TYPE.PDF2 Then
                    PDF2_Table.Cell(0).Value = Format(PDF2_Table.RowNumber + 1, "")
                    PDF2_Table.Cell(1).Value = s
                    PDF2_Table_Draw_Row()
                ElseIf OutType = OUT_TYPE.DOCX Then
                    DOCX_TypeText(Format(DOCX_TABLE_ROW, "0") & "." & vbTab & s)
                Else
                    F = "\" : SendPrn()
                    F = s : SendPrn()
                End If
            End If
        Next CodAcc
        If OutType = OUT_TYPE.PDF2 Then
            ' The PDF2 table is closed and released so the next section starts without it.
            Table_Closed = True
            PDF2_Table.Close()
            PDF2_Table = Nothing
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_Current_Table.AutoFit = Novacode.AutoFit.Window
            DOCX_REFINE_TABLE()
        Else
            F = "\" : SendPrn()
            PDF_JUSTIFY = False
            PDF2_TEXTBOX_INDENT = 0
        End If
NO_ACCESSORIES:
    End Sub


    Private Sub Give_MODEL_DESCR_BY_EXECUTION()
        ' The rtf_BOX output never gets an execution description.
        If OutType = OUT_TYPE.rtf_BOX Then
            MODEL_DESCR_BY_EXECUTION = ""
        Else
            ' With one speed the 1speed description is used; otherwise element 1 of the H_ array
            ' is used.
            If NumOfSpeeds_Full = 1 Then
                MODEL_DESCR_BY_EXECUTION = MODEL_DESCR_BY_EXECUTION_1speed
            Else
                MODEL_DESCR_BY_EXECUTION = H_MODEL_DESCR_BY_EXECUTION(1)
            End If
        End If

    End Sub


    Private Sub GiveModelPrice()

        ' The same one-speed rule picks both the price and the warehouse code, so they always come
        ' from the same source.
        If NumOfSpeeds_Full = 1 Then

            ValToPrint = PREZ_1speed
            CodiceMagaz = CodiceMagaz_1speed

        Else
            ValToPrint = H_PREZ(1)
            CodiceMagaz = H_CodiceMagaz(1)
        End If


        ' The factor is applied first and the currency change second. A GARREREL list price
        ' replaces both of them, and SetDecimals is applied last in every case.
        ValToPrint *= FattPrezzo
        ' Example: a price of 100 with FattPrezzo 0.9 and Cambio 1.5 becomes 90, then 135, and
        ' SetDecimals keeps it at 135.
        ValToPrint = Set_CHANGE(ValToPrint)


        If IsUser("GARREREL") Then
            Try
                Dim sPrice As String
                sPrice = ""
                ' A code missing from SortedList_PRICES leaves sPrice empty. Val then gives 0, so
                ' the price becomes 0 without raising an error.
                If WTAB_DATITEC2.SortedList_PRICES.ContainsKey(CodiceMagaz) Then sPrice = WTAB_DATITEC2.SortedList_PRICES(CodiceMagaz)

                ValToPrint = CSng(Val(sPrice))
            Catch ex As Exception
                ' If an exception occurs, error code 64 is set and ValToPrint keeps the converted
                ' price from the lines above.
                FANCOIL_SELECTION_ERROR_CODE = 64

                If IsNothing(CodiceMagaz) Then
                    DoMsgBox("Product code not defined, so cannot find price" & vbCr &
                             "At position number: " & ActualPos, 30000)
                Else
                    DoMsgBox("Cannot find price list" & vbCr &
                             "At position number: " & ActualPos, 30000)
                End If

            End Try
        End If

        ValToPrint = SetDecimals(ValToPrint)

    End Sub

    ''' <summary>A list price in the offer currency: the price times the exchange rate Cambio.</summary>
    Private Function Set_CHANGE(ByVal Price As Single) As Single
        ' Example: a price of 200 with Cambio 0.5 gives 100.
        Return Price * Cambio
    End Function

    ''' <summary>A price rounded to the decimals of the offer currency: none for lire (a Valuta with "LIT"), else two.</summary>
    Private Function SetDecimals(ByVal Price As Single) As Single
        ' Midpoints round away from zero. With lire, 2.5 becomes 3; with other currencies, 2.125
        ' becomes 2.13.
        Return CSng(Math.Round(Price, If(InStr(UCase(Valuta), "LIT") > 0, 0, 2), MidpointRounding.AwayFromZero))
    End Function



End Module

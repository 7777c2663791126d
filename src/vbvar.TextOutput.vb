' Loads one quotation position's inputs into shared module fields and writes formatted offer text
' to whichever output the run uses: the RTF preview box, the PDF writer, the DOCX writer or the
' Word selection. SetDataOfOnePos copies the inputs of inp(ActualPos), works out which speed
' columns to print, loads accessories and picks the execution codes. FindIfCommonDescr and
' Find_DRAWING_To_Print compare positions to decide what text and drawings can be shared. Text is
' put into F and passed to SendPrn, which splits it into lines and lets SendPrn_SubString turn
' leading markers into line breaks, bold lines, indent steps or underlined lines. TypeText, ACapo
' and the font and indent setters branch on OutType, so the same print code serves every format.
Imports PELNEDOR.Utils
Imports SpreadsheetLight
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Drawing

Partial Module vbvar

#Region "User Functions "
    ''' <summary>
    ''' It setups Fan Pelnedor data for one position
    ''' </summary>
    Friend Sub SetDataOfOnePos()
        'INPUT steps to prepare the measure of the unit to use in the spec
        SelectedUnit = inp(ActualPos).SelectedUnit
        NumOfCoils = inp(ActualPos).NumOfCoils
        QFun = inp(ActualPos).QualiFun
        CoilType = inp(ActualPos).CoilType
        Esec = inp(ActualPos).Esecuz
        FanType = inp(ActualPos).FanType '1= cassetta_estra_piatta, 2= cassetta_estra_class'
        Selected_Speed_Range = inp(ActualPos).speed 'Selected Speed Range
        mdIdx = inp(ActualPos).mdIdx 'Model Index
        Def_Params_Of_Speed_Input()
        ActualSpeed = inp(ActualPos).SelectSpeedValue 'SELECTED SPEED
        SELECTED_COLUMN = inp(ActualPos).SELECTED_SPEED_COLUMN
        SelectedSpeedValue = inp(ActualPos).SelectSpeedValue
        ' The speed count comes from the filled span: FirstSpeed_FILLED 2 and LastSpeed_FILLED 5
        ' give 4 speeds. A selected value of 3 then gives position 2, counted from 1 within that
        ' span.
        NumOfSpeeds = (inp(ActualPos).LastSpeed_FILLED - inp(ActualPos).FirstSpeed_FILLED) + 1
        LAST_POS_OF_SPEEDS_SAVED = NumOfSpeeds
        FIRST_POS_OF_SPEEDS_SAVED = 1
        SELECTED_POS_OF_SPEEDS_SAVED = (inp(ActualPos).SelectSpeedValue - inp(ActualPos).FirstSpeed_FILLED) + 1
        ' This replaces the value read a few lines above with the position inside the saved range.
        SELECTED_COLUMN = CShort(SELECTED_POS_OF_SPEEDS_SAVED)
        NumOfSpeeds_Full = (inp(ActualPos).LastSpeed - inp(ActualPos).FirstSpeed) + 1
        ' A ResaMax of -3 fixes the full speed count at 3, whatever the FirstSpeed to LastSpeed
        ' span is.
        If inp(ActualPos).ResaMax = -3 Then
            NumOfSpeeds_Full = 3
        End If

        ' There are three cases. SCELTA() narrows the output to the selected column. A range at or
        ' above InpPosSpeed_1_OF_10V, when that limit is positive, narrows it to the raw selected
        ' speed value rather than a relative position. Otherwise the whole filled range is kept,
        ' numbered from 1.
        If SCELTA() Then
            NumOfSpeeds = 1
            FIRST_POS_OF_SPEEDS_SAVED = SELECTED_COLUMN
            LAST_POS_OF_SPEEDS_SAVED = SELECTED_COLUMN
            NumOfSpeeds_Full = 1
        ElseIf Selected_Speed_Range >= InpPosSpeed_1_OF_10V And InpPosSpeed_1_OF_10V > 0 Then
            NumOfSpeeds = 1
            LAST_POS_OF_SPEEDS_SAVED = SelectedSpeedValue
            FIRST_POS_OF_SPEEDS_SAVED = SelectedSpeedValue
            SELECTED_POS_OF_SPEEDS_SAVED = SelectedSpeedValue
            NumOfSpeeds_Full = 1
        Else
            ' FIRST and LAST already hold 1 and NumOfSpeeds here, so the range stays 1 to
            ' NumOfSpeeds.
            NumOfSpeeds = LAST_POS_OF_SPEEDS_SAVED - FIRST_POS_OF_SPEEDS_SAVED + 1
            FIRST_POS_OF_SPEEDS_SAVED = 1
            LAST_POS_OF_SPEEDS_SAVED = FIRST_POS_OF_SPEEDS_SAVED + NumOfSpeeds - 1
        End If
        NUM_OF_SPEEDS_FILLED = (LAST_POS_OF_SPEEDS_SAVED - FIRST_POS_OF_SPEEDS_SAVED) + 1

        ' Accessory loading depends on the user profile. For other profiles it runs only when
        ' IS_NEW_ACC() is true.
        If IsUser("MELREMEX") Then
            MELREMEX_LOAD_ACCESSORIES()
        Else
            If IsUser("JALRAREL") Then
                JALRAREL_LOAD_ACCESSORIES()
            Else
                If IS_NEW_ACC() Then
                    NEW_LOAD_ACCESSORIES()
                End If
            End If
        End If

        ' Esec was set above and indexes Exec. The SK and SK ECM families use their own code for
        ' both ExecCode and ExecSTDCode. The families listed next get empty codes, and all others
        ' read Code and STDCode separately.
        If IS_SK() Then
            ExecCode = Exec(Esec).SKCode
            ExecSTDCode = ExecCode
        Else
            If IS_SKECM() Then
                ExecCode = Exec(Esec).SK_ECMCode
                ExecSTDCode = ExecCode
            Else
                If (IS_CVP() Or IS_CVP_ECM() Or IS_CRR_ECM() Or IS_CFR() Or IS_CFF_ECM()) Then
                    ExecCode = ""
                    ExecSTDCode = ""
                Else
                    ExecCode = Exec(Esec).Code
                    ExecSTDCode = Exec(Esec).STDCode
                End If
            End If
        End If

        ' SpeedIdx depends on which branch above ran, because the 10V branch stores an absolute
        ' speed value instead of a relative position.
        SpeedIdx = CShort(SELECTED_POS_OF_SPEEDS_SAVED)
        RiscRows_1speed = Values_For_Proj_Saving(ActualPos, SpeedIdx).RiscRows
        RaffRows_1speed = Values_For_Proj_Saving(ActualPos, SpeedIdx).RaffRows
        ActualModelName_1speed = Values_For_Proj_Saving(ActualPos, SpeedIdx).ActualModelName
        ActualModelName_1speed_GARREREL = Values_For_Proj_Saving(ActualPos, SpeedIdx).ActualModelName_GARREREL

        ' CShort of a Boolean gives -1 for True and 0 for False, so IsAirRh is -1 when AirDat is
        ' 1.
        IsAirRh = CShort(inp(ActualPos).AirDat = 1)
        IsAirTh = CShort(inp(ActualPos).AirDat = 2)

        NumUnit = inp(ActualPos).NumUnit
        GlycolConcIdx = inp(ActualPos).GlycolConcIdx
        ExtPressIdx = inp(ActualPos).ExtPressIdx
        ' GrigliaSK is cleared on every call so a previous position's value cannot carry over. For
        ' the SK families, the first selected accessory whose code starts with "HT" sets it to the
        ' first three characters in upper case, and the loop then stops.
        GrigliaSK = ""

        If IS_SK() Or IS_SKECM() Then
            For AcsryRecNum = 1 To AcsryNumOfRec
                If IsAccSelected(AcsryRecNum) Then
                    GetFileAcsry()
                    If UCase(Left(Get_AccLin("SIGLA"), 2)) = "HT" Then 'Temperatu. 
                        GrigliaSK = UCase(Left(Get_AccLin("SIGLA"), 3)) 'HT4,HT5,HT6
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Marks which positions print a drawing, and only for one user profile.
    ''' DRAWING_at_Position(Pos-1) is True when position Pos differs from it, and the last position
    ''' is always True. With three SK positions of equal FanType and mdIdx 2, 3 and 4, the flags
    ''' come out False, True and True, because only 3 and 4 fall on different sides of the 3
    ''' boundary.
    ''' </summary>
    Private Sub Find_DRAWING_To_Print()
        Dim SameDrawing As Boolean, Pos As Short

        If IsUser("MELREMEX") Then
            If InOff.NumOfPositions = 1 Then DRAWING_at_Position(1) = True : Exit Sub
            For Pos = 2 To InOff.NumOfPositions
                Dim FanT_This = inp(Pos).FanType, FanT_Prev = inp(Pos - 1).FanType
                Dim MdIdx_This = inp(Pos).mdIdx, MdIdx_Prev = inp(Pos - 1).mdIdx
                SameDrawing = True
                If FanT_This <> FanT_Prev Then
                    SameDrawing = False
                Else
                    ' IS_SK and IS_MTL take no position argument, so they read the current module
                    ' state rather than Pos or Pos-1.
                    If IS_SK() Or IS_SKECM() Then
                        If MdIdx_This <= 3 And MdIdx_Prev > 3 Then
                            SameDrawing = False
                        End If
                        If MdIdx_Prev <= 3 And MdIdx_This > 3 Then
                            SameDrawing = False
                        End If
                    End If
                    If IS_MTL() Then
                        If MdIdx_This <= 5 And MdIdx_Prev > 5 Then
                            SameDrawing = False
                        End If
                        If MdIdx_Prev <= 5 And MdIdx_This > 5 Then
                            SameDrawing = False
                        End If
                    End If
                End If
                DRAWING_at_Position(Pos - 1) = Not SameDrawing
                DRAWING_at_Position(Pos) = True
            Next Pos
        End If
    End Sub

    ''' <summary>
    ''' Position 1 is loaded once, and its Esec, FanType and GrigliaSK values serve as the
    ''' reference. ActualPos then advances without reloading, so every later position is compared
    ''' against position 1. The first difference clears IsCommonDescr and ends the scan. ActualPos
    ''' is left at the last position checked.
    ''' </summary>
    Private Sub FindIfCommonDescr()
        IsCommonDescr = true
        ActualPos = 1
        SetDataOfOnePos()

        Dim i As Short
        For i = 2 To InOff.NumOfPositions
            ActualPos = i
            If Esec <> inp(ActualPos).Esecuz Then IsCommonDescr = False
            If FanType <> inp(ActualPos).FanType Then IsCommonDescr = False

            If Not IsUser("MELREMEX") Then
                If IS_SK() Or IS_SKECM() Then
                    'produzione decaso dall'elenco della produzione 2004
                    For AcsryRecNum = 1 To AcsryNumOfRec
                        If IsAccSelected(AcsryRecNum) Then
                            GetFileAcsry()
                            ' Only codes starting with "HT" or "MD-6" are compared. Their first
                            ' three characters must equal GrigliaSK, so an "HT5" accessory against
                            ' a reference of "HT4" means the description is not common.
                            If UCase(Left(Get_AccLin("SIGLA"), 2)) = "HT" _
                            Or UCase(Left(Get_AccLin("SIGLA"), 4)) = "MD-6" Then
                                If GrigliaSK <> UCase(Left(Get_AccLin("SIGLA"), 3)) _
                                Then IsCommonDescr = False : Exit For
                            End If
                        End If
                    Next
                End If
            End If
            If IsCommonDescr = false Then Exit for
        Next
    End Sub

    ''' <summary>
    ''' The RTF box gets a row of LinLen-2 underscores. The PDF moves down 0.05 and draws a rule
    ''' with a 0.6 margin on each side. Other outputs get nothing.
    ''' </summary>
    Private Sub Insert_Separation_Line()
        If OutType = OUT_TYPE.RTF_BOX Then
            F = New String("_"c, LinLen - 2) : SendPrn()
        ElseIf OutType = OUT_TYPE.PDF2 Then
            PDF_Y -= 0.05
            Contents.DrawLine(0.6, PDF_Y, PDF2_PageWidth - 0.6, PDF_Y, 0.005)
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub TypeText(txt As String)
        If OutType = OUT_TYPE.RTF_BOX Then
            RtfBox.SelectedText = txt
        ElseIf OutType = OUT_TYPE.PDF2 Then
            PDF2_TypeText(txt)
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_TypeText(txt)
        Else
            Selection.TypeText(txt)
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Exceptions are shown in a message box and not rethrown, so printing continues after a failed
    ''' line break.
    ''' </summary>
    Private Sub ACapo()
        Try
            If OutType = OUT_TYPE.RTF_BOX Then
                ' Inserting CR LF resets the selection font, so the font is saved first and
                ' restored afterwards.
                Dim SelFont = RtfBox.SelectionFont
                RtfBox.SelectedText = Chr(13) & Chr(10)
                RtfBox.SelectionFont = SelFont
            ElseIf OutType = OUT_TYPE.PDF2 Then
                PDF2_ACapo()
            ElseIf OutType = OUT_TYPE.DOCX Then
                DOCX_ACapo()
            Else
                Selection.TypeParagraph
            End If
            System.Windows.Forms.Application.DoEvents() 'ANY WHILE PRINTING on RTF SCREEN ABILITATE BUTTON 'ANNULLA'
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' For the RTF box, a new Font with one style replaces the whole style, so turning underline
    ''' off also drops bold.
    ''' </summary>
    Private Sub SelectionFontULine(yes As Boolean)
        If OutType = OUT_TYPE.RTF_BOX Then
            If yes Then
                RtfBox.SelectionFont = New Font(RtfBox.SelectionFont, FontStyle.Underline)
            Else
                RtfBox.SelectionFont = New Font(RtfBox.SelectionFont, FontStyle.Regular)
            End If
        ElseIf OutType = OUT_TYPE.PDF2 Then
            If yes Then
                PDF2_DrawStyle = PdfFileWriter.DrawStyle.Underline
            Else
                PDF2_DrawStyle = PdfFileWriter.DrawStyle.Normal
            End If
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_FontUnderline(yes)
        Else
            Selection.Font.Underline = yes
        End If
    End Sub

    Private Sub SelectionFontBold(YES As Boolean)
        If OutType = OUT_TYPE.RTF_BOX Then
            If YES Then
                RtfBox.SelectionFont = New Font(RtfBox.SelectionFont, FontStyle.Bold)
            Else
                RtfBox.SelectionFont = New Font(RtfBox.SelectionFont, FontStyle.Regular)
            End If
        ElseIf OutType = OUT_TYPE.PDF2 Then
            ' For the PDF, bold is done by switching between two font objects, not by setting a
            ' style flag.
            If YES Then
                PDF2_FONT = ArialBold
            Else
                PDF2_FONT = ArialNormal
            End If
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_FontBold(YES)
        Else
            Selection.Font.Bold = YES
        End If
    End Sub

    ''' <summary>
    ''' The PDF branch is empty, so a font name change has no effect on PDF output.
    ''' </summary>
    Private Sub SelectionFontChangeName()
        If OutType = OUT_TYPE.RTF_BOX Then
            RtfBox.SelectionFont = New Font(SelFontName, RtfBox.SelectionFont.SizeInPoints)
        ElseIf OutType = OUT_TYPE.PDF2 Then
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_SetFontName()
        Else
            Selection.Font.Name = SelFontName
        End If
    End Sub

    Private Sub SelectionIndent()
        If OutType = OUT_TYPE.RTF_BOX Then
            ' Each unit of Indent is 15 pixels, so an Indent of 2 sets 30.
            RtfBox.SelectionIndent = 15 * [Indent]
        ElseIf OutType = OUT_TYPE.PDF2 Then
        Else
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the PrintUserData setting is on. Each line starts with "\" so
    ''' SendPrn_SubString begins it on a new line, and the eight spaces after it offset the contact
    ''' lines. For the PDF, the text box is committed at the end.
    ''' </summary>
    Private Sub PrintUserData()
        If NotDLL.My_Settings.PrintUserData = True Then
            PDF2_SECTION_TYPE = PDF2_SECTION.Box_AddText 'Default PDF2 Type
            DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text 'Default DOCX Type
            FrameParm(97) : Dim RigaDiRichiesta = "\        "
            F = "\" : SendPrn()
            F = "\" : SendPrn()
            F = "\" : SendPrn()
            F = RigaDiRichiesta + FramLin() : SendPrn()
            F = RigaDiRichiesta : SendPrn()
            F = RigaDiRichiesta & NotDLL.My_Settings.Nome : SendPrn() 'Name
            F = RigaDiRichiesta & NotDLL.My_Settings.Cognome : SendPrn() 'LastName
            F = RigaDiRichiesta & NotDLL.My_Settings.Societa : SendPrn() 'Company
            F = RigaDiRichiesta & NotDLL.My_Settings.Indirizzo : SendPrn() 'Address
            F = RigaDiRichiesta & NotDLL.My_Settings.CAP & " " & NotDLL.My_Settings.Citta & " (" & NotDLL.My_Settings.Provincia & ")" : SendPrn() 'Zip City Province
            F = RigaDiRichiesta & NotDLL.My_Settings.Stato : SendPrn() 'Nation
            F = RigaDiRichiesta & "Tel. " & NotDLL.My_Settings.Telefono & " - Fax " & NotDLL.My_Settings.Fax : SendPrn() 'Phone Fax
            F = RigaDiRichiesta & "e-mail: " & NotDLL.My_Settings.Email : SendPrn() 'Email
            F = "\" : SendPrn()
            F = "\" : SendPrn()
            If OutType = OUT_TYPE.PDF2 Then PDF2_Commit_TextBox()
        End If
    End Sub

    ''' <summary>
    ''' It setups tab stops values
    ''' </summary>
    ''' <param name="TABS">Percentual tab values</param>
    Private Sub SetTabStops_RTFBox(TABS() As Single)
        ' Percentages become pixels of the box's client width: a width of 800 gives 8 pixels per
        ' percent, so a 25% stop lands at 200. UBound returns the last index, so TabPos has the
        ' same length as TABS.
        Dim PixelsPerPercent As Single = CSng(RtfBox.ClientRectangle.Width / 100)
        Dim N_of_TABS As Integer = UBound(TABS)
        Dim i As Integer
        Dim TabPos(N_of_TABS) As Integer
        For i = 0 To N_of_TABS
            TabPos(i) = CInt(TABS(i) * PixelsPerPercent)
        Next
        RtfBox.SelectionTabs = TabPos
    End Sub

    ''' <summary>
    ''' FramLin is called for every line, in a fixed order, whether or not the line is sent. Only
    ''' the line whose family test passes is printed, which keeps the frame lines matched to the
    ''' tests.
    ''' </summary>
    Private Sub TYPE_OFFERED_PRODUCT_LINE()
        F = "\" : SendPrn()
        FrameParm(116)
        F = FramLin() : If IS_CRC() Then SendPrn()
        F = FramLin() : If IS_CRC_ECM() Then SendPrn()
        F = FramLin() : If IS_CRT() Then SendPrn()
        F = FramLin() : If IS_CRTECM() Then SendPrn()
        F = FramLin() : If IS_CRR() Then SendPrn()
        F = FramLin() : If IS_CRSO() Then SendPrn()
        F = FramLin() : If IS_CRS_ECM() Then SendPrn()
        ' For one user profile with SK_Version_ELVIRA 0, the SK lines at this point are read but
        ' skipped, and the later pair prints instead.
        If IsUser("FAIR") And inp(ActualPos).SK_Version_ELVIRA = 0 Then
            F = FramLin() : F = FramLin()
        Else
            F = FramLin() : If IS_SK() Then SendPrn()
            F = FramLin() : If IS_SKECM() Then SendPrn()
        End If
        F = FramLin() : If IS_CCN() Then SendPrn()
        F = FramLin() : If IS_CCN_ECM() Then SendPrn()
        F = FramLin() : If IS_MTL() Then SendPrn()
        F = FramLin() : If IS_CVP() Then SendPrn()
        F = FramLin() : If IS_CVP_ECM() Then SendPrn()
        F = FramLin() : If IS_CFR() Then SendPrn()
        F = FramLin() : If IS_CFF_ECM() Then SendPrn()
        F = FramLin() : If IS_CRR_ECM() Then SendPrn()
        F = FramLin() : If IS_SKJECM() Then SendPrn()
        F = FramLin() : If IS_CRSL() Then SendPrn()
        F = FramLin() : If IS_CRSL_ECM() Then SendPrn()
        F = FramLin() : If IS_MTL_ECM() Then SendPrn()
        If IsUser("FAIR") And inp(ActualPos).SK_Version_ELVIRA = 0 Then
            F = FramLin() : If IS_SK() Then SendPrn()
            F = FramLin() : If IS_SKECM() Then SendPrn()
        Else
            F = FramLin() : F = FramLin()
        End If
        If OutType = OUT_TYPE.PDF2 Then F = "\" : SendPrn()
    End Sub

    Private Sub SendPrn()
        If F = Nothing Then F = ""
        ' If the text contains any LF, all CRs are removed and each LF becomes CR, so CR LF and LF
        ' both end up as a single CR before the split.
        If F.Contains(vbCr) Or F.Contains(vbLf) Then
            If F.Contains(vbLf) Then
                F = F.Replace(vbCr, "")
                F = F.Replace(vbLf, vbCr)
            End If
            Dim sF() As String = F.Split(vbCr)
            Dim ExitNext As Boolean
            For i = 0 To UBound(sF)
                ' Each piece after the first gets a "\" prefix so it starts on a new line. A piece
                ' that follows one containing "!" gets no prefix, because the bold line already
                ' ended with a break. For example, "A" CR LF "B" is sent as "A" and then "\B".
                If ExitNext Then ExitNext = False : F = sF(i) : Else If i > 0 Then F = "\" & sF(i) : Else F = sF(i)
                If F.Contains("!") = True Then ExitNext = True
                SendPrn_SubString()
            Next
        Else
            SendPrn_SubString()
        End If
    End Sub
    Private Sub SendPrn_SubString()

        ' A pending paragraph adds half a line of space in PDF sections other than Box_AddText, or
        ' a line break elsewhere. It also clamps a negative indent to 0.
        If Paragraf Then
            If OutType = OUT_TYPE.PDF2 Then
                If PDF2_SECTION_TYPE <> PDF2_SECTION.Box_AddText Then PDF_Y -= PDF2_FONT.LineSpacing(PDF2_FONT_SIZE) / 2
            Else
                ACapo()
            End If
            If [Indent] < 0 Then [Indent] = 0
            SelectionIndent()
            Paragraf = 0
        End If
        If Left(F, 1) = "\" Then
            Do While Left(F, 1) = "\"
                F = Mid(F, 2)
                ACapo()
            Loop
        End If


        ' Trailing "\" marks also emit their line breaks here, before the remaining text is typed.
        If Right(F, 1) = "\" Then
            Do While Right(F, 1) = "\"
                F = Left(F, Len(F) - 1)
                ACapo()
            Loop
        End If

        ' A leading "!" prints the rest as a bold line on its own, then restores the regular font
        ' and the font name.
        If Left(F, 1) = "!" Then
            SelectionFontBold(True)
            F = Mid(F, 2)
            ACapo()
            TypeText(F) : ACapo()
            SelectionFontBold(False) : SelectionFontChangeName()
            Exit Sub
        End If

        ' A leading ">" raises the indent and discards the rest of the text.
        If Left(F, 1) = ">" Then
            [Indent] += IndentDelta : SelectionIndent() : Exit Sub
        End If

        ' A lone "<" lowers the indent. When the indent is already 0, nothing is done and nothing
        ' is typed.
        If F = "<" Then
            If [Indent] > 0 Then
                [Indent] -= IndentDelta : SelectionIndent() : Exit Sub
            End If
        Else
            If Left(F, 1) = "_" Then
                SelectionFontULine(True)
                F = Mid(F, 2)
                ACapo()
                TypeText(F & " ")
                SelectionFontULine(False) : SelectionFontChangeName()
                Exit Sub
            End If

            If F = Nothing Then Exit Sub

            ' A space is appended so that consecutive pieces run on as separate words.
            TypeText(F & " ")
        End If
    End Sub

    Private Sub Print2()
        Dim i As Short, x As Short, n As Short, sstringa As String
        ' Without a "#", the value is appended to the label. Str puts a leading space before a
        ' non-negative number.
        x = InStr(u, "#")
        If x < 1 Then
            If USE_TABS Then
                F = RTrim(u) & vbTab & Trim(Str(ValToPrint))
            Else
                F = u & Str(ValToPrint)
            End If
            If LefPack Then F = LTrim(F)
            SendPrn()
        Else
            ' The mask starts at the first "#" and runs over the following "#", "0", "." and ","
            ' characters. For "Power ###.0 kW", the mask is "###.0", i is 5, and 12.34 formats to
            ' "12.3", padded on the left to " 12.3".
            i = 1 : For n = x + 1 To Len(u)
                sstringa = Mid(u, n, 1)
                If sstringa <> "#" And sstringa <> "0" And sstringa <> "." And sstringa <> "," Then Exit For
                i += 1
            Next

            sstringa = Mid(u, x, i)
            sstringa = RSet(Format(ValToPrint, sstringa), Len(sstringa))
            F = u
            If USE_TABS Then
                F = RTrim(Left(F, x - 1))
                ' Each pass halves runs of spaces, so four passes reduce a run of up to 16 spaces
                ' to one (16, 8, 4, 2, 1).
                F = Replace(F, "  ", " ")
                F = Replace(F, "  ", " ")
                F = Replace(F, "  ", " ")
                F = Replace(F, "  ", " ")
                ' The RTF box prints the number in the fixed-width font and then switches back to
                ' the proportional one. PDF and DOCX drop any text after the mask, while the Word
                ' branch below keeps it.
                If OutType = OUT_TYPE.RTF_BOX Then
                    F = F & vbTab : SendPrn()
                    SelFontName = SelFontNameFixed
                    SelectionFontChangeName()
                    F = sstringa
                    If LefPack Then F = LTrim(F)
                    SendPrn()
                    SelFontName = SelFontNameProp
                    SelectionFontChangeName()
                ElseIf OutType = OUT_TYPE.PDF2 Then
                    F = F & vbTab & Trim(sstringa)
                    SendPrn()
                ElseIf OutType = OUT_TYPE.DOCX Then
                    F = F & vbTab & Trim(sstringa)
                    SendPrn()
                Else
                    F = F & vbTab & Trim(sstringa)
                    If Len(RTrim(u)) > x + i - 1 Then
                        F = F + Mid(u, x + i)
                    End If
                    If LefPack Then F = LTrim(F)
                    SendPrn()
                End If
            Else
                ' Without tabs, the Mid statement overwrites the mask in place, so any text after
                ' it, such as " kW", stays.
                Mid(F, x) = sstringa
                If LefPack Then F = LTrim(F)
                SendPrn()
            End If
        End If
        ' LefPack goes back to -1, which the tests treat as true, so trimming is the default for
        ' the next call.
        LefPack = -1
    End Sub


#End Region

    ''' <summary>
    ''' Sets the tab stops of the Word paragraph being typed, from pairs of a position, in percent of the
    ''' text width, and an alignment "l", "c" or "r": (20, "l", 95, "r") puts a left stop at 20% and a
    ''' right one at 95%.
    ''' </summary>
    Private Sub SetTabStops_WORD(ParamArray TABS() As Object)
        ' The usable text width in points is the page width minus both margins.
        Dim Width As Single = ThisDocument.PageSetup.PageWidth - ThisDocument.PageSetup.LeftMargin - ThisDocument.PageSetup.RightMargin
        Selection.ParagraphFormat.TabStops.ClearAll()
        ' Items are read in pairs, and an odd trailing item is ignored.
        For k As Integer = 0 To UBound(TABS) - 1 Step 2
            Dim Align As Integer = 0                        ' wdAlignTabLeft
            If LCase(TABS(k + 1)) = "c" Then Align = 1      ' wdAlignTabCenter
            If LCase(TABS(k + 1)) = "r" Then Align = 2      ' wdAlignTabRight
            ' Percent becomes points: on a 480-point width, 20 gives a stop at 96.
            Selection.ParagraphFormat.TabStops.Add(Position:=CSng(Width * TABS(k) / 100), Alignment:=Align)
        Next
    End Sub

End Module

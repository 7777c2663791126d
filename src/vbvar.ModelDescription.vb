' Builds the text lines of a unit's model description, the sound-level rows and the per-family
' description blocks, and sets up a Word (DocX) document with the formatting helpers that write
' into it. The description routines share module-level state. They read successive texts from
' Wtabelle2.FramLin, put the chosen text in F or a line index in X, and hand it on through SendPrn
' or PrintAll. Product family checks (IS_SK, IS_CRSO and the like), IsUser, Esec and NumOfCoils
' choose which texts and indexes are used. DEFINE_DBA_OUT must fill DBA_TEXT and DBA_VALS before
' PrintDBA reads them. DOCX_START must create DOCX_Current_Paragraph and DOCX_Current_Formatting
' before the DOCX_ helpers use them.
Imports Novacode
Imports pdffilewriter
Partial Module vbvar

    '*********************INP************************************************

    Private Sub DEFINE_DBA_OUT()
        ' The six labels are read in a fixed order: first index 2 with second index 1 to 3, then
        ' first index 1 with second index 1 to 3. Each FramLin call here is positional, so
        ' reordering these lines would attach the wrong label to each row.
        DBA_TEXT(2, 1) = Wtabelle2.FramLin()
        DBA_TEXT(2, 2) = Wtabelle2.FramLin()
        DBA_TEXT(2, 3) = Wtabelle2.FramLin()
        DBA_TEXT(1, 1) = Wtabelle2.FramLin()
        DBA_TEXT(1, 2) = Wtabelle2.FramLin()
        DBA_TEXT(1, 3) = Wtabelle2.FramLin()
        DBA_LINE_RQRD = True
        ' Cleared before the loop so that only the current speeds can set it; a single positive
        ' inlet value is enough to set it back to True.
        DBA_InOut_LINES_RQRD = False

        ' The first array index selects the W or p value set and the second selects total (1),
        ' inlet (2) or outlet (3), matching the DBA_TEXT layout above.
        For SpeedPos As Short = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED

            ' If any speed has an inlet sound power above zero, the separate inlet and outlet
            ' lines are printed.
            Dim inletSoundPower As Single
            ' With one full speed the same single-speed values are copied into every saved
            ' position, so every column of a row shows the same number.
            If NumOfSpeeds_Full = 1 Then
                inletSoundPower = DBAW_in_1speed
                DBA_VALS(2, 1, SpeedPos) = DBAW_1speed
                DBA_VALS(2, 2, SpeedPos) = DBAW_in_1speed
                DBA_VALS(2, 3, SpeedPos) = DBAW_out_1speed
                DBA_VALS(1, 1, SpeedPos) = DBAp_1speed
                DBA_VALS(1, 2, SpeedPos) = DBAp_in_1speed
                DBA_VALS(1, 3, SpeedPos) = DBAp_out_1speed
            Else
                inletSoundPower = H_DBAW_in(SpeedPos)
                DBA_VALS(2, 1, SpeedPos) = H_DBAW(SpeedPos)
                DBA_VALS(2, 2, SpeedPos) = H_DBAW_in(SpeedPos)
                DBA_VALS(2, 3, SpeedPos) = H_DBAW_out(SpeedPos)
                DBA_VALS(1, 1, SpeedPos) = H_DBAp(SpeedPos)
                DBA_VALS(1, 2, SpeedPos) = H_DBAp_in(SpeedPos)
                DBA_VALS(1, 3, SpeedPos) = H_DBAp_out(SpeedPos)
            End If

            ' Example: inlet values 0, 0 and 3.2 over three positions set the flag on the third
            ' pass, and no later zero clears it.
            If inletSoundPower > 0 Then
                DBA_InOut_LINES_RQRD = True
            End If
        Next SpeedPos

    End Sub


    ''' <summary>
    ''' Sends one DBA row: its label, then one value per saved speed position, then the "\" line.
    ''' W_P_idx (1 or 2) and in_out_idx (1 to 3) must be within the bounds DEFINE_DBA_OUT filled.
    ''' </summary>
    Private Sub PrintDBA(W_P_idx As Integer, in_out_idx As Integer)
        F = DBA_TEXT(W_P_idx, in_out_idx)
        SendPrn()
        For SpeedPos As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
            ' LefPack is reset for every column before Print2 runs.
            LefPack = 0
            ValToPrint = DBA_VALS(W_P_idx, in_out_idx, SpeedPos)
            ' Bold is turned on only for the selected column, and only when the full speed range
            ' is shown and SCELTA() is false.
            If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then
                If SpeedPos = SELECTED_COLUMN Then SelectionFontBold(True)
            End If
            Print2()
            ' The same condition is checked again after printing, so the bold switched on above is
            ' switched off before the next column.
            If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then
                If SpeedPos = SELECTED_COLUMN Then SelectionFontBold(False)
            End If
        Next SpeedPos
        F = "\"
        SendPrn()
    End Sub

    Private Sub PrtDescrMT()
        If IS_MTL_ECM() Then
            X = 85
            Paragraf = -1
            PrintAll()
            X = 71
            Paragraf = -1
            PrintAll()
            X = 7
            Paragraf = -1
            PrintAll()
            X = 87
            Paragraf = -1
            PrintAll()
            X = 88
            Paragraf = -1
            PrintAll()
        Else
            For X = 85 To 88
                Paragraf = -1
                PrintAll()
            Next X
        End If

    End Sub
    Private Sub PrtDescrCCN()
        For LineNum As Integer = 98 To 105
            X = LineNum
            ' Only X is swapped, not LineNum, so the loop still runs its eight passes. For CCN ECM
            ' the sequence is 98 to 101, 9, then 103 to 105.
            If IS_CCN_ECM() AndAlso X = 102 Then X = 9
            Paragraf = -1
            PrintAll()
        Next
    End Sub

    ''' <summary>
    ''' Picks a series of X indexes by family and prints each one with PrintAll. Example: a plain SK
    ''' with GrigliaSK "HTC" prints 82, 74, 92, 58, 78, 75, 76, 77, 79. A plain CRC whose
    ''' ExecSTDCode does not start with "I" prints 22, 57, 58, 59, 61, 62, 23, 64, 25, 67.
    ''' </summary>
    Private Sub PrtOneDescr() 'INPUT

        If IS_SK() Or IS_SKECM() Then
            If GrigliaSK = "HTB" Then
                X = 81
            ElseIf GrigliaSK = "HTC" Then                           'Heating Coils sulla descrizione della SK (CANALE)
                X = 82
            ElseIf GrigliaSK = "HTD" Then                           'Heating Coils sulla descrizione della SK (CANALE)
                X = 83
            Else : X = 80
            End If
            ' MELREMEX always uses 80, whatever GrigliaSK holds.
            If IsUser("MELREMEX") Then X = 80
            Paragraf = -1
            PrintAll()
        End If

        If IS_SK() Or IS_SKECM() Then
            Paragraf = -1
            X = 74
            PrintAll()
        ElseIf IS_CRC() Or IS_CRC_ECM() Or IS_CRT() Or IS_CRTECM() Or IS_CRR() Then
            ' For these families an execution code starting with "I" skips index 22 here and index
            ' 62 below.
            If Left(ExecSTDCode, 1) <> "I" Then
                Paragraf = -1
                X = 22
                PrintAll()
            End If
        End If

        If IS_SK() Or IS_SKECM() Then
            Paragraf = -1
            If IS_SKECM() Then
                If Esec = SK_ECM_VERSION_MB_ElecRes Or Esec = SK_ECM_VERSION_MB Then
                    X = 91
                Else
                    X = 90
                End If
            Else
                X = 92
            End If
            PrintAll()
        End If
        If Not (IS_SK() Or IS_SKECM()) Then
            Paragraf = -1
            If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Then
                X = 69
            Else
                X = 57
            End If
            PrintAll()
        End If



        ' Paragraf is set once for the whole group below: 58 and then 70, 78, or 59, 61 and
        ' possibly 62.
        Paragraf = -1
        X = 58 : PrintAll()
        If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Then
            X = 70
            PrintAll()
        Else
            If IS_SK() Or IS_SKECM() Then
                X = 78
                PrintAll()
            Else : X = 59
                PrintAll()
                X = 61
                PrintAll()
                If Left(ExecSTDCode, 1) <> "I" Then
                    X = 62
                    PrintAll()
                End If
            End If
        End If

        Paragraf = -1
        If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Then
            X = 71
        Else
            If IS_SK() Or IS_SKECM() Then
                If IS_SKECM() Then
                    X = 89
                Else : X = 75
                End If
            Else
                If IS_CRT() Or IS_CRTECM() Or IS_CRR() Or IS_CRR_ECM() Then
                    X = 47
                Else : X = 23 ' coil standard
                End If
            End If
        End If

        PrintAll()

        ' For SK families this X is never printed, because of the check below.
        If IS_CRSO() Or IS_CRSL() Then
            X = 73
        Else
            If IS_CRR() Then
                X = 24
            Else
                If IS_CRT() Then
                    X = 28
                Else
                    If IS_CRC_ECM() Or IS_CRS_ECM() Or IS_CRSL_ECM() Then
                        X = 7
                    Else
                        If IS_CRTECM() Or IS_CRR_ECM() Then
                            X = 63
                        Else
                            X = 64
                        End If
                    End If
                End If
            End If
        End If

        If Not (IS_SK() Or IS_SKECM()) Then
            Paragraf = -1
            PrintAll()
        End If

        ' The Ifs below are not exclusive by structure, so when more than one holds, the later
        ' assignment decides X.
        Paragraf = -1
        X = 25
        If IS_CRT() Or IS_CRTECM() Then X = 65
        If IS_CRR() Then X = 66
        If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Then X = 72
        If IS_SK() Or IS_SKECM() Then X = 76
        PrintAll()


        ' The CRS and CRSL families print nothing in this step. SK families replace 67 or 68 with
        ' 77.
        If Not (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM()) Then
            If IS_CRR() Then
                X = 68
            Else
                X = 67
            End If
            If IS_SK() Or IS_SKECM() Then X = 77
            Paragraf = -1
            PrintAll()
        End If

        If IS_SK() Or IS_SKECM() Then
            Paragraf = -1
            X = 79
            PrintAll()
        End If

    End Sub

    ''' <summary>
    ''' Sends ModelP, reads the fixed block of description texts, then sends one version text chosen
    ''' by family and Esec, followed by one coil text chosen by NumOfCoils.
    ''' </summary>
    Private Sub ModelDescrQuavevel()
        F = ModelP : SendPrn()
        ' Which text ends up in a1..f1 depends only on the position of each call in this sequence.
        ' The lines read into F are replaced before they are used. Keep the number and order of
        ' the calls when editing.
        F = Wtabelle2.FramLin() : a1 = Wtabelle2.FramLin() : a2 = Wtabelle2.FramLin() : b7 = Wtabelle2.FramLin() : a3 = Wtabelle2.FramLin()
        a4 = Wtabelle2.FramLin() : a5 = Wtabelle2.FramLin() : b6 = Wtabelle2.FramLin() : a6 = Wtabelle2.FramLin() : F = Wtabelle2.FramLin()
        a7 = Wtabelle2.FramLin() : f1 = Wtabelle2.FramLin()

        ' F is cleared so that an Esec value with no matching text leaves it empty. Example: Esec
        ' 7 on a non-SK family sends nothing, and the "\" line in this block is skipped too.
        F = ""
        If IS_SK() Then
            ' For plain SK, Esec 1 or 2 selects a7 and 3 or more selects f1. For SK ECM only 1 and
            ' 2 have a text.
            If Esec <= 2 Then F = a7
            If Esec >= 3 Then F = f1
        ElseIf IS_SKECM() Then
            If Esec = 1 Then F = a7
            If Esec = 2 Then F = f1
        ElseIf IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Or IS_MTL() Then
            F = a6
        Else
            If Esec = 1 Then F = a1
            If Esec = 2 Then F = a2
            If Esec = 3 Then F = a3
            If Esec = 4 Then F = a4
            If Esec = 5 Then F = a5
            If Esec = 6 Then F = b6
        End If
        If F <> "" Then
            SendPrn()
            F = "\"
            SendPrn()
        End If

        ' Both coil texts are always read so the FramLin position stays the same. Only the one
        ' that matches NumOfCoils 2 or 1 is sent.
        F = Wtabelle2.FramLin()
        If NumOfCoils = 2 Then SendPrn()
        F = Wtabelle2.FramLin()
        If NumOfCoils = 1 Then SendPrn()

        F = "\"
        SendPrn()
    End Sub

    ''' <summary>
    ''' Completes ModelP with execution details and leaves in F the label line that ModelDescr may
    ''' print. It reads a1, a2 and b7, so ModelDescr must have loaded them first.
    ''' </summary>
    Private Sub ModelDescr2()
        ' JALRAREL replaces ModelP entirely, with an optional MTL execution name after a comma,
        ' and always leaves F empty.
        If IsUser("JALRAREL") Then
            JALRAREL_MODEL_AND_MODELDESCR()
            F = ""
            ModelP = JALRAREL_MODELDESCR
            If (IS_MTL() Or IS_MTL_ECM()) And Trim(MTO_EsecuzName()) <> "" Then
                ModelP = ModelP + ", " + MTO_EsecuzName()
            End If
        Else
            ' GARRINIX appends the execution-based description when there is one. Otherwise it
            ' appends ExecCode directly, with no separator, but only outside the SK and CRC
            ' families.
            If IsUser("GARRINIX") Then
                Give_MODEL_DESCR_BY_EXECUTION()
                If MODEL_DESCR_BY_EXECUTION <> "" Then
                    ModelP += " " + MODEL_DESCR_BY_EXECUTION
                ElseIf Not (IS_SK() Or IS_SKECM()) AndAlso Not (IS_CRC() Or IS_CRC_ECM()) Then
                    ModelP += ExecCode
                End If
            ElseIf Not (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Or IS_MTL() Or IS_MTL_ECM() Or IS_CCN() Or IS_CCN_ECM()) AndAlso ExecCode <> "" Then
                ' Takes the first non-empty CodiceMagaz across the columns of row ActualPos. If
                ' every column is empty, the last empty value stays and " ()" is appended.
                If IsUser("SYROTOR") Then
                    For Col As Integer = 1 To UBound(Values_For_Proj_Saving, 2)
                        CodiceMagaz = Values_For_Proj_Saving(ActualPos, Col).CodiceMagaz
                        If CodiceMagaz <> "" Then Exit For
                    Next Col
                    ModelP += " " + "(" + Trim(CodiceMagaz) + ")"
                ElseIf IsUser("MILAZO") Then
                ElseIf IsUser("GARREREL JALRAREL DRAVIRIA") Then
                    If Not (IS_SK() Or IS_SKECM() Or IS_SKJECM()) Then ModelP += "-" + ExecCode
                ElseIf Not (IsUser("MELREMEX") And (IS_CRC() Or IS_CRC_ECM() Or IS_SKJECM())) Then
                    ModelP += "-" + ExecCode
                End If
            End If

            'less definitions for this column
            If IS_SK() Or IS_SKECM() Or IS_SKJECM() Then
                ' For the SK families the label is a fixed name that depends on the user. An empty
                ' F means ModelDescr prints no label line.
                If IsUser("ROVER") Then
                    F = "Lord"
                ElseIf IsUser("RENSALIO OEM QUAVEVEL") Then
                    F = "TopLine"
                ElseIf IsUser("MELREMEX RENSANEX JALRAREL DRAVIRIA FAIR") Then    'elimina la sk all'interno della ditta
                    F = ""
                ElseIf IsUser("GARRINIX") Then
                    F = "Cassette"
                ElseIf IsUser("SYROTOR") Then
                    F = "Condiline"
                Else
                    F = "SkyStar"
                End If
            Else
                ' For other families the label comes from the texts ModelDescr read (b7, a2 or
                ' a1). MELREMEX gets a fixed name for CVP only and otherwise no label.
                If IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Then
                    F = b7
                ElseIf IS_MTL() Or IS_MTL_ECM() Then
                    If IsUser("FAIR GARRINIX MELREMEX") Then
                        F = a2
                    Else
                        F = a2 + " Maestro"
                    End If

                ElseIf IsUser("MELREMEX") Then
                    If IS_CVP() Or IS_CVP_ECM() Then
                        F = "W-Line"
                    Else
                        F = "" 'definito a monte
                    End If
                Else
                    F = a1
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sends the label and model lines, then a version description, the coil texts, row counts and
    ''' connection side. Each FramLin read is kept even when its result is discarded, because later
    ''' reads depend on how many came before.
    ''' </summary>
    Private Sub ModelDescr() 'INPUT
        ' The first text read into F is thrown away. ModelDescr2 then overwrites F.
        F = Wtabelle2.FramLin() : a1 = Wtabelle2.FramLin() : a2 = Wtabelle2.FramLin()
        b7 = Wtabelle2.FramLin()

        ' ModelDescr2 reads a1, a2 and b7 from these reads and sets F and ModelP, which are used
        ' in the two lines below.
        ModelDescr2()
        ' GARRINIX never prints the label line, even when F is set.
        If Not (IsUser("GARRINIX")) Then
            If F <> "" Then SendPrn()
        End If
        F = ModelP : SendPrn()

        If Not (IS_SK() Or IS_SKECM() Or IS_SKJECM()) Then
            F = "\"
            SendPrn()
        End If


        ' Only the first matching branch sends a version line. JALRAREL and GARRINIX get none from
        ' the generic family list at the end.
        If Not IsUser("JALRAREL") Then
            If (IS_CCN() Or IS_CCN_ECM()) And IsUser("FAIR") Then
                F = DescrOfVERSIONS_CCN_FAIR(Esec)
                SendPrn()
            ElseIf IsUser("MELREMEX") And (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM()) Then
                F = VERSIONS_CRS_MELREMEX()
                SendPrn()
            ElseIf IsUser("MELREMEX") And (IS_CRC() Or IS_CRC_ECM()) Then
                F = Name_Of_VERSIONS_CRC_Melremex()
                SendPrn()
            ElseIf IsUser("MELREMEX") And (IS_CCN() Or IS_CCN_ECM()) Then
                F = Name_Of_VERSIONS_CCN_Melremex()
                SendPrn()
            ElseIf IsUser("FAIR") And (IS_SK()) Then
                F = SkDescrOfVERSIONS(Esec) : SendPrn()
            ElseIf IsUser("FAIR") And (IS_SKECM() Or IS_SKJECM()) Then
                F = Sk_ECM_DescrOfVERSIONS(Esec) : SendPrn()

            ElseIf Not IsUser("GARRINIX") Then
                If IS_CVP() Or IS_CVP_ECM() Then
                    F = CVP_EsecuzName() : SendPrn()
                ElseIf IS_CFF_ECM() Then
                    F = CFF_EsecuzName() : SendPrn()
                ElseIf IS_CRR_ECM() Then
                    F = DescrOfVERSIONS_CRRECM(Esec) : SendPrn()
                ElseIf IS_MTL() Or IS_MTL_ECM() Then
                    F = MTO_EsecuzName() : SendPrn()
                ElseIf IS_SK() Or IS_SKECM() Or IS_SKJECM() Then
                    F = RTrim(GET_SK_VERSION_NAME(mdIdx)) : SendPrn()
                End If
            End If
        End If


        ' Three texts are read in a row. The first is sent for two coils, the second for one coil,
        ' and the third for CoilType 2 outside the excluded families. JALRAREL and GARRINIX never
        ' get either coil text.
        F = Wtabelle2.FramLin()
        If Not (IsUser("JALRAREL GARRINIX")) AndAlso NumOfCoils = 2 Then SendPrn()
        F = Wtabelle2.FramLin()
        If Not (IsUser("JALRAREL GARRINIX")) AndAlso NumOfCoils = 1 Then SendPrn()
        F = Wtabelle2.FramLin()
        If Not (IS_SK() Or IS_SKECM() Or IS_SKJECM() Or IS_CVP() Or IS_CVP_ECM() Or IS_CRR_ECM() Or IS_CFR() Or IS_CFF_ECM()) Then
            If CoilType = 2 Then SendPrn()
        End If

        ' This read is overwritten at once but still advances the FramLin sequence.
        F = Wtabelle2.FramLin()
        F = "\"
        SendPrn()

        ' MTL with mdIdx of 5 or more adds a bracketed out_of_scope_of_Certif line.
        If IS_MTL() AndAlso mdIdx >= 5 Then
            F = "!(" + out_of_scope_of_Certif + ")" : SendPrn()
            F = "\"
            SendPrn()
        End If

        ' J follows NumOfCoils but is forced to 0 for the listed families, which removes every
        ' row-count line below.
        J = NumOfCoils
        If IS_SK() Or IS_SKECM() Or IS_SKJECM() Or IS_CVP() Or IS_CVP_ECM() Or IS_CRR_ECM() Or IS_CFR() Or IS_CFF_ECM() Then J = 0
        NR = RaffRows_1speed
        ' The prefix keeps a trailing space before the number is added. Example: J = 1 and NR = 3
        ' give prefix + " 3 " + a1, since LTrim strips the leading blank that Str puts before
        ' positive numbers.
        F = Wtabelle2.FramLin() + " "
        a1 = Wtabelle2.FramLin()

        If J = 1 Then
            F = F + LTrim(Str(NR)) + " " + a1
            SendPrn()
        End If

        F = Wtabelle2.FramLin()
        a1 = Wtabelle2.FramLin()

        If J = 2 Then
            SendPrn()
            F = a1
            SendPrn()
        End If

        ' With two coils the second row line still starts with NR and only the suffix changes. A
        ' value of RiscRows_1speed up to 1.01 uses a1, a larger value uses a2.
        F = Wtabelle2.FramLin() + " "
        a1 = Wtabelle2.FramLin()
        a2 = Wtabelle2.FramLin()
        If J = 2 Then
            If RiscRows_1speed <= 1.01 Then
                F = F + LTrim(Str(NR)) + " " + a1
                SendPrn()
            Else
                i = InStr(a2, "#")
                If i > 0 Then
                    ' The Mid statement overwrites as many characters as the formatted text is
                    ' long, starting at "#". Example: a2 "#-row" with 2.4 becomes "2-row", since
                    ' format "0" rounds. A two-digit value also overwrites the character after
                    ' "#".
                    Mid(a2, i) = Format(RiscRows_1speed, "0")
                End If

                F = F + LTrim(Str(NR)) + " " + a2
                SendPrn()
            End If
        End If
        If J > 0 Then
            F = "\"
            SendPrn()
        End If

        ' All four connection-side texts are read for every family so that the FramLin position is
        ' the same whatever is printed.
        a1 = Wtabelle2.FramLin() : a2 = Wtabelle2.FramLin()
        a3 = Wtabelle2.FramLin() : a4 = Wtabelle2.FramLin()
        ' MTL ranges use the third and fourth connection-side texts in place of the first two.
        ' Only MELREMEX prints either.
        If IS_MTL() Or IS_MTL_ECM() Then
            a1 = a3 : a2 = a4
        End If
        If IsUser("MELREMEX") Then
            If Is_Melremex_Connection_Side_Right() Then
                F = a1
            Else
                F = a2
            End If
            SendPrn()
        End If

    End Sub


    ''' <summary>
    ''' Joins the head, speed, filter and side parts with " - ". Each part stays empty when its code
    ''' has no match, yet its separator is still added. Example: Esecuz 4 gives a result that starts
    ''' with " - ".
    ''' </summary>
    Private Function Name_Of_VERSIONS_CRC_Melremex() As String

        Dim CRC_MELREMEX_CONN_SIDE_DESCR, CRC_MELREMEX_HEAD_DESCR, CRC_MELREMEX_SPEED_DESCR,
            CRC_MELREMEX_FILTER_DESCR, CRC_MELREMEX_DESCR As String
        CRC_MELREMEX_HEAD_DESCR = ""
        If inp(ActualPos).Esecuz = 1 Then CRC_MELREMEX_HEAD_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_Return_Bottom)
        If inp(ActualPos).Esecuz = 2 Then CRC_MELREMEX_HEAD_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_Return_Front)
        If inp(ActualPos).Esecuz = 3 Then CRC_MELREMEX_HEAD_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_Uncased)

        CRC_MELREMEX_SPEED_DESCR = ""
        If inp(ActualPos).SpeedRange = 0 Then CRC_MELREMEX_SPEED_DESCR = (DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_Standard_Speed))
        If inp(ActualPos).SpeedRange = 1 Then CRC_MELREMEX_SPEED_DESCR = (DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_Special_Speed))

        CRC_MELREMEX_FILTER_DESCR = ""
        If inp(ActualPos).Filter = 2 Then CRC_MELREMEX_FILTER_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_Standard_filter)
        If inp(ActualPos).Filter = 3 Then CRC_MELREMEX_FILTER_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_G3_filter)

        CRC_MELREMEX_CONN_SIDE_DESCR = ""
        If inp(ActualPos).Connection_Side = 0 Then CRC_MELREMEX_CONN_SIDE_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_LeftSide)
        If inp(ActualPos).Connection_Side = 1 Then CRC_MELREMEX_CONN_SIDE_DESCR = DescrOfVERSIONS_CRC_Melremex(idx_CRC_MELREMEX_RightSide)
        ' In ModelDescr this function is reached for CRC and CRC ECM. The second form leaves out
        ' the speed part.
        If IS_CRC() Then
            CRC_MELREMEX_DESCR = CRC_MELREMEX_HEAD_DESCR + " - " + CRC_MELREMEX_SPEED_DESCR + " - " + CRC_MELREMEX_FILTER_DESCR + " - " _
               + CRC_MELREMEX_CONN_SIDE_DESCR
        Else : CRC_MELREMEX_DESCR = CRC_MELREMEX_HEAD_DESCR + " - " + CRC_MELREMEX_FILTER_DESCR + " - " + CRC_MELREMEX_CONN_SIDE_DESCR
        End If
        Name_Of_VERSIONS_CRC_Melremex = CRC_MELREMEX_DESCR
    End Function

    ''' <summary>
    ''' Each of the four parts is a two-way choice: only the value 1 selects the _2 index (or right
    ''' side) and any other value selects the default. So every part is always looked up, and the
    ''' empty initial strings are always overwritten.
    ''' </summary>
    Private Function Name_Of_VERSIONS_CCN_Melremex() As String

        Dim CCN_MELREMEX_FILTER_DESCR, CCN_MELREMEX_HEIGHT_DESCR, CCN_MELREMEX_SPEED_RANGE_DESCR,
            CCN_MELREMEX_CONN_SIDE_DESCR As String
        Dim ptr As Integer

        CCN_MELREMEX_FILTER_DESCR = ""
        If inp(ActualPos).Filter = 1 Then ptr = CCN_Melremex_idxFilter_2 Else ptr = CCN_Melremex_idxFilter_1
        CCN_MELREMEX_FILTER_DESCR = DescrOfVERSIONS_CCN_Melremex(ptr)

        CCN_MELREMEX_HEIGHT_DESCR = ""
        If inp(ActualPos).Height = 1 Then ptr = CCN_Melremex_idxHeight_2 Else ptr = CCN_Melremex_idxHeight_1
        CCN_MELREMEX_HEIGHT_DESCR = DescrOfVERSIONS_CCN_Melremex(ptr)

        CCN_MELREMEX_SPEED_RANGE_DESCR = ""
        If inp(ActualPos).SpeedRange = 1 Then ptr = CCN_Melremex_idxSpeedRange_2 Else ptr = CCN_Melremex_idxSpeedRange_1
        CCN_MELREMEX_SPEED_RANGE_DESCR = DescrOfVERSIONS_CCN_Melremex(ptr)

        CCN_MELREMEX_CONN_SIDE_DESCR = ""
        If inp(ActualPos).Connection_Side = 1 Then ptr = CCN_Melremex_idxRightSide Else ptr = CCN_Melremex_idxLeftSide
        CCN_MELREMEX_CONN_SIDE_DESCR = DescrOfVERSIONS_CCN_Melremex(ptr)

        Name_Of_VERSIONS_CCN_Melremex = CCN_MELREMEX_FILTER_DESCR + " - " + CCN_MELREMEX_HEIGHT_DESCR + " - " + CCN_MELREMEX_SPEED_RANGE_DESCR + " - " +
            CCN_MELREMEX_CONN_SIDE_DESCR

    End Function
    ''' <summary>
    ''' Creates the Word document, sets portrait layout, margins and two font presets, and opens the
    ''' first paragraph. Any exception is shown in a message box and the sub returns normally, so
    ''' callers cannot tell that it failed.
    ''' </summary>
    Public Sub DOCX_START()
        Try
            ' The base path is rebuilt on every pass so that the "_n.docx" suffix does not pile
            ' up. Names take the form <prefix>_FC__0.docx to _FC__9.docx in the temp folder.
            For CK As Int16 = 0 To 9 : ProjArchiv = My.Computer.FileSystem.SpecialDirectories.Temp + IO.Path.DirectorySeparatorChar + PROG_USER + "_FC_"
                If IsUser("GARRINIX") Then
                    ProjArchiv = My.Computer.FileSystem.SpecialDirectories.Temp + IO.Path.DirectorySeparatorChar + "OBREVEL_FC_"
                Else
                    If IsUser("JALRAREL") And PROG_USER2 = "DRAVIRIA" Then
                        ProjArchiv = My.Computer.FileSystem.SpecialDirectories.Temp + IO.Path.DirectorySeparatorChar + PROG_USER2 + "_FC_"
                    End If
                End If
                ProjArchiv = ProjArchiv + "_" + CStr(CK) + ".docx"
                ' A file in use moves on to the next number. If all ten are in use, the sub shows
                ' a message and leaves before DocX.Create, so documentDocX is not replaced.
                If FileInUse(ProjArchiv) Then
                    If CK = 9 Then
                        MsgBox("Cannot open the ouput file:" + Chr(13) +
                        "Please close some of the open " + ProjArchiv + " files")
                        Exit Sub
                    End If
                Else
                    Exit For
                End If
            Next CK
            documentDocX = DocX.Create(ProjArchiv, DocumentTypes.Document)

            documentDocX.PageLayout.Orientation = Novacode.Orientation.Portrait

            documentDocX.MarginTop = 50
            documentDocX.MarginRight = 40
            documentDocX.MarginBottom = 50
            documentDocX.MarginLeft = 50

            ' Example: a page 600 wide gives a net width of 600 - 50 - 40 = 510. The net height
            ' subtracts the top and bottom margins of 50 each.
            Page_Net_W = documentDocX.PageWidth - documentDocX.MarginLeft - documentDocX.MarginRight
            Page_Net_h = documentDocX.PageHeight - documentDocX.MarginBottom - documentDocX.MarginTop


            DOCX_Current_Formatting = New Formatting
            DOCX_Formatting_BIG = New Formatting
            DOCX_Formatting_NORMAL = New Formatting
            With DOCX_Formatting_BIG
                .FontFamily = New FontFamily("Calibri")
                .Size = 12
                .Bold = True
                .Position = 0
            End With
            With DOCX_Formatting_NORMAL
                .FontFamily = New FontFamily("Calibri")
                .Size = 10
                .Bold = False
                .Position = 0
            End With

            ' Text goes into this empty first paragraph with the NORMAL preset (Calibri 10, not
            ' bold). The BIG preset is Calibri 12 bold.
            DOCX_Current_Paragraph = documentDocX.InsertParagraph("")
            DOCX_Current_Formatting = DOCX_Formatting_NORMAL

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a carriage-return character to the current paragraph, except in Simple_Text_With_Tabs
    ''' sections, where nothing is added.
    ''' </summary>
    Private Sub DOCX_ACapo()
        If DOCX_SECTION_TYPE <> DOCX_SECTION.Simple_Text_With_Tabs Then
            DOCX_Current_Paragraph.InsertText(Chr(13))
        End If
    End Sub

    ''' <summary>
    ''' Changes the current formatting object in place, so it affects text formatted with it
    ''' afterwards.
    ''' </summary>
    Private Sub DOCX_FontBold(ByVal isBold As Boolean)
        DOCX_Current_Formatting.Bold = isBold
    End Sub


    ''' <summary>
    ''' Switches between single-line underline and none on the current formatting object.
    ''' </summary>
    Private Sub DOCX_FontUnderline(ByVal isUnderline As Boolean)
        If isUnderline Then
            DOCX_Current_Formatting.UnderlineStyle = UnderlineStyle.singleLine
        Else
            DOCX_Current_Formatting.UnderlineStyle = UnderlineStyle.none
        End If
    End Sub

End Module

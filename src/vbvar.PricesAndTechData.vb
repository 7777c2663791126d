Option Strict Off
Option Explicit On

Partial Module vbvar

    ''' <summary>
    ''' Returns the model row text for the price table. The user checks come first, so GARRINIX and
    ''' JALRAREL get the bare ModelP for every product family. For all other users, the family tests
    ''' run in order and the first true one picks the name added after ModelP. ExecNam(Esec) is the
    ''' default when no test matches.
    ''' </summary>
    Private Function MODEL_NAME_TO_PREZ() As String

        If IsUser("GARRINIX") = True Then
            MODEL_NAME_TO_PREZ = ModelP

        ElseIf IsUser("JALRAREL") = True Then
            MODEL_NAME_TO_PREZ = ModelP

        Else
            ' The order of these tests decides the result. A product that passes an earlier test
            ' never reaches a later one.
            If IS_CVP() = True Or IS_CVP_ECM() = True Then
                MODEL_NAME_TO_PREZ = ModelP & " " & CVP_EsecuzName()

            ElseIf IS_CFF_ECM() = True Then
                MODEL_NAME_TO_PREZ = ModelP & " " & CFF_EsecuzName()

            ElseIf IS_MTL() = True Or IS_MTL_ECM() = True Then
                MODEL_NAME_TO_PREZ = ModelP & " " & MTO_EsecuzName()

            ElseIf IS_SKJECM() = True Then
                ' For MELREMEX, the SKJ ECM description comes entirely from
                ' MELREMEX_SKJ_MODELDESCR. It is not ModelP plus a suffix.
                If IsUser("MELREMEX") = True Then
                    Dim LangToPrint As Integer
                    ' LangToPrint is 1 to 4 for IT, FR, GE and RU, and 0 for any other
                    ' Lang_Name_Code. For example, "FR" selects index 2.
                    LangToPrint = 0
                    If Lang_Name_Code = "IT" Then LangToPrint = 1
                    If Lang_Name_Code = "FR" Then LangToPrint = 2
                    If Lang_Name_Code = "GE" Then LangToPrint = 3
                    If Lang_Name_Code = "RU" Then LangToPrint = 4

                    ' mdIdx and CoilType are each passed less one. For example, mdIdx 3 and
                    ' CoilType 1 arrive as 2 and 0. The two version fields come from the current
                    ' position inp(ActualPos).
                    MODEL_NAME_TO_PREZ = MELREMEX_SKJ_MODELDESCR(LangToPrint, mdIdx - 1, _
                            CoilType - 1, inp(ActualPos).SK_Version_MB, inp(ActualPos).SK_Version_Eectric_Res)

                Else
                    MODEL_NAME_TO_PREZ = ModelP & " " + GET_SK_VERSION_NAME(mdIdx)
                End If

            ElseIf IS_SK() = True Or IS_SKECM() = True Then
                MODEL_NAME_TO_PREZ = ModelP & " " + GET_SK_VERSION_NAME(mdIdx)

            ElseIf IS_CCN() = True Or IS_CCN_ECM() = True Then
                ' For CCN families, only the FAIR user gets a version description, indexed by
                ' Esec. Every other user gets ModelP alone.
                If IsUser("FAIR") = True Then
                    MODEL_NAME_TO_PREZ = ModelP & " " & DescrOfVERSIONS_CCN_FAIR(Esec)
                Else
                    MODEL_NAME_TO_PREZ = ModelP
                End If

            ElseIf IsUser("MELREMEX") = True And (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM()) Then
                MODEL_NAME_TO_PREZ = ModelP & " " & VERSIONS_CRS_MELREMEX()
            Else
                MODEL_NAME_TO_PREZ = ModelP & " " & ExecNam(Esec)
            End If

        End If

    End Function
    ''' <summary>
    ''' Prints the price table of the current position. Word, PDF2 and DOCX output each go to their
    ''' own routine. Any other output type is built here row by row, through F and SendPrn, from
    ''' text group 33. The table has six columns: description, unit price, quantity, list total,
    ''' discount and net total. The StampoPrezGross and StampoPrezNet flags decide which columns are
    ''' kept.
    ''' </summary>
    Private Sub PrtPrez()

		If OutType = OUT_TYPE.MS_WORD_INVISIB Or OutType = OUT_TYPE.MS_WORD_VISIB Then
			WORD_PrtPrez()

		ElseIf OutType = OUT_TYPE.PDF2 Then
			PDF2_PrtPrez()

		ElseIf OutType = OUT_TYPE.DOCX Then
			DOCX_PrtPrez()

		Else
            Try
                tb = vbTab

                ' FrameParm(33) selects the text group that every later Wtabelle2.FramLin() call
                ' reads in sequence. Each FramLin call consumes one line, so the reads below must
                ' follow that group's line order.
                FrameParm(33)
                F = "\"
                SendPrn()
                Paragraf = -1

                ' u keeps the pattern with no decimals when Valuta contains "LIT" in any letter
                ' case. Otherwise, u is set to the two-decimal pattern.
                u = "########0,0"
                If InStr(UCase(Valuta), "LIT") < 1 Then u = "#######0.00"

                ' There is one tab-stop set per column layout. The first has five stops, between
                ' all six columns. The second has three stops, for gross only (columns 1 to 4).
                ' The third has two stops, for net only (columns 1, 3 and 6).
                Dim TABS_DISTANCE_DATA1()() As Single = New Single(3 - 1)() {}
                TABS_DISTANCE_DATA1(0) = New Single() {50, 58, 63, 71, 78}
                TABS_DISTANCE_DATA1(1) = New Single() {60, 68, 73}
                TABS_DISTANCE_DATA1(2) = New Single() {60, 65}

                ' TABS_NUM is the number of columns: description plus five values. All the column
                ' loops below run up to it.
                Dim TABS_NUM As Short = 6
                Dim TABS_DISTANCE_DATA As Single() = TABS_DISTANCE_DATA1(0)
                DescrWidth = 50

				' With both flags set, the And is nonzero and the six-column layout stays. With
				' exactly one flag set, the narrower layout and a description width of 60 are
				' chosen. With neither flag set, the six-column default also stays.
				If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
					If InOff.StampoPrezGross Then
                        TABS_DISTANCE_DATA = TABS_DISTANCE_DATA1(1)
                        DescrWidth = 60
                    ElseIf InOff.StampoPrezNet Then
                        TABS_DISTANCE_DATA = TABS_DISTANCE_DATA1(2)
                        DescrWidth = 60
                    End If
                End If

                SetTabStops_RTFBox(TABS_DISTANCE_DATA)
                USE_TABS = True

				Dim netPriceTitle As String
                ' Two title lines are always read, so the group stays aligned. The first is the
                ' default title, and the second replaces it when net prices are printed.
                F = Wtabelle2.FramLin() & " " & Valuta
                netPriceTitle = Wtabelle2.FramLin() & " " & Valuta

                If InOff.StampoPrezNet Then F = netPriceTitle
				SendPrn()

                F = "\"
                SendPrn()

                ' There are three heading lines. Only the third has its currency symbols replaced.
                ' Each line must split on "@" into at least TABS_NUM fields. If it has fewer,
                ' LinValueSplit(col - 1) throws, and the Catch below reports the error.
                For z2 As Short = 1 To 3
                    F = Wtabelle2.FramLin()

                    If z2 = 3 Then F = REPLACE_CURRENCY_SYMBOLS(F)
                    Dim LinValueSplit() As String 'Save the row and split 
                    LinValueSplit = Split(F, "@")
                    F = ""
                    Dim RangeOK As Boolean

                    For col As Short = 1 To TABS_NUM
                        RangeOK = True

                        ' This mask is repeated in all three column loops. Gross only drops
                        ' columns 5 and 6, and net only drops columns 2, 4 and 5. Any other flag
                        ' combination keeps all six.
                        If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
                            If InOff.StampoPrezGross Then
                                If col > 4 Then RangeOK = False
                            ElseIf InOff.StampoPrezNet Then
                                If col = 2 Then RangeOK = False
                                If col = 4 Then RangeOK = False
                                If col = 5 Then RangeOK = False
                            End If
                        End If
                        
                        If RangeOK Then
                            F = F & Trim(LinValueSplit(col - 1))
                            ' A tab follows every kept column except column 6. So with gross only,
                            ' the line ends in a tab after column 4, as in
                            ' "Descr\tPrice\tQty\tTotal\t".
                            If col < TABS_NUM Then F = F & tb
                        End If

					Next

					SendPrn()
                    F = "\"
                    SendPrn()

                Next

                F = "\"
				SendPrn()

				Dim priceFormat As String = "0.00"

				' When only accessories are selected, the model row is skipped. The totals then
				' start at 0 and sum accessories only.
				If PUBLIC_DEFS.AccesoriesSelection = True Then
					PREZ_TOT_LIST = 0
                    PREZ_TOT_NET = 0

                Else 'AccesoriesSelection = False
                    ' The model name becomes the description cell. ValToPrint is read as the unit
                    ' price right after GiveModelPrice runs.
                    F = MODEL_NAME_TO_PREZ() 'Model row
                    GiveModelPrice()

                    If IsUser("JALRAREL MELREMEX") = False Then
                        F = F & " (" & CodiceMagaz & ")"

                    End If
                    WRAP_TEXT()

                    Dim ValueToPrint As Single
                    Dim NumToPrint As Single
                    Dim PrezzoTot_LIST As Single
                    Dim PrezzoTot_NET As Single

                    ValueToPrint = ValToPrint
                    NumToPrint = NumUnit
                    ' The list total is unit price times quantity. The net total applies the
                    ' factor Sconto and is rounded with SetDecimals. For example, 120.00 × 2 gives
                    ' a list total of 240.00. With Sconto 0.85, the net total is 204.00 and the
                    ' discount column shows 15.00.
                    PrezzoTot_LIST = ValueToPrint * NumToPrint
                    PrezzoTot_NET = SetDecimals(PrezzoTot_LIST * Sconto)
                    PREZ_TOT_LIST = PrezzoTot_LIST
                    PREZ_TOT_NET = PrezzoTot_NET

                    ' Each value cell is formatted and sent on its own with SendPrn. A cell is
                    ' sent only when the same column mask used for the headings keeps it.
                    For col As Short = 2 To TABS_NUM
                        If col = 2 Then F = Format(ValueToPrint, priceFormat)
                        If col = 3 Then F = Format(NumToPrint, "0")
                        If col = 4 Then F = Format(PrezzoTot_LIST, priceFormat)
                        If col = 5 Then F = Format(100 - (Sconto * 100), priceFormat)
                        If col = 6 Then F = Format(PrezzoTot_NET, priceFormat)

                        Dim RangeOK As Boolean
                        RangeOK = True
                        If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
                            If InOff.StampoPrezGross Then
                                If col > 4 Then RangeOK = False
                            ElseIf InOff.StampoPrezNet Then
                                If col = 2 Then RangeOK = False
                                If col = 4 Then RangeOK = False
                                If col = 5 Then RangeOK = False
                            End If
                        End If

                        If RangeOK = True Then
                            If col < TABS_NUM Then F = F & tb

                            SendPrn()
                        End If

                    Next
                    F = "\"

                    SendPrn()
				
                End If ' If AccesoriesSelection = True Then Else

				' Accessory numbers run from 1. When GET_Num_Acc() returns 0, no accessory rows
				' are printed.
				For CodAcc = 1 To GET_Num_Acc() 'Number of Accessories (null if accs are not included)

                    Dim AccSel1 As Boolean

                    ' The record number and the selected state depend on the mode. With new
                    ' accessories, the record is CodAcc + 2. For GARRINIX, it comes from the
                    ' AcsoryRecno table, and every accessory counts as selected. Otherwise, the
                    ' record is CodAcc itself.
                    If IS_NEW_ACC() Then
                        AccSel1 = IsAccSelected(CodAcc)
                        AcsryRecNum = CodAcc + 2

                    ElseIf IsUser("GARRINIX") Then
                        AcsryRecNum = AcsoryRecno(CodAcc)
						AccSel1 = True

                    Else
                        AcsryRecNum = CodAcc
                        AccSel1 = IsAccSelected(CodAcc)
                    End If
                    If AccSel1 Then
                        ' The unit price is multiplied by FattPrezzo, except for MTL and CCN
                        ' families. It then goes through Set_CHANGE, and it is rounded last.
                        ValToPrint = AcsrPrice(CodAcc)
                        If IS_MTL() = False AndAlso (IS_CCN() = True Or IS_CCN_ECM() = True) = False Then
							ValToPrint = ValToPrint * FattPrezzo
						End If
                        ValToPrint = Set_CHANGE(ValToPrint)
                        ValToPrint = SetDecimals(ValToPrint)
                        F = "\"
                        SendPrn()

                        ' GetFileAcsry runs before accNam(2), so the description is read after the
                        ' accessory record has been loaded.
                        GetFileAcsry()

                        F = accNam(2)
                        WRAP_TEXT()

                        Dim ValueToPrint As Single
                        Dim NumToPrint As Single
                        Dim PrezzoTot_LIST As Single
                        Dim PrezzoTot_NET As Single

                        ValueToPrint = ValToPrint
                        ' The quantity comes from Give_Acc_Pieces. Each row's list and net totals
                        ' are added to the running totals that were started by the model row, or
                        ' at 0.
                        NumToPrint = Give_Acc_Pieces(CodAcc)
                        PrezzoTot_LIST = ValueToPrint * NumToPrint
                        PrezzoTot_NET = SetDecimals(PrezzoTot_LIST * Sconto)

                        PREZ_TOT_LIST = PREZ_TOT_LIST + PrezzoTot_LIST
                        PREZ_TOT_NET = PREZ_TOT_NET + PrezzoTot_NET

                        For col As Short = 2 To TABS_NUM
                            If col = 2 Then F = Format(ValueToPrint, priceFormat)
                            If col = 3 Then F = Format(NumToPrint, "0")
                            If col = 4 Then F = Format(PrezzoTot_LIST, priceFormat)
                            If col = 5 Then F = Format(100 - (Sconto * 100), priceFormat)
                            If col = 6 Then F = Format(PrezzoTot_NET, priceFormat)

                            Dim RangeOK As Boolean
                            RangeOK = True
                            If (InOff.StampoPrezNet And InOff.StampoPrezGross) = 0 Then
                                If InOff.StampoPrezGross Then
                                    If col > 4 Then RangeOK = False
                                ElseIf InOff.StampoPrezNet Then
                                    If col = 2 Then RangeOK = False
                                    If col = 4 Then RangeOK = False
                                    If col = 5 Then RangeOK = False
                                End If
                            End If
                            If RangeOK = True Then
                                If col < TABS_NUM Then F = F & tb

                                SendPrn()
                            End If
                        Next
                        F = "\"

                        SendPrn()

                    End If

                Next

				' Under a FramLin line from the group, the totals row sends the list total and
				' then the net total. Each is sent only when its flag is set.
				F = "\"
                SendPrn()

				F = Wtabelle2.FramLin()
                SendPrn()

                F = Format(PREZ_TOT_LIST, priceFormat)

                ' The prefix depends only on which flag is set, since both branches agree. Three
                ' tabs place the list total under column 4, and two more place the net total under
                ' column 6. With net only, two tabs reach column 6 of the three-column layout.
                If (InOff.StampoPrezNet And InOff.StampoPrezGross) <> 0 Then
                    F = tb & tb & tb & F
                Else
                    If InOff.StampoPrezGross Then F = tb & tb & tb & F
                End If

                If InOff.StampoPrezGross Then SendPrn()

                F = Format(PREZ_TOT_NET, priceFormat)

                If (InOff.StampoPrezNet And InOff.StampoPrezGross) <> 0 Then
                    F = tb & tb & F
                Else
                    If InOff.StampoPrezNet Then F = tb & tb & F
                End If

                If InOff.StampoPrezNet Then SendPrn()

                F = "\"
                SendPrn()

            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try

		End If

	End Sub
    ''' <summary>
    ''' Sets AccLin_NEW to one accessory row of the sheet table. The parameter AcsryRecNum, not the
    ''' module field of the same name, is the number looked up.
    ''' </summary>
    Public Sub GetFileAcsry_NEW(ByVal AcsryRecNum As Integer)
        ' For GARRINIX, the record number less 3 indexes the table directly. For example, record 5
        ' reads row 2. AccLin_NEW is left unchanged when that index is beyond the table's upper
        ' bound.
        If IsUser("GARRINIX") Then
            If UBound(Accessory_Strings_From_Sheet) >= AcsryRecNum - 3 Then
                AccLin_NEW = Accessory_Strings_From_Sheet(AcsryRecNum - 3)
            End If
        Else
            Dim found As Boolean = False
            Dim num As Integer
            ' For other users, the search is linear over the accessory-number column, and the
            ' first match wins. When no row matches, row 0 is used. A non-numeric number cell
            ' makes CInt throw.
            For x As Integer = 0 To UBound(Accessory_Strings_From_Sheet)
                num = CInt(Accessory_Strings_From_Sheet(x)(A_NEW_ACC._Col_ACC_NUM))
                If AcsryRecNum = num Then
                    AccLin_NEW = Accessory_Strings_From_Sheet(x)
                    found = True
                    Exit For
                End If
            Next

            If found = False Then AccLin_NEW = Accessory_Strings_From_Sheet(0)
        End If


    End Sub
    ''' <summary>
    ''' Finds the sheet row whose accessory number equals CodAcc. It sets AcsryRecNum to that number
    ''' and calls GetFileAcsry, then reads the stock code and price from AccLin_NEW. When no row
    ''' matches, the function returns 0.
    ''' </summary>
    Private Function AcsrPrice_New(ByVal CodAcc As Integer) As Double
        Dim num As Integer
        For x As Integer = 0 To UBound(Accessory_Strings_From_Sheet)
            num = CInt(Accessory_Strings_From_Sheet(x)(A_NEW_ACC._Col_ACC_NUM))
            If CodAcc = num Then

                AcsryRecNum = CodAcc
                GetFileAcsry()
                Dim AccMagaz As String = AccLin_NEW(A_NEW_ACC._Col_MAG_CODE_SAB)
                Dim prz As Single = Val(AccLin_NEW(A_NEW_ACC._Col_Price))
                ' For GARREREL, the sheet price is replaced by the one stored under the stock code
                ' in SortedList_PRICES. When the code is absent, pr_s keeps its initial value, and
                ' that value is what Val converts.
                If IsUser("GARREREL") = True Then
                    Dim pr_s As String = ""
                    If WTAB_DATITEC2.SortedList_PRICES.ContainsKey(AccMagaz) = True Then pr_s = WTAB_DATITEC2.SortedList_PRICES.Item(AccMagaz)
                    prz = Val(pr_s)
                End If
                Return prz
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Builds the accessory description from the loaded AccLin_NEW row. For SYROTOR with CRSL
    ''' families, the description column and the next two columns are joined with ", ", and blank
    ''' parts are skipped. For example, "Valve", "" and "24V" give "Valve, 24V".
    ''' </summary>
    Public Function accNam_NEW(ByVal CodeAlso As Short) As String
        Dim descr As String
        Dim Sigla As String

        If IsUser("SYROTOR") And (IS_CRSL() Or IS_CRSL_ECM()) Then
            descr = Trim(AccLin_NEW(A_NEW_ACC._Col_DESCR))
            Dim desc_2 As String = Trim(AccLin_NEW(A_NEW_ACC._Col_DESCR + 1))
            Dim desc_3 As String = Trim(AccLin_NEW(A_NEW_ACC._Col_DESCR + 2))
            If desc_2 <> "" Then descr = descr & ", " & desc_2
            If desc_3 <> "" Then descr = descr & ", " & desc_3

        Else
            descr = Trim(AccLin_NEW(A_NEW_ACC._Col_DESCR))
        End If

        ' With CodeAlso above 0, a non-blank code is appended in brackets, as in "Valve (AB1)".
        If CodeAlso > 0 Then
            Sigla = Trim(AccLin_NEW(A_NEW_ACC._Col_ALFA_SIGLA_SAB))
            If Sigla <> "" Then
                descr = descr & " (" & Sigla & ")"
            End If
        End If
        Return descr
    End Function
    ''' <summary>
    ''' Maps a field name to a column of the loaded accessory row. SIGLA and SIGLA_USER read the
    ''' same column, and any other name returns "".
    ''' </summary>
    Private Function Get_AccLin_NEW(ByVal fieldName As String) As String
        If fieldName = "SIGLA" Then
            Return AccLin_NEW(A_NEW_ACC._Col_ALFA_SIGLA_SAB)

        ElseIf fieldName = "PARTE" Then
            Return AccLin_NEW(A_NEW_ACC._Col_MAG_CODE_SAB)

        ElseIf fieldName = "SIGLA_USER" Then
            Return AccLin_NEW(A_NEW_ACC._Col_ALFA_SIGLA_SAB)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Reloads the accessory table only when the configured sheet name differs from the last one
    ''' loaded. The same sheet is therefore read from the workbook once.
    ''' </summary>
    Private Sub NEW_LOAD_ACCESSORIES()
        A_NEW_ACC.NEW_ACC_XLSX_ACC_SHEET_PARMS()
        If PREVIOUS_XLS_SHEET_NAME <> A_NEW_ACC.NEW_ACC_XLS_SHEET_NAME Then
            Accessory_Strings_From_Sheet = A_NEW_ACC.NEW_ACC_CreateTable(A_NEW_ACC.NEW_ACC_XLS_SHEET_NAME)
            PREVIOUS_XLS_SHEET_NAME = A_NEW_ACC.NEW_ACC_XLS_SHEET_NAME
            Dim i As Integer
            ' After a reload, AcsoryRecno(x) holds the accessory number of table row x. PrtPrez
            ' reads this array in its GARRINIX branch.
            For x As Integer = 0 To UBound(Accessory_Strings_From_Sheet)
                i = CInt(Accessory_Strings_From_Sheet(x)(A_NEW_ACC._Col_ACC_NUM))
                AcsoryRecno(x) = i
            Next
        End If

    End Sub
    ''' <summary>
    ''' Prints the technical-data block of the current position. Word, PDF2 and DOCX output each go
    ''' to their own routine. Any other output type is built here from text group 34, whose lines
    ''' FramLin consumes one at a time. The reads follow a fixed order: title, speed label, speed
    ''' line, voltage label, air flow, motor power, current label, then the note. Each read happens
    ''' even when its row is not printed, so the later lines stay aligned.
    ''' </summary>
    Private Sub PrintDatiTec()
		If OutType = OUT_TYPE.MS_WORD_INVISIB Or OutType = OUT_TYPE.MS_WORD_VISIB Then
			WORD_PrintDatiTec()

		ElseIf OutType = OUT_TYPE.PDF2 Then
			PDF2_PrintDatiTec()

		ElseIf OutType = OUT_TYPE.DOCX Then
			DOCX_PrintDatiTec()

		Else

            FrameParm(34)
			TabCharPitch = 6
			Dim LIN_SAVED As String = FramLin()

            F = "\"
			SendPrn()
            Paragraf = -1

            F = LIN_SAVED
			SendPrn()
            F = "\"
			SendPrn()

			Dim DESCR_FLAT As String = FramLin()
			' The last character of the speed label line is dropped before use.
			DESCR_FLAT = Left(DESCR_FLAT, Len(DESCR_FLAT) - 1)
			F = FramLin()
			Dim LINEA_SPEEDS As String
			LINEA_SPEEDS = FramLin()

			Dim airFlowFormat As String
			airFlowFormat = " ####0"
			' Three layouts are possible. The first is a multi-speed table, with one tab stop per
			' speed, used for 1-10V, ALL or 5-standard ranges unless SCELTA(). The second is a
			' three-speed table, used for the 3-standard range or ResaMax = -3. The third is a
			' single column naming the speed range.
			If (Selected_Speed_Range = InpPosSpeed_1_TO_10V Or Selected_Speed_Range = InpPosSpeed_ALL Or Selected_Speed_Range = InpPosSpeed_5Standard) And Not SCELTA() Then
                Dim TABS_DISTANCE_DATA As Single() = New Single() {32, 42, 52, 62, 72, 82, 92, 102, 112, 122}
                ' The ten stops are cut to NumOfSpeeds. For example, 5 speeds keep the stops 32,
                ' 42, 52, 62 and 72.
                ReDim Preserve TABS_DISTANCE_DATA(NumOfSpeeds - 1)

                SetTabStops_RTFBox(TABS_DISTANCE_DATA)

                USE_TABS = True
				u = airFlowFormat
				F = Trim(DESCR_FLAT)
                For SpeedIdx = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                    F = F & " " & H_SPEED_NAME(SpeedIdx)
                Next
                PRINT_TABLE_ROW(F, NUM_OF_SPEEDS_FILLED)

                F = "\"
                SendPrn()

				' Only CRS ECM products get this row. It shows each speed name converted by DecP
				' to a number with one decimal, and the selected column is bolded.
				If IS_CRS_ECM() Then
					F = LINEA_SPEEDS
                    SendPrn()
                    u = " ###.0"

                    For SpeedIdx = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                        ValToPrint = DecP(H_SPEED_NAME(SpeedIdx))
						If SpeedIdx = SELECTED_COLUMN And Not SCELTA() Then SelectionFontBold(True)
                        LefPack = 0
                        Print2()
                        If SpeedIdx = SELECTED_COLUMN And Not SCELTA() Then SelectionFontBold(False)
                    Next
                    F = "\"
                    SendPrn()
                End If

            ElseIf (Selected_Speed_Range = InpPosSpeed_3Standard And Not SCELTA()) Or inp(ActualPos).ResaMax = -3 Then
                SetTabStops_RTFBox(New Single() {38, 50, 62})

                USE_TABS = True

                PRINT_TABLE_ROW(F, NUM_OF_SPEEDS_FILLED)

                F = "\"
                SendPrn()

                If IS_CRS_ECM() Then
                    F = LINEA_SPEEDS
                    For SpeedPos As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                        F = F & "  " & H_SPEED_NAME(SpeedPos)
                    Next SpeedPos
                    PRINT_TABLE_ROW(F, NUM_OF_SPEEDS_FILLED)
                End If
                F = "\"
                SendPrn()

            Else
                SetTabStops_RTFBox(New Single() {40})

                USE_TABS = True
				' Spaces in the range name become Chr(160), so the name is not split at its spaces
				' when it is printed as one cell.
				F = Speed_Range_Names_in_input_2(True)
                F = Replace(F, " ", Chr(160))
                F = DESCR_FLAT & F
                PRINT_TABLE_ROW(F, 1)
                F = "\"
                SendPrn()

			End If
			F = FramLin()
			SendPrn()

			u = "#######0"
			' Coil is 1 for CoilType 1 and 2 for any other coil type. CCN families always get 1.
			If CoilType = 1 Then
				Coil = 1
			Else
				Coil = 2
			End If
			If IS_CCN() Or IS_CCN_ECM() Then Coil = 1
			' In the multi-speed layout, the air-flow cell of SELECTED_COLUMN is bolded. The other
			' layouts print every speed plain.
			If (Selected_Speed_Range = InpPosSpeed_1_TO_10V Or Selected_Speed_Range = InpPosSpeed_ALL Or Selected_Speed_Range = InpPosSpeed_5Standard) And Not SCELTA() Then
                u = airFlowFormat
                For SpeedIdx = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                    GiveAirFlow()
                    LefPack = 0
                    If SpeedIdx = SELECTED_COLUMN Then SelectionFontBold(True)
                    Print2()
                    If SpeedIdx = SELECTED_COLUMN Then SelectionFontBold(False)
                Next
            Else
                For SpeedPos As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                    SpeedIdx = SpeedPos
                    GiveAirFlow()
                    LefPack = 0
                    Print2()
                Next
            End If

            F = "\"
            SendPrn()

            F = FramLin()
            SendPrn()

            For SpeedPos As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                SpeedIdx = SpeedPos
                Dim motor As Single
                ' With one speed, every column shows MotorW_1speed. Bolding applies only to the
                ' ALL range outside SCELTA().
                If NumOfSpeeds_Full = 1 Then
                    motor = MotorW_1speed
                Else
                    motor = H_MotorW(SpeedIdx)
                End If
                ValToPrint = motor
                LefPack = 0
                If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then
                    If SpeedIdx = SELECTED_COLUMN Then SelectionFontBold(True)
                End If
				Print2()
                If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then
                    If SpeedIdx = SELECTED_COLUMN Then SelectionFontBold(False)
                End If
            Next 

            F = "\"
			SendPrn()

			' The current label is read here whether or not the current row is printed, so the
			' later group lines stay aligned.
			f1 = FramLin()
            u = "##0.00"
			
			If IsUser("MELREMEX") And (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Or IS_MTL() = True Or IS_MTL_ECM() = True) Then
				F = "\"
                SendPrn()
                F = f1
                SendPrn()
                For SpeedPos As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                    SpeedIdx = SpeedPos
                    Dim motor As Single
                    If NumOfSpeeds_Full = 1 Then
                        motor = MotorW_1speed
                    Else
                        motor = H_MotorW(SpeedIdx)
                    End If
                    Dim Amp As Single
                    ' The value is the motor power divided by 230 and by a factor. The factor is
                    ' 0.96 for CRSO, MTL and CRSL, and 0.54 for the other families in the test.
                    ' For example, 115 W gives 0.52 with 0.96 and 0.93 with 0.54.
                    If IS_CRSO() = True Or IS_MTL() = True Or IS_CRSL() = True Then
                        Amp = motor / 230 / 0.96F
                    Else
                        Amp = motor / 230 / 0.54F
                    End If

                    ValToPrint = Amp

                    LefPack = 0

                    If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then
                        If SpeedIdx = SELECTED_COLUMN Then SelectionFontBold(True)
                    End If
                    Print2()
                    If Selected_Speed_Range = InpPosSpeed_ALL And Not SCELTA() Then
                        If SpeedIdx = SELECTED_COLUMN Then SelectionFontBold(False)
                    End If
                Next
            End If

            ' The sound lines print in a fixed order: (2,1), (2,3), (2,2), (1,1), (1,3), (1,2).
            ' The ,1 lines follow DBA_LINE_RQRD and the others follow DBA_InOut_LINES_RQRD.
            ' DatiTec_Rows repeats this order.
            DEFINE_DBA_OUT()
			If DBA_LINE_RQRD Then PrintDBA(2, 1)
			If DBA_InOut_LINES_RQRD Then PrintDBA(2, 3)
            If DBA_InOut_LINES_RQRD Then PrintDBA(2, 2)
            If DBA_LINE_RQRD Then PrintDBA(1, 1)
            If DBA_InOut_LINES_RQRD Then PrintDBA(1, 3)
            If DBA_InOut_LINES_RQRD Then PrintDBA(1, 2)

            Dim dimNote As String
            dimNote = ""
            Dim dimDescr As String
            dimDescr = ""
            ' f1 is reused to receive the dimension text. The dimension block is printed only when
            ' that text is not empty.
            Give_Dimensions(dimDescr, f1, dimNote)
            If f1 <> "" Then
                F = "\"
                SendPrn()
                F = dimDescr
                If dimNote <> "" Then F = F & " " & dimNote
                SendPrn()
                F = f1
                SendPrn()
            End If

            ' For OEM, the connections of the first coil are always printed. The second coil's are
            ' printed only when NumOfCoils = 2.
            If IsUser("OEM") Then
                Dim c1 As String
                c1 = ""
                Dim c2 As String
                c2 = ""
                Dim d1 As String
                d1 = ""
                Dim d2 As String
                d2 = ""

                Give_Connections(d1, c1, d2, c2)
                F = "\"
                SendPrn()
                F = d1
                SendPrn()
                F = c1
                SendPrn()
                If NumOfCoils = 2 Then
                    F = "\"
                    SendPrn()
                    F = d2
                    SendPrn()
                    F = c2
                    SendPrn()
                End If
            End If

            DESCR_FLAT = FramLin()
            ' The note line is printed only when its trimmed text is longer than 10 characters.
            If Len(Trim(DESCR_FLAT)) > 10 Then
                F = "\"
                SendPrn()
                F = DESCR_FLAT
                SendPrn()
            End If

            F = "\"
			SendPrn()
			F = "\"
			SendPrn()
			USE_TABS = False

		End If

	End Sub

    ''' <summary>
    ''' The technical data of the position as rows of cells for the PDF and DOCX tables, read from
    ''' text group 34 in the order the rich-text branch of PrintDatiTec reads it: the speed row, the
    ''' control voltage (CRS ECM), air flow, motor power, motor current (MELREMEX), the sound levels,
    ''' the dimensions and the connections (OEM). A row of a label and one text, where there are
    ''' several speed columns, is a text across all of them. Title gets the table's title and Note
    ''' the note under it.
    ''' </summary>
    Private Function DatiTec_Rows(ByRef Title As String, ByRef Note As String) As List(Of String())
        Dim rows As New List(Of String())
        Dim speeds As New List(Of Integer)
        FrameParm(34)
        ' The title has every "!" and "\" removed.
        Title = FramLin().Replace("!", "").Replace("\", "")
        Dim DESCR_FLAT As String = FramLin()
        DESCR_FLAT = Left(DESCR_FLAT, Len(DESCR_FLAT) - 1)
        Dim speedLine As String = FramLin()
        Dim LINEA_SPEEDS As String = FramLin()
        Dim row As New List(Of String) From {Trim(DESCR_FLAT)}
        Dim speedTable As Boolean = False
        ' speedTable is true only for the multi-speed layout. The CRS ECM voltage row is added
        ' only in that case.
        If (Selected_Speed_Range = InpPosSpeed_1_TO_10V Or Selected_Speed_Range = InpPosSpeed_ALL Or Selected_Speed_Range = InpPosSpeed_5Standard) And Not SCELTA() Then
            For sp As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                speeds.Add(sp)
                row.Add(H_SPEED_NAME(sp))
            Next
            speedTable = True
        ElseIf (Selected_Speed_Range = InpPosSpeed_3Standard And Not SCELTA()) Or inp(ActualPos).ResaMax = -3 Then
            ' As PRINT_TABLE_ROW reads the speed line: its last words are the speed names.
            Compress(speedLine)
            Dim words() As String = Split(Trim(speedLine), " ")
            ' The label keeps all the words before the last NUM_OF_SPEEDS_FILLED words, and always
            ' at least one word. For example, "Speed min med max" with 3 speeds gives the label
            ' "Speed" and the cells min, med and max. When there are too few words, the index is
            ' capped at the last word, so that word repeats.
            Dim firstName As Integer = Math.Max(1, words.Length - NUM_OF_SPEEDS_FILLED)
            row(0) = String.Join(" ", words.Take(firstName))
            For sp As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                speeds.Add(sp)
                row.Add(words(Math.Min(UBound(words), firstName + sp - FIRST_POS_OF_SPEEDS_SAVED)))
            Next
        Else
            ' The single-column layout has one column, tied to FIRST_POS_OF_SPEEDS_SAVED, that
            ' holds the speed range name.
            speeds.Add(FIRST_POS_OF_SPEEDS_SAVED)
            row.Add(Speed_Range_Names_in_input_2(True))
        End If
        rows.Add(row.ToArray())
        ' Each value row has a label followed by one formatted cell per entry in speeds. Every
        ' value row therefore has as many cells as the header row.
        Dim valueRow = Function(label As String, value As Func(Of Integer, Single), fmt As String) As String()
                           Dim r As New List(Of String) From {Trim(label)}
                           For Each sp As Integer In speeds
                               r.Add(Format(value(sp), fmt))
                           Next
                           Return r.ToArray()
                       End Function
        If IS_CRS_ECM() And speedTable Then rows.Add(valueRow(LINEA_SPEEDS, Function(sp) CSng(DecP(H_SPEED_NAME(sp))), "0.0"))
        ' The lambda sets the module's SpeedIdx before calling GiveAirFlow, which reads it.
        ' SpeedIdx is left at the last speed afterwards.
        rows.Add(valueRow(FramLin(), Function(sp)
                                         SpeedIdx = CShort(sp)
                                         GiveAirFlow()
                                         Return ValToPrint
                                     End Function, "0"))
        Dim motor = Function(sp As Integer) If(NumOfSpeeds_Full = 1, MotorW_1speed, H_MotorW(sp))
        rows.Add(valueRow(FramLin(), motor, "0"))
        ' f1 is read unconditionally, as in PrintDatiTec, so the dimension and note reads stay
        ' aligned.
        f1 = FramLin()
        If IsUser("MELREMEX") And (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM() Or IS_MTL() Or IS_MTL_ECM()) Then
            rows.Add(valueRow(f1, Function(sp) motor(sp) / 230 / If(IS_CRSO() Or IS_MTL() Or IS_CRSL(), 0.96F, 0.54F), "0.00"))
        End If
        DEFINE_DBA_OUT()
        ' Each pair is the first and second DBA index. A pair with second index 1 is governed by
        ' DBA_LINE_RQRD, and any other pair by DBA_InOut_LINES_RQRD.
        Dim dbaLines(,) As Integer = {{2, 1}, {2, 3}, {2, 2}, {1, 1}, {1, 3}, {1, 2}}
        For k As Integer = 0 To 5
            Dim wp As Integer = dbaLines(k, 0), io As Integer = dbaLines(k, 1)
            If (io = 1 And DBA_LINE_RQRD) Or (io <> 1 And DBA_InOut_LINES_RQRD) Then
                rows.Add(valueRow(DBA_TEXT(wp, io), Function(sp) DBA_VALS(wp, io, sp), "0.0"))
            End If
        Next
        Dim dimNote As String = "", dimDescr As String = ""
        Give_Dimensions(dimDescr, f1, dimNote)
        ' The dimension row has two cells. Trim removes the trailing space left when dimNote is
        ' empty.
        If f1 <> "" Then rows.Add({Trim(dimDescr & " " & dimNote), f1})
        If IsUser("OEM") Then
            Dim d1 As String = "", c1 As String = "", d2 As String = "", c2 As String = ""
            Give_Connections(d1, c1, d2, c2)
            rows.Add({d1, c1})
            If NumOfCoils = 2 Then rows.Add({d2, c2})
        End If
        Note = FramLin()
        ' This uses the same threshold as PrintDatiTec: a note of 10 or fewer trimmed characters
        ' is returned as "".
        If Len(Trim(Note)) <= 10 Then Note = ""
        Return rows
    End Function

    ''' <summary>The air flow (m3/h) at the speed SpeedIdx into ValToPrint; with one speed, that speed's.</summary>
    Private Sub GiveAirFlow()
        If NumOfSpeeds_Full = 1 Then
            ValToPrint = AirFlowM3h_1speed
        Else
            ValToPrint = H_AirFlowM3h(SpeedIdx)
        End If
    End Sub

End Module

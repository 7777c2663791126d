''' <summary>
''' Decides which catalogue accessories fit the fan coil unit at ActualPos, lists them in a 1-based
''' grid, and stores a piece count for each accessory slot in the unit's AccSelected and
''' AccSelected2 strings. AccessoriesFillData passes every catalogue record through user, series,
''' coil, size, version and price filters, logging refusal reasons through AddWhy_Not. It then sorts
''' the accepted rows by ORDINAM and lets InsertAutoAcsory preselect default items.
''' OPENXML_FillData_NEW fills the same grid arrays from rows of an accessory sheet instead.
''' Set_Accessory_Pieces and Give_Acc_Pieces encode and decode one slot's count in a form chosen by
''' InOff.ProgramVersion, so both must see the same version. The Initialize and SET_LENGTH routines
''' keep both strings at 1000 characters.
''' </summary>
Module AccessoriesCalcs
    ''' <summary>
    ''' Maps grid rows to catalogue records: entry n, from 1 to AccGridNumOfItems, holds the record
    ''' (or sheet slot) shown in row n. Entry 0 stays unused because the count is raised before each
    ''' store.
    ''' </summary>
    Public AcsoryRecno(300) As Short
    ''' <summary>
    ''' Holds the code shown in each grid row, kept in step with AcsoryRecno when the rows are
    ''' sorted.
    ''' </summary>
    Public AcsorySIGLA(300) As String
    ''' <summary>
    ''' Holds a per-row tag, "[4T]" or "[2T]", for a record that lists sizes for only one coil
    ''' arrangement.
    ''' </summary>
    Private MSGs_2T_4T(300) As String
    ''' <summary>
    ''' Holds a per-row note for a record whose main and additional coil size lists differ; it is
    ''' empty when they agree.
    ''' </summary>
    Private MSGs_CoilSizes(300) As String
    ''' <summary>
    ''' Holds a per-row numeric sort key, read with Val from the record's ORDINAM field.
    ''' </summary>
    Private ORDINAM(300) As Long
    ''' <summary>
    ''' When this is False at the end of AccessoriesFillData, the grid rows are reordered by
    ''' ORDINAM; that method sets it to False before its loop.
    ''' </summary>
    Public AcsoryOriginalOrder As Boolean
    Public AccGridNumOfItems As Short
    ''' <summary>
    ''' Holds the execution code of the current unit. It is tested bit by bit against the CVP_CodeOf
    ''' masks and used as an index into Exec.
    ''' </summary>
    Private Esec As Short
    Private FanType As Short
    ''' <summary>
    ''' Holds the reason text of the test being run; AddWhy_Not copies it into the current record's
    ''' entry only when that test refuses the record.
    ''' </summary>
    Private Why_Not As String
    ''' <summary>
    ''' Holds the refusal reasons for each catalogue record number, joined with " / ". "OK" marks a
    ''' record that reached the grid, and "" marks one not yet processed.
    ''' </summary>
    Public Why_Not_Included(1000) As String
    ''' <summary>
    ''' Returns True when ActualSer is not a whole word of the record's SERIE list. Both sides are
    ''' upper-cased and padded with spaces, so SERIE "ab cd" becomes " AB CD ". That contains " AB "
    ''' but not " ABX ", so the test for AB gives False and the test for ABX gives True.
    ''' </summary>
    Private Function NOT_SERIE(ByVal ActualSer As String) As Boolean
        Dim ss As String
        ss = " " & UCase(Trim(ActualSer)) & " "
        If InStr(" " & UCase(Trim(AccLin.SERIE)) & " ", ss) > 0 Then
            NOT_SERIE = False
        Else
            NOT_SERIE = True
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the grid for the unit at ActualPos. Each record from 1 to AcsryNumOfRec is tested;
    ''' refused records get zero pieces, and accepted ones are appended until the grid holds 300
    ''' rows. The rows are then sorted and InsertAutoAcsory runs. Gate tests that end in GoTo stop
    ''' at the first refusal. The coil, size, version and price tests fall through instead, so
    ''' several reasons can build up for one record.
    ''' </summary>
    Public Sub AccessoriesFillData()
        Dim Sizes2T_List As String
        Dim Sizes4T_List As String
        Dim Four_T_Version_ As String
        Dim Two_T_Version_ As String
        Dim Warning_For_Case_where_coil_type_and_main_coil_sizes_differ As String
        Dim SZ1, SZ2 As Short
        Dim I, K As Short
        Dim Ordinam_Long As Long
        Dim Tmp As Short
        Dim VERS As String
        Dim StrTmp, Versione, VersionAbb, VersFirstChar As String
        Dim SelType As Short
        Dim VerMB As Boolean
        Dim VerElecRes As Boolean
        Dim Price_Sab As String
        Dim IS_IVIO_CODE As Boolean

        AcsoryOriginalOrder = False
        Try

            Why_Not = ""

            'reset since fmSteps has not been called yet
            Sizes2T_List = ""
            Sizes4T_List = ""
            Four_T_Version_ = ""
            Two_T_Version_ = ""

            ' Sets the size used by every size test: mdIdx normally, or AccesoriesSelection_Size
            ' when AccesoriesSelection is set. A negative value turns those tests off, since each
            ' one first checks mdIdx_Limit >= 0.
            Dim mdIdx_Limit As Short = mdIdx
            If AccesoriesSelection Then mdIdx_Limit = AccesoriesSelection_Size 'deve essere tarato in precedenza
            FanType = inp(ActualPos).FanType
            ' For the two SK series, size 0 is raised to 1, so a size range that starts at 1
            ' accepts the unit.
            If IS_SK() Or IS_SKECM() Then
                If mdIdx_Limit = 0 Then mdIdx_Limit = 1
            End If

            ' The grid count restarts at 0, and rows are overwritten from index 1 onward.
            AccGridNumOfItems = 0

            '----------- da qui inizia la selezione degli Accessori

            Esec = inp(ActualPos).Esecuz

            ' AcsryRecNum is the shared record counter. AddWhy_Not writes to Why_Not_Included at
            ' this index, so it must hold the current record whenever a test refuses.
            For AcsryRecNum = 1 To AcsryNumOfRec

                'inizializzo a ""
                Why_Not_Included(AcsryRecNum) = ""

                GetFileAcsry()
                ' The sheet users load the sheet row of this record; the tests below read its catalogue record.
                AccLin = AccLins(AcsryRecNum)

                ' -1 means the record is still accepted. Only the test at NEXT_STEP_ACCS reads
                ' this value, as 0 versus anything else.
                SelType = -1

                Why_Not = ""

                Versione = ""


                ' Records whose GARREREL field is "F" are kept only for the user named here. Each
                ' gate of this kind jumps straight to NEXT_STEP_ACCS, so no later test runs for
                ' that record.
                If Not IsUser("QUAVEVEL") Then
                    Why_Not = "only for QUAVEVEL"
                    If UCase(AccLin.GARREREL) = "F" Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                ' A trimmed IsForMelremex value of "A" keeps the record only for the user named
                ' here.
                If Not IsUser("SYROTOR") Then
                    Why_Not = "only for SYROTOR"
                    If Trim(AccLin.IsForMelremex) = "A" Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                ' For this user, a record is dropped when DESCR is "@@", or when DESCR, PARTE and
                ' SIGLA_USER are all blank after trimming.
                If IsUser("SYROTOR") Then
                    Why_Not = "not for SYROTOR"
                    If Trim(AccLin.DESCR) = "@@" Or (Trim(AccLin.DESCR) = "" And Trim(AccLin.PARTE) = "" And Trim(AccLin.SIGLA_USER) = "") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If


                ' An IsForMelremex value of "T" keeps the record only for the user named here.
                If Not IsUser("MELREMEX") Then
                    Why_Not = "only for MELREMEX"
                    If Trim(AccLin.IsForMelremex) = "T" Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                ' For this user, records of the listed series must carry a PARTE code, and an "NT"
                ' mark in IsForMelremex drops the record outright.
                If IsUser("MELREMEX") Then
                    If IS_CRSO() Or IS_CRS_ECM() Or IS_MTL() Or
                       IS_CVP() Or IS_CVP_ECM() Then
                        Why_Not = "not for MELREMEX1"
                        If Trim(AccLin.PARTE) = "" Then
                            SelType = 0
                            AddWhy_Not()
                            GoTo NEXT_STEP_ACCS
                        End If
                    End If

                    Why_Not = "not for MELREMEX2"
                    If Trim(AccLin.IsForMelremex) = "NT" Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If


                ' Only the first matching branch of this chain applies. Every user who is none of
                ' the named ones must have GARREREL = "S".
                If IsUser("JALRAREL") Then
                    Why_Not = "not for JALRAREL"
                    ' The record is dropped when the user price is at or below 0.0001, when
                    ' SIGLA_USER starts with four dots, or when it reads "N.A."; all three cases
                    ' share one reason text.
                    If DecP(AccLin.PriceJalrarel) <= 0.0001 Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    ElseIf Left(AccLin.SIGLA_USER, 4) = "...." Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    ElseIf Trim(AccLin.SIGLA_USER) = "N.A." Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                ElseIf IsUser("RENSANEX") Then
                    Why_Not = "not for RENSANEX"
                    ' Only records whose rensanex field is "R", in either case, pass.
                    If UCase(AccLin.rensanex) <> "R" Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                ElseIf IsUser("QUAVEVEL") Then
                    Why_Not = "not for QUAVEVEL"
                    If Trim(AccLin.SIGLA_USER) = "" Then 'assume the product is not available
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                ElseIf IsUser("MELREMEX") = False Then
                    Why_Not = "not for GARREREL"
                    ' UCase makes the "S" test case-insensitive; a blank field drops the record.
                    If UCase(AccLin.GARREREL) <> "S" Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IsUser("GARRINIX") Then
                    Why_Not = "not for GARRINIX"
                    StrTmp = Trim(AccLin.SIGLA)
                    ' For GARRINIX, codes starting "HTA" are kept while any other "HT" code is
                    ' dropped.
                    If Left(StrTmp, 3) <> "HTA" Then
                        If Left(StrTmp, 2) = "HT" Then
                            SelType = 0
                            AddWhy_Not()
                            GoTo NEXT_STEP_ACCS
                        End If
                    End If
                End If


                ' A record with a blank SERIE list cannot match any series, so it is refused
                ' before the series tests.
                Why_Not = "<<<< NO SERIES SPECIFIED >>>>"
                If Trim(AccLin.SERIE) = "" Then
                    SelType = 0
                    AddWhy_Not()
                    GoTo NEXT_STEP_ACCS
                End If


                ' One reason text serves all the series tests below. GetEnumName turns FanType
                ' into the name of the matching srs member, so the text names the unit's series.
                Why_Not = "not for series " & GetType(srs).GetEnumName(FanType)

                ' Each IS_ test that holds for the unit requires its own code as a whole word in
                ' SERIE. A unit matched by none of these tests passes this stage without a series
                ' check.
                If (IS_CVP() Or IS_CVP_ECM()) Then
                    If NOT_SERIE("CVP") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CRR_ECM() Then
                    If NOT_SERIE("CRRECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_MTL() Then
                    If NOT_SERIE("MTO") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_SK() Then
                    If NOT_SERIE("SK") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_SKECM() Then
                    If NOT_SERIE("SKECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_SKJECM() Then
                    If NOT_SERIE("SKJ") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CRSO() Then
                    If NOT_SERIE("CRS") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CRS_ECM() Then
                    ' NOT_SERIE upper-cases its argument, so the mixed-case codes used here still
                    ' match upper-case SERIE entries.
                    If NOT_SERIE("crsECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CRR() Then
                    If NOT_SERIE("CRR") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CFR() Then
                    If NOT_SERIE("CFR") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If


                If IS_CFF_ECM() Then
                    If NOT_SERIE("CFRECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If


                If IS_CRR_ECM() Then
                    If NOT_SERIE("CRRECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CRT() Then
                    If NOT_SERIE("CRT") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                ' For QUAVEVEL a CRC unit also accepts records listed for QZB.
                If IS_CRC() Then
                    If IsUser("QUAVEVEL") Then
                        If NOT_SERIE("CRC") And NOT_SERIE("QZB") Then
                            SelType = 0
                            AddWhy_Not()
                            GoTo NEXT_STEP_ACCS
                        End If
                    ElseIf NOT_SERIE("CRC") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If


                If IS_CRC_ECM() Then
                    If NOT_SERIE("crcECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CRTECM() Then
                    If NOT_SERIE("crtECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If
                End If

                If IS_CCN() Then

                    If NOT_SERIE("CCN") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If

                End If

                If IS_CCN_ECM() Then

                    If NOT_SERIE("ccnECM") Then
                        SelType = 0
                        AddWhy_Not()
                        GoTo NEXT_STEP_ACCS
                    End If

                End If

                '--------------------------------
                Sizes2T_List = ""
                Sizes4T_List = ""
                Four_T_Version_ = ""
                Two_T_Version_ = ""


                ' Chooses, per series, the field that lists the sizes offered for a one-coil unit.
                ' Series without a field here keep an empty list.
                If IS_CRC() Or IS_CRC_ECM() Then
                    Sizes2T_List = AccLin.Sizes2T_CRC
                End If

                If IS_CRSO() Or IS_CRS_ECM() Then
                    Sizes2T_List = AccLin.Sizes2T_SLIM
                End If

                If IS_CRR() Or IS_CFR() Or IS_CFF_ECM() Then
                    Sizes2T_List = AccLin.Sizes2T_CRR
                End If

                If IS_CRT() Or IS_CRTECM() Then
                    Sizes2T_List = AccLin.Sizes2T_CRT
                End If

                '4 TUBI
                If IS_CRC() Or IS_CRC_ECM() Then
                    Sizes4T_List = AccLin.Sizes4T_CRC
                End If

                If IS_CRSO() Or IS_CRS_ECM() Then
                    Sizes4T_List = AccLin.Sizes4T_SLIM
                End If

                If IS_CRT() Or IS_CRTECM() Then
                    Sizes4T_List = AccLin.Sizes4T_CRT
                End If

                ' The lists are trimmed so that a list of only spaces counts as empty in the tests
                ' below.
                Sizes2T_List = Trim(Sizes2T_List)
                Sizes4T_List = Trim(Sizes4T_List)

                ' With neither list, the unit's series has no coil-size rule and the coil checks
                ' are skipped; the size range and version tests still run.
                If Sizes2T_List = "" And Sizes4T_List = "" Then GoTo NO_4T_NO_2T_SERIES

                ' A record with only the two-coil list is refused for a one-coil unit and tagged
                ' "[4T]". The tag is set even when the record is refused, but it is copied to the
                ' grid only for accepted records.
                If Sizes2T_List = "" Then
                    Why_Not = "For 4T"
                    ' only for 4T
                    If inp(ActualPos).NumOfCoils = 1 Then
                        ' select only for 4 tubes
                        SelType = 0
                        AddWhy_Not()
                    End If
                    Four_T_Version_ = "[4T]"
                ElseIf Sizes4T_List = "" Then
                    ' The mirror case: with only the one-coil list, a two-coil unit is refused and
                    ' the tag is "[2T]".
                    Why_Not = "For 2T"
                    ' only for 2T
                    If inp(ActualPos).NumOfCoils = 2 Then
                        SelType = 0
                        AddWhy_Not()
                    End If
                    Two_T_Version_ = "[2T]"
                ElseIf inp(ActualPos).NumOfCoils = 1 Then

                    ' Both lists exist, so the unit's size must appear in the list for its coil
                    ' count. The test is a plain substring search for the size's digits in the
                    ' list text: size 3 is found in "2 3 4" but not in "4 5 6".
                    If mdIdx_Limit >= 0 Then
                        Why_Not = "not for 2T size " & mdIdx_Limit
                        If InStr(Sizes2T_List, Trim(Format(mdIdx_Limit, ""))) < 1 Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                    End If

                ElseIf inp(ActualPos).NumOfCoils = 2 Then

                    ' Applies the same substring test to the two-coil list.
                    If mdIdx_Limit >= 0 Then
                        Why_Not = "not for 4T size " & mdIdx_Limit
                        If InStr(Sizes4T_List, Trim(Format(mdIdx_Limit, ""))) < 1 Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                    End If
                End If

NO_4T_NO_2T_SERIES:

                Warning_For_Case_where_coil_type_and_main_coil_sizes_differ = ""

                ' For a unit with more than one coil whose two lists both exist and differ, a note
                ' is stored for the grid row. With lists "2 3 4" and "3 4" it reads "(Main coil
                ' sizes 2 3 4; additional coil sizes 3 4)".
                If inp(ActualPos).NumOfCoils <> 1 Then
                    If Not (Sizes2T_List = "" Or Sizes4T_List = "") Then
                        If Not Sizes2T_List = Sizes4T_List Then

                            Warning_For_Case_where_coil_type_and_main_coil_sizes_differ = _
                            "(Main coil sizes " & Sizes2T_List & _
                            "; additional coil sizes " & Sizes4T_List & ")"
                        End If
                    End If
                End If
                '----------------------------------------------------

                SZ1 = 0
                SZ2 = 0

                ' Reads the inclusive size range SZ1..SZ2 from the series' own pair of fields, or
                ' from the plain SIZE1/SIZE2 pair for other series.
                If IS_CRSO() Or IS_CRS_ECM() Then
                    SZ1 = Val(AccLin.SIZE1FSL)
                    SZ2 = Val(AccLin.SIZE2FSL)
                ElseIf IS_CCN() Or IS_CCN_ECM() Then
                    SZ1 = Val(AccLin.SIZE1CCN)
                    SZ2 = Val(AccLin.SIZE2CCN)
                ElseIf IS_MTL() Then
                    SZ1 = Val(AccLin.SIZE1MT)
                    SZ2 = Val(AccLin.SIZE2MT)
                ElseIf IS_SK() Or IS_SKECM() Or IS_SKJECM() Then
                    SZ1 = Val(AccLin.SIZE1SK)
                    SZ2 = Val(AccLin.SIZE2SK)
                ElseIf IS_CRR_ECM() Or IS_CFR() Or IS_CFF_ECM() Then
                    SZ1 = Val(AccLin.SIZE1CRR)
                    SZ2 = Val(AccLin.SIZE2CRR)
                Else
                    SZ1 = Val(AccLin.SIZE1)
                    SZ2 = Val(AccLin.SIZE2)
                End If

                ' A zero upper bound means a single size: SZ1 = 3 and SZ2 = 0 become 3..3, so size
                ' 4 is refused as above SZ2 and size 2 as below SZ1. SZ1 = 0 means there is no
                ' size limit at all.
                If SZ2 = 0 Then SZ2 = SZ1

                If SZ1 <> 0 Then
                    If mdIdx_Limit >= 0 Then
                        If mdIdx_Limit < SZ1 Then
                            Why_Not = "not for size " & mdIdx_Limit
                            SelType = 0
                            AddWhy_Not()
                        ElseIf mdIdx_Limit > SZ2 Then
                            Why_Not = "not for size " & mdIdx_Limit
                            SelType = 0
                            AddWhy_Not()
                        End If
                    End If
                End If

                '---------- TEST SIZES

                VERS = AccLin.VERS

                '  V A L V E   V E R S I O N
                If IS_CVP() Or IS_CVP_ECM() Then

                    ' A record whose VERS contains "ALL-" skips every valve test.
                    If InStr(VERS, "ALL-") = 0 Then
                        StrTmp = ""
                        ' StrTmp records whether Esec has the two-way or three-way valve bit set;
                        ' "" means the unit has no valve.
                        If (Esec And CVP_CodeOf(CVP_indexof_TwoWayValve)) <> 0 Then
                            StrTmp = "2V"
                        ElseIf (Esec And CVP_CodeOf(CVP_indexof_ThreeWayValve)) <> 0 Then
                            StrTmp = "3V"
                        End If

                        ' An "ALLNV-" record is accepted outright for a unit with no valve.
                        ' Otherwise, any record containing "NV-" is refused for a unit that has a
                        ' valve.
                        If InStr(VERS, "ALLNV-") > 0 And StrTmp = "" Then
                        Else
                            Why_Not = "not for VALVE VERSIONS"
                            If InStr(VERS, "NV-") > 0 And StrTmp <> "" Then
                                SelType = 0
                                AddWhy_Not()
                            Else
                                ' Builds the version key. The first letter depends on the series:
                                ' B for IS_CVP, C otherwise. Then comes T for remote control or,
                                ' failing that, M for the board, then E for the heater. With
                                ' remote control and heater on an IS_CVP unit the key is "BTE", so
                                ' VERS must contain "BTE-".
                                If IS_CVP() Then
                                    VersionAbb = "B"
                                Else
                                    VersionAbb = "C"
                                End If         ' CVP F
                                If (Esec And CVP_CodeOf(CVP_indexof_RemoteControl)) <> 0 Then
                                    VersionAbb = VersionAbb & "T"
                                ElseIf (Esec And CVP_CodeOf(CVP_indexof_MBelectronicBoard)) <> 0 Then
                                    VersionAbb = VersionAbb & "M"
                                End If
                                If (Esec And CVP_CodeOf(CVP_indexof_ElectricHeater)) <> 0 Then
                                    VersionAbb = VersionAbb & "E"
                                End If
                                Why_Not = "not for this VERSION: " & VersionAbb
                                If InStr(VERS, VersionAbb & "-") = 0 Then
                                    SelType = 0
                                    AddWhy_Not()
                                End If
                            End If
                        End If
                    End If

                    ' VERS becomes "-" whatever the valve outcome, so the coil-tag and generic
                    ' version tests below find nothing to act on.
                    VERS = "-" 'cancel all the acc which has specific codes
                End If

                ' A "2T-" tag limits the record to one-coil units. The three characters are
                ' blanked so the generic version test does not read them as a version code:
                ' "2T-IV-" becomes "   IV-", which is trimmed below to "IV-".
                Tmp = InStr(VERS, "2T-")
                If Tmp > 0 Then
                    Mid(VERS, Tmp, 3) = "   "      'cancel "2T-"
                    Why_Not = "not for 4T"
                    If inp(ActualPos).NumOfCoils <> 1 Then
                        SelType = 0
                        AddWhy_Not()
                    End If
                End If
                ' The same rule applies to "4T-", which limits the record to two-coil units.
                Tmp = InStr(VERS, "4T-")
                If Tmp > 0 Then
                    Mid(VERS, Tmp, 3) = "   "      'cancel "4T-"
                    Why_Not = "not for 2T"
                    If inp(ActualPos).NumOfCoils <> 2 Then
                        SelType = 0
                        AddWhy_Not()
                    End If
                End If
                ' For the two SK series, the version code comes from the Exec table and the tags
                ' below decide. "SK-" sets VERS to "-", so every tag test and the generic version
                ' test are skipped.
                If IS_SK() Or IS_SKECM() Then
                    If InStr(VERS, "SK-") > 0 Then
                        VERS = "-" 'cancella tutte le Versioni Motore
                    End If

                    If IS_SK() Then Versione = RTrim(Exec(Esec).SKCode0)
                    If IS_SKECM() Then Versione = RTrim(Exec(Esec).SK_ECMCode0)

                    ' A "NoElecRes-" tag refuses units whose Exec SKCode is "E".
                    If InStr(VERS, "NoElecRes-") <> 0 Then
                        Why_Not = "not for SK E"
                        If Exec(Esec).SKCode = "E" Then
                            SelType = 0
                            AddWhy_Not()
                        End If

                    End If
                    '....................


                    If InStr(VERS, "IR0-") <> 0 Then           ' accreditata per "IR0" version
                        ' An "IR0-" record is refused when the version code is "MB", and an "IR-"
                        ' record when the unit has no version code. In either case VERS becomes
                        ' "-", so the generic version test is skipped.
                        Why_Not = "not for SK MB"
                        If Versione = "MB" Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                        VERS = "-"                    'cancella i riverificati  - per IR0
                    ElseIf InStr(VERS, "IR-") <> 0 Then     ' riverificato
                        Why_Not = "only for SK MB"
                        If Versione = "" Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                        VERS = "-"                    ' cancella i riverificati  - per IR
                    End If

                ElseIf IS_SKJECM() Then

                    ' This SK series reads the board and heater choices from the unit's input
                    ' fields instead of the Exec table, and applies the same tag rules.
                    VerMB = (inp(ActualPos).SK_Version_MB > 0)
                    VerElecRes = (inp(ActualPos).SK_Version_Eectric_Res > 0)

                    If InStr(VERS, "NoElecRes-") <> 0 Then
                        Why_Not = "not for SK E"
                        If VerElecRes Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                    End If

                    If InStr(VERS, "IR0-") <> 0 Then           ' accreditata per "IR0" version
                        Why_Not = "not for SK MB"
                        If VerMB Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                        VERS = "-"                    'cancella i riverificati  - per IR0
                    ElseIf InStr(VERS, "IR-") <> 0 Then     ' riverificato
                        Why_Not = "only for SK MB"
                        If Not VerMB Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                        VERS = "-"                    ' cancella i riverificati  - per IR
                    End If


                ElseIf IS_CCN() Or IS_CCN_ECM() Or IS_MTL() Or
                       IS_CVP() Or IS_CVP_ECM() Or IS_CRR() Or _
                       IS_CRSO() Or IS_CRS_ECM() Then
                    ' These series have no generic version restriction; setting VERS to "-" makes
                    ' the test below pass.
                    VERS = "-"
                ElseIf IS_CFR() Or IS_CFF_ECM() Then
                    ' Exec's "IV-IO" code is shortened to "IVIO", so the test below searches VERS
                    ' for "IVIO-" rather than "IV-IO-".
                    Versione = Exec(Esec).CFR_Code
                    If Versione = "IV-IO" Then
                        Versione = "IVIO"
                    End If
                ElseIf IS_CRR_ECM() Then
                    Versione = Exec(Esec).CRR_Code
                Else
                    ' All other series use the right-trimmed STDCode of the execution.
                    Versione = RTrim(Exec(Esec).STDCode)
                End If
                VERS = Trim(VERS)
                IS_IVIO_CODE = False
                ' For MELREMEX, an item marked IVIO is accepted for IV and IO units without the
                ' version test.
                If IsUser("MELREMEX") Then

                    If VERS.Contains("IVIO") Then
                        If Versione = "IV" Or Versione = "IO" Then
                            IS_IVIO_CODE = True
                        End If
                    End If

                End If
                ' A VERS starting with "-" leaves the record open to every version, and so does an
                ' empty Versione. Otherwise VERS must contain the version followed by "-":
                ' Versione "IV" passes "IO-IV-" and fails "IO-".
                VersFirstChar = Left(VERS, 1)
                If IS_IVIO_CODE = False Then

                    If (VersFirstChar <> "-" And VersFirstChar <> " ") Then
                        If Versione <> "" Then
                            If InStr(VERS, Versione & "-") <= 0 Then
                                Why_Not = "not for version " & Versione
                                SelType = 0
                                AddWhy_Not()
                            End If

                        End If
                    End If
                End If
                '-------------------- verification for GARREREL VERSION

                Dim CodMAG As String = AccLin.PARTE
                ' GARREREL needs a warehouse code in PARTE and a non-zero price in
                ' SortedList_PRICES. A code missing from the list counts as price 0.
                If IsUser("GARREREL") Then
                    If CodMAG = "" Or CodMAG = "-" Then
                        Why_Not = " Cod Mag missing for version GARREREL or FR"
                        SelType = 0
                        AddWhy_Not()
                    Else
                        Price_Sab = ""
                        If SortedList_PRICES.ContainsKey(CodMAG) Then
                            Price_Sab = SortedList_PRICES(CodMAG)
                        End If
                        ' The reason text names the record's SIGLA, so the logged entry shows
                        ' which item lacks a price.
                        Why_Not = AccLin.SIGLA & " price=0 for version GARREREL or FR"
                        If Val(Price_Sab) = 0 Then
                            SelType = 0
                            AddWhy_Not()
                        End If
                    End If
                End If

NEXT_STEP_ACCS:

                ' A refused record gets a piece count of 0 in its slot, which also clears any
                ' earlier selection of that accessory for this unit.
                If SelType = 0 Then
                    Call Set_Accessory_Pieces(AcsryRecNum, 0)
                    GoTo SKIP_REC
                Else

                    ' Accepted records are appended while the grid holds fewer than 300 rows, the
                    ' upper bound of AcsoryRecno. Past that point they are treated as refused and
                    ' given zero pieces.
                    If AccGridNumOfItems < UBound(AcsoryRecno) Then
                        Why_Not_Included(AcsryRecNum) = "OK"
                        AccGridNumOfItems = AccGridNumOfItems + 1
                        AcsoryRecno(AccGridNumOfItems) = AcsryRecNum
                        ORDINAM(AccGridNumOfItems) = Val(AccLin.ORDINAM)
                        ' The shown code is SIGLA_USER for the user named here and SIGLA for
                        ' everyone else. InsertAutoAcsory later tests prefixes on this shown code.
                        If IsUser("QUAVEVEL") Then
                            StrTmp = Trim(AccLin.SIGLA_USER)
                        Else
                            StrTmp = Trim(AccLin.SIGLA)
                        End If
                        MSGs_2T_4T(AccGridNumOfItems) = Four_T_Version_ & Two_T_Version_
                        MSGs_CoilSizes(AccGridNumOfItems) = Warning_For_Case_where_coil_type_and_main_coil_sizes_differ
                        AcsorySIGLA(AccGridNumOfItems) = StrTmp
                    Else
                        'exit coz the max number of technical nodes reached
                        Call Set_Accessory_Pieces(AcsryRecNum, 0)
                        GoTo SKIP_REC
                    End If
                End If

SKIP_REC:
            Next AcsryRecNum

            '-----------------------------------
            If Not AcsoryOriginalOrder Then
                '----------------------------
                ' we have to order accessories on grid
                For I = 1 To AccGridNumOfItems
                    ' Bubble sort over rows 1..AccGridNumOfItems, with one full pass per row. Only
                    ' strictly smaller keys move up, so rows with equal ORDINAM keep their
                    ' catalogue order. Keys 30, 10, 20 become 10, 20, 30 after the first pass.
                    For K = 2 To AccGridNumOfItems
                        If ORDINAM(K) < ORDINAM(K - 1) Then
                            ' ORDINAM, AcsoryRecno and AcsorySIGLA are swapped together so each
                            ' row keeps its record and code. Ordinam_Long is reused as the
                            ' temporary slot for the record number.
                            Ordinam_Long = ORDINAM(K)
                            ORDINAM(K) = ORDINAM(K - 1)
                            ORDINAM(K - 1) = Ordinam_Long
                            '
                            Ordinam_Long = AcsoryRecno(K)
                            StrTmp = AcsorySIGLA(K)
                            AcsoryRecno(K) = AcsoryRecno(K - 1)
                            AcsorySIGLA(K) = AcsorySIGLA(K - 1)
                            '
                            AcsoryRecno(K - 1) = Ordinam_Long
                            AcsorySIGLA(K - 1) = StrTmp
                        End If
                    Next K
                Next I
            End If
            '-----------------------------------

            InsertAutoAcsory()

        Catch ex As Exception
            ' Any exception ends the whole fill: the error code is set for the caller and the
            ' exception text is shown through DoMsgBox. Rows added before the failure stay in the
            ' arrays, and AccGridNumOfItems keeps its count.
            FANCOIL_SELECTION_ERROR_CODE = 53
            DoMsgBox(ex.ToString, 30000)
        End Try
    End Sub

    ''' <summary>
    ''' Appends Why_Not to the reason entry of record AcsryRecNum, with " / " between reasons: after
    ''' "For 4T", a size refusal gives "For 4T / not for size 5". It reads the shared counter, so it
    ''' is meaningful only inside the record loop.
    ''' </summary>
    Private Sub AddWhy_Not()
        Dim tmp As String = Why_Not_Included(AcsryRecNum)
        If tmp = "" Then
            tmp = Why_Not
        Else
            tmp = tmp & " / " & Why_Not
        End If
        Why_Not_Included(AcsryRecNum) = tmp
    End Sub

    ''' <summary>
    ''' Preselects default items after the grid is built, and only when AccesoriesSelection is off.
    ''' It sets counts through Set_Accessory_Pieces and reads them back through IsAccSelected.
    ''' </summary>
    Private Sub InsertAutoAcsory()

        Dim i As Short
        Dim iacc As Integer

        If Not AccesoriesSelection Then

            If IsUser("MELREMEX") Then

                ' G3 items get NumUnit pieces when Filter = 1 and F6 items when Filter = 2;
                ' otherwise they get 0. MELREMEX users never reach the SK branch below.
                If IS_MTL() Or IS_MTL_ECM() Then

                    ' Each grid row whose DESCR contains "G3" or "F6" gets NumUnit pieces when the
                    ' unit's Filter value matches that mark, and 0 otherwise, which also clears an
                    ' earlier choice. A DESCR holding both marks is set twice, and the "F6" result
                    ' wins.
                    For i = 1 To AccGridNumOfItems
                        If AccLins(AcsoryRecno(i)).DESCR.Contains("G3") Then
                            If inp(ActualPos).Filter = 1 Then iacc = inp(ActualPos).NumUnit Else iacc = 0
                            Set_Accessory_Pieces(AcsoryRecno(i), iacc)
                        End If
                        If AccLins(AcsoryRecno(i)).DESCR.Contains("F6") Then
                            If inp(ActualPos).Filter = 2 Then iacc = inp(ActualPos).NumUnit Else iacc = 0
                            Set_Accessory_Pieces(AcsoryRecno(i), iacc)
                        End If
                    Next

                    Exit Sub

                End If

            ElseIf IS_SK() Or IS_SKECM() Then

                ' flag_empty keeps the grid row of the first candidate, and flag_selected the row
                ' of a candidate that already has pieces. Both stay 0 when nothing is found; grid
                ' rows start at 1, so 0 is free to act as a marker.
                Dim flag_selected As Short = 0
                Dim flag_empty As Short = 0

                ' Looks for coil packs and "MD-6" items. Coil packs are codes starting "HT", or
                ' for SYROTOR codes starting "Q" and ending "SYROTOR". If any of these is already
                ' selected nothing changes; otherwise the first one in grid order gets NumUnit
                ' pieces. AcsorySIGLA holds SIGLA_USER for QUAVEVEL, so the prefixes are tested on
                ' that code.
                For i = 1 To AccGridNumOfItems

                    Dim cCode As String = UCase(Trim(AcsorySIGLA(i)))
                    Dim flag_Valid As Boolean

                    If IsUser("SYROTOR") Then
                        flag_Valid = (cCode.StartsWith("Q") And cCode.EndsWith("SYROTOR"))
                    Else
                        flag_Valid = (Left(cCode, 2) = "HT")
                    End If

                    ' A code starting with "MD-6" counts as a candidate for every user.
                    If flag_Valid Or Left(cCode, 4) = "MD-6" Then

                        If flag_empty = 0 Then
                            flag_empty = i
                        End If

                        If IsAccSelected(AcsoryRecno(i)) Then
                            flag_selected = i
                            Exit For
                        End If
                    End If
                Next

                'Se non è selezionato assegniamo un Pacco
                If flag_selected = 0 Then
                    If flag_empty > 0 Then
                        ' Passes the record number of that grid row, since slots in AccSelected
                        ' are indexed by record, not by grid row.
                        Call Set_Accessory_Pieces(AcsoryRecno(flag_empty), inp(ActualPos).NumUnit)
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the count for slot i, counted from 1, into AccSelected and AccSelected2 of the unit
    ''' at ActualPos. Below ProgramVersion 5 it stores a "1" or "0" character. From 5 to 8 it stores
    ''' one character clamped to 0..255. From 9 up it stores a low byte in AccSelected and a high
    ''' byte in AccSelected2, clamped to 0..65280. Zero pieces writes Chr(0) to both strings in
    ''' every mode.
    ''' </summary>
    Public Sub Set_Accessory_Pieces(ByRef i As Short, ByRef pieces As Short)
        Try
            Dim HighByte As Integer
            Dim iacc As Integer
            Dim Pcs_code As String
            Dim Pcs_code_larger_than_255 As String
            Dim Installation_Software_Code As Integer
            Dim MaxPieces As Integer

            Pcs_code = Chr(0)
            Pcs_code_larger_than_255 = Chr(0)
            ' Val reads the leading number of the version text. Give_Acc_Pieces reads it the same
            ' way, and both must land in the same mode for stored counts to decode correctly.
            Installation_Software_Code = Val(InOff.ProgramVersion)

            If pieces <> 0 Then
                If Installation_Software_Code < 5 Then
                    'before installation null softwares
                    If pieces > 0 Then
                        Pcs_code = "1"
                    Else
                        Pcs_code = "0"
                    End If
                Else
                    If Installation_Software_Code < 9 Then
                        'before installation byte softwares
                        iacc = pieces
                        ' The count is clamped to fit one character, so 300 is stored as 255.
                        If iacc > 255 Then iacc = 255
                        If iacc < 0 Then iacc = 0
                        Pcs_code = Chr(iacc)
                    Else
                        'before installation integer softwares
                        iacc = pieces
                        ' In the two-character form, 300 gives HighByte = Int(300 / 256) = 1 and a
                        ' low part of 300 - 256 = 44, so AccSelected gets Chr(44) and AccSelected2
                        ' gets Chr(1). The cap of 255 * 256 = 65280 keeps HighByte at most 255.
                        MaxPieces = 255 * 256
                        If iacc > MaxPieces Then iacc = MaxPieces
                        If iacc < 0 Then iacc = 0
                        HighByte = Int(iacc / 256)    'convert  the number of pieces to a string
                        iacc = iacc - HighByte * 256  'compose of 2 bytes
                        Pcs_code_larger_than_255 = Chr(HighByte)
                        Pcs_code = Chr(iacc)
                    End If
                End If
            End If

            ' Mid replaces the single character at position i in place, so i must lie within the
            ' strings; Initialize_AccSelected and SET_LENGTH_AccSelected give them 1000
            ' characters. Below version 9 the high string is still written, with Chr(0).
            Mid(inp(ActualPos).AccSelected, i, 1) = Pcs_code
            Mid(inp(ActualPos).AccSelected2, i, 1) = Pcs_code_larger_than_255

        Catch ex As Exception
            ' Errors are shown in a message box and are not passed on to the caller.
            MsgBox(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Gives every slot that currently has pieces the NumUnit count of the unit at ActualPos, so a
    ''' slot holding 2 becomes 5 when NumUnit is 5; empty slots are left alone. It walks the full
    ''' length of AccSelected.
    ''' </summary>
    Public Sub Set_Accessory_Pieces_for_New_Position()
        Dim i As Short
        Dim last_item As Short
        last_item = Len(inp(ActualPos).AccSelected)
        For i = 1 To last_item
            If (IsAccSelected(i)) Then
                Call Set_Accessory_Pieces(i, inp(ActualPos).NumUnit)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Clears both selection strings of the current unit to 1000 Chr(0) characters, which every
    ''' decoding mode in Give_Acc_Pieces reads as zero pieces.
    ''' </summary>
    Public Sub Initialize_AccSelected()
        inp(ActualPos).AccSelected2 = New String(Chr(0), 1000)
        inp(ActualPos).AccSelected = New String(Chr(0), 1000)
    End Sub
    ''' <summary>
    ''' Clears only the high-byte string of the given unit record; its low bytes in AccSelected are
    ''' left as they are.
    ''' </summary>
    Public Sub Initialize_AccSelected2(ByRef InpOneUnit As InpDatEachUnit)
        InpOneUnit.AccSelected2 = New String(Chr(0), 1000)
    End Sub
    ''' <summary>
    ''' Clears both strings of the unit record passed in, rather than those of the unit at
    ''' ActualPos.
    ''' </summary>
    Public Sub Initialize_AccSelected3(ByRef InpOneUnit As InpDatEachUnit)
        InpOneUnit.AccSelected2 = New String(Chr(0), 1000)
        InpOneUnit.AccSelected = New String(Chr(0), 1000)
    End Sub

    ''' <summary>
    ''' Forces both strings of a unit record to exactly 1000 characters: longer ones are cut and
    ''' shorter ones padded with Chr(0), so 980 characters gain 20 zero characters. Slots 1 to 1000
    ''' can then be written with Mid, and padded slots read as zero.
    ''' </summary>
    Public Sub SET_LENGTH_AccSelected(ByRef InpOneUnit As InpDatEachUnit)
        Dim LengthAcs As Integer
        If Len(InpOneUnit.AccSelected) > 1000 Then
            InpOneUnit.AccSelected = Mid(InpOneUnit.AccSelected, 1, 1000)
        ElseIf Len(InpOneUnit.AccSelected) < 1000 Then
            LengthAcs = Len(InpOneUnit.AccSelected)
            'since I put a string in a record structure I need to fill out the leftover bytes with Chr(0)
            InpOneUnit.AccSelected = InpOneUnit.AccSelected & New String(Chr(0), 1000 - LengthAcs)
        End If

        If Len(InpOneUnit.AccSelected2) > 1000 Then
            InpOneUnit.AccSelected2 = Mid(InpOneUnit.AccSelected2, 1, 1000)
        ElseIf Len(InpOneUnit.AccSelected2) < 1000 Then
            LengthAcs = Len(InpOneUnit.AccSelected2)
            'since I put a string in a record structure I need to fill out the leftover bytes with Chr(0)
            InpOneUnit.AccSelected2 = InpOneUnit.AccSelected2 & New String(Chr(0), 1000 - LengthAcs)
        End If
    End Sub

    ''' <summary>
    ''' Reads slot i back in the mode chosen by InOff.ProgramVersion, matching how
    ''' Set_Accessory_Pieces wrote it; a slot outside 1 to the length of AccSelected gives 0. From
    ''' version 9 up, Chr(44) and Chr(1) give 44 + 1 * 256 = 300.
    ''' </summary>
    Public Function Give_Acc_Pieces(ByVal i As Short) As Integer
        Dim Pcs_code As String
        Dim Pcs_code_larger_than_255 As String
        Dim pieces As Integer
        Dim Installation_Software_Code As Short
        If (i <= 0) Then
            Give_Acc_Pieces = 0
        ElseIf (i > inp(ActualPos).AccSelected.Length) Then
            Give_Acc_Pieces = 0
        Else

            Installation_Software_Code = Val(InOff.ProgramVersion)
            ' The strings are indexed from 0 here while slots count from 1, hence i - 1.
            Pcs_code = inp(ActualPos).AccSelected(i - 1)
            Pcs_code_larger_than_255 = inp(ActualPos).AccSelected2(i - 1)

            ' Below version 5 the character is "1", "0" or Chr(0); Val gives 1 for the first and 0
            ' for the other two.
            If Installation_Software_Code < 5 Then
                'null checksum => not installed
                pieces = Val(Pcs_code)
            Else
                If Installation_Software_Code < 9 Then
                    pieces = Asc(Pcs_code)
                Else
                    pieces = Asc(Pcs_code) + Asc(Pcs_code_larger_than_255) * 256
                End If
            End If

            Give_Acc_Pieces = pieces

        End If

    End Function


    ''' <summary>
    ''' A slot counts as selected only when its decoded count is above zero, so empty and
    ''' out-of-range slots both read as unselected.
    ''' </summary>
    Public Function IsAccSelected(ByRef i As Short) As Boolean
        If Give_Acc_Pieces(i) > 0 Then
            IsAccSelected = True
        Else
            IsAccSelected = False
        End If
    End Function


    ''' <summary>
    ''' Fills the grid from the accessory sheet instead of the catalogue records. Sheet row j,
    ''' counted from 0, maps to slot j + 1; each accepted row is given one piece at once, and each
    ''' dropped row none.
    ''' </summary>
    Public Sub OPENXML_FillData_NEW()

        Dim SZ1 As Short
        Dim SZ2 As Short
        Dim Esecuz As Integer
        Dim VERS As String
        Dim Versione As String

        Try

            ' The test size is mdIdx, mapped through ModelSizes_CRSL_ECM for that series;
            ' AccesoriesSelection_Size is not used in this method.
            Dim mdIdx_Limit As Short = mdIdx
            If IS_CRSL_ECM() Then mdIdx_Limit = ModelSizes_CRSL_ECM(mdIdx)
            FanType = inp(ActualPos).FanType
            If IS_SK() Or IS_SKECM() Then
                If mdIdx_Limit = 0 Then mdIdx_Limit = 1
            End If

            AccGridNumOfItems = 0

            Esecuz = inp(ActualPos).Esecuz

            NEW_ACC_XLSX_ACC_SHEET_PARMS()

            ' TABLE_DATA(j)(c) is row j, column c of the sheet as text, with rows counted from 0.
            Dim TABLE_DATA As String()() = NEW_ACC_CreateTable(NEW_ACC_XLS_SHEET_NAME)

            Dim MotoreLin As String = ""

            Dim COMMENT_CODE As Object = "COMMENT"
            Dim INCLUDED_ As Object = True

            Dim SigACC As String = ""
            Dim SigACC_Sab As String = ""
            Dim DESCR As String = ""
            Dim PriceSab As String = ""
            Dim FlkAccNum As Integer
            ' LastRow is an index, so the loop covers NEW_ACC_END_ROW - NEW_ACC_START_ROW + 1
            ' rows: with start 5 and end 9, rows 0 to 4 fill slots 1 to 5.
            Dim LastRow As Object = NEW_ACC_END_ROW - NEW_ACC_START_ROW
            Dim PIPE_ As Object = ""


            If (IS_SK() Or IS_SKECM()) And IsUser("FAIR") Then

                COMMENT_CODE = "COMMENT LINE"

                mdIdx_Limit = mdIdx

                Dim NumeriCodCIST_NEW As List(Of Integer) = WTAB_DATITEC2.FAIR_SK_ACCESSORY_CODES.ToList()


            End If

            If (IS_SKJECM()) And IsUser("FAIR") Then

                COMMENT_CODE = "COMMENT LINE"

                mdIdx_Limit = mdIdx

                Dim NumeriCodCIST_NEW As List(Of Integer) = WTAB_DATITEC2.FAIR_SKJ_ACCESSORY_CODES.ToList()


            End If

            For j As Short = 0 To LastRow

                ' Every row shows its code, FAIR's too, whose row tests are skipped.
                SigACC_Sab = Trim(TABLE_DATA(j)(_Col_ALFA_SIGLA_SAB))

                ' The row tests run only outside this case. When they are skipped, INCLUDED_ keeps
                ' its starting value True and the row is added with one piece.
                If Not ((IS_SK() Or IS_SKECM() Or IS_SKJECM()) And IsUser("FAIR")) Then


                    ' Each tested row starts as accepted; any failed test sets it to False and
                    ' jumps to NEXT_ONE.
                    INCLUDED_ = True

                    ' When a motor column is configured, rows whose motor cell equals COMMENT_CODE
                    ' are never added.
                    If Not NEW_ACC_Col_MOTOR = "" Then

                        MotoreLin = Trim(TABLE_DATA(j)(_Col_MOTOR))

                        If MotoreLin = COMMENT_CODE Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If

                    End If

                    SigACC = Trim(TABLE_DATA(j)(_Col_MAG_CODE_SAB))
                    DESCR = Trim(TABLE_DATA(j)(_Col_DESCR))
                    PriceSab = Val(TABLE_DATA(j)(_Col_Price))
                    FlkAccNum = Val(TABLE_DATA(j)(_Col_ACC_NUM))

                    VERS = TABLE_DATA(j)(_Col_VERSION)

                    AcsryRecNum = FlkAccNum

                    If Not NEW_ACC_Col_MOTOR = "" Then
                        MotoreLin = Trim(TABLE_DATA(j)(_Col_MOTOR))
                    End If

                    If Not NEW_ACC_Col_PIPE = "" Then

                        PIPE_ = Trim(TABLE_DATA(j)(_Col_PIPE))

                        ' In the pipe column, "2p" rows need a one-coil unit and "4p" rows a
                        ' two-coil unit; any other value, including blank, passes.
                        If PIPE_ = "2p" And inp(ActualPos).NumOfCoils <> 1 Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If

                        If PIPE_ = "4p" And inp(ActualPos).NumOfCoils <> 2 Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If

                    End If

                    ' Size bounds come from the sheet only when the size column is configured.
                    ' CInt throws on a cell it cannot convert, which sends the whole fill to the
                    ' Catch and leaves later rows unprocessed.
                    If NEW_ACC_Col_SIZE1 = "" Then
                        SZ1 = 0
                        SZ2 = 0
                    Else
                        SZ1 = CInt(TABLE_DATA(j)(_Col_SIZE1))
                        SZ2 = CInt(TABLE_DATA(j)(_Col_SIZE2))
                    End If

                    ' Uses the same inclusive range rule as AccessoriesFillData: a zero upper
                    ' bound means a single size.
                    If SZ2 = 0 Then SZ2 = SZ1

                    If SZ1 <> 0 Then
                        If mdIdx_Limit >= 0 Then
                            If mdIdx_Limit < SZ1 Then
                                INCLUDED_ = False
                                GoTo NEXT_ONE
                            ElseIf mdIdx_Limit > SZ2 Then
                                INCLUDED_ = False
                                GoTo NEXT_ONE
                            End If
                        End If
                    End If

                    'changed for ECM compatibility
                    If (IS_CRSL() Or IS_CRSL_ECM()) Then

                        If MotoreLin = "S" And Not IS_CRSL() Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If
                        If MotoreLin = "E" And Not IS_CRSL_ECM() Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If

                    ElseIf IS_SKJECM() Then

                        Dim VerMB As Boolean = (inp(ActualPos).SK_Version_MB > 0)
                        Dim VerElecRes As Boolean = (inp(ActualPos).SK_Version_Eectric_Res > 0)

                        ' Version cells are compared whole here rather than searched. "NoElecRes-"
                        ' refuses units with SK_Version_Eectric_Res set, "IR0" refuses units with
                        ' SK_Version_MB set, and "IR" refuses units without it.
                        If (VERS = "NoElecRes-") Then
                            If VerElecRes Then
                                INCLUDED_ = False : GoTo NEXT_ONE
                            End If
                        End If

                        If (VERS = "IR0") Then
                            If VerMB Then
                                INCLUDED_ = False : GoTo NEXT_ONE
                            End If
                        ElseIf (VERS = "IR") Then
                            If Not VerMB Then
                                INCLUDED_ = False : GoTo NEXT_ONE
                            End If
                        End If

                    ElseIf IS_CFR() Or IS_CFF_ECM() Then

                        ' Applies the same "S"/"E" motor rule to this family, using IS_CFR and
                        ' IS_CFF_ECM.
                        If MotoreLin = "S" And Not IS_CFR() Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If

                        If MotoreLin = "E" And Not IS_CFF_ECM() Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If

                        Versione = Exec(Esecuz).CFR_Code
                        If Versione = "IV-IO" Then
                            Versione = "IVIO"
                        End If

                        ' The version cell must contain the execution's CFR code followed by "-",
                        ' which is "IVIO-" for an "IV-IO" execution.
                        If Not (VERS.Contains(Versione & "-")) Then
                            INCLUDED_ = False
                            GoTo NEXT_ONE
                        End If
                    End If

                    '-------------------- verification for GARREREL VERSION

                    If IsUser("GARREREL") Then
                        ' Applies the same warehouse-code and price rule as AccessoriesFillData,
                        ' taking the code from the sheet's MAG_CODE column.
                        Dim CodMAG As String = SigACC
                        If CodMAG = "" Or CodMAG = "-" Then
                            INCLUDED_ = False
                            GoTo END_OF_ONE_ACCESS_VERIF
                        Else
                            Dim Price_Sab As String = ""
                            If SortedList_PRICES.ContainsKey(CodMAG) Then
                                Price_Sab = SortedList_PRICES(CodMAG)
                            End If
                            If Val(Price_Sab) = 0 Then
                                INCLUDED_ = False
                                GoTo END_OF_ONE_ACCESS_VERIF
                            End If
                        End If
                    End If

END_OF_ONE_ACCESS_VERIF:

                End If

NEXT_ONE:

                If INCLUDED_ Then

                    ' Rows are appended in sheet order, and no ORDINAM sort is applied afterwards.
                    AccGridNumOfItems = AccGridNumOfItems + 1
                    AcsoryRecno(AccGridNumOfItems) = j + 1
                    AcsorySIGLA(AccGridNumOfItems) = SigACC_Sab
                    Set_Accessory_Pieces(j + 1, 1)

                Else
                    Set_Accessory_Pieces(j + 1, 0)
                End If

            Next


        Catch ex As Exception
            ' As in AccessoriesFillData, any exception stops the loop and sets the error code,
            ' leaving the slots of later rows unchanged.
            FANCOIL_SELECTION_ERROR_CODE = 53
            DoMsgBox(ex.ToString, 30000)
        End Try

    End Sub

End Module

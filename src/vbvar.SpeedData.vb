' Reads the per-speed results stored in PUBLIC_DEFS.Values_For_Proj_Saving for the current
' ActualPos and turns them into module-level state and display text. SetDataOfOneSpeed copies one
' saved speed slot into the *_1speed variables. SetVarOneSpeed then pushes the Risc or Raff subset
' of those into the PUBLIC_DEFS globals, so it must run after SetDataOfOneSpeed. TRASFDATA instead
' fills the H_ arrays for every saved speed position, choosing Risc or Raff fields by
' PUBLIC_DEFS.Fun and scaling some of them. Speed_Range_Names_in_input_2 and
' GiveSpeedNameAsToCalcGrid build the speed label from the selected range in Speed_Functions, the
' fan-family tests in Utils and, in some cases, the SPEED_NAME_1speed loaded earlier.
Partial Module vbvar




    ''' <summary>
    ''' Returns the label for the currently selected speed range. It starts from the input name at
    ''' Selected_Speed_Range. Depending on the fan family, it then either returns early with an
    ''' "olt"-suffixed name or combines that name with an entry from a per-family table. Families
    ''' outside both Utils groups get the starting name, possibly replaced at the print_1_speed
    ''' step.
    ''' </summary>
    Private Function Speed_Range_Names_in_input_2(Optional print_1_speed As Boolean = False) As String
        Dim speedName As String = Speed_Functions.Speed_Range_Names_in_input(Speed_Functions.Selected_Speed_Range)
        ' With print_1_speed set, a SCELTA() selection at or above InpPosSpeed_3Standard shows the
        ' grid name instead, which in that case is SPEED_NAME_1speed. AndAlso keeps SCELTA() from
        ' being called when print_1_speed is False.
        If print_1_speed AndAlso SCELTA() AndAlso Speed_Functions.Selected_Speed_Range >= Speed_Functions.InpPosSpeed_3Standard Then
            speedName = GiveSpeedNameAsToCalcGrid()
        End If
        ' Or evaluates all three family checks even when the first is true. In this group only the
        ' two voltage ranges change the result; any other range falls through to the name chosen
        ' above.
        If Utils.IS_CRC_ECM() Or Utils.IS_CVP_ECM() Or Utils.IS_CRR_ECM() Then
            If Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_1_TO_10V Then
                ' The voltage-step names follow the InpPosSpeed_1_TO_10V slot, so the selected
                ' step is an offset from it. For example, a range position of 5 with
                ' SelectedSpeedValue 2 reads the name at 7.
                Dim speedPos As Short = Speed_Functions.Selected_Speed_Range + SelectedSpeedValue
                Return Speed_Functions.Speed_Range_Names_in_input(speedPos) & "olt"
            End If
            ' Positions from InpPosSpeed_1_OF_10V upward are also voltage entries. The > 0 test
            ' matters because a position of 0 would otherwise make every non-negative range
            ' qualify.
            If Speed_Functions.Selected_Speed_Range >= Speed_Functions.InpPosSpeed_1_OF_10V And Speed_Functions.InpPosSpeed_1_OF_10V > 0 Then
                Return Speed_Functions.Speed_Range_Names_in_input(Speed_Functions.Selected_Speed_Range) & "olt"
            End If
        ElseIf Utils.IS_CRS_ECM() Or Utils.IS_MTL_ECM() Or Utils.IS_CRSL_ECM() Then
            Dim speedValue As Integer
            ' speedValue is the index into the family's name table. A SCELTA() choice at or above
            ' InpPosSpeed_3Standard, other than InpPosSpeed_m3h, uses SelectedSpeedValue directly;
            ' the non-short-circuit And evaluates all its parts regardless.
            If SCELTA() And Speed_Functions.Selected_Speed_Range >= Speed_Functions.InpPosSpeed_3Standard And Not (Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_m3h) Then
                speedValue = SelectedSpeedValue
            Else
                ' Outside that case the voltage ranges return early. For 1_TO_10V the grid name is
                ' SPEED_NAME_1speed, because GiveSpeedNameAsToCalcGrid returns it for that range.
                If Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_1_TO_10V Then
                    Return GiveSpeedNameAsToCalcGrid() & "olt"
                End If
                If Speed_Functions.Selected_Speed_Range >= Speed_Functions.InpPosSpeed_1_OF_10V And Speed_Functions.InpPosSpeed_1_OF_10V > 0 Then
                    Return Speed_Functions.Speed_Range_Names_in_input(Speed_Functions.Selected_Speed_Range) & "olt"
                End If
                ' The remaining ranges map the range position to a speed index through FanType.
                speedValue = Speed_Functions.ActualSpeed_From_ActualSpeedIdx(FanType, Speed_Functions.Selected_Speed_Range)
            End If
            ' The family tables are indexed by speedValue. The checks are separate Ifs, so if more
            ' than one family test were true the last one would win. Every voltName ends in "olt".
            Dim voltName As String = ""
            If Utils.IS_CRS_ECM() Then
                voltName = PUBLIC_DEFS.VelocNam_CRS_ECM_19(speedValue) & "olt"
            End If
            If Utils.IS_MTL_ECM() Then
                voltName = PUBLIC_DEFS.VelocNam_MTL_ECM_17(speedValue) & "olt"
            End If
            If Utils.IS_CRSL_ECM() Then
                voltName = PUBLIC_DEFS.VelocNam_CRSL_ECM_15(speedValue) & "olt"
            End If
            ' 1_TO_10V can only arrive here through the SCELTA() branch, because the other branch
            ' returns early for it. InpPosSpeed_3Standard and InpPosSpeed_ALL leave speedName
            ' unchanged.
            If Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_1_TO_10V Then
                speedName = GiveSpeedNameAsToCalcGrid() & "olt"
            ElseIf Speed_Functions.Selected_Speed_Range <> Speed_Functions.InpPosSpeed_3Standard AndAlso Speed_Functions.Selected_Speed_Range <> Speed_Functions.InpPosSpeed_ALL Then
                If Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_m3h Then
                    ' For m3h the table name comes first, followed in brackets by the range name
                    ' and the current position's m3h value: voltName (speedName=value).
                    speedName = voltName & " (" & speedName & "=" & Format(PUBLIC_DEFS.inp(PUBLIC_DEFS.ActualPos).m3h, "") & ")"
                ElseIf Speed_Functions.Selected_Speed_Range < Speed_Functions.InpPosSpeed_3Standard Then
                    ' Ranges below InpPosSpeed_3Standard keep their own name and append the table
                    ' name: speedName (voltName).
                    speedName = speedName & " (" & voltName & ")"
                Else
                    ' Ranges above InpPosSpeed_3Standard show only the table name.
                    speedName = voltName
                End If
            End If
        End If
        ' Also reached by every family outside the two Utils groups, and by the first group's
        ' non-voltage ranges.
        Return speedName
    End Function

    ''' <summary>
    ''' Returns the speed name used for the calculation grid. Under a SCELTA() selection or the
    ''' 1_TO_10V range it returns SPEED_NAME_1speed, so SetDataOfOneSpeed must have loaded that
    ''' value first. Otherwise it looks up SelectedSpeedValue in the family table for the CRS, MTL
    ''' and CRSL ECM group, or asks Speed_Functions for any other fan type.
    ''' </summary>
    Private Function GiveSpeedNameAsToCalcGrid() As String
        Dim result As String = ""
        If Utils.IS_CRS_ECM() Or Utils.IS_MTL_ECM() Or Utils.IS_CRSL_ECM() Then
            If SCELTA() Then
                result = SPEED_NAME_1speed
            ElseIf Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_1_TO_10V Then
                result = SPEED_NAME_1speed
            Else
                ' Entering this branch means at least one family test was true, so result is
                ' always set here; if several were true, the last one wins.
                If Utils.IS_CRS_ECM() Then
                    result = PUBLIC_DEFS.VelocNam_CRS_ECM_19(SelectedSpeedValue)
                End If
                If Utils.IS_MTL_ECM() Then
                    result = PUBLIC_DEFS.VelocNam_MTL_ECM_17(SelectedSpeedValue)
                End If
                If Utils.IS_CRSL_ECM() Then
                    result = PUBLIC_DEFS.VelocNam_CRSL_ECM_15(SelectedSpeedValue)
                End If
            End If
        ElseIf SCELTA() Then
            result = SPEED_NAME_1speed
        ElseIf Speed_Functions.Selected_Speed_Range = Speed_Functions.InpPosSpeed_1_TO_10V Then
            result = SPEED_NAME_1speed
        Else
            result = Speed_Functions.GiveSpeedNameToCalcGrid2_ALL(FanType, SelectedSpeedValue)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Loads the saved results for slot SELECTED_POS_OF_SPEEDS_SAVED at ActualPos into the *_1speed
    ''' variables and H_DIMENSION, as stored and without unit scaling. SetVarOneSpeed and
    ''' GiveSpeedNameAsToCalcGrid read these values, so this must run before them.
    ''' </summary>
    Private Sub SetDataOfOneSpeed()
        ' CShort throws OverflowException if the saved position lies outside the Short range.
        ' SpeedIdx is a module variable, so the chosen slot stays recorded after this returns.
        SpeedIdx = CShort(SELECTED_POS_OF_SPEEDS_SAVED)
        Riscqw_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).Riscqw
        RiscTU_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscTU
        Riscdpw_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).Riscdpw
        RiscPower_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscPower
        RiscPSE_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscPSE
        RiscLAT_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscLAT
        Raffqw_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).Raffqw
        RaffTU_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffTU
        Raffdpw_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).Raffdpw
        RaffPower_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffPower
        Condensed_water_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).Condensed_water
        RaffPSE_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffPSE
        RaffLAT_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffLAT
        RiscRows_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscRows
        RiscSpeed_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscSpeed
        RiscNoiseCriteria_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscNoiseCriteria
        RiscNoiseR_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscNoiseR
        RiscThrowDistance_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscThrowDistance
        RaffRows_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffRows
        RaffSpeed_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffSpeed
        RaffNoiseCriteria_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffNoiseCriteria
        RaffNoiseR_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffNoiseR
        RaffThrowDistance_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffThrowDistance
        MotorW_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).MotorW
        SPEED_NAME_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).SPEED_NAME
        VOLT_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).VOLT
        ActualModelName_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).ActualModelName
        ActualModelName_1speed_GARREREL = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).ActualModelName_GARREREL
        AirFlowM3h_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).AirFlowM3h
        md_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).md
        PREZ_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).PREZ
        CodiceMagaz_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).CodiceMagaz
        MODEL_DESCR_BY_EXECUTION_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).MODEL_DESCR_BY_EXECUTION
        ' TRASFDATA also writes H_DIMENSION, so whichever of the two runs last decides its value.
        H_DIMENSION = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).DIMENSION
        ' The noise figures are taken from the Risc set first.
        DBAp_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscDBAp
        DBAp_in_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscDBAp_in
        DBAp_out_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscDBAp_out
        DBAW_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscDBAW
        DBAW_in_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscDBAW_in
        DBAW_out_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RiscDBAW_out
        ' A RiscDBAp of zero or less counts as missing. All six noise values then switch to the
        ' Raff set, even any Risc ones that were positive.
        If DBAp_1speed <= 0 Then
            DBAp_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffDBAp
            DBAp_in_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffDBAp_in
            DBAp_out_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffDBAp_out
            DBAW_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffDBAW
            DBAW_in_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffDBAW_in
            DBAW_out_1speed = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, SpeedIdx).RaffDBAW_out
        End If
    End Sub

    ''' <summary>
    ''' Fills the H_ arrays from the results at ActualPos, one entry per saved speed position from
    ''' FIRST_POS_OF_SPEEDS_SAVED to LAST_POS_OF_SPEEDS_SAVED. PUBLIC_DEFS.Fun = 1 selects the Risc
    ''' setup call and fields, and any other value selects the Raff ones.
    ''' </summary>
    Private Sub TRASFDATA()
        If PUBLIC_DEFS.Fun = 1 Then
            Utils.SetRiscVar()
        Else
            Utils.SetRaffVar()
        End If
        ' i is a module-level counter. After the loop it equals the number of positions copied, or
        ' it stays 0 if FIRST is greater than LAST.
        i = 0
        For pos As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
            i += 1
            If PUBLIC_DEFS.Fun = 1 Then
                ' Flow is divided by F3600, pressure drop is multiplied by F10, and power and PSE
                ' are divided by F860. The arrays therefore hold scaled values, unlike the raw
                ' ones that SetDataOfOneSpeed copies.
                H_qw(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).Riscqw / PUBLIC_DEFS.F3600
                H_TU(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscTU
                H_dpw(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).Riscdpw * PUBLIC_DEFS.F10
                H_Power(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscPower / PUBLIC_DEFS.F860
                H_PSE(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscPSE / PUBLIC_DEFS.F860
                H_LAT(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscLAT
                H_DBAp(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscDBAp
                H_DBAp_in(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscDBAp_in
                H_DBAp_out(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscDBAp_out
                H_DBAW(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscDBAW
                H_DBAW_in(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscDBAW_in
                H_DBAW_out(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscDBAW_out
                H_NoiseCriteria(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscNoiseCriteria
                H_NoiseR(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscNoiseR
                H_Speed(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscSpeed
                H_ThrowDistance(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RiscThrowDistance
                ' The Risc results carry no condensed-water value, so the array gets 0 here, while
                ' the Raff branch copies the stored value.
                H_Condensed_water(pos) = 0
            Else
                H_qw(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).Raffqw / PUBLIC_DEFS.F3600
                H_TU(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffTU
                H_dpw(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).Raffdpw * PUBLIC_DEFS.F10
                H_Power(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffPower / PUBLIC_DEFS.F860
                H_PSE(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffPSE / PUBLIC_DEFS.F860
                H_LAT(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffLAT
                H_DBAp(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffDBAp
                H_DBAp_in(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffDBAp_in
                H_DBAp_out(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffDBAp_out
                H_DBAW(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffDBAW
                H_DBAW_in(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffDBAW_in
                H_DBAW_out(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffDBAW_out
                H_NoiseCriteria(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffNoiseCriteria
                H_NoiseR(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffNoiseR
                H_Speed(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffSpeed
                H_ThrowDistance(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).RaffThrowDistance
                H_Condensed_water(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).Condensed_water
            End If
            H_MotorW(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).MotorW
            H_ActualModelName(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).ActualModelName
            ' ActualModelName_1speed and its GARREREL counterpart are overwritten on every pass,
            ' so after the loop they hold the values of the last position.
            ActualModelName_1speed = H_ActualModelName(pos)
            ActualModelName_1speed_GARREREL = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).ActualModelName_GARREREL
            H_AirFlowM3h(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).AirFlowM3h
            H_md(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).md
            H_CodiceMagaz(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).CodiceMagaz
            H_MODEL_DESCR_BY_EXECUTION(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).MODEL_DESCR_BY_EXECUTION
            H_PREZ(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).PREZ
            ' H_DIMENSION comes only from position 1; if the loop range excludes 1, it keeps its
            ' earlier value.
            If pos = 1 Then
                H_DIMENSION = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).DIMENSION
            End If
            ' The name is trimmed and each space is replaced by a non-breaking space (U+00A0), so
            ' text layout will not split a multi-word speed name across lines.
            H_SPEED_NAME(pos) = Replace(Trim(PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).SPEED_NAME), " ", ChrW(160))
            H_VOLT(pos) = PUBLIC_DEFS.Values_For_Proj_Saving(PUBLIC_DEFS.ActualPos, pos).VOLT
        Next
    End Sub

    ''' <summary>
    ''' Publishes the one-speed results loaded by SetDataOfOneSpeed into the PUBLIC_DEFS working
    ''' variables and Power. Fun = 1 copies the Risc set; any other value copies the Raff set plus
    ''' COND_WATER. In the Risc case COND_WATER is not touched and keeps its previous value.
    ''' </summary>
    Private Sub SetVarOneSpeed()
        If PUBLIC_DEFS.Fun = 1 Then
            Utils.SetRiscVar()
            PUBLIC_DEFS.QW = Riscqw_1speed
            PUBLIC_DEFS.TU = RiscTU_1speed
            PUBLIC_DEFS.dpw = Riscdpw_1speed
            Power = RiscPower_1speed
            PUBLIC_DEFS.PSE = RiscPSE_1speed
            PUBLIC_DEFS.L_A_T = RiscLAT_1speed
        Else
            Utils.SetRaffVar()
            PUBLIC_DEFS.QW = Raffqw_1speed
            PUBLIC_DEFS.TU = RaffTU_1speed
            PUBLIC_DEFS.dpw = Raffdpw_1speed
            Power = RaffPower_1speed
            PUBLIC_DEFS.PSE = RaffPSE_1speed
            PUBLIC_DEFS.L_A_T = RaffLAT_1speed
            COND_WATER = Condensed_water_1speed
        End If
    End Sub

End Module

''' <summary>
''' The speed ranges a position can ask for. Speed_Range_Names_in_input(p) names the range at
''' position p: the single speeds 1-3, then 3 standard speeds, 5 standard speeds, all speeds, a
''' given air flow, and for the ECM series the speed given by the performance, the 1-10 V range
''' and the single voltages 1 V to 10 V. A position of 0 means the range is not offered.
''' </summary>
Module Speed_Functions

    Public Selected_Speed_Range As Integer
    ' The speed step chosen for the position being printed.
    Public ActualSpeed As Short
    Public InpPosSpeed_3Standard As Integer = 4
    Public InpPosSpeed_5Standard As Integer = 5
    Public InpPosSpeed_ALL As Integer = 6
    Public InpPosSpeed_m3h As Integer = 7
    Public InpPosSpeed_VOLTS_From_Performance As Integer
    Public InpPosSpeed_1_TO_10V As Integer
    Public InpPosSpeed_1_OF_10V As Integer
    Public ReadOnly Speed_Range_Names_in_input() As String = {"", "Speed 1", "Speed 2", "Speed 3",
        "3 standard speeds", "5 standard speeds", "All speeds", "Air flow m3/h", "Speed from performance", "1-10 V",
        "1 V", "2 V", "3 V", "4 V", "5 V", "6 V", "7 V", "8 V", "9 V", "10 V"}

    ''' <summary>Sets the range positions for the series of the current position.</summary>
    Public Sub Def_Params_Of_Speed_Input()
        If EcmSteps(inp(ActualPos).FanType) > 0 Then
            InpPosSpeed_VOLTS_From_Performance = 8
            InpPosSpeed_1_TO_10V = 9
            InpPosSpeed_1_OF_10V = 10
        Else
            InpPosSpeed_VOLTS_From_Performance = 0
            InpPosSpeed_1_TO_10V = 0
            InpPosSpeed_1_OF_10V = 0
        End If
    End Sub

    ''' <summary>The number of speed steps of an ECM series' motor, 0 for the three-speed motors.</summary>
    Private Function EcmSteps(ByVal FanType As Integer) As Integer
        Select Case FanType
            Case srs.CRS_ECM : Return 19
            Case srs.MTL_ECM : Return 17
            Case srs.CRSL_ECM : Return 15
            Case srs.SKECM, srs.SKJECM, srs.CRC_ECM, srs.CCN_ECM, srs.CVP_ECM, srs.CRR_ECM, srs.CRTECM, srs.CFF_ECM : Return 10
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The motor step of the single-speed range at position Idx: speeds 1-3 spread over the ECM
    ''' steps (19 steps give 6, 13, 19), a single voltage its step, else the speed itself.
    ''' </summary>
    Public Function ActualSpeed_From_ActualSpeedIdx(ByVal FanType As Short, ByVal Idx As Integer) As Integer
        Dim steps As Integer = EcmSteps(FanType)
        If steps = 0 Or Idx < 1 Then Return Idx
        If Idx <= 3 Then Return CInt(Math.Round(steps * Idx / 3))
        If InpPosSpeed_1_OF_10V > 0 And Idx >= InpPosSpeed_1_OF_10V Then
            Return CInt(Math.Round(1 + (steps - 1) * (Idx - InpPosSpeed_1_OF_10V) / 9))
        End If
        Return Idx
    End Function

    ''' <summary>The number of speeds the range "all speeds" gives for the series.</summary>
    Public Function NumOfSpeeds_for_Speed_Range_ALL(ByVal FanType As Short, ByVal FirstSpeed As Integer) As Short
        Dim steps As Integer = EcmSteps(FanType)
        Return CShort(If(steps = 0, 6, steps) - FirstSpeed + 1)
    End Function

    ''' <summary>The name of speed step v in the range "all speeds".</summary>
    Public Function GiveSpeedNameToCalcGrid2_ALL(ByVal FanType As Short, ByVal v As Short) As String
        Select Case FanType
            Case srs.CRS_ECM : Return VelocNam_CRS_ECM_19(v)
            Case srs.MTL_ECM : Return VelocNam_MTL_ECM_17(v)
            Case srs.CRSL_ECM : Return VelocNam_CRSL_ECM_15(v)
        End Select
        Return "Speed " & v
    End Function

End Module

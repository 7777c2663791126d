' Stands for the program's fan-coil calculation engine (ExeCalc), whose physics and makers' coil data
' are not part of this program. This plain stand-in calculates nothing: it reads the rated values of
' each series, size and speed from the performance table data\performance.txt that ships with the
' program, and fills the results table of the current position with them. It is compiled into the
' program (src/PELNEDOR.vbproj), since it fills the program's own tables.
Imports System.Globalization

''' <summary>
''' The calculation of the current position inp(ActualPos): the units of its series (all sizes, or
''' the single size ResaMaxModel when ResaMax is -1) at each speed of its speed range, in
''' Values_From_Calc and in the results table Txts that the results window shows.
''' </summary>
Module CALC_ENGINE

    ''' <summary>The coil type of each calculated unit, and the coil types (1..3) its size offers.</summary>
    Public CoilTypeTab1() As Short
    Public ThisSizeCoilTypes(3) As Short
    ''' <summary>The size (mdIdx) of the first calculated unit.</summary>
    Public FirstMd As Short
    ''' <summary>The unit of the first function's block a detail calculation starts from, its air flow, and whether the external pressure follows that air flow.</summary>
    Public yPrimFun As Short
    Public AirFlowAtSelectionPoint As Single
    Public Adapt_Ext_Press_With_Air_Flow As Boolean

    ''' <summary>One row of the performance table.</summary>
    Private Structure PerfRow
        Public FanType, Size, Speed As Short
        Public Code As String
        Public Air, CoolW, CoolSensW, CoolWater, CoolKPa, CoolAirOut, HeatW, HeatWater, HeatKPa, HeatAirOut, LW, Lp, MotorW, Price, Condensate, CoolRows, HeatRows As Single
    End Structure

    ''' <summary>A calculated unit: its table row and the rows of its size at every speed of the range.</summary>
    Private Structure CalcUnit
        Public Row As PerfRow
        Public SpeedName As String
        Public SizeRows As List(Of PerfRow)
        Public SpeedNames As List(Of String)
    End Structure

    Private Perf As List(Of PerfRow)

    Public Sub ExeCalc()
        FANCOIL_SELECTION_ERROR_MESSAGE = ""
        Def_Params_Of_Speed_Input()
        Selected_Speed_Range = inp(ActualPos).speed
        If Perf Is Nothing Then Perf = ReadTable(MainProg.DataFile("performance.txt"))
        Dim p As InpDatEachUnit = inp(ActualPos)

        ' The two functions in the order of the blocks (1 heating, 2 cooling; 0 none).
        Dim f1 As Short = If(p.QualiFun = 1 Or p.QualiFun = 4 Or p.QualiFun = 6, 1S, 2S)
        Dim f2 As Short = If(p.QualiFun >= 3, 3S - f1, 0S)

        Dim units As New List(Of CalcUnit)
        Dim sizes = Perf.Where(Function(t) t.FanType = p.FanType AndAlso (p.ResaMax <> -1 OrElse t.Size = p.ResaMaxModel)).
            Select(Function(t) t.Size).Distinct().OrderBy(Function(s) s)
        For Each size As Short In sizes
            Dim sizeRows As New List(Of PerfRow), names As New List(Of String)
            For Each st In RangeSteps(p, size, f1)
                Dim found = Perf.Where(Function(t) t.FanType = p.FanType AndAlso t.Size = size AndAlso t.Speed = st.Key)
                If found.Any() Then
                    sizeRows.Add(found.First())
                    names.Add(st.Value)
                End If
            Next
            For k As Integer = 0 To sizeRows.Count - 1
                units.Add(New CalcUnit With {.Row = sizeRows(k), .SpeedName = names(k), .SizeRows = sizeRows, .SpeedNames = names})
            Next
        Next
        If units.Count = 0 Then FANCOIL_SELECTION_ERROR_MESSAGE = "No unit of this series and size in the performance table."

        ' Block 1 holds rows 1..n, a blank row, then block 2 the same units for the second function.
        Dim n As Short = CShort(units.Count)
        LastTxts = CShort([Enum].GetValues(GetType(CCols)).Cast(Of CCols).Max())
        ymin = 1
        ymax = n
        y2min = If(f2 > 0, n + 2S, 0S)
        y2max = If(f2 > 0, 2S * n + 1S, 0S)
        NumOfRows = If(f2 > 0, y2max, n)
        ReDim Txts(LastTxts, NumOfRows)
        ReDim Col_Wid(LastTxts)
        ReDim Values_From_Calc(n)
        ReDim CoilTypeTab1(n)
        For y As Integer = 0 To NumOfRows
            For c As Integer = 0 To LastTxts
                Txts(c, y) = ""
            Next
        Next
        PutTitles()
        For u As Integer = 1 To n
            PutUnit(u, u, units(u - 1), f1, p)
            If f2 > 0 Then PutUnit(u, y2min + u - 1, units(u - 1), f2, p)
            Values_From_Calc(u) = New CalcValues With {.md = units(u - 1).Row.Size, .AirFlowReal = units(u - 1).Row.Air, .Speeds = SavedSpeeds(units(u - 1), p),
                .Speed = CShort(units(u - 1).SizeRows.IndexOf(units(u - 1).Row) + 1)}
            CoilTypeTab1(u) = p.CoilType
        Next
        ThisSizeCoilTypes(1) = p.CoilType
        FirstMd = If(n > 0, Values_From_Calc(1).md, 0S)
    End Sub

    ''' <summary>
    ''' The speed steps of the position's speed range for one size, each with its name: the chosen
    ''' speeds, or for the air-flow and performance ranges the lowest step that reaches the asked air
    ''' flow or the required power of function Fun (else the highest step).
    ''' </summary>
    Private Function RangeSteps(ByVal p As InpDatEachUnit, ByVal Size As Short, ByVal Fun As Short) As List(Of KeyValuePair(Of Integer, String))
        Dim ft As Short = p.FanType
        Dim r As Integer = Selected_Speed_Range
        Dim ecm As Boolean = InpPosSpeed_1_OF_10V > 0
        Dim steps As New List(Of KeyValuePair(Of Integer, String))
        Dim named = Sub(idx As Integer, name As String)
                        Dim st As Integer = ActualSpeed_From_ActualSpeedIdx(ft, idx)
                        steps.Add(New KeyValuePair(Of Integer, String)(st, name & If(ecm And idx <= 3, " (" & GiveSpeedNameToCalcGrid2_ALL(ft, CShort(st)) & "olt)", If(ecm, "olt", ""))))
                    End Sub
        Dim sizeRows = Perf.Where(Function(t) t.FanType = ft AndAlso t.Size = Size).OrderBy(Function(t) t.Speed).ToList()
        If r >= 1 And r <= 3 Then
            named(r, Speed_Range_Names_in_input(r))
        ElseIf r = InpPosSpeed_3Standard Then
            For k As Integer = 1 To 3 : named(k, Speed_Range_Names_in_input(k)) : Next
        ElseIf ecm And r = InpPosSpeed_1_TO_10V Then
            For v As Integer = 0 To 9 : named(InpPosSpeed_1_OF_10V + v, Speed_Range_Names_in_input(InpPosSpeed_1_OF_10V + v)) : Next
        ElseIf ecm And r >= InpPosSpeed_1_OF_10V Then
            named(r, Speed_Range_Names_in_input(r))
        ElseIf r = InpPosSpeed_m3h Or r = InpPosSpeed_VOLTS_From_Performance Then
            Dim need As Single = If(r = InpPosSpeed_m3h, p.m3h, RequiredPower(p, Fun))
            Dim pick = sizeRows.FirstOrDefault(Function(t) If(r = InpPosSpeed_m3h, t.Air, Power(t, Fun, p)) >= need)
            If pick.Code Is Nothing Then pick = sizeRows.Last()
            steps.Add(New KeyValuePair(Of Integer, String)(pick.Speed, GiveSpeedNameToCalcGrid2_ALL(ft, pick.Speed) & If(ecm, "olt", "")))
        Else
            For Each t In sizeRows
                steps.Add(New KeyValuePair(Of Integer, String)(t.Speed, GiveSpeedNameToCalcGrid2_ALL(ft, t.Speed) & If(ecm, "olt", "")))
            Next
        End If
        Return steps
    End Function

    ''' <summary>The power of function Fun the position asks for (W): heating PS, cooling PS when sensible power is asked, else PR.</summary>
    Private Function RequiredPower(ByVal p As InpDatEachUnit, ByVal Fun As Short) As Single
        If Fun = 1 Then Return p.Risc.PS
        Return If(p.IsSensPower, p.Raff.PS, p.Raff.PR)
    End Function

    ''' <summary>The unit's power of function Fun, compared with RequiredPower.</summary>
    Private Function Power(ByVal t As PerfRow, ByVal Fun As Short, ByVal p As InpDatEachUnit) As Single
        If Fun = 1 Then Return t.HeatW
        Return If(p.IsSensPower, t.CoolSensW, t.CoolW)
    End Function

    Private Sub PutTitles()
        Dim titles() As String = {"", "Unit No.", "Model", "Dimensions mm", "Fan speed", "Air m3/h", "Total W", "Sensible W",
            "Margin %", "Air-out °C", "Condensate l/h", "Water-out °C", "Water l/h", "Water-drop kPa", "Lw dB(A)", "Lp dB(A)",
            "Noise NC", "Noise NR", "Throw m", "Motor W", "Price " & Valuta}
        Dim cols() As CCols = {CCols.Selection, CCols.num, CCols.Modello, CCols.DIMENSION, CCols.Speed, CCols.Ariam3s, CCols.TotaleW, CCols.SensibW,
            CCols.Marg, CCols.AirLeavingT, CCols.mgm3, CCols.AcquaTu, CCols.Acquadm3s, CCols.AcquakPa, CCols.LWdBA, CCols.LpdBA,
            CCols.NoiseCriteria, CCols.NoiseRating, CCols.ThrowDistance, CCols.motorW, CCols.Listino}
        For k As Integer = 0 To cols.Length - 1
            If cols(k) >= 0 Then Txts(cols(k), 0) = titles(k)
        Next
    End Sub

    ''' <summary>Writes unit u into row y of Txts with the values of function Fun (1 heating, 2 cooling).</summary>
    Private Sub PutUnit(ByVal u As Integer, ByVal y As Integer, ByVal unit As CalcUnit, ByVal Fun As Short, ByVal p As InpDatEachUnit)
        Dim t As PerfRow = unit.Row
        Dim heat As Boolean = Fun = 1
        Dim need As Single = RequiredPower(p, Fun)
        Txts(CCols.num, y) = CStr(u)
        Txts(CCols.Modello, y) = ModelName(p.FanType, t.Size)
        Txts(CCols.DIMENSION, y) = FC(p.FanType).SZ(t.Size).DIMENSION
        Txts(CCols.Speed, y) = unit.SpeedName
        Txts(CCols.Ariam3s, y) = Num(t.Air, "0")
        Txts(CCols.TotaleW, y) = Num(If(heat, t.HeatW, t.CoolW), "0")
        Txts(CCols.SensibW, y) = Num(If(heat, t.HeatW, t.CoolSensW), "0")
        If need > 0 Then Txts(CCols.Marg, y) = Num((Power(t, Fun, p) / need - 1) * 100, "0")
        Txts(CCols.AirLeavingT, y) = Num(If(heat, t.HeatAirOut, t.CoolAirOut), "0.0")
        If Not heat Then Txts(CCols.mgm3, y) = Num(t.Condensate, "0.0")
        Txts(CCols.AcquaTu, y) = Num(WaterOut(If(heat, p.Risc.TE, p.Raff.TE), Fun), "0.0")
        Txts(CCols.Acquadm3s, y) = Num(If(heat, t.HeatWater, t.CoolWater), "0")
        Txts(CCols.AcquakPa, y) = Num(If(heat, t.HeatKPa, t.CoolKPa), "0.0")
        Txts(CCols.LWdBA, y) = Num(t.LW, "0")
        Txts(CCols.LpdBA, y) = Num(t.Lp, "0")
        Txts(CCols.motorW, y) = Num(t.MotorW, "0")
        Txts(CCols.Listino, y) = Num(t.Price, "0")
    End Sub

    ''' <summary>The results of the unit's size at every speed of the range, Speeds(1..n), as SaveSelection keeps them.</summary>
    Private Function SavedSpeeds(ByVal unit As CalcUnit, ByVal p As InpDatEachUnit) As ProjSavingValues()
        Dim speeds(unit.SizeRows.Count) As ProjSavingValues
        Dim both As Boolean = p.QualiFun >= 3
        For s As Integer = 1 To unit.SizeRows.Count
            Dim t As PerfRow = unit.SizeRows(s - 1)
            Dim v As New ProjSavingValues With {.ActualModelName = ModelName(p.FanType, t.Size), .CodiceMagaz = t.Code,
                .MODEL_DESCR_BY_EXECUTION = ModelName(p.FanType, t.Size) & " " & ExecNam(p.Esecuz), .DIMENSION = FC(p.FanType).SZ(t.Size).DIMENSION,
                .SPEED_NAME = unit.SpeedNames(s - 1), .AirFlowM3h = t.Air, .md = t.Size, .MotorW = t.MotorW, .VOLT = 230, .PREZ = t.Price, .RaffRows = t.CoolRows}
            If p.QualiFun = 1 Or both Then
                v.Riscqw = t.HeatWater : v.RiscTU = WaterOut(p.Risc.TE, 1) : v.Riscdpw = t.HeatKPa : v.RiscPower = t.HeatW : v.RiscPSE = t.HeatW
                v.RiscLAT = t.HeatAirOut : v.RiscSpeed = t.Speed : v.RiscDBAp = t.Lp : v.RiscDBAW = t.LW : v.RiscRows = t.HeatRows
            End If
            If p.QualiFun = 2 Or both Then
                v.Raffqw = t.CoolWater : v.RaffTU = WaterOut(p.Raff.TE, 2) : v.Raffdpw = t.CoolKPa : v.RaffPower = t.CoolW : v.RaffPSE = t.CoolSensW
                v.RaffLAT = t.CoolAirOut : v.RaffSpeed = t.Speed : v.RaffDBAp = t.Lp : v.RaffDBAW = t.LW
                v.Condensed_water = t.Condensate
            End If
            speeds(s) = v
        Next
        Return speeds
    End Function

    ''' <summary>The water outlet temperature for the table's water flows: 5 K warmer in cooling, 10 K colder in heating.</summary>
    Private Function WaterOut(ByVal TE As Single, ByVal Fun As Short) As Single
        Return If(Fun = 1, TE - 10, TE + 5)
    End Function

    Private Function ModelName(ByVal FanType As Short, ByVal Size As Short) As String
        Return FC(FanType).Model & " " & (Size * 10)
    End Function

    Private Function Num(ByVal x As Single, ByVal Mask As String) As String
        Return x.ToString(Mask, CultureInfo.InvariantCulture)
    End Function

    Private Function ReadTable(ByVal FileName As String) As List(Of PerfRow)
        Dim rows As New List(Of PerfRow)
        For Each line As String In IO.File.ReadAllLines(FileName)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim f() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim v(20) As Single
            For k As Integer = 4 To 20
                v(k) = Single.Parse(f(k), CultureInfo.InvariantCulture)
            Next
            rows.Add(New PerfRow With {.FanType = CShort([Enum].Parse(GetType(srs), f(0))), .Size = CShort(f(1)), .Speed = CShort(f(2)), .Code = f(3),
                .Air = v(4), .CoolW = v(5), .CoolSensW = v(6), .CoolWater = v(7), .CoolKPa = v(8), .CoolAirOut = v(9),
                .HeatW = v(10), .HeatWater = v(11), .HeatKPa = v(12), .HeatAirOut = v(13), .LW = v(14), .Lp = v(15), .MotorW = v(16), .Price = v(17),
                .Condensate = v(18), .CoolRows = v(19), .HeatRows = v(20)})
        Next
        Return rows
    End Function

End Module

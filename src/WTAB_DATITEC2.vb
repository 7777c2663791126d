''' <summary>
''' The technical tables of the series: for each FanType (Utils.srs) its model name, external
''' pressures (Pa, by index) and the dimensions of its sizes (by mdIdx, from 1); the executions; the
''' glycol mixtures; the list prices by part code; the options of the CVP executions; the loading of
''' the accessory table. Only the series of the sample project are filled.
''' </summary>
Module WTAB_DATITEC2

    Public Structure FCSize
        Public DIMENSION As String
    End Structure

    Public Structure FCRec
        Public Model As String
        Public ExtPress() As Single
        Public SZ() As FCSize
    End Structure

    Public Structure ExecRec
        Public Code, STDCode, SKCode, SKCode0, SK_ECMCode, SK_ECMCode0, CFR_Code, CRR_Code As String
    End Structure

    Public FC() As FCRec = SeriesTable()

    ' Executions by Esecuz, from 1.
    Public Exec() As ExecRec = {
        New ExecRec,
        New ExecRec With {.Code = "MV", .STDCode = "MV", .SKCode = "S", .SKCode0 = "S", .SK_ECMCode = "SE", .SK_ECMCode0 = "SE", .CFR_Code = "V", .CRR_Code = "V"},
        New ExecRec With {.Code = "MO", .STDCode = "MO", .SKCode = "E", .SKCode0 = "E", .SK_ECMCode = "EE", .SK_ECMCode0 = "EE", .CFR_Code = "O", .CRR_Code = "O"},
        New ExecRec With {.Code = "IV", .STDCode = "IV", .SKCode = "S", .SKCode0 = "S", .SK_ECMCode = "SE", .SK_ECMCode0 = "SE", .CFR_Code = "V", .CRR_Code = "V"},
        New ExecRec With {.Code = "IO", .STDCode = "IO", .SKCode = "E", .SKCode0 = "E", .SK_ECMCode = "EE", .SK_ECMCode0 = "EE", .CFR_Code = "O", .CRR_Code = "O"}}
    Public ExecNam() As String = {"", "cased, vertical", "cased, horizontal", "uncased, vertical", "uncased, horizontal"}

    ' Glycol mixtures by GlycolConcIdx; 0 is water.
    Public Glycol_Names() As String = {"Water", "Ethylene glycol 10%", "Ethylene glycol 20%", "Ethylene glycol 30%"}
    Public GlycolConc_from_Index() As Single = {0, 10, 20, 30}

    ' List prices by part code; filled for the users whose prices come from a price list.
    Public SortedList_PRICES As New SortedList(Of String, String)

    ' The options of a CVP (and CFF ECM) execution: Esecuz is the sum of the codes of its options.
    Public Const CVP_indexof_TwoWayValve As Integer = 1
    Public Const CVP_indexof_ThreeWayValve As Integer = 2
    Public Const CVP_indexof_RemoteControl As Integer = 3
    Public Const CVP_indexof_MBelectronicBoard As Integer = 4
    Public Const CVP_indexof_ElectricHeater As Integer = 5
    Public CVP_CodeOf() As Short = {0, 1, 2, 4, 8, 16}

    ' The accessory numbers (ACC_NUM) of the new-accessory sheet that FAIR offers with the SK
    ' and the SKJ ECM series.
    Public FAIR_SK_ACCESSORY_CODES() As Integer = {3, 4, 5, 6, 7, 8, 9}
    Public FAIR_SKJ_ACCESSORY_CODES() As Integer = {3, 5, 7, 8, 9}

    ' The size of each CRSL ECM model (by mdIdx, from 1) in the size columns of the accessory sheets.
    Public ModelSizes_CRSL_ECM() As Short = {0, 1, 2, 3, 4, 5, 6}

    ''' <summary>
    ''' Loads the accessory table AccLins(1..AcsryNumOfRec) from a tab-separated text file: its
    ''' first line names the AccLinRec field of each column, each further line is one record.
    ''' </summary>
    Public Sub LoadAccessoryTable(ByVal FileName As String)
        Dim lines() As String = IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
        Dim names() As String = lines(0).Split(CChar(vbTab))
        AcsryNumOfRec = CShort(lines.Length - 1)
        ReDim AccLins(AcsryNumOfRec)
        For r As Integer = 1 To AcsryNumOfRec
            Dim rec As ValueType = New AccLinRec
            Dim cells() As String = lines(r).Split(CChar(vbTab))
            For c As Integer = 0 To names.Length - 1
                ProjFile.SetField(rec, names(c), If(c < cells.Length, cells(c), ""))
            Next
            AccLins(r) = CType(rec, AccLinRec)
        Next
    End Sub

    ''' <summary>Loads SortedList_PRICES from a text file of "part code, tab, price" lines.</summary>
    Public Sub LoadPriceList(ByVal FileName As String)
        SortedList_PRICES.Clear()
        For Each line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
            Dim cells() As String = line.Split(CChar(vbTab))
            If cells.Length > 1 Then SortedList_PRICES(cells(0)) = cells(1)
        Next
    End Sub

    Private Function SeriesTable() As FCRec()
        Dim t(25) As FCRec
        t(srs.SK) = Series("SK", {0}, "740x215x505", "940x215x505", "1140x215x505", "1340x215x505")
        t(srs.CRC) = Series("CRC", {0, 10, 20, 30, 40, 50}, "640x220x530", "840x220x530", "1040x220x530", "1240x220x530")
        t(srs.CRS_ECM) = Series("CRS ECM", {0, 10, 20, 30, 40, 50, 60}, "750x240x600", "950x240x600", "1150x240x600")
        Return t
    End Function

    Private Function Series(ByVal Model As String, ByVal ExtPress() As Single, ByVal ParamArray Dimensions() As String) As FCRec
        Dim rec As New FCRec With {.Model = Model, .ExtPress = ExtPress}
        ReDim rec.SZ(Dimensions.Length)
        For k As Integer = 1 To Dimensions.Length
            rec.SZ(k).DIMENSION = Dimensions(k - 1)
        Next
        Return rec
    End Function

    ''' <summary>The names of what the current position asks for: series, motor, execution and coils.</summary>
    Public Function SelectedFanTypeName() As String
        Return FC(inp(ActualPos).FanType).Model
    End Function

    Public Function SelectedMotorTypeName() As String
        Return If((GetType(srs).GetEnumName(inp(ActualPos).FanType) & "").Contains("ECM"), "EC brushless motor", "Three-speed AC motor")
    End Function

    Public Function SelectedEsecuzName() As String
        Return ExecNam(inp(ActualPos).Esecuz)
    End Function

    Public Function Selected_NumOfCoils_Name() As String
        Return If(inp(ActualPos).NumOfCoils = 2, "4-pipe system (two coils)", "2-pipe system (one coil)")
    End Function

End Module

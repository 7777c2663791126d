Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' The JALRAREL partner data: its accessory sheets of the accessory workbook, and its model codes
''' (JALRAREL_*_MODELS) and descriptions (JALRAREL_*_MODELDESCR) for each series, by the indexes
''' JALRAREL_MODEL_AND_MODELDESCR uses: v or cc 0 for the plain series and 1 for its ECM variant,
''' the size (mdIdx - 1, for SK mdIdx), the coil (CoilType - 1), the execution (Esecuz - 1), for
''' CVP and CFF ECM the options of the execution, and first the language (0) of a description.
''' </summary>
Module A_JALRAREL_MODELS

    Private Const SIZES As Integer = 6
    Private Const EXECS As Integer = 4

    Public JALRAREL_CRSL_MODELS(,,) As String = Table(Function(i) Model(If(i(0) = 0, "YHPL", "YHPL-ECM"), i(1) + 1, i(2)), 2, SIZES, 2)
    Public JALRAREL_CRSL_MODELDESCR(,,) As String = Table(Function(i) Descr(JALRAREL_CRSL_MODELS(i(0), i(1), i(2)), i(2)), 2, SIZES, 2)
    Public JALRAREL_MT_MODELS(,,) As String = Table(Function(i) Model(If(i(0) = 0, "RFHP-O", "RFHPO-ECM"), i(1) + 1, i(2)), 2, SIZES, 2)
    Public JALRAREL_MT_MODELDESCR(,,) As String = Table(Function(i) Descr(JALRAREL_MT_MODELS(i(0), i(1), i(2)), i(2)), 2, SIZES, 2)

    ' CVP (cc, size, valve J, control A, heater B).
    Public JALRAREL_CVP_MODELS(,,,,) As String = Table(Function(i) If(i(0) = 0, "YHVP ", "YHVP-ECM ") & (i(1) + 1) * 10 & OptionCodes(i(2), i(3), i(4)), 2, SIZES, 3, 3, 2)
    Public JALRAREL_CVP_MODELDESCR(,,,,,) As String = Table(Function(i) "Fan coil " & JALRAREL_CVP_MODELS(i(1), i(2), i(3), i(4), i(5)) & OptionNames(i(3), i(4), i(5)), 1, 2, SIZES, 3, 3, 2)

    ' CFF ECM (coil, size, control F, heater B, valve J); the description follows the model code.
    Public JALRAREL_CFF_MODELS(,,,,) As String = Table(Function(i) Model("YFTS", i(1) + 1, i(0)) & OptionCodes(i(4), i(2), i(3)), 2, SIZES, 3, 2, 3)
    Public JALRAREL_CFF_MODELDESCR(,,,,,) As String = Table(Function(i) "fan coil, " & If(i(1) = 0, "2-pipe", "4-pipe") & OptionNames(i(5), i(3), i(4)), 1, 2, SIZES, 3, 2, 3)

    Public JALRAREL_CCN_MODELS(,) As String = Table(Function(i) Model("YFCC", i(0) + 1, i(1)), SIZES, 2)
    Public JALRAREL_CCN_MODELDESCR(,) As String = Table(Function(i) Descr(JALRAREL_CCN_MODELS(i(0), i(1)), i(1)), SIZES, 2)
    Public JALRAREL_CCN_ECM_MODELS(,) As String = Table(Function(i) Model("YFCC-ECM", i(0) + 1, i(1)), SIZES, 2)
    Public JALRAREL_CCN_ECM_MODELDESCR(,) As String = Table(Function(i) Descr(JALRAREL_CCN_ECM_MODELS(i(0), i(1)), i(1)), SIZES, 2)

    ' CRC (execution, size, coil).
    Public JALRAREL_CRC_MODELS(,,) As String = Table(Function(i) Model("YFCN", i(1) + 1, i(2)) & "-" & Exec(i(0) + 1).Code, EXECS, SIZES, 2)
    Public JALRAREL_CRC_MODELDESCR(,,) As String = Table(Function(i) Descr(JALRAREL_CRC_MODELS(i(0), i(1), i(2)), i(2)) & ", " & ExecNam(i(0) + 1), EXECS, SIZES, 2)
    Public JALRAREL_CRC_ECM_MODELS(,,) As String = Table(Function(i) Model("YFCN-ECM", i(1) + 1, i(2)) & "-" & Exec(i(0) + 1).Code, EXECS, SIZES, 2)
    Public JALRAREL_CRC_ECM_MODELDESCR(,,) As String = Table(Function(i) Descr(JALRAREL_CRC_ECM_MODELS(i(0), i(1), i(2)), i(2)) & ", " & ExecNam(i(0) + 1), EXECS, SIZES, 2)

    ' SK (size mdIdx, coil, execution, cc).
    Public JALRAREL_SK_MODELS(,,,) As String = Table(Function(i) Model(If(i(3) = 0, "YHK", "YHK-E"), i(0), i(1)) & "-" & Exec(i(2) + 1).Code, SIZES + 1, 2, EXECS, 2)
    Public JALRAREL_SK_MODELDESCR(,,,) As String = Table(Function(i) Descr(JALRAREL_SK_MODELS(i(0), i(1), i(2), i(3)), i(1)) & ", " & ExecNam(i(2) + 1), SIZES + 1, 2, EXECS, 2)
    Public JALRAREL_SKJ_MODELS(,,) As String = Table(Function(i) Model("YHK-ECM", i(0) + 1, i(1)) & "-" & Exec(i(2) + 1).Code, SIZES, 2, EXECS)
    Public JALRAREL_SKJ_MODELDESCR(,,) As String = Table(Function(i) Descr(JALRAREL_SKJ_MODELS(i(0), i(1), i(2)), i(1)) & ", " & ExecNam(i(2) + 1), SIZES, 2, EXECS)

    ''' <summary>
    ''' The rows JALRAREL_START_ROW..JALRAREL_END_ROW of the sheet, columns JALRAREL_START_COL..
    ''' JALRAREL_END_COL, each cell as text.
    ''' </summary>
    Public Function JALRAREL_CreateTable(ByVal SheetName As String) As String()()
        XLSX_JALRAREL_File_Stream = New IO.FileStream(DataFile(ACC_XLSX_FILE), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Try
            JALRAREL_XLSX_document = SpreadsheetDocument.Open(XLSX_JALRAREL_File_Stream, False)
            JALRAREL_Workbook_Part = JALRAREL_XLSX_document.WorkbookPart
            Return XLSX_ReadTable(JALRAREL_Workbook_Part, SheetName, JALRAREL_START_COL, JALRAREL_END_COL, JALRAREL_START_ROW, JALRAREL_END_ROW)
        Finally
            If JALRAREL_XLSX_document IsNot Nothing Then JALRAREL_XLSX_document.Dispose()
            XLSX_JALRAREL_File_Stream.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The table indexes of the CFF ECM unit of the current position: the coil (NumOfCoils - 1),
    ''' and from the options of its execution (the CVP codes) the control F (1 remote control, 2 MB
    ''' board, which wins), the heater B and the valve J (1 two-way, 2 three-way, which wins).
    ''' </summary>
    Public Sub DECODE_CFF_JALRAREL_ESECUZ(ByRef IDX_COIL As Integer, ByRef F As Integer, ByRef B As Integer, ByRef J As Integer)
        Dim es As Short = inp(ActualPos).Esecuz
        IDX_COIL = inp(ActualPos).NumOfCoils - 1
        F = 0
        If (es And CVP_CodeOf(CVP_indexof_RemoteControl)) <> 0 Then F = 1
        If (es And CVP_CodeOf(CVP_indexof_MBelectronicBoard)) <> 0 Then F = 2
        B = If((es And CVP_CodeOf(CVP_indexof_ElectricHeater)) <> 0, 1, 0)
        J = 0
        If (es And CVP_CodeOf(CVP_indexof_TwoWayValve)) <> 0 Then J = 1
        If (es And CVP_CodeOf(CVP_indexof_ThreeWayValve)) <> 0 Then J = 2
    End Sub

    ''' <summary>A model code like "YHK 20-2P": the series, the size times 10 and the pipes of the coil.</summary>
    Private Function Model(ByVal Series As String, ByVal Size As Integer, ByVal Coil As Integer) As String
        Return Series & " " & Size * 10 & "-" & (Coil * 2 + 2) & "P"
    End Function

    Private Function Descr(ByVal ModelCode As String, ByVal Coil As Integer) As String
        Return "Fan coil " & ModelCode & ", " & If(Coil = 0, "2-pipe", "4-pipe")
    End Function

    ' The codes and names of the valve (J), control (A or F) and heater (B) options.
    Private Function OptionCodes(ByVal J As Integer, ByVal A As Integer, ByVal B As Integer) As String
        Return {"", "-2V", "-3V"}(J) & {"", "-T", "-M"}(A) & {"", "-E"}(B)
    End Function

    Private Function OptionNames(ByVal J As Integer, ByVal A As Integer, ByVal B As Integer) As String
        Return {"", ", 2-way valve", ", 3-way valve"}(J) & {"", ", remote control", ", MB electronic board"}(A) & {"", ", electric heater"}(B)
    End Function

    ''' <summary>A String array of the lengths given, each element named by Name from its indexes.</summary>
    Private Function Table(ByVal Name As Func(Of Integer(), String), ByVal ParamArray Lengths() As Integer) As Array
        Dim t As Array = Array.CreateInstance(GetType(String), Lengths)
        Dim idx(Lengths.Length - 1) As Integer
        For n As Integer = 0 To t.Length - 1
            Dim rest As Integer = n
            For d As Integer = Lengths.Length - 1 To 0 Step -1
                idx(d) = rest Mod Lengths(d)
                rest \= Lengths(d)
            Next
            t.SetValue(Name(idx), idx)
        Next
        Return t
    End Function

End Module

' Looks up the JALRAREL model code and description for whichever Is_* series test is true, and
' sets the layout of that series' accessory sheet. JALRAREL_MODEL_AND_MODELDESCR reads per-series
' arrays indexed by mdIdx, CoilType and values taken from inp(ActualPos).Esecuz.
' JALRAREL_XLSX_ACC_SHEET_PARMS first clears every column letter, then sets the sheet name and
' letters for the first matching series, fixes the row range, and turns the letters into offsets
' from the start column. All results are kept in public module fields for other code to read.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging

Module A_JALRAREL
    ''' <summary>
    ''' These are column letters in the partner accessory workbook, filled for each series by
    ''' JALRAREL_XLSX_ACC_SHEET_PARMS.
    ''' </summary>
    Public JALRAREL_XLS_SHEET_NAME As String


    ''' <summary>
    ''' Each Col field holds a column letter, or stays empty when the chosen sheet has no such
    ''' column, because JALRAREL_XLSX_ACC_SHEET_PARMS empties all of them before filling any.
    ''' </summary>
    Public JALRAREL_Col_MAG_CODE_ELLELIA As String


    ''' <summary>
    ''' Only the CFF ECM branch gives this field a letter, and no Table offset is computed from it
    ''' here.
    ''' </summary>
    Public JALRAREL_Col_ALFA_SIGLA_ELLELIA As String


    Public JALRAREL_Col_ALFA_SIGLA_JALRAREL As String


    Public JALRAREL_Col_DESCR As String
    Public JALRAREL_Col_Price As String

    Public JALRAREL_Col_VERSION As String
    Public JALRAREL_Col_MOTOR As String
    Public JALRAREL_Col_SIZE1 As String
    Public JALRAREL_Col_SIZE2 As String
    Public JALRAREL_Col_PIPE As String
    Public JALRAREL_Col_CONNECTION_SIDE As String
    Public JALRAREL_Col_ALARM As String
    Public JALRAREL_Col_ACC_NUM As String
    Public JALRAREL_Col_ITALIAN As String

    ''' <summary>
    ''' Every branch sets the start column to "A". When no series matches, the start and end columns
    ''' are not reset and keep their earlier values.
    ''' </summary>
    Public JALRAREL_START_COL As String
    Public JALRAREL_END_COL As String
    ''' <summary>
    ''' JALRAREL_XLSX_ACC_SHEET_PARMS always sets these to 2 and 7, whichever series is chosen.
    ''' </summary>
    Public JALRAREL_START_ROW As Integer
    Public JALRAREL_END_ROW As Integer


    ''' <summary>
    ''' This is the zero-based offset of the partner code column from JALRAREL_START_COL.
    ''' </summary>
    Public Table_Col_ALFA_SIGLA_JALRAREL As Integer


    Public XLSX_JALRAREL_File_Stream As System.IO.FileStream



    Public JALRAREL_XLSX_document As SpreadsheetDocument
    Public JALRAREL_Workbook_Part As WorkbookPart

    ''' <summary>
    ''' Both strings are written only by JALRAREL_MODEL_AND_MODELDESCR. They are never cleared, so
    ''' they keep earlier values when no series block matches.
    ''' </summary>
    Public JALRAREL_MODEL As String   '083, 105,
    Public JALRAREL_MODELDESCR As String

    ''' <summary>
    ''' The If blocks are independent, not ElseIf, so if two series tests were both true, the later
    ''' block would overwrite the earlier result. Most tables are indexed with mdIdx - 1 and
    ''' CoilType - 1.
    ''' </summary>
    Public Sub JALRAREL_MODEL_AND_MODELDESCR()
        If Is_CRSL() Or Is_CRSL_ECM() Then
            ' IIf gives 0 for the plain series and 1 for its ECM variant, and that value picks the
            ' first array dimension. IIf evaluates both branches, so Is_CRSL runs once more here.
            JALRAREL_MODELDESCR = JALRAREL_CRSL_MODELDESCR(IIf(Is_CRSL(), 0, 1), mdIdx - 1, CoilType - 1)
            JALRAREL_MODEL = JALRAREL_CRSL_MODELS(IIf(Is_CRSL(), 0, 1), mdIdx - 1, CoilType - 1)
        End If


        If Is_MTL_ECM() Or Is_MTL() Then
            JALRAREL_MODELDESCR = JALRAREL_MT_MODELDESCR(IIf(Is_MTL(), 0, 1), mdIdx - 1, CoilType - 1)
            JALRAREL_MODEL = JALRAREL_MT_MODELS(IIf(Is_MTL(), 0, 1), mdIdx - 1, CoilType - 1)
        End If

        If Is_CVP() Or Is_CVP_ECM() Then

            Dim CC As Integer = IIf(Is_CVP(), 0, 1)
            Dim ESECUZ As Short = inp(ActualPos).Esecuz
            Dim A As Integer = 0
            ' A is 0 when neither control bit is set in Esecuz. The board bit is tested last, so
            ' when both bits are set, A ends at 2, not 1.
            If (ESECUZ And CVP_CodeOf(CVP_indexof_RemoteControl)) <> 0 Then A = 1
            If (ESECUZ And CVP_CodeOf(CVP_indexof_MBelectronicBoard)) <> 0 Then A = 2
            ' The heater index is 1 whenever the heater bit is set, else 0.
            Dim IDX_HEATER As Integer = IIf((ESECUZ And CVP_CodeOf(CVP_indexof_ElectricHeater)) = 0, 0, 1)
            Dim IDX_VALVE As Integer = 0
            ' As with A, the three-way valve bit is tested after the two-way bit. With both bits
            ' set, IDX_VALVE is 2.
            If (ESECUZ And CVP_CodeOf(CVP_indexof_TwoWayValve)) <> 0 Then IDX_VALVE = 1
            If (ESECUZ And CVP_CodeOf(CVP_indexof_ThreeWayValve)) <> 0 Then IDX_VALVE = 2

            ' The description array has an extra leading index, fixed at 0, that the model array
            ' does not have.
            JALRAREL_MODELDESCR = JALRAREL_CVP_MODELDESCR(0, CC, mdIdx - 1, IDX_VALVE, A, IDX_HEATER)
            JALRAREL_MODEL = JALRAREL_CVP_MODELS(CC, mdIdx - 1, IDX_VALVE, A, IDX_HEATER)
        End If


        If Is_CFF_ECM() Then

            ' All four indexes start at 0 before DECODE_CFF_JALRAREL_ESECUZ is called with them,
            ' and then they select the model and description cells.
            Dim IDX_COIL As Integer = 0
            Dim IDX_CONTROL As Integer = 0
            Dim IDX_HEATER As Integer = 0
            Dim IDX_VALVE As Integer = 0

            DECODE_CFF_JALRAREL_ESECUZ(IDX_COIL, IDX_CONTROL, IDX_HEATER, IDX_VALVE)

            JALRAREL_MODEL = JALRAREL_CFF_MODELS(IDX_COIL, mdIdx - 1, IDX_CONTROL, IDX_HEATER, IDX_VALVE)
            ' Only for CFF is the description built as the model code, a space, and then the table
            ' text.
            JALRAREL_MODELDESCR = JALRAREL_MODEL & " " & JALRAREL_CFF_MODELDESCR(0, IDX_COIL, mdIdx - 1, IDX_CONTROL, IDX_HEATER, IDX_VALVE)
        End If

        If Is_CCN() Then
            JALRAREL_MODELDESCR = JALRAREL_CCN_MODELDESCR(mdIdx - 1, CoilType - 1)
            JALRAREL_MODEL = JALRAREL_CCN_MODELS(mdIdx - 1, CoilType - 1)
        End If

        If Is_CCN_ECM() Then
            JALRAREL_MODELDESCR = JALRAREL_CCN_ECM_MODELDESCR(mdIdx - 1, CoilType - 1)
            JALRAREL_MODEL = JALRAREL_CCN_ECM_MODELS(mdIdx - 1, CoilType - 1)
        End If

        If Is_CRC() Or Is_CRC_ECM() Then

            ' Here Esecuz itself, less one, is the first array index, not a bit mask as for CVP.
            ' An Esecuz of 1 selects row 0.
            Dim IDX_CRC_ESECUZ As Integer = inp(ActualPos).Esecuz - 1
            If Is_CRC() Then
                JALRAREL_MODELDESCR = JALRAREL_CRC_MODELDESCR(IDX_CRC_ESECUZ, mdIdx - 1, CoilType - 1)
                JALRAREL_MODEL = JALRAREL_CRC_MODELS(IDX_CRC_ESECUZ, mdIdx - 1, CoilType - 1)
            End If
            If Is_CRC_ECM() Then
                JALRAREL_MODELDESCR = JALRAREL_CRC_ECM_MODELDESCR(IDX_CRC_ESECUZ, mdIdx - 1, CoilType - 1)
                JALRAREL_MODEL = JALRAREL_CRC_ECM_MODELS(IDX_CRC_ESECUZ, mdIdx - 1, CoilType - 1)
            End If
        End If
        If Is_SK() Or Is_SKECM() Then
            Dim IDX_SK_ESECUZ As Integer = inp(ActualPos).Esecuz - 1
            ' For SK the plain/ECM choice is the last index, not the first.
            Dim CC As Integer = IIf(Is_SK(), 0, 1)
            JALRAREL_MODELDESCR = JALRAREL_SK_MODELDESCR(mdIdx, CoilType - 1, IDX_SK_ESECUZ, CC)
            JALRAREL_MODEL = JALRAREL_SK_MODELS(mdIdx, CoilType - 1, IDX_SK_ESECUZ, CC)
        End If

        If Is_SKJECM() Then
            Dim IDX_SKJECM_ESECUZ As Integer = inp(ActualPos).Esecuz - 1
            JALRAREL_MODELDESCR = JALRAREL_SKJ_MODELDESCR(mdIdx - 1, CoilType - 1, IDX_SKJECM_ESECUZ)
            JALRAREL_MODEL = JALRAREL_SKJ_MODELS(mdIdx - 1, CoilType - 1, IDX_SKJECM_ESECUZ)
        End If
    End Sub

    ''' <summary>
    ''' The branches are ElseIf, so only the first matching series sets the layout. Because of the
    ''' reset above, a letter set for an earlier series cannot carry over into a sheet that lacks
    ''' that column.
    ''' </summary>
    Public Sub JALRAREL_XLSX_ACC_SHEET_PARMS()
        JALRAREL_XLS_SHEET_NAME = ""
        JALRAREL_Col_MAG_CODE_ELLELIA = ""
        JALRAREL_Col_ALFA_SIGLA_ELLELIA = ""
        JALRAREL_Col_ALFA_SIGLA_JALRAREL = ""
        JALRAREL_Col_DESCR = ""
        JALRAREL_Col_Price = ""
        JALRAREL_Col_VERSION = ""
        JALRAREL_Col_MOTOR = ""
        JALRAREL_Col_SIZE1 = ""
        JALRAREL_Col_SIZE2 = ""
        JALRAREL_Col_PIPE = ""
        JALRAREL_Col_CONNECTION_SIDE = ""
        JALRAREL_Col_ALARM = ""
        JALRAREL_Col_ITALIAN = ""
        JALRAREL_Col_ACC_NUM = ""

        If Is_CRC() Or Is_CRC_ECM() Then
            If Is_CRC() Then JALRAREL_XLS_SHEET_NAME = "ACC_YFCN(CRC)"
            If Is_CRC_ECM() Then JALRAREL_XLS_SHEET_NAME = "ACC_YFCN-ECM(CRC)"
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "K"
            JALRAREL_Col_MAG_CODE_ELLELIA = "L"
            JALRAREL_Col_DESCR = "M"
            JALRAREL_Col_Price = "N"
            JALRAREL_Col_SIZE1 = "B"
            JALRAREL_Col_SIZE2 = "J"
            JALRAREL_Col_ACC_NUM = "O"
            JALRAREL_Col_VERSION = "A"
            JALRAREL_Col_PIPE = "P"
            JALRAREL_Col_ALARM = "Q"
            JALRAREL_END_COL = "Q"
            JALRAREL_START_COL = "A"
        ElseIf Is_CCN() Or Is_CCN_ECM() Then
            If Is_CCN() Then JALRAREL_XLS_SHEET_NAME = "ACC_YFCC(CCN)"
            If Is_CCN_ECM() Then JALRAREL_XLS_SHEET_NAME = "ACC_YFCC-ECM(CCN)"

            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "A"
            JALRAREL_Col_VERSION = "A"
            JALRAREL_Col_SIZE1 = "B"
            JALRAREL_Col_SIZE2 = "D"
            JALRAREL_Col_MAG_CODE_ELLELIA = "E"
            JALRAREL_Col_DESCR = "F"
            JALRAREL_Col_Price = "G"
            JALRAREL_Col_ACC_NUM = "H"
            JALRAREL_Col_PIPE = "I"
            JALRAREL_Col_ALARM = "J"
            JALRAREL_END_COL = "J"
            JALRAREL_START_COL = "A"
        ElseIf Is_CVP() Or Is_CVP_ECM() Then
            JALRAREL_XLS_SHEET_NAME = "ACC_YHVP(CVP)"
            JALRAREL_Col_MAG_CODE_ELLELIA = "G"
            JALRAREL_Col_ALFA_SIGLA_ELLELIA = ""
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "F"
            JALRAREL_Col_DESCR = "H"
            JALRAREL_Col_Price = "I"
            JALRAREL_Col_VERSION = "A"
            JALRAREL_Col_MOTOR = "A" ' NOT USED - VERSION FILTER CONTAINS MOTOR 
            JALRAREL_Col_SIZE1 = "B"
            JALRAREL_Col_SIZE2 = "E"
            JALRAREL_Col_ACC_NUM = "J"
            JALRAREL_Col_ITALIAN = ""
            JALRAREL_END_COL = "J"
            JALRAREL_START_COL = "A"

        ElseIf Is_CFF_ECM() Then
            JALRAREL_XLS_SHEET_NAME = "ACC_YFTS(CFF)"
            ' On this sheet a single column, A, serves both code fields.
            JALRAREL_Col_ALFA_SIGLA_ELLELIA = "A"
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "A"
            JALRAREL_Col_MAG_CODE_ELLELIA = "B"
            JALRAREL_Col_SIZE1 = "D"
            JALRAREL_Col_SIZE2 = "E"
            JALRAREL_Col_ACC_NUM = "F"
            JALRAREL_Col_VERSION = "G"
            JALRAREL_Col_DESCR = "H"
            JALRAREL_END_COL = "K"
            JALRAREL_START_COL = "A"
            JALRAREL_Col_Price = "C"
        ElseIf Is_SK() Or Is_SKECM() Then
            JALRAREL_XLS_SHEET_NAME = "ACC_YHK(SK)"
            JALRAREL_Col_MAG_CODE_ELLELIA = "J"
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "I"
            JALRAREL_Col_DESCR = "K"
            JALRAREL_Col_Price = "L"
            JALRAREL_Col_VERSION = "A"
            JALRAREL_Col_SIZE1 = "B"
            JALRAREL_Col_SIZE2 = "H"
            JALRAREL_Col_PIPE = "M"
            JALRAREL_Col_ACC_NUM = "N"
            JALRAREL_Col_ALARM = "O"
            JALRAREL_END_COL = "O"
            JALRAREL_START_COL = "A"
        ElseIf Is_SKJECM() Then
            JALRAREL_XLS_SHEET_NAME = "ACC_YHK-ECM(SKJ)"

            JALRAREL_Col_VERSION = "A"
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "B"
            JALRAREL_Col_MAG_CODE_ELLELIA = "C"
            JALRAREL_Col_DESCR = "D"
            JALRAREL_Col_Price = "E"
            JALRAREL_Col_PIPE = "F"
            JALRAREL_Col_ACC_NUM = "G"

            JALRAREL_END_COL = "G"
            JALRAREL_START_COL = "A"

            ' These assignments repeat the reset at the top; the SKJ sheet has no size, motor or
            ' Italian columns.
            JALRAREL_Col_MOTOR = ""
            JALRAREL_Col_SIZE1 = ""
            JALRAREL_Col_SIZE2 = ""
            JALRAREL_Col_ALFA_SIGLA_ELLELIA = ""
            JALRAREL_Col_ITALIAN = ""
        ElseIf Is_CRSL() Or Is_CRSL_ECM() Then
            If Is_CRSL() Then
                JALRAREL_XLS_SHEET_NAME = "ACC_YHPL(CRS)"
            Else
                JALRAREL_XLS_SHEET_NAME = "ACC_YHPL-ECM(CRS)"
            End If
            JALRAREL_Col_VERSION = "A"
            ' Column A holds both the version and the first size value on this sheet.
            JALRAREL_Col_SIZE1 = "A"
            JALRAREL_Col_SIZE2 = "G"
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "H"
            JALRAREL_Col_MAG_CODE_ELLELIA = "I"
            JALRAREL_Col_DESCR = "J"
            JALRAREL_Col_Price = "K"
            JALRAREL_Col_PIPE = "L"
            JALRAREL_Col_ACC_NUM = "M"
            JALRAREL_Col_ALARM = "N"
            JALRAREL_END_COL = "N"
            JALRAREL_START_COL = "A"
        ElseIf Is_MTL() Or Is_MTL_ECM() Then
            If Is_MTL() Then
                JALRAREL_XLS_SHEET_NAME = "ACC_RFHP-O(MTL)"
            Else
                JALRAREL_XLS_SHEET_NAME = "ACC_RFHPO-ECM(MTL)"
            End If
            JALRAREL_Col_VERSION = "A"
            ' As on the CRSL sheet, column A serves both as the version and as the first size
            ' column.
            JALRAREL_Col_SIZE1 = "A"
            JALRAREL_Col_SIZE2 = "G"
            JALRAREL_Col_ALFA_SIGLA_JALRAREL = "H"
            JALRAREL_Col_MAG_CODE_ELLELIA = "I"
            JALRAREL_Col_DESCR = "J"
            JALRAREL_Col_Price = "K"
            JALRAREL_Col_PIPE = "L"
            JALRAREL_Col_ACC_NUM = "M"
            ' This sheet has no alarm column, so JALRAREL_Col_ALARM stays empty from the reset.
            JALRAREL_END_COL = "M"
            JALRAREL_START_COL = "A"
        End If

        JALRAREL_START_ROW = 2
        JALRAREL_END_ROW = 7
        Dim first As Short
        ' Each Table offset is the Col_Idx_Base1 value of a column minus that of the start column,
        ' so the start column maps to 0. For CRC, VERSION is in A, the start column, so
        ' Table_Col_VERSION becomes 0.
        first = Col_Idx_Base1(JALRAREL_START_COL)
        Table_Col_MAG_CODE_ELLELIA = Col_Idx_Base1(JALRAREL_Col_MAG_CODE_ELLELIA) - first
        Table_Col_ALFA_SIGLA_JALRAREL = Col_Idx_Base1(JALRAREL_Col_ALFA_SIGLA_JALRAREL) - first
        Table_Col_DESCR = Col_Idx_Base1(JALRAREL_Col_DESCR) - first
        Table_Col_Price = Col_Idx_Base1(JALRAREL_Col_Price) - first
        Table_Col_VERSION = Col_Idx_Base1(JALRAREL_Col_VERSION) - first

        Table_Col_SIZE1 = Col_Idx_Base1(JALRAREL_Col_SIZE1) - first
        Table_Col_SIZE2 = Col_Idx_Base1(JALRAREL_Col_SIZE2) - first
        Table_Col_PIPE = Col_Idx_Base1(JALRAREL_Col_PIPE) - first
        Table_Col_ALARM = Col_Idx_Base1(JALRAREL_Col_ALARM) - first
        Table_Col_ACC_NUM = Col_Idx_Base1(JALRAREL_Col_ACC_NUM) - first
    End Sub


End Module

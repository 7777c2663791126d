''' <summary>
''' The MELREMEX accessory sheets of the accessory workbook: the sheet of the current series, its
''' column letters and rows, and the zero-based column offsets (Table_Col_*) of a sheet row. The
''' JALRAREL sheets (A_JALRAREL) set the same offsets.
''' </summary>
Partial Module A_MELREMEX

    Public MELREMEX_XLS_SHEET_NAME As String

    Public MELREMEX_Col_ACC_NUM As String
    Public MELREMEX_Col_MAG_CODE_SAB As String
    Public MELREMEX_Col_ALFA_SIGLA_SAB As String
    Public MELREMEX_Col_ALFA_SIGLA_MELREMEX As String
    Public MELREMEX_Col_DESCR As String

    Public MELREMEX_START_COL As String
    Public MELREMEX_END_COL As String
    Public MELREMEX_START_ROW As Integer
    Public MELREMEX_END_ROW As Integer

    ''' <summary>
    ''' The offsets of the columns from the first column read, counted from 0. ACC_NUM holds the
    ''' accessory number, which is also the accessory's slot in AccSelected.
    ''' </summary>
    Public Table_Col_ACC_NUM As Integer
    Public Table_Col_MAG_CODE_SAB As Integer
    Public Table_Col_ALFA_SIGLA_SAB As Integer
    Public Table_Col_ALFA_SIGLA_MELREMEX As Integer
    Public Table_Col_DESCR As Integer
    Public Table_Col_Price As Integer
    Public Table_Col_MAG_CODE_ELLELIA As Integer
    Public Table_Col_VERSION As Integer
    Public Table_Col_SIZE1 As Integer
    Public Table_Col_SIZE2 As Integer
    Public Table_Col_PIPE As Integer
    Public Table_Col_ALARM As Integer

    ''' <summary>
    ''' Picks the MELREMEX accessory sheet of the current series and its columns, then turns the
    ''' letters into offsets. A series with no sheet gets the sheet name "".
    ''' </summary>
    Public Sub MELREMEX_XLSX_ACC_SHEET_PARMS()
        MELREMEX_XLS_SHEET_NAME = ""
        If IS_SK() Or IS_SKECM() Then
            MELREMEX_XLS_SHEET_NAME = "ACC_MELREMEX(SK)"
        ElseIf IS_CRC() Or IS_CRC_ECM() Then
            MELREMEX_XLS_SHEET_NAME = "ACC_MELREMEX(CRC)"
        ElseIf IS_CRSO() Or IS_CRS_ECM() Then
            MELREMEX_XLS_SHEET_NAME = "ACC_MELREMEX(CRS)"
        End If
        MELREMEX_Col_ACC_NUM = "A"
        MELREMEX_Col_MAG_CODE_SAB = "B"
        MELREMEX_Col_ALFA_SIGLA_SAB = "C"
        MELREMEX_Col_ALFA_SIGLA_MELREMEX = "D"
        MELREMEX_Col_DESCR = "E"
        MELREMEX_START_COL = "A"
        MELREMEX_END_COL = "E"
        MELREMEX_START_ROW = 2
        MELREMEX_END_ROW = 7

        Dim first As Integer = Col_Idx_Base1(MELREMEX_START_COL)
        Table_Col_ACC_NUM = Col_Idx_Base1(MELREMEX_Col_ACC_NUM) - first
        Table_Col_MAG_CODE_SAB = Col_Idx_Base1(MELREMEX_Col_MAG_CODE_SAB) - first
        Table_Col_ALFA_SIGLA_SAB = Col_Idx_Base1(MELREMEX_Col_ALFA_SIGLA_SAB) - first
        Table_Col_ALFA_SIGLA_MELREMEX = Col_Idx_Base1(MELREMEX_Col_ALFA_SIGLA_MELREMEX) - first
        Table_Col_DESCR = Col_Idx_Base1(MELREMEX_Col_DESCR) - first
    End Sub

    ''' <summary>The number of a column letter, counted from 1: "A" gives 1, "Z" 26, "AA" 27 and "" 0.</summary>
    Public Function Col_Idx_Base1(ByVal ColLetters As String) As Integer
        Dim n As Integer = 0
        For Each ch As Char In UCase(Trim(ColLetters))
            n = n * 26 + AscW(ch) - AscW("A"c) + 1
        Next
        Return n
    End Function

End Module

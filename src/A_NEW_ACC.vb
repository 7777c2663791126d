''' <summary>
''' The new-accessory sheets of the accessory workbook (the series IS_NEW_ACC names): the sheet of
''' the current series, its column letters and rows, and the zero-based column offsets (_Col_*) of
''' a sheet row. The ACC_NUM of a row is its row number in the sheet.
''' </summary>
Module A_NEW_ACC

    Public NEW_ACC_XLS_SHEET_NAME As String

    ' Column letters; "" for a column the sheet has not.
    Public NEW_ACC_Col_ACC_NUM As String
    Public NEW_ACC_Col_MAG_CODE_SAB As String
    Public NEW_ACC_Col_ALFA_SIGLA_SAB As String
    Public NEW_ACC_Col_DESCR As String
    Public NEW_ACC_Col_Price As String
    Public NEW_ACC_Col_VERSION As String
    Public NEW_ACC_Col_MOTOR As String
    Public NEW_ACC_Col_PIPE As String
    Public NEW_ACC_Col_SIZE1 As String
    Public NEW_ACC_Col_SIZE2 As String

    Public NEW_ACC_START_COL As String
    Public NEW_ACC_END_COL As String
    Public NEW_ACC_START_ROW As Integer
    Public NEW_ACC_END_ROW As Integer

    ' The offsets of the columns from NEW_ACC_START_COL, counted from 0.
    Public _Col_ACC_NUM As Integer
    Public _Col_MAG_CODE_SAB As Integer
    Public _Col_ALFA_SIGLA_SAB As Integer
    Public _Col_DESCR As Integer
    Public _Col_Price As Integer
    Public _Col_VERSION As Integer
    Public _Col_MOTOR As Integer
    Public _Col_PIPE As Integer
    Public _Col_SIZE1 As Integer
    Public _Col_SIZE2 As Integer

    ''' <summary>
    ''' Picks the new-accessory sheet of the current series and its columns, then turns the letters
    ''' into offsets. A series with no sheet gets the sheet name "".
    ''' </summary>
    Public Sub NEW_ACC_XLSX_ACC_SHEET_PARMS()
        NEW_ACC_XLS_SHEET_NAME = ""
        If IS_SK() Or IS_SKECM() Or IS_SKJECM() Then NEW_ACC_XLS_SHEET_NAME = "ACC_NEW(SK)"
        NEW_ACC_Col_ACC_NUM = "A"
        NEW_ACC_Col_MAG_CODE_SAB = "B"
        NEW_ACC_Col_ALFA_SIGLA_SAB = "C"
        NEW_ACC_Col_DESCR = "D"
        NEW_ACC_Col_Price = "E"
        NEW_ACC_Col_VERSION = "F"
        NEW_ACC_Col_MOTOR = ""
        NEW_ACC_Col_PIPE = "G"
        NEW_ACC_Col_SIZE1 = "H"
        NEW_ACC_Col_SIZE2 = "I"
        NEW_ACC_START_COL = "A"
        NEW_ACC_END_COL = "I"
        NEW_ACC_START_ROW = 3
        NEW_ACC_END_ROW = 9

        Dim first As Integer = Col_Idx_Base1(NEW_ACC_START_COL)
        _Col_ACC_NUM = Col_Idx_Base1(NEW_ACC_Col_ACC_NUM) - first
        _Col_MAG_CODE_SAB = Col_Idx_Base1(NEW_ACC_Col_MAG_CODE_SAB) - first
        _Col_ALFA_SIGLA_SAB = Col_Idx_Base1(NEW_ACC_Col_ALFA_SIGLA_SAB) - first
        _Col_DESCR = Col_Idx_Base1(NEW_ACC_Col_DESCR) - first
        _Col_Price = Col_Idx_Base1(NEW_ACC_Col_Price) - first
        _Col_VERSION = Col_Idx_Base1(NEW_ACC_Col_VERSION) - first
        _Col_MOTOR = Col_Idx_Base1(NEW_ACC_Col_MOTOR) - first
        _Col_PIPE = Col_Idx_Base1(NEW_ACC_Col_PIPE) - first
        _Col_SIZE1 = Col_Idx_Base1(NEW_ACC_Col_SIZE1) - first
        _Col_SIZE2 = Col_Idx_Base1(NEW_ACC_Col_SIZE2) - first
    End Sub

    ''' <summary>
    ''' The rows NEW_ACC_START_ROW..NEW_ACC_END_ROW of the sheet, columns NEW_ACC_START_COL..
    ''' NEW_ACC_END_COL, each cell as text.
    ''' </summary>
    Public Function NEW_ACC_CreateTable(ByVal SheetName As String) As String()()
        Using doc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(DataFile(ACC_XLSX_FILE), False)
            Return XLSX_ReadTable(doc.WorkbookPart, SheetName, NEW_ACC_START_COL, NEW_ACC_END_COL, NEW_ACC_START_ROW, NEW_ACC_END_ROW)
        End Using
    End Function

End Module

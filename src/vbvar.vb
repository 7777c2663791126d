Option Explicit On
Imports System.Windows.Forms.DataVisualization.Charting
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Novacode
Imports PdfFileWriter
Imports System.collections.generic
Imports SpreadsheetLight


Partial Module vbvar

    Public PDFVIEW As Utils.PDF_VIEW

    Dim Accessory_Strings_From_Sheet()() As String
    Dim documentDocX As DocX
    Dim Page_Net_W As Single
    Dim Page_Net_h As Single
    Dim DOCX_Current_Table As Novacode.Table
    Dim DOCX_Current_Paragraph As Novacode.Paragraph
    Dim DOCX_Current_Formatting As Novacode.Formatting
    Dim DOCX_Formatting_BIG As Novacode.Formatting
    Dim DOCX_Formatting_NORMAL As Novacode.Formatting
    Private DOCX_SECTION_TYPE As DOCX_SECTION
    Dim DOCX_TABLE_ROW As Integer
    Dim DOCX_TABS_ALIGN() As Integer
    Dim Tot_accessory_price As Single
    Dim Tot_accessory_Quant As Integer
    Dim Tot_fancoil_Quant(0 To 25) As Integer
    Dim Tot_fancoil_price(0 To 25) As Single

    Dim DBA_LINE_RQRD As Boolean
    Dim DBA_InOut_LINES_RQRD As Boolean

    Dim Tab_Index As Integer

    Dim tb As String
    Dim DescrWidth As Short
    Dim LeftPrintPos As Single
    Dim SelectedSpeedValue As Short
    Dim SELECTED_COLUMN As Short

    Dim RaffRows_1speed As Single
    Dim RiscRows_1speed As Single
    Dim CodiceMagaz As String
    Dim MODEL_DESCR_BY_EXECUTION As String
    Dim LastFramNum As Integer
    Dim USE_TABS As Boolean
    Dim TabCharPitch As Short
    Dim SelectedUnit As Integer

    Dim RtfBox As RichTextBox

    Dim OutType As OUT_TYPE

    Dim NumOfSpeeds As Integer
    Dim LAST_POS_OF_SPEEDS_SAVED As Integer
    Dim FIRST_POS_OF_SPEEDS_SAVED As Integer
    Dim SELECTED_POS_OF_SPEEDS_SAVED As Integer
    Dim NUM_OF_SPEEDS_FILLED As Integer

    ''' <summary>
    ''' "*" marks that no sheet has been loaded yet.
    ''' </summary>
    Dim PREVIOUS_XLS_SHEET_NAME As String = "*"

    Dim DOCX_NUM_OF_HEAD_ROWS As Integer = 1

    Dim DBA_TEXT(0 To 2, 0 To 3) As String
    Dim DBA_VALS(0 To 2, 0 To 3, 0 To 20) As Single
    Dim FanType As Short

    Dim FunzNam(0 To 2) As String
    Dim Esec As Short
    Dim GrigliaSK As String

    Dim H_qw(0 To 10) As Single
    Dim H_TU(0 To 10) As Single
    Dim H_dpw(0 To 10) As Single

    Dim H_Power(0 To 10) As Single
    Dim H_Condensed_water(0 To 10) As Single

    Dim H_PSE(0 To 10) As Single
    Dim H_LAT(0 To 10) As Single

    Dim H_DBAp(0 To 10) As Single
    Dim H_DBAp_in(0 To 10) As Single
    Dim H_DBAp_out(0 To 10) As Single
    Dim H_DBAW(0 To 10) As Single
    Dim H_DBAW_in(0 To 10) As Single
    Dim H_DBAW_out(0 To 10) As Single

    Dim H_MotorW(0 To 10) As Single
    Dim H_NoiseCriteria(0 To 10) As Single
    Dim H_NoiseR(0 To 10) As Single

    Dim H_Speed(0 To 10) As Short

    Dim H_ThrowDistance(0 To 10) As Single
    Dim H_ActualModelName(0 To 10) As String

    Dim H_AirFlowM3h(0 To 10) As Single
    Dim H_md(0 To 10) As Single
    Dim H_PREZ(0 To 10) As Single

    Dim H_CodiceMagaz(0 To 10) As String
    Dim H_MODEL_DESCR_BY_EXECUTION(0 To 10) As String

    Dim H_SPEED_NAME(0 To 10) As String

    Dim H_VOLT(0 To 10) As Single

    Dim DRAWING_at_Position(0 To 200) As Boolean

    Dim f1 As String
    Dim i As Short
    Dim X As Short
    Dim J As Short

    Dim Power As Single
    Dim COND_WATER As Single
    Dim CoolingPower As Single
    Dim v As Single
    Dim ValToPrint As Single
    Dim PREZ_TOT_LIST As Double
    Dim PREZ_TOT_NET As Double
    Dim trov As Short
    Dim l As Short
    Dim SpeedIdx As Short
    Dim CodAcc As Short
    Dim LefPack As Short
    Dim SaveActualPos As Short
    Dim IsCommonDescr As Short

    ' The layout of the text being sent: a set Paragraf starts a new paragraph, Indent is the left
    ' indent (200 a step), LinLen the line length in characters, TopMarg1 the empty lines above the
    ' header, NLM the lines of a page (66 less BottomMarg) and PG the page number.
    Dim Paragraf As Integer
    Dim Indent As Integer
    Dim LinLen As Integer
    Dim TopMarg1 As Integer = 1
    Dim BottomMarg As Short = 6
    Dim NLM As Short
    Dim PG As Short
    ' The coil rows of the selected speed, and the air inlet data given (-1) as relative humidity
    ' or as wet bulb temperature.
    Dim NR As Single
    Dim IsAirRh As Short
    Dim IsAirTh As Short

    Private Const IndentStart As Short = 0
    Private Const IndentDelta As Short = 200

    Dim SelFontName As String
    Dim SelFontNameFixed As String
    Dim SelFontNameProp As String
    Dim b As String
    Dim u As String
    Dim ExecCode As String
    Dim ExecSTDCode As String
    Dim QFun As Short
    Dim NumUnit As Short
    Dim GlycolConcIdx As Short
    Dim ExtPressIdx As Short
    Dim TrovSpace As Short
    Dim NumOfCoils As Short
    Dim a As String
    Dim r As String
    Dim a1 As String
    Dim a2 As String
    Dim a3 As String
    Dim a4 As String
    Dim a5 As String
    Dim a6 As String
    Dim b6 As String
    Dim b7 As String
    Dim a7 As String
    Dim TCustomer As String
    Dim ModelP As String
    Dim ModelP_short As String
    Dim TAgente As String
    Dim TJob As String
    Dim TOff As String
    Dim TPag As String
    Dim n As String
    Dim F As String

    Dim ActualModelName_1speed_GARREREL As String
    Dim x_ActualModelName_1speed As String
    Dim AirFlowM3h_1speed As Single
    Dim md_1speed As Single
    Dim PREZ_1speed As Single
    Dim CodiceMagaz_1speed As String
    Dim MODEL_DESCR_BY_EXECUTION_1speed As String
    Dim H_DIMENSION As String
    Dim Raffdpw_1speed As Single
    Dim RaffLAT_1speed As Single
    Dim MotorW_1speed As Single
    Dim RaffNoiseCriteria_1speed As Single
    Dim RaffNoiseR_1speed As Single
    Dim RaffPower_1speed As Single
    Dim Condensed_water_1speed As Single
    Dim RaffPSE_1speed As Single
    Dim Raffqw_1speed As Single
    Dim RaffSpeed_1speed As Short
    Dim RaffThrowDistance_1speed As Single
    Dim RaffTU_1speed As Single

    Dim Riscdpw_1speed As Single
    Dim RiscLAT_1speed As Single
    Dim RiscNoiseCriteria_1speed As Single
    Dim RiscNoiseR_1speed As Single
    Dim RiscPower_1speed As Single
    Dim RiscPSE_1speed As Single
    Dim Riscqw_1speed As Single
    Dim RiscSpeed_1speed As Short
    Dim RiscThrowDistance_1speed As Single
    Dim RiscTU_1speed As Single

    Dim DBAp_1speed As Single
    Dim DBAp_in_1speed As Single
    Dim DBAp_out_1speed As Single
    Dim DBAW_1speed As Single
    Dim DBAW_out_1speed As Single
    Dim DBAW_in_1speed As Single

    Dim SPEED_NAME_1speed As String
    Dim VOLT_1speed As Single
    Dim Coil As Short
    Dim NumOfSpeeds_Full As Integer

    Dim Is_First_Page_And_Descr_Printed As Boolean

    Dim Document As PdfDocument
    Dim Contents As PdfContents
    Dim Page As PdfPage
    Dim PDF2_start_col As Integer
    Dim PDF2_end_col As Integer
    Dim PDF2_MERGE_text As String
    Dim PDF2_DIMENSION_text As String
    Dim PDF2_CONNECTION_text As String
    Dim PDF2_CONNECTION2_text As String
    Dim DIMENSIONS_row As Integer
    Dim CONNECTION_row As Integer
    Dim CONNECTION2_row As Integer
    Dim ArialNormal As PdfFont
    Dim ArialBold As PdfFont
    Dim PDF2_FONT As PdfFont
    Dim PDF2_PageHeight As Double
    Dim PDF2_PageWidth As Double
    Dim PDF2_FONT_SIZE As Single
    Dim TableAreaRight As Single
    Dim COLUMN_SELECTED As Integer
    Dim PDF2_TABLE_BOTTOM_NOTE As String
    Dim PDF_JUSTIFY As Boolean
    Dim PDF_X_TABS() As Single
    Dim PDF_TABS_ALIGN() As Integer
    Dim PDF_Page_Num As Short
    Dim PDF_X As Single
    Dim x_PDF_Y As Single
    Dim PDF_Y_START As Single
    Dim PDF_Y_UNDER_HEADER As Single
    Dim box2 As PdfFileWriter.TextBox
    Dim PDF2_SECTION_TYPE As PDF2_SECTION
    Dim PDF2_TEXTBOX_INDENT As Single
    Dim PDF2_PAGE_NUMBER As Integer
    Dim PDF2_2COLUMNS_TEXT As Boolean
    Dim PDF2_TABLE_CENTER_PAGE_WIDTH As Boolean
    Dim Table_Rows_In_Previous_pages As Integer
    Dim Table_Closed As Boolean
    ''' <summary>
    ''' A4 page size in inches.
    ''' </summary>
    Dim A4_PageHeight As Double = 11.69
    Dim A4_PageWidth As Double = 8.27
    Dim PDF2_Landscape As Boolean = False
    Dim PDF2_DrawStyle As PdfFileWriter.DrawStyle = PdfFileWriter.DrawStyle.Normal
    Dim PDF2_CentralGap As Single = 0.25F

    Dim ThisDocument As Object
    Dim Selection As Object
    Dim rng As Object
    Dim tbl As Object
    Dim MyTableStyle As Object
    Dim MyTableStyleName As String = ""
    Dim WdRng As Object
    Dim wdSection As Integer = 8
    Dim wdMove As Integer = 0
    Dim wdCollapseEnd As Integer = 0

    Dim objExcel As Object
    Dim objWorkbook As Object
    Dim objSheet As Object
    Dim XlsRow As Short
    Dim XlsDescrNumOfCols As Integer
    Dim XlsAddressCol As Integer
    Dim XlsRow_after_logo As Integer
    Dim LOGO_FILE_PATH As String
    Dim LOGO_SCALE_FACTOR As Single
    Dim XLSX_Document As SLDocument
    Dim Excel_Format As Excel_Formats

    Public Sub GetFileAcsry()
        ' MELREMEX and JALRAREL both resolve the record from the loaded sheet rows through the same
        ' routine.
        If Utils.IsUser("MELREMEX") Then
            GetFileAcsry_MELREMEX(PUBLIC_DEFS.AcsryRecNum)
            Exit Sub
        End If
        If Utils.IsUser("JALRAREL") Then
            GetFileAcsry_MELREMEX(PUBLIC_DEFS.AcsryRecNum)
            Exit Sub
        End If
        If IS_NEW_ACC() Then
            GetFileAcsry_NEW(PUBLIC_DEFS.AcsryRecNum)
            Exit Sub
        End If
        ' AcsryRecNum indexes AccLins directly and must lie within its bounds.
        PUBLIC_DEFS.AccLin = PUBLIC_DEFS.AccLins(PUBLIC_DEFS.AcsryRecNum)
    End Sub

    ''' <summary>
    ''' Price dispatch by user. MELREMEX and JALRAREL read the loaded sheet rows. New-style
    ''' accessories are offset by 2. ROVER QUAVEVEL always prices at 0. All other users first load
    ''' AccLin through GetFileAcsry and then read the price field for that user.
    ''' </summary>
    Private Function AcsrPrice(ByRef CodAcc As Short) As Double
        Dim price As Double
        If Utils.IsUser("MELREMEX") Then
            price = AcsrPrice_MELREMEX(CodAcc)
        ElseIf Utils.IsUser("JALRAREL") Then
            price = AcsrPrice_JALRAREL(CodAcc)
        ElseIf IS_NEW_ACC() Then
            price = AcsrPrice_New(CodAcc + 2)
        ElseIf Utils.IsUser("ROVER QUAVEVEL") Then
            price = 0
        Else
            If Utils.IsUser("GARRINIX") Then
                ' GARRINIX translates the accessory code through the AcsoryRecno table. Other users
                ' use the code directly as the record number.
                PUBLIC_DEFS.AcsryRecNum = AccessoriesCalcs.AcsoryRecno(CodAcc)
            ElseIf IS_NEW_ACC() Then
                PUBLIC_DEFS.AcsryRecNum = CShort(CodAcc + 2)
            Else
                PUBLIC_DEFS.AcsryRecNum = CodAcc
            End If
            ' Must run before the AccLin fields below are read, because they come from the record
            ' this call loads.
            GetFileAcsry()
            If Utils.IsUser("JALRAREL") Then
                If PUBLIC_DEFS.Actual_Texts_Field = 15 Then
                    price = 0
                Else
                    price = Utils.DecP(PUBLIC_DEFS.AccLin.PriceJalrarel)
                End If
            ElseIf Utils.IsUser("FAIR") Then
                price = Utils.DecP(PUBLIC_DEFS.AccLin.prezzo2)
            ElseIf Utils.IsUser("RENSANEX") Then
                price = Utils.DecP(PUBLIC_DEFS.AccLin.prezzo3)
            ElseIf Utils.IsUser("GARREREL") Then
                Dim priceText As String = ""
                ' The GARREREL price is looked up by part code in SortedList_PRICES. A missing key
                ' does not throw; the text stays as initialised.
                If WTAB_DATITEC2.SortedList_PRICES.ContainsKey(PUBLIC_DEFS.AccLin.PARTE) Then
                    priceText = WTAB_DATITEC2.SortedList_PRICES(PUBLIC_DEFS.AccLin.PARTE)
                End If
                price = Val(priceText)
            ElseIf Utils.IsUser("SYROTOR") Then
                ' Currency code 1 takes prezzo2. Any other code takes Price_SYROTOR_D.
                If PUBLIC_DEFS.CURRENCY_CODE = 1 Then
                    price = Utils.DecP(PUBLIC_DEFS.AccLin.prezzo2)
                Else
                    price = Utils.DecP(PUBLIC_DEFS.AccLin.Price_SYROTOR_D)
                End If
            Else
                price = Utils.DecP(PUBLIC_DEFS.AccLin.Prezzo)
            End If
        End If
        Return price
    End Function

    ''' <summary>
    ''' The order of checks matters. FAIR with an SK model is tested first. MELREMEX and JALRAREL are
    ''' then forced to False even when their model is one of the types listed after them. The result
    ''' is a boxed Boolean.
    ''' </summary>
    Public Function IS_NEW_ACC() As Object
        Dim isNew As Object
        ' And, not AndAlso, so every model test runs even when the user is not FAIR.
        If Utils.IsUser("FAIR") And (Utils.IS_SK() Or Utils.IS_SKECM() Or Utils.IS_SKJECM()) Then
            isNew = True
        ElseIf Utils.IsUser("MELREMEX") Then
            isNew = False
        ElseIf Utils.IsUser("JALRAREL") Then
            isNew = False
        ElseIf Utils.IS_MTL_ECM() Or Utils.IS_CRSL() Or Utils.IS_CRSL_ECM() Or Utils.IS_SKJECM() Or Utils.IS_CFF_ECM() Then
            isNew = True
        Else
            isNew = False
        End If
        Return isNew
    End Function

    ''' <summary>
    ''' CodeAlso 0 gives the description only, and a positive value appends a code. The value 2
    ''' appends part and sigla for users other than GARRINIX and SYROTOR. Reads the AccLin record
    ''' already loaded, so the accessory must be loaded before this is called.
    ''' </summary>
    Public Function accNam(ByVal CodeAlso As Short) As String
        Dim descr As String
        If Utils.IsUser("MELREMEX") Then
            descr = accNam_MELREMEX(CodeAlso)
        ElseIf Utils.IsUser("JALRAREL") Then
            descr = accNam_JALRAREL(CodeAlso)
        ElseIf IS_NEW_ACC() Then
            descr = accNam_NEW(CodeAlso)
        Else
            descr = Trim(PUBLIC_DEFS.AccLin.DESCR)
            Dim code As String
            If Utils.IsUser("GARRINIX") Then
                code = Trim(PUBLIC_DEFS.AccLin.SIGLA)
                ' Rewrites the prefix, e.g. "HTA12" becomes "SPPC12". Mid takes the text from the
                ' fourth character on.
                If Left(code, 3) = "HTA" Then
                    code = "SPPC" & Mid(code, 4)
                End If
                ' The sigla is prefixed only when a code is requested and the sigla is not empty.
                If CodeAlso > 0 AndAlso code <> "" Then
                    descr = code & ".   " & descr
                End If
            ElseIf Utils.IsUser("SYROTOR") Then
                ' The "@@" placeholder in the description is replaced by the user sigla with a
                ' space on each side.
                descr = descr.Replace("@@", " " & PUBLIC_DEFS.AccLin.SIGLA_USER & " ")
                code = Trim(PUBLIC_DEFS.AccLin.PARTE)
                If code <> "" Then
                    descr = descr & " (" & code & ")"
                End If
            ElseIf CodeAlso = 2 Then
                code = Trim(PUBLIC_DEFS.AccLin.SIGLA)
                If Utils.IsUser("RENSALIO OEM") AndAlso Left(code, 2) = "HT" Then
                    ' The Mid statement overwrites the first two characters in place, so "HT55"
                    ' becomes "RS55" and the length is unchanged.
                    Mid(code, 1) = "RS"
                End If
                descr = descr & " (" & Trim(PUBLIC_DEFS.AccLin.PARTE) & " / " & code & ")"
            ElseIf CodeAlso > 0 Then
                code = Trim(PUBLIC_DEFS.AccLin.PARTE)
                If code <> "" Then
                    descr = descr & " (" & code & ")"
                End If
            End If
        End If
        Return descr
    End Function

    ''' <summary>
    ''' The number of accessory slots of the current position, the bound of the CodAcc loops: the
    ''' grid items for GARRINIX, the largest accessory number of the loaded sheet for MELREMEX and
    ''' JALRAREL, the rows of the loaded sheet for the new accessories, else the catalogue records.
    ''' </summary>
    Private Function GET_Num_Acc() As Short
        If Utils.IsUser("GARRINIX") Then Return AccessoriesCalcs.AccGridNumOfItems
        If Utils.IsUser("MELREMEX JALRAREL") Then
            Return CShort(Accessory_Strings_From_Sheet.Select(Function(row) CInt(row(A_MELREMEX.Table_Col_ACC_NUM))).DefaultIfEmpty(0).Max())
        End If
        If IS_NEW_ACC() Then Return CShort(Accessory_Strings_From_Sheet.Length)
        Return AcsryNumOfRec
    End Function

    ''' <summary>
    ''' Loads the accessory sheet only when its name differs from the last one loaded.
    ''' PREVIOUS_XLS_SHEET_NAME starts as "*", so the first call loads. The JALRAREL loader shares
    ''' this name and the same arrays, so the cache key is only the sheet name.
    ''' </summary>
    Private Sub MELREMEX_LOAD_ACCESSORIES()
        A_MELREMEX.MELREMEX_XLSX_ACC_SHEET_PARMS()
        If PREVIOUS_XLS_SHEET_NAME <> A_MELREMEX.MELREMEX_XLS_SHEET_NAME Then
            Accessory_Strings_From_Sheet = WTAB_MELREMEX.MELREMEX_CreateTable(A_MELREMEX.MELREMEX_XLS_SHEET_NAME)
            PREVIOUS_XLS_SHEET_NAME = A_MELREMEX.MELREMEX_XLS_SHEET_NAME
            For row As Integer = 0 To Accessory_Strings_From_Sheet.GetUpperBound(0)
                ' Each row's accessory-number cell must hold an integer: CInt throws on other
                ' text, and CShort overflows above 32767. AcsoryRecno maps row index to record
                ' number.
                Dim recNo As Integer = CInt(Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_ACC_NUM))
                AccessoriesCalcs.AcsoryRecno(row) = CShort(recNo)
            Next
        End If
    End Sub

    Private Sub JALRAREL_LOAD_ACCESSORIES()
        A_JALRAREL.JALRAREL_XLSX_ACC_SHEET_PARMS()
        If PREVIOUS_XLS_SHEET_NAME <> A_JALRAREL.JALRAREL_XLS_SHEET_NAME Then
            Accessory_Strings_From_Sheet = A_JALRAREL_MODELS.JALRAREL_CreateTable(A_JALRAREL.JALRAREL_XLS_SHEET_NAME)
            PREVIOUS_XLS_SHEET_NAME = A_JALRAREL.JALRAREL_XLS_SHEET_NAME
            For row As Integer = 0 To Accessory_Strings_From_Sheet.GetUpperBound(0)
                Dim recNo As Integer = CInt(Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_ACC_NUM))
                AccessoriesCalcs.AcsoryRecno(row) = CShort(recNo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The JALRAREL price is read straight from the sheet's price column of the first matching row.
    ''' A code found in no row returns 0. This does not reload AccLin_MELREMEX_JALRAREL.
    ''' </summary>
    Private Function AcsrPrice_JALRAREL(ByVal CodAcc As Integer) As Double
        For row As Integer = 0 To Accessory_Strings_From_Sheet.GetUpperBound(0)
            Dim recNo As Integer = CInt(Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_ACC_NUM))
            If CodAcc = recNo Then
                Return Val(Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_Price))
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Linear scan in which the first matching row wins. A code found in no row returns 0.
    ''' Accessory_Strings_From_Sheet must already be filled by MELREMEX_LOAD_ACCESSORIES.
    ''' </summary>
    Private Function AcsrPrice_MELREMEX(ByVal CodAcc As Integer) As Double
        For row As Integer = 0 To Accessory_Strings_From_Sheet.GetUpperBound(0)
            Dim recNo As Integer = CInt(Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_ACC_NUM))
            If CodAcc = recNo Then
                ' Loads the matched row into AccLin_MELREMEX_JALRAREL, so a following
                ' accNam_MELREMEX call describes the same accessory as the price.
                PUBLIC_DEFS.AcsryRecNum = CShort(CodAcc)
                GetFileAcsry()
                ' The MELREMEX price comes from the shared price list keyed by the warehouse-code
                ' column, not from a price column of the sheet.
                Dim magCode As String = Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_MAG_CODE_SAB)
                Dim priceText As String = ""
                If WTAB_DATITEC2.SortedList_PRICES.ContainsKey(magCode) Then
                    priceText = WTAB_DATITEC2.SortedList_PRICES(magCode)
                End If
                Return Val(priceText)
            End If
        Next
        Return 0
    End Function

    Public Function accNam_MELREMEX(ByVal CodeAlso As Short) As String
        Dim code As String
        Dim descr As String = Trim(PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_DESCR))
        If CodeAlso > 0 Then
            code = Trim(PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_ALFA_SIGLA_MELREMEX))
            ' The code is appended only when it is non-empty and not already part of the
            ' description. This avoids repeating it.
            If Not (code = "" Or descr.Contains(code)) Then
                descr = descr & " (" & code & ")"
            End If
        End If
        Return descr
    End Function

    Public Function accNam_JALRAREL(ByVal CodeAlso As Short) As String
        Dim code As String
        Dim descr As String = Trim(PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_DESCR))
        If CodeAlso > 0 Then
            code = Trim(PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_JALRAREL.Table_Col_ALFA_SIGLA_JALRAREL))
            If Not (code = "" Or descr.Contains(code)) Then
                descr = descr & " (" & code & ")"
            End If
        End If
        Return descr
    End Function

    ''' <summary>
    ''' Leaves AccLin_MELREMEX_JALRAREL unchanged when no row matches, so it keeps the previously
    ''' loaded accessory.
    ''' </summary>
    Public Sub GetFileAcsry_MELREMEX(ByVal AcsryRecNum As Integer)
        For row As Integer = 0 To Accessory_Strings_From_Sheet.GetUpperBound(0)
            Dim recNo As Integer = CInt(Accessory_Strings_From_Sheet(row)(A_MELREMEX.Table_Col_ACC_NUM))
            If AcsryRecNum = recNo Then
                PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL = Accessory_Strings_From_Sheet(row)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps generic field names onto the current record. Unknown names give an empty string. For
    ''' JALRAREL, SIGLA and PARTE read the same column indexes as MELREMEX, and only SIGLA_USER uses
    ''' an JALRAREL column.
    ''' </summary>
    Private Function Get_AccLin(ByVal fieldName As String) As String
        Dim value As String
        If Utils.IsUser("MELREMEX") Then
            If fieldName = "SIGLA" Then
                value = PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_ALFA_SIGLA_SAB)
            ElseIf fieldName = "PARTE" Then
                value = PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_MAG_CODE_SAB)
            ElseIf fieldName = "SIGLA_USER" Then
                value = PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_ALFA_SIGLA_MELREMEX)
            Else
                value = ""
            End If
        ElseIf Utils.IsUser("JALRAREL") Then
            If fieldName = "SIGLA" Then
                value = PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_ALFA_SIGLA_SAB)
            ElseIf fieldName = "PARTE" Then
                value = PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_MELREMEX.Table_Col_MAG_CODE_SAB)
            ElseIf fieldName = "SIGLA_USER" Then
                value = PUBLIC_DEFS.AccLin_MELREMEX_JALRAREL(A_JALRAREL.Table_Col_ALFA_SIGLA_JALRAREL)
            Else
                value = ""
            End If
        ElseIf IS_NEW_ACC() Then
            value = Get_AccLin_NEW(fieldName)
        ElseIf fieldName = "SIGLA" Then
            value = PUBLIC_DEFS.AccLin.SIGLA
        ElseIf fieldName = "PARTE" Then
            value = PUBLIC_DEFS.AccLin.PARTE
        ElseIf fieldName = "SIGLA_USER" Then
            value = PUBLIC_DEFS.AccLin.SIGLA_USER
        Else
            value = ""
        End If
        Return value
    End Function

    ''' <summary>
    ''' Builds the whole offer for one output type. On Error Resume Next skips any failing step, so
    ''' the document is still finished with whatever was produced. The order is: set up the target,
    ''' then fonts, title, every position, user data, sending, and last the finishing step for that
    ''' output type.
    ''' </summary>
    Sub FaiTestoStampa(ByVal Out As OUT_TYPE)
        On Error Resume Next

        OutType = Out
        MyTableStyleName = ""

        LastFramNum = 0

        SelFontNameFixed = "Lucida Console"
        SelFontNameProp = "Arial"

        USE_TABS = False

        ' Lets the form repaint before the long build starts.
        System.Windows.Forms.Application.DoEvents()

        If OutType = OUT_TYPE.rtf_BOX Then
            RtfBox = OfferShow.Rich_Text

        ElseIf OutType = OUT_TYPE.PDF2 Then
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_START()
        Else
            ' Word output stops here with a message when Word is unavailable, before any document
            ' or progress window is created.
            Word_VerifyVersion(Application)

            If PUBLIC_DEFS.WordUnavailableMsg <> "" Then
                MsgBox(PUBLIC_DEFS.WordUnavailableMsg, MsgBoxStyle.Critical)
                Exit Sub
            End If

            Load_PROGRESS_OF_CALC(False)
            Update_PROGRESS_OF_CALC(".... Loading Template")
            System.Windows.Forms.Application.DoEvents()
            WORD_START_DOC()
        End If

        ' ActualPos is the loop counter below, so the current position is saved and restored
        ' afterwards.
        SaveActualPos = ActualPos

        SelFontName = SelFontNameProp

        SelectionFontChangeName()

        LinLen = 90

        FindIfCommonDescr()

        ' The positions that get a drawing are decided before any position is printed.
        Find_DRAWING_To_Print()

        Indent = IndentStart

        SelectionIndent()

        LefPack = -1

        Titolo()

        ' Reset for each document, so the first position again prints the first-page description.
        Is_First_Page_And_Descr_Printed = False

        For ActualPos = 1 To InOff.NumOfPositions
            DoOnePos()
        Next
        ActualPos = SaveActualPos

        PrintUserData()

        F = "\"

        SendPrn()

        If OutType = OUT_TYPE.rtf_BOX Then
        ElseIf OutType = OUT_TYPE.PDF2 Then
            PDF2_END_DOC()
        ElseIf OutType = OUT_TYPE.DOCX Then
            DOCX_END_DOC()
        Else

            WORD_END_DOC()

            Unload_PROGRESS_OF_CALC()
        End If
        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns the drawing resource name for the current model, or an empty string when that model
    ''' has no drawing. Example: an SK model with mdIdx 3 for a user other than MELREMEX gives
    ''' "PELNEDOR.Disegno_SK_600.jpg". JALRAREL adds "_JALRAREL" before the extension.
    ''' </summary>
    Private Function Get_Drawing_File_Name() As String
        Dim fileName As String
        Dim drawing As String = ""
        If Utils.IsUser("MELREMEX") Then
            If Utils.IS_CCN() Or Utils.IS_CCN_ECM() Then
                drawing = "CFAS_E"
            ElseIf Utils.IS_CVP() Or Utils.IS_CVP_ECM() Then
                drawing = "W_Line"
            ElseIf Utils.IS_CRSO() Or Utils.IS_CRS_ECM() Then
                drawing = "D_Line_3"
            ElseIf Utils.IS_MTL() Then
                ' Sizes up to 5 share one drawing, and larger sizes use the other.
                If PUBLIC_DEFS.mdIdx <= 5 Then
                    drawing = "B_Line_size_1_5"
                Else
                    drawing = "B_Line_size_6_7"
                End If
            ElseIf Utils.IS_MTL_ECM() Then
                drawing = "BFELpdf"
            ElseIf Utils.IS_CRC() Or Utils.IS_CRC_ECM() Then
                ' Esec 1, 2, 3 and 5 all take the same drawing. Any other Esec leaves no drawing.
                If Esec = 1 Or Esec = 3 Then
                    drawing = "FxAS_E"
                End If
                If Esec = 5 Or Esec = 2 Then
                    drawing = "FxAS_E"
                End If
            ElseIf Not Utils.IS_CRT() AndAlso Not Utils.IS_CRTECM() AndAlso Not Utils.IS_CRR() AndAlso (Utils.IS_SK() Or Utils.IS_SKECM()) Then
                ' Sizes up to 3 take the 600 drawing, and larger sizes take the 800 drawing.
                If PUBLIC_DEFS.mdIdx <= 3 Then
                    drawing = "CWS_E_600x600"
                Else
                    drawing = "CWS_E_800x800"
                End If
            End If
        Else
            drawing = ""
            ' CCN, CCN_ECM and CRS_ECM models get no drawing for these users.
            If Not (Utils.IS_CCN() Or Utils.IS_CCN_ECM()) AndAlso Not Utils.IS_CRS_ECM() Then
                If Utils.IS_CRSO() Then
                    drawing = "Disegno_CRS"
                ElseIf Utils.IS_MTL() Then
                    drawing = "Disegno_Maestro"
                ElseIf Utils.IS_CRC() Then
                    ' Esec 1 to 5 each map to a drawing. Other values leave none.
                    If Esec = 1 Then
                        drawing = "Disegno_CRC_MV"
                    End If
                    If Esec = 5 Or Esec = 2 Then
                        drawing = "Disegno_CRC_MO-MVB"
                    End If
                    If Esec = 4 Or Esec = 3 Then
                        drawing = "Disegno_CRC_IV-IO"
                    End If
                ElseIf Not Utils.IS_CRT() AndAlso Not Utils.IS_CRTECM() AndAlso Not (Utils.IS_CRR() Or Utils.IS_CRR_ECM()) AndAlso Not (Utils.IS_CFR() Or Utils.IS_CFF_ECM()) Then
                    ' SKECM is tested before SK, so an ECM model gets its own drawing.
                    If Utils.IS_SKECM() Then
                        If PUBLIC_DEFS.mdIdx <= 3 Then
                            drawing = "Disegno_SK_ECM_600"
                        Else
                            drawing = "Disegno_SK_ECM_800"
                        End If
                    ElseIf Utils.IS_SK() Then
                        If PUBLIC_DEFS.mdIdx <= 3 Then
                            drawing = "Disegno_SK_600"
                        Else
                            drawing = "Disegno_SK_800"
                        End If
                    End If
                End If
            End If
        End If
        If drawing <> "" Then
            If Utils.IsUser("JALRAREL") Then
                fileName = "PELNEDOR." & drawing & "_JALRAREL.jpg"
            Else
                fileName = "PELNEDOR." & drawing & ".jpg"
            End If
        Else
            fileName = ""
        End If
        Return fileName
    End Function

End Module

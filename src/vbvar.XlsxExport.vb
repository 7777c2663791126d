' Writes the price-quotation rows, the totals line and the summary tables of an xlsx workbook
' through SpreadsheetLight, using the shared XLSX_Document and the current row XlsRow that every
' cell write reads. XLSX_CREATE_STYLES must run before any styling, because
' XLSX_Apply_NUMBER_FORMAT, XLSX_OneTotalVal, XLSX_SummaryRow and XLSX_MakeHeaderStyle only apply
' the module-level SLStyle objects it builds. XLSX_PrtPrez writes one model line plus one line per
' selected accessory for the current position, and adds each price and quantity into
' Tot_fancoil_price/Tot_fancoil_Quant (by fan type) and Tot_accessory_price/Tot_accessory_Quant.
' XLSX_TotalLine later sums the QxPrice and Net columns over XlsSumFrom to XlsSumTo, and
' XLSX_SummaryTable or XLSX_SummaryTable_3 turn the accumulated totals into a per-family table.
' Each labelled line is written by setting the shared F and then calling XLS_PrintLine0.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports DocumentFormat
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Spreadsheet
Imports SpreadsheetLight

Partial Module vbvar

#Region "Global Declarations"

    ''' <summary>
    ''' Column indexes of the quotation layout. XLSX_PrtPrez writes price, quantity, part, QxPrice,
    ''' discount and net cells only when their index is above 0, so 0 leaves that column out.
    ''' XlsSumFrom and XlsSumTo are the first and last rows summed by XLSX_OneTotalVal.
    ''' </summary>
    Private XlsDescrCol As Integer,
            XlsSiglaCol As Integer,
            XlsPartCol As Integer,
            XlsPriceCol As Integer,
            XlsQuantCol As Integer,
            XlsQxPrCol As Integer,
            XlsScontoCol As Integer,
            XlsNettoCol As Integer,
            XlsSumFrom As Integer,
            XlsSumTo As Integer
    ''' <summary>
    ''' Styles shared by all sheets of the document, each built once by XLSX_CREATE_STYLES and then
    ''' only applied, never changed, by the routines below.
    ''' </summary>
    Private XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS As SLStyle,
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS As SLStyle,
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2 As SLStyle,
            XLSX_HEADER_STYLE As SLStyle,
            XLSX_2DECIMAL_STYLE As SLStyle,
            XLSX_2DECIMAL_STYLE2 As SLStyle,
            XLSX_0DECIMAL_STYLE As SLStyle
    ''' <summary>
    ''' Start_Col to End_Col is the column span that gets the medium-top-border style on each
    ''' position's first line and on the totals line. Start_Row and End_Row are recorded by
    ''' XLSX_PrtPrez around the rows it writes.
    ''' </summary>
    Private Start_Col As Integer,
            End_Col As Integer,
            Start_Row As Integer,
            End_Row As Integer

#End Region

#Region "USER Procedure to export Excel file for Summary table Documentation"
    ''' <summary>
    ''' Loads the logo, shrinks it by LOGO_SCALE_FACTOR, re-encodes it as PNG in memory and places
    ''' it on the current sheet of XLSX_Document.
    ''' </summary>
    Private Sub XLSX_InsertLogo()

        ' A path containing "PELNEDOR." is read as an embedded resource name, and any other path
        ' as a file. An empty path exits without a message, and a missing file shows one.
        If Not LOGO_FILE_PATH.Contains("PELNEDOR.") Then
            If LOGO_FILE_PATH = "" Then Exit Sub
            If Dir$(LOGO_FILE_PATH) = "" Then
                MsgBox("MISSING file for LOGO")
                Exit Sub
            End If
        End If

        ' The shared factor is changed in place. For example 2.8 becomes 2.0, so a 300-pixel-wide
        ' logo is then drawn 150 pixels wide, and a later call divides the new value again.
        LOGO_SCALE_FACTOR /= 1.4
        '300/2.8=107 WIDTH for layout
        '300/1.4=214 WIDTH for layout

        Dim backgroundpic As Bitmap
        If LOGO_FILE_PATH.Contains("PELNEDOR.") Then
            ' GetManifestResourceStream returns Nothing when the assembly holds no resource of
            ' that name, which is the only missing-logo check on the resource path.
            Dim ImageStream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(LOGO_FILE_PATH)
            If ImageStream Is Nothing Then
                MsgBox("MISSING file for LOGO")
                Exit Sub
            End If
            backgroundpic = New Bitmap(ImageStream)
        Else
            backgroundpic = New Bitmap(LOGO_FILE_PATH)
        End If

        ' The new size is the original divided by the factor and rounded by CInt. For example
        ' 300x120 with factor 2.0 gives 150x60.
        Dim Nuova_Immagine = New Bitmap(CInt(backgroundpic.Width / LOGO_SCALE_FACTOR), CInt(backgroundpic.Height / LOGO_SCALE_FACTOR))
        Dim g = Graphics.FromImage(Nuova_Immagine)
        g.DrawImage(backgroundpic, 0, 0, Nuova_Immagine.Width + 1, Nuova_Immagine.Height + 1)

        Dim Imagefrombytestoinsert As Byte()

        ' The PNG bytes are taken with ToArray, which still works on a MemoryStream after Close,
        ' so the bitmaps and Graphics can all be disposed before the picture is inserted.
        Using strimm As New IO.MemoryStream()
            Nuova_Immagine.Save(strimm, System.Drawing.Imaging.ImageFormat.Png)
            strimm.Close()
            Imagefrombytestoinsert = strimm.ToArray
        End Using
        g.Dispose() : Nuova_Immagine.Dispose() : backgroundpic.Dispose()

        Dim pic As New SpreadsheetLight.Drawing.SLPicture(Imagefrombytestoinsert, ImagePartType.Png)
        pic.SetPosition(1, 1)
        XLSX_Document.InsertPicture(pic)

    End Sub

    ''' <summary>
    ''' Hands the "xlsx" extension to UTILS_NO_DLL.OPEN_APPLICATION_TO_SHOW_FILE, which decides what
    ''' is opened.
    ''' </summary>
    Private Sub XLSX_SHOW_FILE()

        UTILS_NO_DLL.OPEN_APPLICATION_TO_SHOW_FILE("xlsx")

    End Sub

    ''' <summary>
    ''' Writes one position: a reference line, then the model line with code, price, quantity, part,
    ''' QxPrice, discount and net, then one line per accessory that is printed. It also adds to the
    ''' model and accessory totals that the summary tables read.
    ''' </summary>
    Private Sub XLSX_PrtPrez()

        Dim j As Integer
        Dim PrintAcc As Boolean

        ' When AccesoriesSelection jumps to PRN_ACC, this is the Start_Row kept; otherwise
        ' Start_Row is taken again at the model-name line.
        Start_Row = XlsRow

        Dim nDec As String = ""

'================================================================================================
        'COMPATIBILITA' INGRESSO DATI SINGOLO E MULTIPLO ------------------------------------------  
        F = "Rif.: " & inp(ActualPos).Posiz        '
        ' The reference line is then styled across Start_Col to End_Col with the medium top
        ' border, which marks where each position begins.
        XLS_PrintLine0(-1, 1, 1)                    '
        '-----------------------------------------------------------------------------------------
        For j = Start_Col To End_Col : XLSX_Apply_NUMBER_FORMAT(j, -2) : Next
        '-----------------------------------------------------------------------------------------
        '================================================================================================
        'TEMPORANEAMENTE SALTO STAMPA MODELLO SE SELEZIONATO UN ACCESSORIO -----------------------------  
        If AccesoriesSelection Then GoTo PRN_ACC                    '
        '----------------------------------------------------------------------------------------------- 

        '================================================================================================
        'STAMPO IL NOME DEL MODELLO --------------------------------------------------------------------  
        Start_Row = XlsRow
        ' The name from MODEL_NAME_TO_PREZ is kept unless a user rule replaces it. For MELREMEX
        ' with Lang 1 the description always replaces it, even when empty; in the other MELREMEX
        ' cases it does so only for SK, SKECM or CFF_ECM and a non-empty description. For JALRAREL
        ' the description is used, and for MTL/MTL_ECM a non-blank execution name is appended
        ' after ", ".
        F = Trim(MODEL_NAME_TO_PREZ())
        ' Both values are cleared before the MELREMEX routine runs, and MELREMEX_MODEL is what the
        ' code cell shows for that user.
        MELREMEX_MODEL = ""                                            '
        MELREMEX_MODELDESCR = ""                                       '
        If IsUser("MELREMEX") Then                                     '
            MELREMEX_MODEL_AND_MODELDESCR()                            '
            If Lang = 1 Then                                        '
                F = MELREMEX_MODELDESCR                                '
            ElseIf (IS_SK() Or IS_SKECM() Or IS_CFF_ECM()) AndAlso MELREMEX_MODELDESCR <> "" Then ' 
                F = MELREMEX_MODELDESCR                                ' 
            End If                                                  '
        ElseIf IsUser("JALRAREL") Then                                  '
            JALRAREL_MODEL_AND_MODELDESCR()                             '
            F = JALRAREL_MODELDESCR                                     '
            If (IS_MTL() Or IS_MTL_ECM()) And Trim(MTO_EsecuzName()) <> "" Then F = F & ", " & MTO_EsecuzName()
        End If                                                      '
        XLS_PrintLine0(-1, 1, 1)                                    '
        '------------------------------------------------------------------------------------------- 

        '================================================================================================
        'RIGA SIGLA MODELLO ----------------------------------------------------------------------------  
        j = XlsSiglaCol                                             '
        XLSX_Apply_NUMBER_FORMAT(j, -1)
        If IsUser("MELREMEX") Then                                     '
            XLSX_Document.SetCellValue(XlsRow, j, MELREMEX_MODEL)      '
        ElseIf IsUser("JALRAREL") Then                                  '
            XLSX_Document.SetCellValue(XlsRow, j, JALRAREL_MODEL)       '
        Else                                                        '
            XLSX_Document.SetCellValue(XlsRow, j, ModelP_short)     '
        End If                                                      '
        '----------------------------------------------------------------------------------------------- 

        '================================================================================================
        'RIGA PREZZO -----------------------------------------------------------------------------------  
        GiveModelPrice()                                            '
        j = XlsPriceCol                                             '
        ' ValToPrint, as left after GiveModelPrice, is added times the unit count into the bucket
        ' of this fan type. For example 3 units at 120.50 add 361.50 to Tot_fancoil_price(i) and 3
        ' to Tot_fancoil_Quant(i). Both summary tables read buckets 1 to 25 only.
        i = inp(ActualPos).FanType
        Tot_fancoil_price(i) = Tot_fancoil_price(i) + ValToPrint * inp(ActualPos).NumUnit
        Tot_fancoil_Quant(i) = Tot_fancoil_Quant(i) + inp(ActualPos).NumUnit
        If j > 0 Then
            XLSX_Apply_NUMBER_FORMAT(j, 2)
            XLSX_Document.SetCellValue(XlsRow, j, ValToPrint)
        End If
        '-----------------------------------------------------------------------------------------------

        '================================================================================================
        'RIGA QUANTITY ---------------------------------------------------------------------------------  
        j = XlsQuantCol                                             '
        If j > 0 Then
            XLSX_Apply_NUMBER_FORMAT(j, 0)
            XLSX_Document.SetCellValue(XlsRow, j, inp(ActualPos).NumUnit)
        End If
        '----------------------------------------------------------------------------------------------- 

        '================================================================================================
        'RIGA PARTE ------------------------------------------------------------------------------------  
        j = XlsPartCol                                              '
        If j > 0 Then
            XLSX_Apply_NUMBER_FORMAT(j, -1)
            ' The part code is written as text led by a non-breaking space, ChrW(160); Trim
            ' removes only ordinary spaces from CodiceMagaz.
            XLSX_Document.SetCellValue(XlsRow, j, ChrW(160) & Trim(CodiceMagaz))
        End If
        '----------------------------------------------------------------------------------------------- 

        '------------------------------------------------------------------------------------------------
        'RIGA QxPrice ----------------------------------------------------------------------------------  
        j = XlsQxPrCol                                              '
        If j > 0 Then
            XLSX_Apply_NUMBER_FORMAT(j, 2)
            ' A live formula on the same row, so edits to price or quantity in the sheet carry
            ' through. For example, if XLS_ColumnName gives "E" and "F" on row 12, the cell holds
            ' =E12*F12.
            XLSX_Document.SetCellValue(XlsRow, j, "=" &
                       XLS_ColumnName(XlsPriceCol) & XlsRow & "*" &
                       XLS_ColumnName(XlsQuantCol) & XlsRow)
        End If
        '----------------------------------------------------------------------------------------------- 

        '------------------------------------------------------------------------------------------------
        'RIGA SCONTO -----------------------------------------------------------------------------------  
        j = XlsScontoCol                                            '
        If j > 0 Then
            'con nuova formula campo Sconto = 100 - xxx.xx
            XLSX_Apply_NUMBER_FORMAT(j, 2)
            ' The cell holds 100 minus Sconto as a percent. For example Sconto 0.65 stores 35, and
            ' the net formula then takes 100-35, giving back 65 percent of QxPrice.
            XLSX_Document.SetCellValue(XlsRow, j, 100.0! - Sconto * 100.0!)
        End If
        '----------------------------------------------------------------------------------------------- 

        '-----------------------------------------------------------------------------------------------
        'RIGA NETTO ------------------------------------------------------------------------------------
        j = XlsNettoCol                                             '
        If Type2_EXCEL_EXPORT Then nDec = "2" Else nDec = "1"
        ' Net is QxPrice times (100 minus the discount cell) over 100, from cells of the same row,
        ' so the QxPrice and Sconto columns are used whenever this column is written. For example
        ' QxPrice 200 and discount cell 35 give 200*65/100 = 130.
        If j > 0 Then
            XLSX_Apply_NUMBER_FORMAT(j, 2)
            ' With Type2_EXCEL_EXPORT the net is left unrounded; otherwise it is wrapped in ROUND
            ' with nDec digits.
            If Type2_EXCEL_EXPORT Then
                F = "=" & XLS_ColumnName(XlsQxPrCol) & XlsRow & "*(100-" & XLS_ColumnName(XlsScontoCol) & XlsRow & ")/100"
                XLSX_Apply_NUMBER_FORMAT(j, 2)
                XLSX_Document.SetCellValue(XlsRow, j, F)
            Else
                nDec = "1"
                If IsUser("MELREMEX") Then nDec = "2"
                ' Net is rounded to 1 decimal, or to 2 for MELREMEX, while the cell format shows
                ' 2. For example, 1234.567 shows as 1234.60.
                F = "=ROUND(" & "(" & XLS_ColumnName(XlsQxPrCol) & XlsRow & "*(100-" & XLS_ColumnName(XlsScontoCol) & XlsRow & ")/100)," & nDec & ")"
                XLSX_Apply_NUMBER_FORMAT(j, 2)
                XLSX_Document.SetCellValue(XlsRow, j, F)
            End If

        End If
        '----------------------------------------------------------------------------------------------- 

PRN_ACC:
        '--------------------------------------------------------------------------------------------------
        ' STAMPO UNA RIGA PER OGNI ACCESSORIO SELEZIONATO
        For CodAcc = 1 To GET_Num_Acc()

            ' For GARRINIX this value is replaced by True, so every accessory tied to the model is
            ' listed.
            PrintAcc = IsAccSelected(CodAcc)
            ' AcsryRecNum picks the accessory record for this index: two past CodAcc for new
            ' accessories (CodAcc 1 reads record 3), a lookup through AcsoryRecno for GARRINIX,
            ' CodAcc itself otherwise. Because IS_NEW_ACC() is tested first, the GARRINIX
            ' print-all rule applies only when it is false.
            If IS_NEW_ACC() Then
                AcsryRecNum = CodAcc + 2
            ElseIf IsUser("GARRINIX") Then
                AcsryRecNum = AcsoryRecno(CodAcc)
                PrintAcc = True ' perchè deve visualizzare tutti gli accessori associati al modello
            Else
                AcsryRecNum = CodAcc
            End If

            ' Accessory lines repeat the model line's column layout and formulas, but with the
            ' accessory price and Give_Acc_Pieces as quantity.
            If PrintAcc Then 'ACCESSORIO SELEZIONATO
                ValToPrint = AcsrPrice(CodAcc)
                ' The list price is multiplied by FattPrezzo except for MTL and CCN/CCN_ECM, and
                ' only then passed through Set_CHANGE and SetDecimals, so the factor applies
                ' before those two steps.
                If Not IS_MTL() AndAlso Not (IS_CCN() Or IS_CCN_ECM()) Then ValToPrint = ValToPrint * FattPrezzo  'per MTL il prezzo listino è prezzo netto
                ValToPrint = Set_CHANGE(ValToPrint)
                ValToPrint = SetDecimals(ValToPrint)

                ' The record number chosen above is set before GetFileAcsry and the Get_AccLin
                ' lookups below, and accNam(0) is read as the line's text after it.
                GetFileAcsry()
                F = accNam(0)
                XLS_PrintLine0(-1, 1, 1)

                'RIGA PARTE ------------------------------------------------------------------------------------
                j = XlsPartCol                                      '
                If j > 0 Then
                    XLSX_Apply_NUMBER_FORMAT(j, -1)
                    If IsUser("JALRAREL") Then
                        ' For JALRAREL the part cell gets a plain "-" instead of the accessory
                        ' part code.
                        XLSX_Document.SetCellValue(XlsRow, j, "-")
                    Else
                        XLSX_Document.SetCellValue(XlsRow, j, ChrW(160) & Trim(Get_AccLin("PARTE")))
                    End If
                End If
                '----------------------------------------------------------------------------------------------- 

                'RIGA MODELLO ---------------------------------------------------------------------------------- 
                j = XlsSiglaCol
                ' The code text comes from a different source per case, tested in this order: new
                ' accessories, JALRAREL, MELREMEX, QUAVEVEL, then the default SIGLA field.
                If IS_NEW_ACC() Then
                    a = Get_AccLin_NEW("SIGLA")
                ElseIf IsUser("JALRAREL") Then
                    a = Get_AccLin("SIGLA_USER")
                ElseIf IsUser("MELREMEX") Then
                    a = Get_AccLin("SIGLA_USER") 'stampo sigle accessorio
                ElseIf IsUser("QUAVEVEL") Then
                    a = AccLin.SIGLA_USER
                Else
                    a = AccLin.SIGLA
                End If
                ' Prefix rewrites keep the rest of the code. Mid assignment overwrites in place,
                ' so "HT123" becomes "RS123"; for GARRINIX "HTA12" becomes "SPPC12", one character
                ' longer.
                If IsUser("RENSALIO OEM") Then 'non inserisce HT davanti agli accessori
                    a = Trim(a)
                    If Left(a, 2) = "HT" Then Mid(a, 1) = "RS"
                ElseIf IsUser("GARRINIX") Then
                    a = Trim(a)
                    If Left(a, 3) = "HTA" Then a = "SPPC" & Mid(a, 4)
                End If
                XLSX_Apply_NUMBER_FORMAT(j, -1)
                XLSX_Document.SetCellValue(XlsRow, j, a)
                '-----------------------------------------------------------------------------------------------

                Tot_accessory_price += ValToPrint * Give_Acc_Pieces(CodAcc)
                Tot_accessory_Quant += Give_Acc_Pieces(CodAcc)

                'RIGA PREZZO -----------------------------------------------------------------------------------  
                j = XlsPriceCol
                If j > 0 Then
                    XLSX_Apply_NUMBER_FORMAT(j, 2)
                    XLSX_Document.SetCellValue(XlsRow, j, ValToPrint)
                End If
                '-----------------------------------------------------------------------------------------------

                'RIGA QUANTITY ----------------------------------------------------------------------------------
                j = XlsQuantCol                                     '
                If j > 0 Then
                    XLSX_Apply_NUMBER_FORMAT(j, 0)
                    XLSX_Document.SetCellValue(XlsRow, j, Give_Acc_Pieces(CodAcc))
                End If
                '----------------------------------------------------------------------------------------------- 

                '------------------------------------------------------------------------------------------------
                'RIGA QxPrice ----------------------------------------------------------------------------------  
                j = XlsQxPrCol                                      '
                If j > 0 Then
                    XLSX_Apply_NUMBER_FORMAT(j, 2)
                    XLSX_Document.SetCellValue(XlsRow, j, "=" &
                           XLS_ColumnName(XlsPriceCol) & XlsRow & "*" &
                           XLS_ColumnName(XlsQuantCol) & XlsRow)

                End If
                '-----------------------------------------------------------------------------------------------

                '------------------------------------------------------------------------------------------------
                'RIGA SCONTO -----------------------------------------------------------------------------------  
                j = XlsScontoCol                                    '
                If j > 0 Then
                    'con nuova formula campo Sconto = 100 - xxx.xx
                    XLSX_Apply_NUMBER_FORMAT(j, 2)
                    ' Same discount value as on the model line, so model and accessories of one
                    ' position show the same percentage.
                    XLSX_Document.SetCellValue(XlsRow, j, 100 - Sconto * 100)
                End If
                '----------------------------------------------------------------------------------------------- 

                '-----------------------------------------------------------------------------------------------
                'RIGA NETTO ------------------------------------------------------------------------------------
                j = XlsNettoCol                                     '
                ' Same net rule as the model line: unrounded with Type2_EXCEL_EXPORT, else ROUND
                ' to 1 decimal, or 2 for MELREMEX.
                If j > 0 Then
                    XLSX_Apply_NUMBER_FORMAT(j, 2)
                    If Type2_EXCEL_EXPORT Then
                        F = "=" & XLS_ColumnName(XlsQxPrCol) & XlsRow & "*(100-" & XLS_ColumnName(XlsScontoCol) & XlsRow & ")/100"
                        XLSX_Apply_NUMBER_FORMAT(j, 2)
                        XLSX_Document.SetCellValue(XlsRow, j, F)
                    Else
                        nDec = "1"
                        If IsUser("MELREMEX") Then nDec = "2"
                        F = "=ROUND(" & "(" & XLS_ColumnName(XlsQxPrCol) & XlsRow & "*(100-" & XLS_ColumnName(XlsScontoCol) & XlsRow & ")/100)," & nDec & ")"
                        XLSX_Apply_NUMBER_FORMAT(j, 2)
                        XLSX_Document.SetCellValue(XlsRow, j, F)
                    End If

                End If
                '----------------------------------------------------------------------------------------------- 

            End If
        Next
        '-----------------------------------------------------------------------------------------------

        End_Row = XlsRow
    End Sub

    ''' <summary>
    ''' Styles one cell of the current row XlsRow. Decimals -1 gives bordered left text, -2 bordered
    ''' left text with a medium top border, 0 the integer format, and any other value, 1 included,
    ''' the two-decimal format. The style objects come from XLSX_CREATE_STYLES.
    ''' </summary>
    Private Sub XLSX_Apply_NUMBER_FORMAT(Col As Integer, Optional Decimals As Integer = 2)

        Dim WhatFormat As SLStyle = XLSX_2DECIMAL_STYLE
        If Decimals = -1 Then
            WhatFormat = XLSX_LEFT_TEXT_STYLE_WITH_BORDERS
        ElseIf Decimals = -2 Then
            WhatFormat = XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2
        ElseIf Decimals = 0 Then
            WhatFormat = XLSX_0DECIMAL_STYLE
        End If
        XLSX_Document.SetCellStyle(XlsRow, Col, WhatFormat)

    End Sub

    ''' <summary>
    ''' Builds each shared style only while it is Nothing, so repeated calls keep the existing
    ''' objects.
    ''' </summary>
    Private Sub XLSX_CREATE_STYLES()
        If XLSX_HEADER_STYLE Is Nothing Then
            XLSX_HEADER_STYLE = XLSX_Document.CreateStyle()
            XLSX_HEADER_STYLE.SetFont("Calibri", 12)
            XLSX_HEADER_STYLE.Font.FontSize = 12
            XLSX_HEADER_STYLE.Font.Bold = True
            XLSX_HEADER_STYLE.SetHorizontalAlignment(DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Center)
            XLSX_HEADER_STYLE.SetVerticalAlignment(DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center)
            XLSX_SET_BORDERS(XLSX_HEADER_STYLE)
            XLSX_HEADER_STYLE.SetWrapText(True)
            XLSX_HEADER_STYLE.Fill.SetPattern(DocumentFormat.OpenXml.Spreadsheet.PatternValues.Solid, System.Drawing.Color.LightCyan, System.Drawing.Color.LightCyan)
        End If

        If XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS Is Nothing Then
            XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS = XLSX_Document.CreateStyle()
            XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS.SetFont("Calibri", 12)
            XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS.Font.Bold = True
            XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS.SetVerticalAlignment(DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center)
            XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS.SetHorizontalAlignment(DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Left)
            XLSX_LEFT_TEXT_STYLE_WITHOUT_BORDERS.SetWrapText(True)
        End If

        If XLSX_LEFT_TEXT_STYLE_WITH_BORDERS Is Nothing Then
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS = XLSX_Document.CreateStyle()
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS.SetFont("Calibri", 12)
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS.Font.Bold = True
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS.SetVerticalAlignment(DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center)
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS.SetHorizontalAlignment(DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Left)
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS.SetWrapText(True)
            XLSX_SET_BORDERS(XLSX_LEFT_TEXT_STYLE_WITH_BORDERS)
        End If

        If XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2 Is Nothing Then
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2 = XLSX_Document.CreateStyle()
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2.SetFont("Calibri", 12)
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2.Font.Bold = True
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2.SetVerticalAlignment(DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center)
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2.SetHorizontalAlignment(DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Left)
            XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2.SetWrapText(True)
            XLSX_SET_BORDERS2(XLSX_LEFT_TEXT_STYLE_WITH_BORDERS2)
        End If

        If XLSX_2DECIMAL_STYLE Is Nothing Then
            XLSX_2DECIMAL_STYLE = XLSX_Document.CreateStyle()
            XLSX_2DECIMAL_STYLE.SetFont("Calibri", 12)
            XLSX_2DECIMAL_STYLE.Font.Bold = True
            XLSX_2DECIMAL_STYLE.SetVerticalAlignment(DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center)
            XLSX_2DECIMAL_STYLE.SetHorizontalAlignment(DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Right)
            XLSX_2DECIMAL_STYLE.FormatCode = "0.00"
            ' The clone is taken before any border is set, so XLSX_2DECIMAL_STYLE2 gets the medium
            ' top border and XLSX_2DECIMAL_STYLE the thin one from the same base. STYLE2 is only
            ' created here, together with its source.
            XLSX_2DECIMAL_STYLE2 = XLSX_2DECIMAL_STYLE.Clone
            XLSX_SET_BORDERS(XLSX_2DECIMAL_STYLE)
            XLSX_SET_BORDERS2(XLSX_2DECIMAL_STYLE2)
        End If

        If XLSX_0DECIMAL_STYLE Is Nothing Then
            XLSX_0DECIMAL_STYLE = XLSX_Document.CreateStyle()
            XLSX_0DECIMAL_STYLE.SetFont("Calibri", 12)
            XLSX_0DECIMAL_STYLE.Font.Bold = True
            XLSX_0DECIMAL_STYLE.SetVerticalAlignment(DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues.Center)
            XLSX_0DECIMAL_STYLE.SetHorizontalAlignment(DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues.Right)
            XLSX_0DECIMAL_STYLE.FormatCode = "0"
            XLSX_SET_BORDERS(XLSX_0DECIMAL_STYLE)
        End If

    End Sub

    ''' <summary>
    ''' Thin dark-blue border on all four sides of the given style.
    ''' </summary>
    Private Sub XLSX_SET_BORDERS(STYLE As SLStyle)

        With STYLE
            Dim ColorCode = System.Drawing.Color.DarkBlue
            .Border.SetLeftBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
            .Border.SetTopBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
            .Border.SetBottomBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
            .Border.SetRightBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
        End With

    End Sub

    ''' <summary>
    ''' Like XLSX_SET_BORDERS but with a medium top edge, giving the heavier line that opens a
    ''' position and the totals line.
    ''' </summary>
    Private Sub XLSX_SET_BORDERS2(STYLE As SLStyle)

        With STYLE
            Dim ColorCode = System.Drawing.Color.DarkBlue
            .Border.SetLeftBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
            .Border.SetTopBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Medium, ColorCode)
            .Border.SetBottomBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
            .Border.SetRightBorder(DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues.Thin, ColorCode)
        End With

    End Sub

    ''' <summary>
    ''' Replaces the style already on the cell with the two-decimal medium-top style and writes a
    ''' SUM over XlsSumFrom to XlsSumTo of that column. For example, if XLS_ColumnName gives "H" for
    ''' rows 10 to 25, the cell holds =SUM(H10:H25).
    ''' </summary>
    Private Sub XLSX_OneTotalVal(col As Integer)
        Dim ColChar As String = XLS_ColumnName(col)
        XLSX_Document.RemoveCellStyle(XlsRow, col)
        XLSX_Document.SetCellStyle(XlsRow, col, XLSX_2DECIMAL_STYLE2)
        XLSX_Document.SetCellValue(XlsRow, col, "=SUM(" & ColChar & XlsSumFrom & ":" & ColChar & XlsSumTo & ")")
    End Sub

    ''' <summary>
    ''' XlsSumFrom and XlsSumTo must already bound the position rows, as XLSX_OneTotalVal reads
    ''' them.
    ''' </summary>
    Private Sub XLSX_TotalLine()

        F = "TOTALE" : If IsUser("MELREMEX") Then F = "Order total amount"
        XLS_PrintLine0(-1, 1, 1)
        ' The whole row first gets the medium-top text style; the two total cells are then
        ' restyled by XLSX_OneTotalVal, so this order keeps their number format.
        For j As Short = Start_Col To End_Col : XLSX_Apply_NUMBER_FORMAT(j, -2) : Next

        XLSX_OneTotalVal(XlsQxPrCol)
        XLSX_OneTotalVal(XlsNettoCol)

    End Sub
    '----------------------------------------------------------------------------------------------------------
#End Region

#Region "USER Procedure for Summary table"

    ''' <summary>
    ''' Adds a "Summary Table" sheet with the logo, a title, a header row and one row per fan type,
    ''' plus an ACCESSORIES row, from the totals XLSX_PrtPrez accumulated. XlsDescrCol is set to 6
    ''' here, and the three table columns are 6 to 8.
    ''' </summary>
    Private Sub XLSX_SummaryTable()

        XLSX_Document.AddWorksheet("Summary Table")
        XLSX_InsertLogo()
        XlsRow = XlsRow_after_logo
        XlsDescrCol = 6
        Dim col As Integer, col_start As Integer
        col_start = XlsDescrCol
        F = "Summary table"
        XLS_PrintLine0(-1, 1, 1)

        col = col_start
        F = "Product family"
        XLS_PrintLine0(-1, 1, 1)

        col += 1
        ' The first header cell comes through XLS_PrintLine0; the next two are written straight
        ' into the following columns of the same row.
        XLSX_Document.SetCellValue(XlsRow, col, "Total quantity")

        col += 1
        XLSX_Document.SetCellValue(XlsRow, col, "Total List price")

        XLSX_MakeHeaderStyle(col_start, col_start + 2)

        ' Only buckets with a quantity above 0 get a row, labelled with FC(i).Model, so unused fan
        ' types leave no gaps.
        For i As Short = 1 To 25
            If Tot_fancoil_Quant(i) > 0 Then
                col = col_start
                F = FC(i).Model
                XLS_PrintLine0(-1, 1, 1)
                XLSX_Apply_NUMBER_FORMAT(col, -1)
                col += 1
                XLSX_Apply_NUMBER_FORMAT(col, 0)
                XLSX_Document.SetCellValue(XlsRow, col, Tot_fancoil_Quant(i))
                col += 1
                XLSX_Apply_NUMBER_FORMAT(col, 2)
                XLSX_Document.SetCellValue(XlsRow, col, Tot_fancoil_price(i))
            End If
        Next

        If Tot_accessory_Quant > 0 Then
            col = col_start
            F = "ACCESSORIES"
            XLS_PrintLine0(-1, 1, 1)
            XLSX_Apply_NUMBER_FORMAT(col, -1)
            col += 1
            XLSX_Apply_NUMBER_FORMAT(col, 0)
            XLSX_Document.SetCellValue(XlsRow, col, Tot_accessory_Quant)
            col += 1
            XLSX_Apply_NUMBER_FORMAT(col, 2)
            XLSX_Document.SetCellValue(XlsRow, col, Tot_accessory_price)
        End If

        ' Column widths are fitted after all rows exist, so the widest label and value set the
        ' size.
        XLSX_Document.AutoFitColumn(col_start, col_start + 2)

    End Sub

    ''' <summary>
    ''' Writes a six-column summary two rows below the current row: a merged title, a header row,
    ''' one row per used fan type labelled from the sigla table, and an ACCESSORIES row. It uses
    ''' XlsDescrCol as set elsewhere, for example 6 by XLSX_SummaryTable.
    ''' </summary>
    Private Sub XLSX_SummaryTable_3()

        XlsRow += 2

        Dim col_start As Integer = XlsDescrCol
        Dim col_end As Integer = col_start + 5

        XLSX_MakeHeaderStyle(col_start, col_end)

        ' The title spans the whole table width, for example columns 6 to 11 when XlsDescrCol is
        ' 6.
        XLSX_Document.MergeWorksheetCells(XlsRow, col_start, XlsRow, col_end)
        XLSX_Document.SetCellValue(XlsRow, col_start, "Summary table")

        ' The "tit" marker in the fourth slot tells XLSX_SummaryRow to skip its data styles, so
        ' the header style applied just after stays on that row.
        XLSX_SummaryRow({"Product family", "Total quantity", "Total List price", "tit"})

        ' XLSX_SummaryRow has already moved XlsRow on, so this styles the header row while the
        ' call above styled the title row.
        XLSX_MakeHeaderStyle(col_start, col_end)

        ' Short family labels by fan-type index. Indexes with no entry stay Nothing and turn into
        ' an empty label in XLSX_SummaryRow; for example a used bucket 4 is labelled "DFS".
        Dim sigla(25) As String
        sigla(01) = "FxAS"
        sigla(10) = "FxAE"
        sigla(04) = "DFS"
        sigla(09) = "DFE"
        sigla(23) = "DFSL"
        sigla(24) = "DFEL"
        sigla(05) = "CWS"
        sigla(13) = "CWE"
        sigla(22) = "CWEJ"
        sigla(06) = "CFAS"
        sigla(11) = "CFAE"
        sigla(12) = "BFS"
        sigla(25) = "BFEL"
        sigla(07) = "WFS"
        sigla(14) = "WFE"

        For i As Short = 1 To 25
            If Tot_fancoil_Quant(i) > 0 Then
                XLSX_SummaryRow({sigla(i), Tot_fancoil_Quant(i), Tot_fancoil_price(i), ""})
            End If
        Next

        If Tot_accessory_Quant > 0 Then
            XLSX_SummaryRow({"ACCESSORIES", Tot_accessory_Quant, Tot_accessory_price, ""})
        End If

    End Sub

    ''' <summary>
    ''' Writes the next row as three values, each in a pair of merged cells: with XlsDescrCol 6 they
    ''' go to 6-7, 8-9 and 10-11. RowValues(3) is a marker, not printed. Nothing entries are
    ''' replaced by "" in the caller's array.
    ''' </summary>
    Private Sub XLSX_SummaryRow(RowValues() As Object)

        XlsRow += 1

        Dim col As Integer = XlsDescrCol
        For k As Int16 = 0 To 2
            XLSX_Document.MergeWorksheetCells(XlsRow, col, XlsRow, col + 1)
            If RowValues(k) Is Nothing Then RowValues(k) = ""
            ' A third value of type Single gets the two-decimal style before it is written; with
            ' Option Strict Off, SetCellValue on an Object picks its overload at run time.
            If k = 2 AndAlso (TypeOf (RowValues(2)) Is Single) Then XLSX_Apply_NUMBER_FORMAT(col, 2)
            XLSX_Document.SetCellValue(XlsRow, col, RowValues(k))
            col += 2
        Next
        ' Data rows then get the full style set for both cells of each pair, with text, integer
        ' and two-decimal styles for the three pairs in turn, replacing the style set just above.
        If Not RowValues(3) = "tit" Then
            col = XlsDescrCol
            For k As Int16 = 0 To 1
                XLSX_Document.SetCellStyle(XlsRow, col + k + 4, XLSX_2DECIMAL_STYLE)
                XLSX_Document.SetCellStyle(XlsRow, col + k + 2, XLSX_0DECIMAL_STYLE)
                XLSX_Document.SetCellStyle(XlsRow, col + k, XLSX_LEFT_TEXT_STYLE_WITH_BORDERS)
            Next
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Gives the cells FromCol to ToCol of the current row the header style (bold, centred, wrapped,
    ''' bordered, light cyan).
    ''' </summary>
    Private Sub XLSX_MakeHeaderStyle(ByVal FromCol As Integer, ByVal ToCol As Integer)
        ' Styles one rectangle on the current row XlsRow, so callers move XlsRow first;
        ' XLSX_HEADER_STYLE must already exist from XLSX_CREATE_STYLES.
        XLSX_Document.SetCellStyle(XlsRow, FromCol, XlsRow, ToCol, XLSX_HEADER_STYLE)
    End Sub

End Module

Partial Module vbvar

    Private Sub XlsOneTotalVal(ByVal col As Integer)
        Dim ColName As String, Total As Object

        ' Any COM failure here skips the rest of the cell's formatting silently and does not stop
        ' the export.
        On Error Resume Next
        ColName = XLS_ColumnName(col)
        Total = objSheet.Cells(XlsRow, col)
        Xls_Apply_NUMBER_FORMAT(Total, 2)
        ' The formula goes in through FormulaLocal, so the function name from XCEL_LocalSum must
        ' match Excel's UI language. If it doesn't, the cell is rejected, and On Error Resume Next
        ' leaves the total missing with no error.
        Total.FormulaLocal = "=" & XCEL_LocalSum(XCEL_LANG_NUM) & "(" & ColName & CStr(XlsSumFrom) & ":" & ColName & CStr(XlsSumTo) & ")"
        Total.VerticalAlignment = 2
        Total.Font.Bold = True
    End Sub

    Private Sub XlsTotalLine()
        F = "Total amount"
        If IsUser("MELREMEX") Then F = "Order total amount"
        XLS_PrintLine0(-1, 1, 1)
        objSheet.Cells(XlsRow, XlsDescrCol).Font.Bold = True
        XlsOneTotalVal(XlsQxPrCol)
        XlsOneTotalVal(XlsNettoCol)
    End Sub

    Private Sub XlsAddressLines()
        If NotDLL.My_Settings.PrintUserData Then
            ' Leaves one blank row between the totals and the address block. Nothing is written
            ' unless PrintUserData is set.
            XlsRow = XlsRow + 2
            FrameParm(97)
            F = FramLin()
            XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = "" : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = My_Settings.Nome : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = My_Settings.Cognome : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = My_Settings.Societa : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = My_Settings.Indirizzo : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = My_Settings.CAP & " " & My_Settings.Citta & " (" & My_Settings.Provincia & ")" : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = My_Settings.Stato : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = "Tel. " & My_Settings.Telefono & " - Fax " & My_Settings.Fax : XLS_PrintLine0(XlsAddressCol, 1, 1)
            F = "e-mail: " & My_Settings.Email : XLS_PrintLine0(XlsAddressCol, 1, 1)
        End If
    End Sub

    Private Function XLS_ColumnName(ByVal col As Long) As String
        Dim colName As String = ""
        Dim n As Integer = CInt(col - 1)

        ' Bijective base-26: column 28 gives n = 27, so "B" and then n = 0, so "A", giving "AB".
        ' Column 1 gives "A", and column 0 or less gives "".
        Do While (n >= 0)
            colName = Chr(65 + n Mod 26) & colName
            n = n \ 26 - 1
        Loop
        XLS_ColumnName = colName
    End Function
    '''''''''''''''''''''''''' SUBROUTINE EXPORTS ''''''''''''''''''''''''''''''' 
    Public Sub XLS_EXPORT()
        Excel_Format = Excel_Formats.xls
        XLS_Verify_Version(objExcel)
        If ExcelUnavailableMsg <> "" Then MsgBox(ExcelUnavailableMsg, MsgBoxStyle.Critical) : Exit Sub
        XLS_StartExcel()
        XLS_Define_Logo()
        XLS_InsertLogo()
        XLS_Define_Columns()
        ' Positions are read through the global ActualPos, which the loop overwrites. It is
        ' restored at the end.
        SaveActualPos = ActualPos
        If IsUser("GARRINIX") Then
            objSheet.Columns(XlsDescrCol).ColumnWidth = objSheet.Columns(XlsDescrCol).ColumnWidth * 12
        End If
        objSheet.Columns(XlsSiglaCol).ColumnWidth = objSheet.Columns(XlsSiglaCol).ColumnWidth * 1.6
        XLS_Titolo()
        XLS_PrintHeaderPrez()
        Tot_accessory_price = 0
        Tot_accessory_Quant = 0
        ' Module-level totals keep their values between exports, so they are cleared before each
        ' run.
        For i As Short = 0 To 25
            Tot_fancoil_price(i) = 0
            Tot_fancoil_Quant(i) = 0
        Next
        ' The sum range starts on the first row after the header and ends on the last position
        ' row.
        XlsSumFrom = XlsRow + 1
        Dim Pos As Short
        For Pos = 1 To InOff.NumOfPositions
            ActualPos = Pos
            XLS_SetDataOfOnePos()
            XLS_PrtPrez()
        Next Pos
        XlsSumTo = XlsRow
        If Not IsUser("GARRINIX") Then
            XlsTotalLine()
            If IsUser("MELREMEX") Then XlsSummaryTable()
            XlsAddressLines()
        End If
        ' Excel is handed to the user in a visible state, with alerts and screen updating turned
        ' back on. References are released but the workbook stays open.
        objExcel.Visible = True
        objExcel.DisplayAlerts = True
        objExcel.ScreenUpdating = True
        objSheet = Nothing
        objWorkbook = Nothing
        objExcel = Nothing
        ' Pairs with MessageFilter.Register in XLS_StartExcel.
        MessageFilter.Revoke()
        ActualPos = SaveActualPos
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub XLS_StartExcel()
        If IsNothing(objExcel) Then
            objExcel = CreateObject("Excel.Application")
        End If
        On Error Resume Next

        objExcel.Visible = False
        ' Error 462 means the cached objExcel points to an Excel instance that is no longer
        ' running (for example, one the user closed after an earlier export), so a new instance
        ' replaces it.
        If Err.Number = 462 Then
            Err.Clear()
            On Error GoTo 0
            objExcel = CreateObject("Excel.Application")
            objExcel.Visible = False
        End If
        MessageFilter.Register()
        objExcel.DisplayAlerts = False
        objExcel.ScreenUpdating = False

        ' LangStatus is 1 when the configured XCEL_LANG_NUM matches the Excel UI language, 0 when
        ' it doesn't, and 2 when the LCID isn't listed.
        Dim UserLang As Integer = objExcel.LanguageSettings.LanguageID(2)
        Dim ActualLangNum As Integer = XCEL_LANG_NUM
        Dim LangStatus As Integer = 1
        Dim CorrectLangNum As Integer
        Select Case UserLang
            ' In a single-line If, both statements after Then are conditional, so CorrectLangNum
            ' is only set on a mismatch. That is the only case where it is shown.
            Case 1033 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 2057 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 3081 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0

            Case 10249 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 4105 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 9225 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 14345 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 6153 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 8201 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 5129 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 13321 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 7177 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0
            Case 11273 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0

            Case 12297 : If ActualLangNum <> 0 Then LangStatus = 0 : CorrectLangNum = 0

            Case 1043 : If ActualLangNum <> 1 Then LangStatus = 0 : CorrectLangNum = 1

            Case 1031 : If ActualLangNum <> 2 Then LangStatus = 0 : CorrectLangNum = 2
            Case 3079 : If ActualLangNum <> 2 Then LangStatus = 0 : CorrectLangNum = 2
            Case 5127 : If ActualLangNum <> 2 Then LangStatus = 0 : CorrectLangNum = 2
            Case 4103 : If ActualLangNum <> 2 Then LangStatus = 0 : CorrectLangNum = 2
            Case 2055 : If ActualLangNum <> 2 Then LangStatus = 0 : CorrectLangNum = 2

            Case 1036 : If ActualLangNum <> 3 Then LangStatus = 0 : CorrectLangNum = 3
            Case 3084 : CorrectLangNum = 3 : If ActualLangNum <> 3 Then LangStatus = 0
            Case 5132 : CorrectLangNum = 3 : If ActualLangNum <> 3 Then LangStatus = 0
            Case 6156 : CorrectLangNum = 3 : If ActualLangNum <> 3 Then LangStatus = 0

            Case 4108 : If ActualLangNum <> 3 Then LangStatus = 0 : CorrectLangNum = 3

            Case 1034 : If ActualLangNum <> 4 Then LangStatus = 0 : CorrectLangNum = 4
            Case 1035 : If ActualLangNum <> 5 Then LangStatus = 0 : CorrectLangNum = 5
            Case 1040 : If ActualLangNum <> 6 Then LangStatus = 0 : CorrectLangNum = 6
            Case 2064 : If ActualLangNum <> 6 Then LangStatus = 0 : CorrectLangNum = 6
            Case 1053 : If ActualLangNum <> 7 Then LangStatus = 0 : CorrectLangNum = 7
            Case 2070 : If ActualLangNum <> 8 Then LangStatus = 0 : CorrectLangNum = 8
            Case Else : LangStatus = 2
        End Select
        Dim MessLangSet As String = vbCr & "Actual setting: " & XCEL_LANGS(ActualLangNum)
        MessLangSet = MessLangSet & vbCr & "Correct setting: " & XCEL_LANGS(CorrectLangNum)
        ' GARRINIX gets no language warning at all. The export continues in every case, even with
        ' status 0 or 2.
        If IsUser("GARRINIX") Then
        ElseIf LangStatus = 0 Then
            MsgBox("For a correct export to MS Excel, please set the installed MS Office version language in the initial configuration input of the program." & MessLangSet)
        ElseIf LangStatus = 2 Then
            MsgBox("Cannot make a correct export to MS Excel, because of the installed MS Office version language.")
        End If
        objWorkbook = objExcel.Workbooks.Add
        objSheet = objWorkbook.Sheets(1)
    End Sub

    '---------------------------------------------------------------------------------------------------------------------
    Private Sub XLS_Define_Columns()
        XlsDescrCol = 2
        XlsAddressCol = 4
        XlsDescrNumOfCols = 8
        XlsSiglaCol = 10
        XlsPartCol = 11
        XlsPriceCol = 12
        XlsQuantCol = 13
        XlsQxPrCol = 14
        XlsScontoCol = 15
        XlsNettoCol = 16

        ' GARRINIX has only description and code columns. The price and total columns are 0, which
        ' is why the total line is skipped for this user.
        If IsUser("GARRINIX") Then
            XlsDescrCol = 2
            XlsAddressCol = 0
            XlsDescrNumOfCols = 1
            XlsSiglaCol = 3
            XlsPartCol = 0
            XlsPriceCol = 0
            XlsQuantCol = 0
            XlsQxPrCol = 0
            XlsScontoCol = 0
            XlsNettoCol = 0
        ElseIf IsUser("JALRAREL") Then
            XlsDescrCol = 2
            XlsAddressCol = 4
            XlsDescrNumOfCols = 8
            XlsSiglaCol = 10
            XlsPartCol = 0
            XlsPriceCol = 11
            XlsQuantCol = 12
            XlsQxPrCol = 13
            XlsScontoCol = 14
            XlsNettoCol = 15
        End If

        ' For xlsx, the description is not merged across several columns. Every other column with
        ' a nonzero index moves left by XlsDescrNumOfCols - 1, so with 8 columns, column 10
        ' becomes 3. Zero means the column is not used and is left as is.
        If Excel_Format = Excel_Formats.xlsx AndAlso XlsDescrNumOfCols > 1 Then
            XlsDescrCol = 2
            XlsAddressCol = XlsDescrCol
            If XlsSiglaCol > 0 Then XlsSiglaCol = XlsSiglaCol - XlsDescrNumOfCols + 1
            If XlsPartCol > 0 Then XlsPartCol = XlsPartCol - XlsDescrNumOfCols + 1
            If XlsPriceCol > 0 Then XlsPriceCol = XlsPriceCol - XlsDescrNumOfCols + 1
            If XlsQuantCol > 0 Then XlsQuantCol = XlsQuantCol - XlsDescrNumOfCols + 1
            If XlsQxPrCol > 0 Then XlsQxPrCol = XlsQxPrCol - XlsDescrNumOfCols + 1
            If XlsScontoCol > 0 Then XlsScontoCol = XlsScontoCol - XlsDescrNumOfCols + 1
            If XlsNettoCol > 0 Then XlsNettoCol = XlsNettoCol - XlsDescrNumOfCols + 1
            XlsDescrNumOfCols = 1
        End If
    End Sub

    Private Sub XLS_Define_Logo()
        LOGO_FILE_PATH = ""
        If IsUser("JALRAREL") Then
            If PROG_USER2 = "DRAVIRIA" Then
                LOGO_FILE_PATH = "PELNEDOR.logo DRAVIRIA.jpg"
            Else
                LOGO_FILE_PATH = "PELNEDOR.MarchioJALRAREL-1.jpg"
            End If
            LOGO_SCALE_FACTOR = 9.090909
            ' The starting row leaves space above the table for the logo. Without a logo, the
            ' table starts at row 2.
            XlsRow = 6
        ElseIf IsUser("FAIR") Then
            LOGO_FILE_PATH = "PELNEDOR.ELTEDOR-logo FA Quadri noir.jpg"
            LOGO_SCALE_FACTOR = 9.090909
            XlsRow = 6
        ElseIf IsUser("QUAVEVEL") Then
            LOGO_FILE_PATH = "PELNEDOR.logo.bmp"
            LOGO_SCALE_FACTOR = 4
            XlsRow = 6
        ElseIf IsUser("MELREMEX") Then
            LOGO_FILE_PATH = "PELNEDOR.LOGO_MELREMEX.jpg"
            LOGO_SCALE_FACTOR = 4
            XlsRow = 6
        ElseIf IsUser("GARRINIX") Then
            LOGO_FILE_PATH = "PELNEDOR.Logo_Obrevel.jpg"
            LOGO_SCALE_FACTOR = 5
            XlsRow = 6
        ElseIf IsUser("SYROTOR") Then
            LOGO_FILE_PATH = "PELNEDOR.Syrotor.jpg"
            LOGO_SCALE_FACTOR = 5
            XlsRow = 6
        ElseIf IsUser("MILAZO") Then
            LOGO_FILE_PATH = "PELNEDOR.HO_Logo_4c_rot.jpg"
            LOGO_SCALE_FACTOR = 2
            XlsRow = 6
        ElseIf IsUser("GARREREL") Then
            LOGO_FILE_PATH = "PELNEDOR.LOGO_CATALOGO.JPG"
            LOGO_SCALE_FACTOR = 5
            XlsRow = 7
        Else
            XlsRow = 2
        End If
        ' XLS_Define_Logo must run before XLS_InsertLogo and XLS_Titolo, because it sets the
        ' starting XlsRow.
        XlsRow_after_logo = XlsRow
    End Sub

    Private Sub XLS_InsertLogo()
        Dim Lx As Single, Ly As Single
        If LOGO_FILE_PATH <> "" Then
            ' Dir$ checks the path against the current directory. If the file isn't there, the
            ' export goes on without a logo.
            If Dir$(LOGO_FILE_PATH, vbNormal) = "" Then
                MsgBox("MISSING file for LOGO")
                Exit Sub
            End If

            If IsUser("JALRAREL") Then
                Lx = 1482 : Ly = 498
            ElseIf IsUser("QUAVEVEL") Then
                Lx = 408 : Ly = 150
            ElseIf IsUser("MELREMEX") Then
                Lx = 600 : Ly = 201
            ElseIf IsUser("GARRINIX") Then
                Lx = 700 : Ly = 146
            ElseIf IsUser("SYROTOR") Then
                Lx = 903 : Ly = 262
            ElseIf IsUser("MILAZO") Then
                Lx = 200 : Ly = 71
            ElseIf IsUser("GARREREL") Then
                Lx = 600 : Ly = 340
            End If
            ' Native size is divided by the scale factor, for example 1482 / 9.090909 ≈ 163 by 498
            ' / 9.090909 ≈ 55.
            Lx = Lx / LOGO_SCALE_FACTOR
            Ly = Ly / LOGO_SCALE_FACTOR
            ' The picture is embedded rather than linked, and placed at left 60, top 10.
            objSheet.Shapes.AddPicture(LOGO_FILE_PATH, False, True, 60, 10, Lx, Ly)
        End If
    End Sub

    Private Sub XlsSummaryTable()
        XlsRow = XlsRow + 2
        Dim col As Integer = XlsDescrCol
        Dim aa, bb, c As Object
        aa = objSheet.Cells(XlsRow, col)
        ' The title cell spans six columns, starting at the description column.
        bb = objSheet.Cells(XlsRow, col + 5)
        c = objSheet.Range(aa, bb)
        c.Merge
        c.HorizontalAlignment = 3
        c.VerticalAlignment = 2
        c.Value = "Summary table"
        c.Borders.Weight = 2
        c.Interior.Color = &HFFC0C0

        XlsSummaryRow("Product family", "Total quantity", "Total List price")
        ' Index 0 is cleared but never listed. Only families with a quantity are shown, and the
        ' accessories row appears only if there are accessories.
        For i As Short = 1 To 25
            If Tot_fancoil_Quant(i) > 0 Then
                XlsSummaryRow(FC(i).Model, Tot_fancoil_Quant(i), Tot_fancoil_price(i))
            End If
        Next
        If Tot_accessory_Quant > 0 Then
            XlsSummaryRow("ACCESSORIES", Tot_accessory_Quant, Tot_accessory_price)
        End If
    End Sub

End Module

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
        Total.FormulaLocal = "=" & XCEL_LocalSum(XCEL_LANG_NUM) & "(" & ColName & XlsSumFrom & ":" & ColName & XlsSumTo & ")"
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

    ''' <summary>
    ''' Writes the offer of all positions to the .xlsx workbook ProjArchiv, which the caller has chosen
    ''' (the offer window asks for it in a save dialog), and shows it. The layout and the order are
    ''' those of XLS_EXPORT, written with SpreadsheetLight instead of Excel.
    ''' </summary>
    Public Sub XLSX_EXPORT()
        Excel_Format = Excel_Formats.xlsx
        XLSX_Document = New SpreadsheetLight.SLDocument
        XLSX_CREATE_STYLES()
        XLS_Define_Logo()
        XLSX_InsertLogo()
        XLS_Define_Columns()
        ' The reference and totals lines are styled over the table's width.
        Start_Col = XlsDescrCol
        End_Col = {XlsSiglaCol, XlsPartCol, XlsPriceCol, XlsQuantCol, XlsQxPrCol, XlsScontoCol, XlsNettoCol, XlsDescrCol}.Max()
        SaveActualPos = ActualPos
        XLS_Titolo()
        XLS_PrintHeaderPrez()
        Tot_accessory_price = 0
        Tot_accessory_Quant = 0
        For i As Short = 0 To 25
            Tot_fancoil_price(i) = 0
            Tot_fancoil_Quant(i) = 0
        Next
        XlsSumFrom = XlsRow + 1
        For Pos As Short = 1 To InOff.NumOfPositions
            ActualPos = Pos
            XLS_SetDataOfOnePos()
            XLSX_PrtPrez()
        Next Pos
        XlsSumTo = XlsRow
        XLSX_Document.AutoFitColumn(Start_Col, End_Col)
        If Not IsUser("GARRINIX") Then
            XLSX_TotalLine()
            If IsUser("MELREMEX") Then XLSX_SummaryTable_3()
            XlsAddressLines()
            ' MELREMEX also gets the summary on a sheet of its own, after the offer sheet is done.
            If IsUser("MELREMEX") Then XLSX_SummaryTable()
        End If
        ActualPos = SaveActualPos
        XLSX_Document.SaveAs(ProjArchiv)
        XLSX_SHOW_FILE()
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
            ' An embedded logo is written to a file first, as WORD_HeaderFooter does, because
            ' AddPicture takes a path.
            Dim LogoFile As String = LOGO_FILE_PATH
            Dim LogoStream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(LogoFile)
            If LogoStream IsNot Nothing Then
                LogoFile = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "LOGO.JPG")
                Using Logo As New Bitmap(LogoStream) : Logo.Save(LogoFile, Imaging.ImageFormat.Jpeg) : End Using
            End If
            ' Dir$ checks the path against the current directory. If the file isn't there, the
            ' export goes on without a logo.
            If Dir$(LogoFile, vbNormal) = "" Then
                MsgBox("MISSING file for LOGO")
                Exit Sub
            End If

            If IsUser("JALRAREL") Then
                Lx = 1482 : Ly = 498
            ElseIf IsUser("FAIR") Then
                Using Logo As New Bitmap(LogoFile) : Lx = Logo.Width : Ly = Logo.Height : End Using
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
            objSheet.Shapes.AddPicture(LogoFile, False, True, 60, 10, Lx, Ly)
        End If
    End Sub

    Private Sub XlsSummaryTable()
        XlsRow = XlsRow + 2
        Dim col As Integer = XlsDescrCol
        ' The title cell spans six columns, starting at the description column.
        Dim c As Object = objSheet.Range(objSheet.Cells(XlsRow, col), objSheet.Cells(XlsRow, col + 5))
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

    ''' <summary>
    ''' Creates Excel when App holds none yet. ExcelUnavailableMsg says why the export cannot run, and
    ''' is empty when it can: Excel must start and be 2000 (9) or later, the first with LanguageSettings.
    ''' </summary>
    Private Sub XLS_Verify_Version(ByRef App As Object)
        ExcelUnavailableMsg = ""
        Try
            If App Is Nothing Then App = CreateObject("Excel.Application")
            If Val(App.Version) < 9 Then ExcelUnavailableMsg = "MS Excel " & App.Version & " is too old for the export: Excel 2000 or later is needed."
        Catch ex As Exception
            App = Nothing
            ExcelUnavailableMsg = "MS Excel is not available, so the offer cannot be exported to Excel." & vbCr & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The title and, when the header is printed, the customer, agent, job and offer lines (texts of group
    ''' 29, read in the same order as Titolo), then one empty row. Serves both formats.
    ''' </summary>
    Private Sub XLS_Titolo()
        FrameParm(29)
        FunzNam(1) = FramLin()
        FunzNam(2) = FramLin()
        If InOff.StampoIntestaz Then
            F = FramLin() : XLS_PrintLine0(-1, 1, 1)
            ' Read but not written, as in Titolo, so the header labels come next.
            F = FramLin()
            TCustomer = FramLin() & " "
            TAgente = FramLin() & " "
            TJob = FramLin() & " "
            TOff = FramLin() & " "
            ' GARRINIX reads the header labels but prints no customer, agent, job or offer.
            If Not IsUser("GARRINIX") Then
                F = TCustomer & InOff.Customer & "   " & InOff.Dat : XLS_PrintLine0(-1, 1, 1)
                F = TAgente & InOff.Agente : XLS_PrintLine0(-1, 1, 1)
                F = TJob & InOff.Job : XLS_PrintLine0(-1, 1, 1)
                F = TOff & InOff.NumOff : XLS_PrintLine0(-1, 1, 1)
            End If
        End If
        XlsRow += 1
    End Sub

    ''' <summary>
    ''' The price table's title ("List prices in EUR", or "Prices in" when only net prices are printed)
    ''' and its column titles: each is the three "@"-separated header lines of group 33 joined, as in
    ''' WORD_PrtPrez, plus the code and part columns. Columns with index 0 are left out. Serves both
    ''' formats; XlsRow ends on the column-title row.
    ''' </summary>
    Private Sub XLS_PrintHeaderPrez()
        Dim Tit(5) As String, Parts() As String, k, JJ As Integer
        FrameParm(33)
        F = FramLin() & " " & Valuta
        Dim TitPrez2 As String = FramLin() & " " & Valuta
        If InOff.StampoPrezNet <> 0 Then F = TitPrez2
        If Left(F, 1) = "!" Then F = Mid(F, 2)
        XLS_PrintLine0(-1, 1, 1)
        For JJ = 1 To 3
            F = FramLin()
            If JJ = 3 Then F = REPLACE_CURRENCY_SYMBOLS(F)
            Parts = Split(F, "@")
            For k = 0 To 5
                ' A piece ending in "-" joins the next one without the hyphen or a space.
                Dim Piece As String = Trim(Parts(k))
                If Piece.EndsWith("-") Then Tit(k) &= Left(Piece, Len(Piece) - 1) Else Tit(k) &= Piece & " "
            Next
        Next
        Dim Cols() As Integer = {XlsSiglaCol, XlsPartCol, XlsPriceCol, XlsQuantCol, XlsQxPrCol, XlsScontoCol, XlsNettoCol}
        Dim Texts() As String = {"Code", "Part No.", Tit(1), Tit(2), Tit(3), Tit(4), Tit(5)}
        F = Trim(Tit(0)) : XLS_PrintLine0(-1, 1, 1)
        Dim LastCol As Integer = XlsDescrCol + XlsDescrNumOfCols - 1
        For k = 0 To UBound(Cols)
            If Cols(k) > 0 Then
                LastCol = Math.Max(LastCol, Cols(k))
                If Excel_Format = Excel_Formats.xlsx Then
                    XLSX_Document.SetCellValue(XlsRow, Cols(k), Trim(Texts(k)))
                Else
                    objSheet.Cells(XlsRow, Cols(k)).Value = Trim(Texts(k))
                End If
            End If
        Next
        If Excel_Format = Excel_Formats.xlsx Then
            XLSX_MakeHeaderStyle(XlsDescrCol, LastCol)
        Else
            Dim c As Object = objSheet.Range(objSheet.Cells(XlsRow, XlsDescrCol), objSheet.Cells(XlsRow, LastCol))
            c.Font.Bold = True
            c.HorizontalAlignment = 3
            c.VerticalAlignment = 2
            c.WrapText = True
            c.Borders.Weight = 2
            c.Interior.Color = &HC4E4FF
        End If
    End Sub

    ''' <summary>
    ''' SetDataOfOnePos for the spreadsheets, which print only the price lines: it also sets ModelP, the
    ''' model name of the selected speed that MODEL_NAME_TO_PREZ extends, ModelP_short, the bare
    ''' model name for the code column, and loads the saved speeds.
    ''' </summary>
    Private Sub XLS_SetDataOfOnePos()
        SetDataOfOnePos()
        ModelP = ActualModelName_1speed
        ModelP_short = Trim(ModelP)
        ' Adds the execution to ModelP as the printed offer does (ModelDescr).
        ModelDescr2()
        ' GiveModelPrice reads the price and part code of the selected speed (one speed) or of the
        ' first saved speed (the speed tables), which PrtOpDat loads in the printed offer.
        SetDataOfOneSpeed()
        TRASFDATA()
    End Sub

    ''' <summary>
    ''' One position in the Excel sheet, as XLSX_PrtPrez writes it in the .xlsx: a reference line, the
    ''' model row unless only accessories are selected, then one row per selected accessory, each with
    ''' code, part, price, quantity and the Q×P and net formulas. Adds to the family and accessory
    ''' totals of the summary table.
    ''' </summary>
    Private Sub XLS_PrtPrez()
        Dim PrintAcc As Boolean
        ' Writes a value (or a formula, text starting with "=") in column Col of the current row.
        ' Index 0 means the layout has no such column.
        Dim PutCell = Sub(Col As Integer, Value As Object, Decimals As Integer)
                          If Col <= 0 Then Exit Sub
                          Dim c As Object = objSheet.Cells(XlsRow, Col)
                          Xls_Apply_NUMBER_FORMAT(c, Decimals)
                          If TypeOf Value Is String AndAlso CStr(Value).StartsWith("=") Then c.Formula = Value Else c.Value = Value
                      End Sub
        ' Q×P, discount (100 minus the kept percentage) and net, the net rounded as in XLSX_PrtPrez.
        Dim PutTotals = Sub()
                            PutCell(XlsQxPrCol, "=" & XLS_ColumnName(XlsPriceCol) & XlsRow & "*" & XLS_ColumnName(XlsQuantCol) & XlsRow, 2)
                            PutCell(XlsScontoCol, 100.0! - Sconto * 100.0!, 2)
                            Dim Net As String = XLS_ColumnName(XlsQxPrCol) & XlsRow & "*(100-" & XLS_ColumnName(XlsScontoCol) & XlsRow & ")/100"
                            If Not Type2_EXCEL_EXPORT Then Net = "ROUND((" & Net & ")," & If(IsUser("MELREMEX"), "2", "1") & ")"
                            PutCell(XlsNettoCol, "=" & Net, 2)
                        End Sub

        F = "Rif.: " & inp(ActualPos).Posiz
        XLS_PrintLine0(-1, 1, 1)

        If Not AccesoriesSelection Then
            F = Trim(MODEL_NAME_TO_PREZ())
            MELREMEX_MODEL = ""
            MELREMEX_MODELDESCR = ""
            If IsUser("MELREMEX") Then
                MELREMEX_MODEL_AND_MODELDESCR()
                If Lang = 1 Then
                    F = MELREMEX_MODELDESCR
                ElseIf (IS_SK() Or IS_SKECM() Or IS_CFF_ECM()) AndAlso MELREMEX_MODELDESCR <> "" Then
                    F = MELREMEX_MODELDESCR
                End If
            ElseIf IsUser("JALRAREL") Then
                JALRAREL_MODEL_AND_MODELDESCR()
                F = JALRAREL_MODELDESCR
                If (IS_MTL() Or IS_MTL_ECM()) And Trim(MTO_EsecuzName()) <> "" Then F = F & ", " & MTO_EsecuzName()
            End If
            XLS_PrintLine0(-1, 1, 1)

            If IsUser("MELREMEX") Then
                PutCell(XlsSiglaCol, MELREMEX_MODEL, -1)
            ElseIf IsUser("JALRAREL") Then
                PutCell(XlsSiglaCol, JALRAREL_MODEL, -1)
            Else
                PutCell(XlsSiglaCol, ModelP_short, -1)
            End If

            GiveModelPrice()
            i = inp(ActualPos).FanType
            Tot_fancoil_price(i) = Tot_fancoil_price(i) + ValToPrint * inp(ActualPos).NumUnit
            Tot_fancoil_Quant(i) = Tot_fancoil_Quant(i) + inp(ActualPos).NumUnit
            PutCell(XlsPriceCol, ValToPrint, 2)
            PutCell(XlsQuantCol, inp(ActualPos).NumUnit, 0)
            PutCell(XlsPartCol, Trim(CodiceMagaz), -1)
            PutTotals()
        End If

        For CodAcc = 1 To GET_Num_Acc()
            PrintAcc = IsAccSelected(CodAcc)
            If IS_NEW_ACC() Then
                AcsryRecNum = CodAcc + 2
            ElseIf IsUser("GARRINIX") Then
                AcsryRecNum = AcsoryRecno(CodAcc)
                PrintAcc = True
            Else
                AcsryRecNum = CodAcc
            End If

            If PrintAcc Then
                ValToPrint = AcsrPrice(CodAcc)
                If Not IS_MTL() AndAlso Not (IS_CCN() Or IS_CCN_ECM()) Then ValToPrint = ValToPrint * FattPrezzo
                ValToPrint = Set_CHANGE(ValToPrint)
                ValToPrint = SetDecimals(ValToPrint)

                GetFileAcsry()
                F = accNam(0)
                XLS_PrintLine0(-1, 1, 1)

                If IsUser("JALRAREL") Then
                    PutCell(XlsPartCol, "-", -1)
                Else
                    PutCell(XlsPartCol, Trim(Get_AccLin("PARTE")), -1)
                End If

                If IS_NEW_ACC() Then
                    a = Get_AccLin_NEW("SIGLA")
                ElseIf IsUser("JALRAREL MELREMEX") Then
                    a = Get_AccLin("SIGLA_USER")
                ElseIf IsUser("QUAVEVEL") Then
                    a = AccLin.SIGLA_USER
                Else
                    a = AccLin.SIGLA
                End If
                If IsUser("RENSALIO OEM") Then
                    a = Trim(a)
                    If Left(a, 2) = "HT" Then Mid(a, 1) = "RS"
                ElseIf IsUser("GARRINIX") Then
                    a = Trim(a)
                    If Left(a, 3) = "HTA" Then a = "SPPC" & Mid(a, 4)
                End If
                PutCell(XlsSiglaCol, a, -1)

                Tot_accessory_price += ValToPrint * Give_Acc_Pieces(CodAcc)
                Tot_accessory_Quant += Give_Acc_Pieces(CodAcc)

                PutCell(XlsPriceCol, ValToPrint, 2)
                PutCell(XlsQuantCol, Give_Acc_Pieces(CodAcc), 0)
                PutTotals()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes F on the next row (RowsDown rows further) in column Col, -1 being the description
    ''' column, in bold when Bold is nonzero. In the .xls the text spans the XlsDescrNumOfCols
    ''' description columns, merged; in the .xlsx the cell gets the bordered text style.
    ''' </summary>
    Private Sub XLS_PrintLine0(ByVal Col As Integer, ByVal RowsDown As Integer, ByVal Bold As Integer)
        If Col < 0 Then Col = XlsDescrCol
        XlsRow += RowsDown
        If Excel_Format = Excel_Formats.xlsx Then
            If Bold <> 0 Then XLSX_Apply_NUMBER_FORMAT(Col, -1)
            XLSX_Document.SetCellValue(XlsRow, Col, F)
        Else
            Dim c As Object = objSheet.Range(objSheet.Cells(XlsRow, Col), objSheet.Cells(XlsRow, Col + XlsDescrNumOfCols - 1))
            If XlsDescrNumOfCols > 1 Then c.Merge
            c.Value = F
            c.Font.Bold = (Bold <> 0)
            c.HorizontalAlignment = -4131
        End If
    End Sub

    ''' <summary>
    ''' The .xls counterpart of XLSX_Apply_NUMBER_FORMAT for one cell: Decimals below 0 is left text,
    ''' 0 an integer, any other value that many decimals ("0.00"); every cell gets a thin border.
    ''' </summary>
    Private Sub Xls_Apply_NUMBER_FORMAT(ByVal Cell As Object, ByVal Decimals As Integer)
        If Decimals < 0 Then
            Cell.NumberFormat = "@"
            Cell.HorizontalAlignment = -4131
        Else
            Cell.NumberFormat = If(Decimals = 0, "0", "0." & New String("0"c, Decimals))
            Cell.HorizontalAlignment = -4152
        End If
        Cell.Borders.Weight = 2
    End Sub

    ''' <summary>
    ''' One row of the summary table under the totals, as XLSX_SummaryRow: three values, each in a
    ''' merged pair of columns from XlsDescrCol. A row of titles (text quantity) is bold.
    ''' </summary>
    Private Sub XlsSummaryRow(ByVal Descr As Object, ByVal Quant As Object, ByVal Price As Object)
        XlsRow += 1
        Dim col As Integer = XlsDescrCol
        For Each v As Object In {Descr, Quant, Price}
            Dim c As Object = objSheet.Range(objSheet.Cells(XlsRow, col), objSheet.Cells(XlsRow, col + 1))
            c.Merge
            If TypeOf v Is Single Then Xls_Apply_NUMBER_FORMAT(c, 2)
            If TypeOf v Is Integer Then Xls_Apply_NUMBER_FORMAT(c, 0)
            c.Value = v
            c.Font.Bold = TypeOf Quant Is String
            c.Borders.Weight = 2
            col += 2
        Next
    End Sub

End Module

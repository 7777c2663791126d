' Fills the results grid from the shared Txts table and writes the same results as text, print,
' PDF or spreadsheet output. The output path is DoPrint: it sets OutType, writes the header and
' operating-data blocks (PRINT_OPT_DATS, which records the function order in fncts), measures
' column widths (Def_Widths_of_Strings_in_Columns, into TextAtCol), then writes the table and the
' optional user footer. The steps share class-level state: the line buffer a, the column buffers
' TextAtCol and Text0AtCol, Fun, fncts, selecteds and the out-of-scope flag. The width pass must
' run before the table pass, because the table pads every cell to Len(TextAtCol).
Imports SpreadsheetLight
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports PdfFileWriter
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.ComponentModel.Design
Imports System.Math
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Permissions

Partial Friend Class CalcGrid

#Region "Variables"
    ''' <summary>
    ''' Set by FillData when any model text is missing or contains "**". PRINT_TABLE_VALUES reads it
    ''' to add out_of_scope_text after the table.
    ''' </summary>
    Dim out_of_scope_of_Eurovent As Boolean
    Dim out_of_scope_text As String = "** Out of the scope of the Eurovent certification"

    ''' <summary>
    ''' One byte per grid row, indexed by grid row (Txts row position in Pos1 minus 1). Zero means
    ''' unticked and any other value means ticked.
    ''' </summary>
    Private selecteds() As Byte
    ''' <summary>
    ''' Slots 1 and 2 hold the function codes (1 or 2) of the first and second table blocks, in
    ''' print order. Slot 0 is not used here.
    ''' </summary>
    Dim fncts(0 To 2) As Integer

    Dim fldLen As Short
    ''' <summary>
    ''' Shared scratch value, used both as a loop counter and as the InStr position of the first
    ''' space in a title.
    ''' </summary>
    Private j As Short
    Private QFun As Short

    ''' <summary>
    ''' XlsRow is only read here. The table pass stores the row before its first line and the row
    ''' after its last, which bracket the table.
    ''' </summary>
    Dim XlsRow As Short
    Dim XlsFirstRowTable As Short
    Dim XlsLastRow As Short

    ''' <summary>
    ''' Set when the PDF2 table is closed to start the second function block.
    ''' </summary>
    Private Table_Closed As Boolean

    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents LblChecked As System.Windows.Forms.Label
    Friend WithEvents LblUnchecked As System.Windows.Forms.Label
#End Region


#Region "SUBs"

    ''' <summary>
    ''' Copies Txts into the grid. Txts row 0 becomes the column headers, and data row IDX0
    ''' (1..NumOfRows) goes to grid row IDX0-1, taken from Txts row Pos1(IDX0). Also resets the
    ''' out-of-scope flag and shows its note in the status strip.
    ''' </summary>
    Private Sub FillData()

        Dim RowValues(PUBLIC_DEFS.LastTxts) As Object
        Dim tdr As DataGridViewRow
        Dim IDX0, k As Short
        Dim idx As Integer
        Dim idxRow As Short

        Dim CreatingRows As List(Of DataGridViewRow) = Nothing
        Dim AddNewRows As Boolean = False
        ' New rows are collected and added with a single AddRange, in place of the fewer rows an
        ' earlier fill left; when the grid already has enough rows, they are overwritten in place.
        If PUBLIC_DEFS.NumOfRows > grd.Rows.Count Then
            grd.Rows.Clear()
            CreatingRows = New List(Of DataGridViewRow)
            AddNewRows = True
        End If

        ' Gives the same order as PRINT_OPT_DATS: QFun 3 and 5 give (2,1), 4 and 6 give (1,2), 1
        ' gives 1 alone and 2 gives 2 alone. With one function, slot 2 keeps whatever value it had
        ' before.
        QFun = inp(ActualPos).QualiFun
        If (QFun = 1) Then
            fncts(1) = 1
        End If
        If (QFun = 2) Then
            fncts(1) = 2
        End If
        If (QFun = 3) Then
            fncts(1) = 2
            fncts(2) = 1
        End If
        If (QFun = 4) Then
            fncts(1) = 1
            fncts(2) = 2
        End If
        If (QFun = 5) Then
            fncts(1) = 2
            fncts(2) = 1
        End If
        If (QFun = 6) Then
            fncts(1) = 1
            fncts(2) = 2
        End If

        Try
            out_of_scope_of_Eurovent = False
            For IDX0 = 0 To PUBLIC_DEFS.NumOfRows
                ' Pos1 maps display order to the Txts row. For example, Pos1(3)=7 puts Txts row 7
                ' in grid row 2.
                idxRow = Pos1(IDX0)
                ' The scope test indexes by IDX0, not idxRow, so the title row 0 is tested too.
                If (IsNothing(Txts(CCols.Modello, IDX0))) Then
                    out_of_scope_of_Eurovent = True
                ElseIf (Txts(CCols.Modello, IDX0).Contains("**")) Then
                    out_of_scope_of_Eurovent = True
                End If

                a = ""
                If (IDX0 = 0) Then  'Titles
                    For k = 0 To LastTxts
                        a = Txts(k, IDX0)
                        grd.Columns(k).HeaderText = a
                    Next k
                Else 'IDX0  0 = Titles
                    idx = IDX0 - 1

                    ' A row still at 0 is ticked and marked 1. A row already ticked keeps the
                    ' Selection value left in RowValues from the previous row; the second pass
                    ' below sets the final image.
                    If AllowSelectionOfRows Then
                        If (selecteds(idx) = 0) Then
                            selecteds(idx) = 1
                            RowValues(CCols.Selection) = LblChecked.Image
                        End If
                    Else
                        RowValues(CCols.Selection) = " "
                    End If

                    For k = 1 To LastTxts
                        RowValues(k) = Txts(k, idxRow)
                    Next k

                    ' With 10 rows needed and 10 in the grid, SetValues rewrites them. With 12
                    ' needed, the grid was cleared and 12 new rows go into CreatingRows.
                    If (AddNewRows) Then
                        tdr = New DataGridViewRow()
                        CreatingRows.Add(tdr)
                        tdr.CreateCells(grd, RowValues)

                    Else
                        grd.Rows(idx).SetValues(RowValues)
                    End If

                End If  'IF idx = 0 Then  'Titles

            Next IDX0
            If (AddNewRows = True) Then grd.Rows.AddRange(CreatingRows.ToArray())

            ' Sets each tick image from selecteds, but only when the selection column has a
            ' nonzero width.
            For IDX0 = 1 To PUBLIC_DEFS.NumOfRows
                idx = IDX0 - 1
                k = selecteds(idx)
                If Col_Wid(CCols.Selection) Then
                    If k = 0 Then
                        grd.Rows(idx).Cells(CCols.Selection).Value = LblUnchecked.Image
                    Else
                        grd.Rows(idx).Cells(CCols.Selection).Value = LblChecked.Image
                    End If
                End If
            Next IDX0

            ' ENABLE EXPORT W/ EUROVENT ? INFO IN STATUS STRIP
            If (OutType <> OUT_TYPE.PDF2) Then
                If out_of_scope_of_Eurovent Then ToolStripStatusLabel1.Text = out_of_scope_text
            End If

        Catch eee As Exception
            ' Any failure sets error code 54 and shows the message for 30000.
            FANCOIL_SELECTION_ERROR_CODE = 54
            DoMsgBox(eee.Message + vbCr + eee.ToString, 30000)
        End Try


    End Sub

    Private Sub SetPseudoColWidths()
        ' Listino gets width 0 so it drops out of the export, and motorW is forced wide enough to
        ' be printed. The exports never print the tick column 0, whose width the ticks still need.
        Col_Wid(CCols.motorW) = 50
        Col_Wid(CCols.Listino) = 0
        ' The num column is also hidden for two users picked by IsUser; for the first only when
        ' ResaMax is -2.
        If IsUser("SYTANIX") And inp(ActualPos).ResaMax = -2 Then
            Col_Wid(CCols.num) = 0
        End If
        If IsUser("QUAVEVEL") Then
            Col_Wid(CCols.num) = 0
        End If
    End Sub

    Private Sub CmdExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A nonzero CLICKSTOP makes the click do nothing.
        If CLICKSTOP <> 0 Then Return
        DO_EXCEL_XLSX()
        Call EnableExports()
    End Sub

    ''' <summary>
    ''' Asks for an output file and stores it in ProjArchiv. Parm.PressedKey = 10 tells the caller
    ''' that no usable file was chosen.
    ''' </summary>
    Private Sub SelectExportFile(ByVal filter As String)
        With SaveFileDialog1
            .OverwritePrompt = True
            .CreatePrompt = False
            ' If the archive folder from the settings exists, read/write access is demanded for
            ' it. A failed demand only shows its message, and the folder is still used as the
            ' start directory.
            Dim PathName As String = My_Settings.PercorsoArchiviazioneProgetti
            If Dir(PathName, FileAttribute.Directory) <> "" Then
                Dim FileIOPermission As FileIOPermission = New FileIOPermission(FileIOPermissionAccess.PathDiscovery, PathName)
                FileIOPermission.AddPathList(FileIOPermissionAccess.Write Or FileIOPermissionAccess.Read, PathName)
                On Error Resume Next
                FileIOPermission.Demand()
                If Err.Number <> 0 Then _
                    MsgBox(Err.Description)
                .InitialDirectory = PathName & "\"
            End If
            .Filter = filter
            .RestoreDirectory = True
            On Error Resume Next
            ' Cancelling sets PressedKey 10, returns and writes nothing.
            If (.ShowDialog() <> DialogResult.OK) Then
                Parm.PressedKey = 10
                MsgBox("NOT SAVED!")
                Exit Sub
            End If
            ProjArchiv = .FileName
            ' For OutType PDF2 only the file name is needed, so OpenArchDat is not called.
            If (OutType = OUT_TYPE.PDF2) Then Exit Sub
            OpenArchDat()
            ' A file that cannot be opened is reported and counts as not chosen.
            If Err.Number <> 0 Then
                Parm.PressedKey = 10
                MsgBox(Err.Description)
            End If
        End With
    End Sub

    Private Sub CmdExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        If (CLICKSTOP = 0) Then

            ' Widths are fixed before export, because Def_Widths_of_Strings_in_Columns drops
            ' columns narrower than 2.
            SetPseudoColWidths()
            DisableExports()

            File_Is_for_Save_TEXTS = True
            File_Is_for_Save_PDF = 0
            OutType = OUT_TYPE.FILE
            Call SelectExportFile("(*.txt)|*.txt")
            ' PressedKey 10 from SelectExportFile becomes 4, and DoPrint is skipped. Otherwise the
            ' text output goes to the chosen file and file number 1 is closed.
            If Parm.PressedKey = 10 Then  'not selected
                Parm.PressedKey = 4
            Else
                DoPrint(OUT_TYPE.FILE)
                FileClose(1)
            End If

            Call EnableExports()

        End If

    End Sub

    ''' <summary>
    ''' Sets TextAtCol(c) to blanks one wider than the longest text in printed column c. The title
    ''' counts as two lines, split at its first space. Example: title "Air flow" with values "540"
    ''' and "1200" gives parts 3 and 4 and values 3 and 4, so fldLen is 4 and the buffer is 5
    ''' spaces. Only the first space splits, so "flow m3/h" after it counts whole.
    ''' </summary>
    Private Sub Def_Widths_of_Strings_in_Columns()
        Dim ic1, ir1 As Short
        For ic1 = 1 To LastTxtsPrint
            fldLen = 0
            For ir1 = 0 To PUBLIC_DEFS.NumOfRows
                a = Trim(Txts(ic1, ir1))
                ' A column with Col_Wid below 2 measures as empty. Its width ends at 0, and its
                ' buffer becomes "" so it does not print.
                If Col_Wid(ic1) < 2 Then a = ""
                If ir1 = 0 Then 'IF TITLE
                    j = InStr(a, " ")
                    If j > 0 Then
                        If j - 1 > fldLen Then fldLen = j - 1
                        a = Mid(a, j + 1)
                    End If
                End If
                If Len(a) > fldLen Then fldLen = Len(a)
            Next
            TextAtCol(ic1) = Space(fldLen + 1)
            If fldLen = 0 Then TextAtCol(ic1) = ""
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Writes the position line and the fan, execution and coil lines, then one operating-data
    ''' block per function. The layout depends on the user, the fan series and the page orientation.
    ''' </summary>
    Private Sub PRINT_OPT_DATS()

        'FILE DI STAMPA: TXD_FILE
        '-------------------------------
        'INTESTAZIONE 
        a = Trim(inp(ActualPos).Posiz)
        PrintOneLin0()
        a = ""
        PrintOneLin0()

        If IsUser("MELREMEX") Then

            a = Trim(SelectedFanTypeName)
            PrintOneLin0()

            a = SelectedMotorTypeName
            PrintOneLin0()

            If IS_CCN() Or IS_CCN_ECM() Or IS_CRC() Or IS_CRC_ECM() Then
                a = Trim(SelectedEsecuzName)
                PrintOneLin0()
            ElseIf (IS_CRSO() Or IS_CRS_ECM() Or IS_CRSL() Or IS_CRSL_ECM()) Then
                a = Trim(SelectedEsecuzName)
                PrintOneLin0()
            ElseIf (FanType = srs.SK Or FanType = srs.SKECM Or FanType = 22) Then
                If FanType <> srs.SKECM Then
                    a = Trim(SelectedEsecuzName)
                    PrintOneLin0()
                End If
                a = Trim(Selected_NumOfCoils_Name)
                PrintOneLin0()
            End If

            ' The noise limit line appears only when a noise value was given (dBa_Dat > 0).
            If inp(ActualPos).dBa_Dat > 0 Then
                a = "MAX NR: " & inp(ActualPos).dBA
                PrintOneLin0()
            End If

        ElseIf (IsUser("FAIR") And (FanType = srs.CVP Or FanType = srs.CVP_ECM)) Then

            a = Trim(SelectedFanTypeName)
            PrintOneLin0()

            a = Trim(SelectedEsecuzName) & "  --  " & Trim(Selected_NumOfCoils_Name)
            PrintOneLin0()

        ElseIf (ATLAS_PROGRAM_VERSION) Then

            a = Trim(SelectedFanTypeName)
            PrintOneLin0()
            a = Trim(SelectedEsecuzName)
            PrintOneLin0()

        Else

            If (ORIEN_LANDSCAPE.Checked) Then
                ' In landscape, fan types CVP and CVP_ECM put type and coil count on one line
                ' without the execution name.
                If (FanType = srs.CVP) Or (FanType = srs.CVP_ECM) Then
                    a = Trim(SelectedFanTypeName) & "   --   " & Trim(Selected_NumOfCoils_Name)
                Else
                    a = Trim(SelectedFanTypeName)
                    PrintOneLin0()
                    a = Trim(SelectedEsecuzName) & "  --  " & Trim(Selected_NumOfCoils_Name)
                End If
                PrintOneLin0()
            Else

                a = Trim(SelectedFanTypeName)
                PrintOneLin0()
                If Not (FanType = srs.CVP Or FanType = srs.CVP_ECM) Then
                    a = Trim(SelectedEsecuzName)
                    PrintOneLin0()
                End If
                a = Trim(Selected_NumOfCoils_Name)
                PrintOneLin0()

            End If
        End If

        a = "" : PrintOneLin0()

        'funz. txt
        'stampa calibrato

        QFun = inp(ActualPos).QualiFun

        ' Fun must be set before each PrtOpDat call, which picks its variables and heading from
        ' it. The order written here is the one stored in fncts for the table titles.
        If QFun = 1 Then
            Fun = 1
            PrtOpDat()
            fncts(1) = Fun
        End If

        If QFun = 2 Then
            Fun = 2
            PrtOpDat()
            fncts(1) = Fun
        End If

        If QFun = 3 Then
            Fun = 2
            PrtOpDat()
            fncts(1) = Fun

            Fun = 1
            PrtOpDat()
            fncts(2) = Fun
        End If

        If QFun = 4 Then
            Fun = 1
            PrtOpDat()
            fncts(1) = Fun

            Fun = 2
            PrtOpDat()
            fncts(2) = Fun
        End If

        If QFun = 5 Then
            Fun = 2
            PrtOpDat()
            fncts(1) = Fun

            Fun = 1
            PrtOpDat()
            fncts(2) = Fun
        End If

        If QFun = 6 Then
            Fun = 1
            PrtOpDat()
            fncts(1) = Fun

            Fun = 2
            PrtOpDat()
            fncts(2) = Fun
        End If

    End Sub

    ''' <summary>
    ''' Writes the title rows, then the data rows. When a second function block exists, its titles
    ''' are repeated before its first printed row.
    ''' </summary>
    Private Sub PRINT_TABLE_VALUES()
        Dim idx As Integer
        Dim y2minFound As Integer

        ' XlsRow is read here and at the end, so XlsFirstRowTable..XlsLastRow span the table rows.
        XlsFirstRowTable = XlsRow + 1
        y2minFound = PUBLIC_DEFS.y2min

        ' With selection on, the second block starts at the first ticked row in y2min..y2max. If
        ' none is ticked, or y2min is 0, y2minFound stays 0. Row 0 is then handled as the title,
        ' so no second title block appears.
        If AllowSelectionOfRows Then
            y2minFound = 0
            If PUBLIC_DEFS.y2min > 0 Then
                For r = PUBLIC_DEFS.y2min To PUBLIC_DEFS.y2max
                    ' Array.IndexOf(Pos1, r) - 1 turns a Txts row into its grid row, which indexes
                    ' selecteds, as FillData lays them out.
                    If selecteds(Array.IndexOf(Pos1, CInt(r)) - 1) > 0 Then
                        y2minFound = r
                        Exit For
                    End If
                Next r
            End If
        End If

        Try
            For r = 0 To PUBLIC_DEFS.NumOfRows
                If (OutType = OUT_TYPE.WORD) Then
                    Update_PROGRESS_OF_CALC(r & " / " & PUBLIC_DEFS.NumOfRows)
                End If
                ' Keeps the form responsive during long outputs; OutType WORD also reports
                ' progress per row.
                System.Windows.Forms.Application.DoEvents()

                If AllowSelectionOfRows Then
                    ' Prints the title row, rows before ymin and rows between ymax and y2min
                    ' whatever their tick. Every other row prints only if ticked.
                    If r < 1 OrElse r < ymin OrElse (r > ymax And r < y2min) OrElse selecteds(Array.IndexOf(Pos1, CInt(r)) - 1) > 0 Then
                    Else
                        Continue For
                    End If
                End If

                For j = 1 To LastTxtsPrint : Text0AtCol(j) = Txts(j, (r)) : Next j
                'condizioni funzionamento SOLO su RIGA 1
                If r = 0 Then
                    ' Each title splits at its first space. The first word is padded to the column
                    ' width, left-aligned in column 1 and right-aligned elsewhere, and the rest
                    ' waits in Text0AtCol for the second title line.
                    For i = 1 To LastTxtsPrint
                        'partial
                        j = InStr(Text0AtCol(i), " ")
                        If j > 0 Then
                            a = Strings.Left(Text0AtCol(i), j - 1)
                            If i = 1 Then
                                TextAtCol(i) = LSet(a, Len(TextAtCol(i)))
                            Else
                                TextAtCol(i) = RSet(a, Len(TextAtCol(i)))
                            End If
                            Text0AtCol(i) = Mid(Text0AtCol(i), j + 1)
                        Else
                            TextAtCol(i) = AlignText0AtCol(i)
                            Text0AtCol(i) = ""
                        End If
                    Next i
                    ''fun. txt
                    a = FunzNam(fncts(1))


                    j = Len(TextAtCol(CCols.Modello))
                    ' For OutType FILE and PRINT_NEW the name is written into blanks of the column
                    ' width. Mid assignment never lengthens a string, so a longer name is cut: width
                    ' 8 and a 12-character name keep the first 8 characters. Other outputs take the
                    ' whole name.
                    If OutType = OUT_TYPE.FILE Or OutType = OUT_TYPE.PRINT_NEW Then
                        TextAtCol(CCols.Modello) = Space(j)
                        Mid(TextAtCol(CCols.Modello), 1) = a
                    Else
                        TextAtCol(CCols.Modello) = a
                    End If

                    Fun = fncts(1)
                    ' Capitalises the first letter of the function name in the model column.
                    Mid(TextAtCol(CCols.Modello), 1, 1) = UCase(Strings.Left(TextAtCol(CCols.Modello), 1))
                    'PRINT NO-SELECTION ON TITLE ROWS
                    PrintOneLin(0, True)

                    TextAtCol(CCols.Modello) = Space(j)
                    For i = 1 To LastTxtsPrint
                        TextAtCol(i) = AlignText0AtCol(i)
                    Next i

                    PrintOneLin(0, True)

                ElseIf r = y2minFound Then
                    ' PDF2 closes the current table and starts a new one, so the second block has
                    ' its own table.
                    If (OutType = OUT_TYPE.PDF2) Then
                        Table_Closed = True
                        PDF2_Table.Close()
                        PDF2_START_TABLE()
                    End If
                    idx = 0
                    ' Repeats the title split using Txts row 0, then labels the block with the
                    ' second function, fncts(2).
                    For j = 1 To LastTxtsPrint : Text0AtCol(j) = Txts(j, idx) : Next j
                    For i = 1 To LastTxtsPrint
                        'partial
                        j = InStr(Text0AtCol(i), " ")
                        If j > 0 Then
                            a = Strings.Left(Text0AtCol(i), j - 1)
                            If i = 1 Then
                                TextAtCol(i) = LSet(a, Len(TextAtCol(i)))
                            Else
                                TextAtCol(i) = RSet(a, Len(TextAtCol(i)))
                            End If

                            Text0AtCol(i) = Mid(Text0AtCol(i), j + 1)
                        Else
                            TextAtCol(i) = AlignText0AtCol(i)
                            Text0AtCol(i) = ""
                        End If
                    Next i
                    ''fun. txt
                    a = FunzNam(fncts(2))

                    j = Len(TextAtCol(CCols.Modello))
                    If OutType = OUT_TYPE.FILE Or OutType = OUT_TYPE.PRINT_NEW Then
                        TextAtCol(CCols.Modello) = Space(j)
                        Mid(TextAtCol(CCols.Modello), 1) = a
                    Else
                        TextAtCol(CCols.Modello) = a
                    End If

                    Fun = fncts(2)
                    Mid(TextAtCol(CCols.Modello), 1, 1) = UCase(Strings.Left(TextAtCol(CCols.Modello), 1))
                    'PRINT NO-SELECTION ON TITLE ROWS
                    PrintOneLin(0, True)

                    TextAtCol(CCols.Modello) = Space(j)
                    For i = 1 To LastTxtsPrint
                        TextAtCol(i) = AlignText0AtCol(i)
                    Next i
                    PrintOneLin(0, True)
                    ' After the second title block, the row that triggered it is printed as data.
                    For j = 1 To LastTxtsPrint : Text0AtCol(j) = Txts(j, r) : Next j
                    For i = 1 To LastTxtsPrint
                        TextAtCol(i) = AlignText0AtCol(i)
                    Next i
                    PrintOneLin(0, False)
                Else
                    For i = 1 To LastTxtsPrint
                        TextAtCol(i) = AlignText0AtCol(i)
                    Next i
                    PrintOneLin(0, False)
                End If

            Next r

            ' The out-of-scope note follows the table in every output except OutType PDF2.
            If (OutType <> OUT_TYPE.PDF2) AndAlso out_of_scope_of_Eurovent Then
                a = out_of_scope_text
                PrintOneLin0()
            End If
        Catch ex As Exception
            FANCOIL_SELECTION_ERROR_CODE = 54
            DoMsgBox(ex.Message + vbCr + ex.ToString, 30000)
        End Try
        ' After the loop, XlsRow marks the end of the table.
        XlsLastRow = XlsRow
    End Sub

    ''' <summary>
    ''' OutputType is copied to OutType, which every printing step reads. The order below matters:
    ''' the option data sets fncts, and the width pass sets TextAtCol, before the table pass uses
    ''' both.
    ''' </summary>
    Private Sub DoPrint(ByRef OutputType As Short)
        Dim Indent As String
        OutType = OutputType

        'FILE DI STAMPA: TXD_FILE
        '-------------------------------
        a = "" : PrintOneLin0()

        PRINT_OPT_DATS()
        Def_Widths_of_Strings_in_Columns()
        PRINT_TABLE_VALUES()

        ' STAMPA PIE PAGINA

        If My_Settings.PrintUserData Then
            a = "" : PrintOneLin0()

            FrameParm(97)
            Indent = "     "
            a = Indent & FramLin()
            PrintOneLin0()

            a = Indent
            PrintOneLin0()

            a = Indent & My_Settings.Nome
            PrintOneLin0()

            a = Indent & My_Settings.Cognome
            PrintOneLin0()

            a = Indent & My_Settings.Societa
            PrintOneLin0()

            a = Indent & My_Settings.Indirizzo
            PrintOneLin0()

            a = Indent & My_Settings.CAP & " " & My_Settings.Citta & " (" & My_Settings.Provincia & ")"
            PrintOneLin0()

            a = Indent & My_Settings.Stato
            PrintOneLin0()

            a = Indent & "Tel. " & My_Settings.Telefono & " - Fax " & My_Settings.Fax
            PrintOneLin0()

            a = Indent & "e-mail: " & My_Settings.Email
            PrintOneLin0()
        End If

        'STAMPA NOTE A PIE PAGINA
        PRINT_FOOT_NOTE()

    End Sub

    ''' <summary>
    ''' Writes one operating-data block for the function in Fun. Fun 1 loads one variable set with
    ''' SetRiscVar, and any other value loads SetRaffVar. Then it writes the heading, speed,
    ''' pressure, inlet conditions and fluid lines.
    ''' </summary>
    Private Sub PrtOpDat()
        'stampa selezione variabili in campo
        Dim SpeedRangeIdx As Short

        If Fun = 1 Then
            SetRiscVar()
        Else
            SetRaffVar()
        End If

        'stampa scrittura: calibrato
        FrameParm(6)
        a = FramLin() & " " & FunzNam(Fun)

        PrintOneLin0()

        ' Only the speed line is marked bold for spreadsheet output.
        XLS_Bold = True
        SpeedRangeIdx = inp(ActualPos).speed
        ' In volts-from-performance mode the speed text is " -- ", and the line is skipped further
        ' down.
        If (Selected_Speed_Range = InpPosSpeed_VOLTS_From_Performance) Then
            a = " -- "
        Else
            a = Speed_Range_Names_in_input(SpeedRangeIdx)
        End If
        PDF2_USE_TABS = True
        ' For fan type CRS_ECM with ResaMax other than 0 and -2 and a single fixed speed, the
        ' voltage name is appended.
        If FanType = srs.CRS_ECM AndAlso (inp(ActualPos).ResaMax <> 0 AndAlso inp(ActualPos).ResaMax <> -2) AndAlso
                (SpeedRangeIdx <> Speed_Functions.InpPosSpeed_3Standard AndAlso SpeedRangeIdx <> Speed_Functions.InpPosSpeed_ALL AndAlso SpeedRangeIdx <> Speed_Functions.InpPosSpeed_m3h AndAlso SpeedRangeIdx <> Speed_Functions.InpPosSpeed_1_TO_10V AndAlso Not (SpeedRangeIdx >= Speed_Functions.InpPosSpeed_1_OF_10V And Speed_Functions.InpPosSpeed_1_OF_10V > 0)) Then
            ' mdIdx is set to FirstMd before the speed lookup.
            mdIdx = FirstMd
            a = a & " (" & VelocNam_CRS_ECM_19(ActualSpeed_From_ActualSpeedIdx(FanType, SpeedRangeIdx)) & "olt)"
        End If
        a = FramLin() & ": " & a
        If (Selected_Speed_Range <> InpPosSpeed_VOLTS_From_Performance) Then
            PrintOneLin0()
        End If
        XLS_Bold = False

        a = FramLin()
        ' The pressure line appears only when ExtPressIdx > 0. A text-box entry is printed as
        ' typed, so 30 prints 30; otherwise the value comes from the fan type's ExtPress table at
        ' that index.
        If ExtPressIdx > 0 Then
            Dim ExtPressValue As Single
            If (EXT_PRESS_BY_TEXT_BOX()) Then
                ExtPressValue = ExtPressIdx
            Else
                ExtPressValue = FC(FanType).ExtPress(ExtPressIdx)
            End If
            a = USING_(a, ExtPressValue)
            PrintOneLin0()
        End If


        'INPUT RICHIESTO
        a = FramLin()
        a = USING_(a, TS)
        PrintOneLin0()

        ' FramLin is called before each of these tests, so it runs whether or not the line prints.
        ' Humidity and the second temperature print only for Fun 2 with the matching air setting.
        a = FramLin()
        If (Fun = 2) And IsAirRh Then
            a = USING_(a, inp(ActualPos).UR1)
            PrintOneLin0()
        End If
        a = FramLin()
        If (Fun = 2) And IsAirTh Then
            a = USING_(a, inp(ActualPos).TH)
            PrintOneLin0()
        End If

        a = FramLin()
        a = USING_(a, PUBLIC_DEFS.TE)
        PrintOneLin0()
        a = FramLin()
        ' A glycol mix prints its name. Without one, only one user picked by IsUser gets a fixed
        ' water line.
        If GlycolConcIdx > 0 Then
            a = Glycol_Names(GlycolConcIdx)
            PrintOneLin0()
        ElseIf IsUser("CARRIER") Then
            a = "Fluid type:  water"
            PrintOneLin0()
        End If

        a = ""
        PrintOneLin0()
        ' Tab layout for PDF2 applies only inside this block and is switched off after its closing
        ' blank line.
        PDF2_USE_TABS = False
    End Sub

End Class

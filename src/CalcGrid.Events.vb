' Event code of the CalcGrid form. It moves the yellow selection bar over a grid of calculated
' units, toggles row check marks, sorts by a clicked column header and writes report lines to the
' chosen output type. The grid index is GRow - 1 and Pos1 gives the unit shown at each row.
' Handlers share GRow (the selected 1-based row) and pRow (the row last painted), and they use
' CLICKSTOP as a busy flag: a handler that finds it nonzero does nothing. A header click runs
' DO_SORT, HideSel, FillData and ShowSel in that order, and closing the form stores the selected
' unit unless the form is closing through Exit.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Imports System.Drawing
Imports PELNEDOR.Utils
Imports PELNEDOR.CalcGrid_Util

Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms


Partial Friend Class CalcGrid

#Region "Windows Form Designer generated code "
	Public WithEvents CmdExcel As System.Windows.Forms.Button
	''' <summary>
	''' ReadDocument names this document before it collects the text for the page printer.
	''' </summary>
	Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Public WithEvents Cmd_PDF As System.Windows.Forms.Button
    Public WithEvents CMD_PDF_VIEW As System.Windows.Forms.Button

    Public WithEvents Cmd_WORD_EXPORT_INVISIB As System.Windows.Forms.Button
    Public WithEvents Cmd_WORD_EXPORT_VISIB As System.Windows.Forms.Button
    Friend WithEvents LblSort As System.Windows.Forms.Label
#End Region

    ''' <summary>
    ''' Each line that PrintOneLin0 writes while OutType is LABEL is added to the text of this
    ''' label, ending in vbCr.
    ''' </summary>
    Private LABEL_OF_DIAGRAMS As System.Windows.Forms.Label
    ''' <summary>
    ''' These are the two values of direction and grd_SortOrder. DO_SORT reverses its ascending
    ''' result when direction equals des.
    ''' </summary>
    Dim des As Short = -1, asc As Short = 1

    ''' <summary>
    ''' The print and PDF buttons set this just before PDF_Cmd_OnClick runs: PRINT, SAVE or
    ''' SAVE_AND_VIEW.
    ''' </summary>
    Dim PDFVIEW As Utils.PDF_VIEW
    ''' <summary>
    ''' The two Word buttons set this just before they call DOCX_EXPORT_ON_Click, so both buttons
    ''' run the same export and differ only in this flag.
    ''' </summary>
    Dim EXPORT_VISIB As Boolean

    ''' <summary>
    ''' PRINT_NEW lines are added here one at a time. ReadDocument empties it first and copies the
    ''' result to stringToPrint.
    ''' </summary>
    Dim documentContents As String
    Dim stringToPrint As String


    ''' <summary>
    ''' These fields are Shared, so every CalcGrid instance reads and writes the same sort state.
    ''' GiveFieldType sets FieldType, and the header click, DO_SORT and the header painting read it.
    ''' </summary>
    Private Shared direction As Integer
    Private Shared nCol As Integer
    Private Shared FieldType As Integer

    ''' <summary>
    ''' The first three branches write through their own writers. The others join the column texts
    ''' 1..LastTxtsPrint into the field a. FILE writes that line to file number 1, PRINT_NEW appends
    ''' it to documentContents, and any other type builds it but outputs nothing.
    ''' </summary>
    Private Sub PrintOneLin(Optional ByVal Print_Accessory As Short = 0, Optional ByVal Is_Header As Boolean = False)
        If OutType = OUT_TYPE.PDF2 Then
            PDF2_PrintOneLin(Is_Header)
            Exit Sub
        End If
        If OutType = OUT_TYPE.WORD Then
            WORD_PrintOneLin(Print_Accessory)
            Exit Sub
        End If
        If OutType = OUT_TYPE.DOCX Then
            DOCX_PrintOneLin(Is_Header)
            Exit Sub
        End If
        ' a is emptied before the join, so no text is left over from the previous line. If
        ' LastTxtsPrint is below 1 the loop does not run and an empty line is written.
        a = ""
        For i = 1 To LastTxtsPrint
            a = a & CalcGrid_Util.TextAtCol(i)
        Next
        ' PrintLine writes to file number 1, so the caller must have opened that file before it
        ' sets OutType to FILE.
        If OutType = OUT_TYPE.FILE Then
            PrintLine(1, a)
            Exit Sub
        End If
        If OutType = OUT_TYPE.PRINT_NEW Then
            documentContents = documentContents & a & vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' This prints the field a as the caller left it. EXCEL_xlsx writes it across the sheet
    ''' columns 2 to 16.
    ''' </summary>
    Private Sub PrintOneLin0()
        If OutType = OUT_TYPE.EXCEL_xlsx Then
            XLSX_PrintLine0(2, 16)
            Exit Sub
        End If
        If OutType = OUT_TYPE.FILE Then
            PrintLine(1, a)
            Exit Sub
        End If
        If OutType = OUT_TYPE.PRINT_NEW Then
            documentContents = documentContents & a & vbCrLf
            Exit Sub
        End If
        If OutType = OUT_TYPE.PDF2 Then
            PDF2_Print_TEXT(a)
            Exit Sub
        End If
        If OutType = OUT_TYPE.WORD Then
            WORD_Print_TEXT(a)
            Exit Sub
        End If
        If OutType = OUT_TYPE.DOCX Then
            DOCX_Print_TEXT(a)
            Exit Sub
        End If
        ' In LABEL mode, runs of spaces are collapsed. Each Replace halves a run, so 8 spaces
        ' become 4, then 2, then 1, and the ten passes reduce any run of up to 1024 spaces to a
        ' single one.
        If OutType = OUT_TYPE.LABEL Then
            Dim k As Short
            For k = 1 To 10
                If a.Contains("  ") Then
                    a = a.Replace("  ", " ")
                End If
            Next
            ' Only the first colon is used: "Speed :   1200" becomes "Speed: 1200", with both
            ' sides trimmed.
            If a.Contains(":") Then
                Dim colonPos As Integer = a.IndexOf(":")
                Dim leftPart As String = Trim(a.Substring(0, colonPos))
                Dim rightPart As String = Trim(a.Substring(colonPos + 1))
                a = leftPart & ": " & rightPart
            End If
            LABEL_OF_DIAGRAMS.Text = LABEL_OF_DIAGRAMS.Text & a & vbCr
        End If
    End Sub

    ''' <summary>
    ''' Pads the Text0AtCol text to the length of the TextAtCol text of the same column, so the two
    ''' line up. Modello gets a leading space and is left-aligned, and every other column is
    ''' right-aligned. For example "12" against an 8-character text gives six spaces then "12". LSet
    ''' and RSet cut a longer text down to that length.
    ''' </summary>
    Private Function AlignText0AtCol(ByVal Col As Integer) As Object
        Dim aligned As Object
        If Col = CalcGrid_Util.CCols.Modello Then
            aligned = LSet(" " & CalcGrid_Util.Text0AtCol(Col), Len(CalcGrid_Util.TextAtCol(Col)))
        Else
            aligned = RSet(CalcGrid_Util.Text0AtCol(Col), Len(CalcGrid_Util.TextAtCol(Col)))
        End If
        Return aligned
    End Function

    Private Sub Me_KeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs)
        Dim keyCode As Short = eventArgs.KeyCode
        ' Enter closes the form only when all three tests pass. Otherwise it is marked handled and
        ' has no effect.
        If keyCode = Keys.Enter Then
            eventArgs.Handled = True
            If Not Utils.IsUser("DRAVIRIA TALTAVIO ZENROBEX WELNOTIA CARRIER RENSALIO ZENVORO CYBETEC SYTANIX MTA") AndAlso Not PUBLIC_DEFS.ATLAS_PROGRAM_VERSION AndAlso Speed_Functions.Selected_Speed_Range <> Speed_Functions.InpPosSpeed_VOLTS_From_Performance Then
                ' ClosingBy and PressedKey record how the form closed. CalcGrid_FormClosing reads
                ' PressedKey.
                ClosingBy = 4
                PUBLIC_DEFS.Parm.PressedKey = 4
                Close()
                Exit Sub
            End If
        ElseIf keyCode = Keys.Escape Then
            ' PressedKey 10 makes CalcGrid_FormClosing skip SaveSelection, but the selected unit
            ' and model name are still stored.
            eventArgs.Handled = True
            ClosingBy = 10
            PUBLIC_DEFS.Parm.PressedKey = 10
            Close()
            Exit Sub
        ElseIf keyCode = Keys.Down Or (keyCode = Keys.Tab And Not eventArgs.Shift) Then
            eventArgs.Handled = True
            Dim lastRow, stepRows As Integer
            If ByCouples Then
                lastRow = PUBLIC_DEFS.NumOfRows - 2
                stepRows = 2
            Else
                lastRow = PUBLIC_DEFS.ymax
                stepRows = 1
            End If
            If GRow < lastRow Then
                GRow = GRow + stepRows
                ShowSel()
                Exit Sub
            End If
            GRow = PUBLIC_DEFS.ymin
            ShowSel()
            Exit Sub
        ElseIf keyCode = Keys.Up Or (keyCode = Keys.Tab And eventArgs.Shift) Then
            eventArgs.Handled = True
            Dim firstRow, lastRow, stepRows As Integer
            If ByCouples Then
                firstRow = 2
                lastRow = PUBLIC_DEFS.NumOfRows - 1
                stepRows = 2
            Else
                firstRow = PUBLIC_DEFS.ymin
                lastRow = PUBLIC_DEFS.ymax
                stepRows = 1
            End If
            If GRow > firstRow Then
                GRow = GRow - stepRows
                ShowSel()
                Exit Sub
            End If
            GRow = lastRow
            ShowSel()
            Exit Sub
        ElseIf keyCode = Keys.Space AndAlso grd.CurrentCell.ColumnIndex = CalcGrid_Util.CCols.Selection Then
            OnChkBoxClick(grd.CurrentCell.RowIndex)
        End If
    End Sub

    Private Sub CalcGrid_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Strings.Asc(eventArgs.KeyChar)
        ' The Tab character (code 9) is turned into 0 and marked handled, so it never reaches the
        ' grid as typed text. All other characters pass through unchanged.
        If KeyAscii = 9 Then
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Hands Tab and Shift+Tab in the grid to Me_KeyDown before the grid's own Tab navigation
    ''' takes them: Mono's grid keeps Tab from the form's KeyDown.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If grd.ContainsFocus AndAlso (keyData = Keys.Tab Or keyData = (Keys.Tab Or Keys.Shift)) Then
            ' KeyEventArgs is built from keyData, so Shift is set for Shift+Tab and Me_KeyDown
            ' takes its Up branch. Returning True stops the key from going further.
            Me_KeyDown(Me, New KeyEventArgs(keyData))
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Paints pRow, the row last highlighted, white again in every column except the sorted column
    ''' (oldColumn, which keeps ColorSorted) and columns narrower than 2 pixels. On Error Resume
    ''' Next skips any cell access that fails and carries on.
    ''' </summary>
    Private Sub HideSel()
        On Error Resume Next
        Dim rowIdx As Short
        Dim col As Short
        For col = 0 To grd.ColumnCount - 1
            If col = oldColumn Then Continue For
            If grd.Columns(col).Width < 2 Then Continue For
            If ByCouples Then
                ' The couple holding pRow covers 1-based rows couple*2-1 and couple*2. For example
                ' pRow 3 or 4 gives couple 2, which is rows 3 and 4 at grid indices 2 and 3.
                Dim couple As Integer = (pRow + 1) \ 2
                Dim row1 As Integer = couple * 2 - 1
                Dim row2 As Integer = row1 + 1
                grd.Rows(row1 - 1).Cells(col).Style.BackColor = Color.White
                grd.Rows(row2 - 1).Cells(col).Style.BackColor = Color.White
            Else
                grd.Rows(pRow - 1).Cells(col).Style.BackColor = Color.White
                ' This is the unit's row in the second block. With ymin 1 and ymax 5, pRow 3 gives
                ' index 8. Each twin index is checked against the grid's rows before it is
                ' painted.
                rowIdx = PUBLIC_DEFS.ymax + 1 + pRow - PUBLIC_DEFS.ymin
                If rowIdx >= 0 And rowIdx <= grd.RowCount - 1 Then
                    grd.Rows(rowIdx).Cells(col).Style.BackColor = Color.White
                End If
                rowIdx = pRow - (PUBLIC_DEFS.ymax + 1 - PUBLIC_DEFS.ymin)
                If rowIdx >= 0 And rowIdx <= grd.RowCount - 1 Then
                    grd.Rows(rowIdx).Cells(col).Style.BackColor = Color.White
                End If
            End If
        Next
    End Sub

    Private Sub ShowSel()
        On Error Resume Next
        Dim newIdx, oldIdx, col As Short
        Dim selColor As Color = Color.Yellow
        ' While another handler holds CLICKSTOP, ShowSel does nothing. It sets CLICKSTOP itself so
        ' that events raised by its own repaint and scroll are ignored. Because of On Error Resume
        ' Next it still reaches the final reset.
        If CLICKSTOP <> 0 Then
            Exit Sub
        End If
        CLICKSTOP = -1
        For col = 0 To grd.ColumnCount - 1
            If col = oldColumn Then Continue For
            If grd.Columns(col).Width < 2 Then Continue For
            ' The visible window is measured before any scrolling in this column, and the
            ' distances below are taken against it.
            Dim firstVisible As Integer = grd.FirstDisplayedCell.RowIndex
            Dim visibleCount As Integer = grd.DisplayedRowCount(False)
            Dim lastVisible As Integer = firstVisible - 1 + visibleCount
            If ByCouples Then
                ' The new and old couples are painted as pairs of 0-based rows. GRow 5 gives
                ' couple 3, which is indices 4 and 5.
                Dim newCouple As Integer = (GRow + 1) \ 2
                Dim oldCouple As Integer = (pRow + 1) \ 2
                Dim newRow1 As Integer = newCouple * 2 - 2
                Dim newRow2 As Integer = newRow1 + 1
                Dim oldRow1 As Integer = oldCouple * 2 - 2
                Dim oldRow2 As Integer = oldRow1 + 1
                grd.Rows(oldRow1).Cells(col).Style.BackColor = Color.White
                grd.Rows(newRow1).Cells(col).Style.BackColor = selColor
                grd.Rows(oldRow2).Cells(col).Style.BackColor = Color.White
                grd.Rows(newRow2).Cells(col).Style.BackColor = selColor
                If newRow1 < firstVisible Then
                    grd.FirstDisplayedScrollingRowIndex = newRow1
                ElseIf newRow2 > lastVisible Then
                    ' This scrolls so that the second row of the couple is the last one shown.
                    ' With newRow2 at 30 and 10 visible rows, the first shown row becomes 21, and
                    ' it is clamped at 0.
                    newIdx = newRow2 - visibleCount + 1
                    If newIdx < 0 Then
                        newIdx = 0
                    End If
                    grd.FirstDisplayedScrollingRowIndex = newIdx
                End If
            Else
                Dim selRow As Integer = GRow - 1
                Dim twinRow As Integer = -1
                grd.Rows(pRow - 1).Cells(col).Style.BackColor = Color.White
                grd.Rows(selRow).Cells(col).Style.BackColor = selColor
                ' The twin of the selected unit lies in the other block. twinRow keeps the last
                ' twin index that fits in the grid, or -1 when there is none.
                newIdx = PUBLIC_DEFS.ymax + 1 + GRow - PUBLIC_DEFS.ymin
                oldIdx = PUBLIC_DEFS.ymax + 1 + pRow - PUBLIC_DEFS.ymin
                If oldIdx >= 0 And oldIdx <= grd.RowCount - 1 Then
                    grd.Rows(oldIdx).Cells(col).Style.BackColor = Color.White
                End If
                If newIdx >= 0 And newIdx <= grd.RowCount - 1 Then
                    twinRow = newIdx
                    grd.Rows(newIdx).Cells(col).Style.BackColor = selColor
                End If
                newIdx = GRow - (PUBLIC_DEFS.ymax + 2 - PUBLIC_DEFS.ymin)
                oldIdx = pRow - (PUBLIC_DEFS.ymax + 2 - PUBLIC_DEFS.ymin)
                If oldIdx >= 0 And oldIdx <= grd.RowCount - 1 Then
                    grd.Rows(oldIdx).Cells(col).Style.BackColor = Color.White
                End If
                If newIdx >= 0 And newIdx <= grd.RowCount - 1 Then
                    twinRow = newIdx
                    grd.Rows(newIdx).Cells(col).Style.BackColor = selColor
                End If
                Dim selVisible As Boolean = True
                Dim twinVisible As Boolean = True
                If selRow < firstVisible Or selRow > lastVisible Then
                    selVisible = False
                End If
                If twinRow < firstVisible Or twinRow > lastVisible Then
                    twinVisible = False
                End If
                ' If either the row or its twin is already on screen, no scrolling is done for
                ' this column.
                If selVisible Or twinVisible Then Continue For
                grd.FirstDisplayedScrollingRowIndex = selRow
                ' Otherwise the code scrolls to whichever of the two is nearer to an edge of the
                ' old window. For example, with rows 20..29 shown, selRow 2 and twin 14: selRow is
                ' 18 away and the twin 6 away from the top, so the twin is chosen and placed at
                ' the top.
                Dim selDist As Integer = Math.Abs(selRow - firstVisible)
                Dim selDistEnd As Integer = Math.Abs(selRow - lastVisible)
                If selDistEnd < selDist Then
                    selDist = selDistEnd
                End If
                Dim twinDist As Integer = Math.Abs(twinRow - firstVisible)
                Dim twinDistEnd As Integer = Math.Abs(twinRow - lastVisible)
                If twinDistEnd < twinDist Then
                    twinDist = twinDistEnd
                End If
                If twinRow >= 0 And twinDist < selDist Then
                    selRow = twinRow
                    selDist = twinDist
                    selDistEnd = twinDistEnd
                End If
                If selDist < selDistEnd Then
                    If selRow < 0 Then
                        selRow = 0
                    End If
                    grd.FirstDisplayedScrollingRowIndex = selRow
                Else
                    ' The target is nearer the bottom edge, so it becomes the last shown row. With
                    ' rows 0..9 shown, selRow 15 gives a first shown row of 6.
                    newIdx = selRow - visibleCount + 1
                    If newIdx < 0 Then
                        newIdx = 0
                    End If
                    grd.FirstDisplayedScrollingRowIndex = newIdx
                End If
            End If
        Next
        ' pRow keeps the painted row so the next call or HideSel can clear it. Mono's grid repaints
        ' restyled cells only when asked.
        pRow = GRow
        grd.Invalidate()
        CLICKSTOP = 0
    End Sub

    Private Sub _FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' The program ends only when the user closed the form after Cmd_EXIT_Click set PressedKey
        ' to 31111.
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing And PUBLIC_DEFS.Parm.PressedKey = 31111 Then
            MainProg.ExitProg()
        End If
    End Sub

    Private Sub CalcGrid_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Dim ErrCode As Integer
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing And PUBLIC_DEFS.Parm.PressedKey = 31111 Then
            ' Answering No cancels the close and the form stays open. On the exit path nothing is
            ' saved.
            If MsgBox("EXIT?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
                e.Cancel = True
                Exit Sub
            End If
        Else
            Try
                ' Val gives 0 for text it cannot read, without throwing. The Catch sets unit 1
                ' when the row or cell access, or the Short conversion, fails.
                PUBLIC_DEFS.inp(PUBLIC_DEFS.ActualPos).SelectedUnit = CShort(Val(grd.Rows(GRow - 1).Cells(CalcGrid_Util.CCols.num).Value))
            Catch ex As Exception
                PUBLIC_DEFS.inp(PUBLIC_DEFS.ActualPos).SelectedUnit = 1
            End Try
            PUBLIC_DEFS.SelectedModelName = CStr(grd.Rows(GRow - 1).Cells(CalcGrid_Util.CCols.Modello).Value)
            If ORIEN_LANDSCAPE.Checked Then
                PUBLIC_DEFS.CalcGrid_LandScape = True
            Else
                PUBLIC_DEFS.CalcGrid_LandScape = False
            End If
            If PUBLIC_DEFS.Parm.PressedKey <> 10 Then
                ' A nonzero ErrCode from SaveSelection cancels the close, so the form stays open
                ' and nothing is disposed.
                SaveSele.SaveSelection(ErrCode)
                If ErrCode <> 0 Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
            MyBase.Dispose()
            grd.Dispose()
        End If
    End Sub

    Private Sub grd_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If CLICKSTOP = 0 Then
            ' A header click has RowIndex -1, so clickedRow is 0 and the click is ignored.
            Dim clickedRow As Short = e.RowIndex + 1
            If clickedRow > 0 Then
                If e.ColumnIndex = CalcGrid_Util.CCols.Selection Then
                    OnChkBoxClick(e.RowIndex)
                    Exit Sub
                End If
                If ByCouples Then
                    GRow = clickedRow
                    ' In couples mode a click on the last row selects the row before it.
                    If GRow = PUBLIC_DEFS.NumOfRows Then
                        GRow = PUBLIC_DEFS.NumOfRows - 1
                    End If
                ElseIf clickedRow < PUBLIC_DEFS.ymin Then
                    GRow = PUBLIC_DEFS.ymin
                ElseIf clickedRow <> PUBLIC_DEFS.ymax + 1 Then
                    If clickedRow > PUBLIC_DEFS.ymax + 1 Then
                        GRow = PUBLIC_DEFS.ymin + (clickedRow - PUBLIC_DEFS.y2min)
                    Else
                        GRow = clickedRow
                    End If
                End If
                ShowSel()
            End If
        End If
    End Sub

    Private Sub Cmd_NEXT_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs)
        ' ClosingBy records which button led away before MainProg.SetReqNextStep takes over.
        ClosingBy = 11
        MainProg.SetReqNextStep(1, Me)
    End Sub

    Private Sub Cmd_BACK_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs)
        ClosingBy = 12
        MainProg.SetReqNextStep(2, Me)
    End Sub

    Private Sub Cmd_EXIT_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs)
        ' 31111 is the PressedKey value that CalcGrid_FormClosing and _FormClosed test, so Close
        ' asks for confirmation and then ends the program.
        PUBLIC_DEFS.Parm.PressedKey = 31111
        Close()
    End Sub

    Private Sub print_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If CLICKSTOP = 0 Then
            ' OutType is not set here, so PDF_Cmd_OnClick runs with whatever output type was last
            ' chosen. If it fails, the export buttons are enabled again.
            Try
                PDFVIEW = Utils.PDF_VIEW.PRINT
                PDF_Cmd_OnClick()
            Catch ex As Exception
                EnableExports()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Output type PRINT_NEW collects every line in documentContents, which becomes the text the
    ''' page printer uses.
    ''' </summary>
    Private Sub ReadDocument()
        SetPseudoColWidths()
        PrintDocument1.DocumentName = "testPage.txt"
        ' documentContents must be emptied first, because PRINT_NEW lines are only ever added to
        ' it.
        documentContents = ""
        DoPrint(OUT_TYPE.PRINT_NEW)
        stringToPrint = documentContents
    End Sub

    Private Sub Cmd_PDF_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        OutType = OUT_TYPE.PDF2
        PDFVIEW = Utils.PDF_VIEW.SAVE
        PDF_Cmd_OnClick()
    End Sub

    Private Sub CMD_PDF_VIEW_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        OutType = OUT_TYPE.PDF2
        PDFVIEW = Utils.PDF_VIEW.SAVE_AND_VIEW
        PDF_Cmd_OnClick()
    End Sub

    ''' <summary>
    ''' Covers the seven print and export buttons. EnableExports turns the same set back on.
    ''' </summary>
    Private Sub DisableExports()
        CmdExport.Enabled = False
        CMD_print.Enabled = False
        CmdExcel.Enabled = False
        Cmd_PDF.Enabled = False
        CMD_PDF_VIEW.Enabled = False
        Cmd_WORD_EXPORT_INVISIB.Enabled = False
        Cmd_WORD_EXPORT_VISIB.Enabled = False
    End Sub

    Private Sub EnableExports()
        CmdExport.Enabled = True
        CMD_print.Enabled = True
        CmdExcel.Enabled = True
        Cmd_PDF.Enabled = True
        CMD_PDF_VIEW.Enabled = True
        Cmd_WORD_EXPORT_INVISIB.Enabled = True
        Cmd_WORD_EXPORT_VISIB.Enabled = True
    End Sub

    Private Sub Cmd_WORD_EXPORT_VISIB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EXPORT_VISIB = True
        DOCX_EXPORT_ON_Click()
    End Sub

    Private Sub Cmd_WORD_EXPORT_INVISIB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EXPORT_VISIB = False
        DOCX_EXPORT_ON_Click()
    End Sub

    ''' <summary>
    ''' Any positive value counts as checked and becomes 0, and any other value becomes 1. The check
    ''' image is changed only while the Selection column has a width. The CLICKSTOP guard blocks
    ''' toggles while a sort or repaint is running.
    ''' </summary>
    Private Sub OnChkBoxClick(ByVal RowIndex As Integer)
        If CLICKSTOP = 0 Then
            CLICKSTOP = -1
            If selecteds(RowIndex) > 0 Then
                selecteds(RowIndex) = 0
                If CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Selection) <> 0 Then
                    grd.Rows(RowIndex).Cells(CalcGrid_Util.CCols.Selection).Value = LblUnchecked.Image
                End If
            Else
                selecteds(RowIndex) = 1
                If CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Selection) <> 0 Then
                    grd.Rows(RowIndex).Cells(CalcGrid_Util.CCols.Selection).Value = LblChecked.Image
                End If
            End If
            CLICKSTOP = 0
        End If
    End Sub

    Private Sub CmdClearAll_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim rowNum As Short
        ' Rows 1..NumOfRows map to the 0-based entries of selecteds. Every nonzero entry,
        ' including a negative one, is cleared.
        For rowNum = 1 To PUBLIC_DEFS.NumOfRows
            Dim rowIdx As Integer = rowNum - 1
            If selecteds(rowIdx) <> 0 Then
                selecteds(rowIdx) = 0
                If CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Selection) <> 0 Then
                    grd.Rows(rowIdx).Cells(CalcGrid_Util.CCols.Selection).Value = LblUnchecked.Image
                End If
            End If
        Next
    End Sub

    Private Sub SelectAllRows()
        Dim rowNum As Short
        For rowNum = 1 To PUBLIC_DEFS.NumOfRows
            Dim rowIdx As Integer = rowNum - 1
            ' Only entries that are exactly 0 are set to 1. Other nonzero values are left as they
            ' are.
            If selecteds(rowIdx) = 0 Then
                selecteds(rowIdx) = 1
                If CalcGrid_Util.Col_Wid(CalcGrid_Util.CCols.Selection) <> 0 Then
                    grd.Rows(rowIdx).Cells(CalcGrid_Util.CCols.Selection).Value = LblChecked.Image
                End If
            End If
        Next
    End Sub

    Private Sub SelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SelectAllRows()
    End Sub

    Private Sub MyForm_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs)
    End Sub

    ''' <summary>
    ''' Gives FieldType 0 for a column that cannot be sorted, 1 for a column sorted as numbers and 2
    ''' for a column sorted as text. If two CCols names share a value, the later test wins. The
    ''' parameter hides the shared nCol field.
    ''' </summary>
    Private Sub GiveFieldType(ByVal nCol As Object)
        FieldType = 0
        If nCol = CalcGrid_Util.CCols.num Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.Ariam3s Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.Listino Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.AcquakPa Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.LpdBA Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.LWdBA Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.LpdBA_in Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.LWdBA_in Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.LpdBA_out Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.LWdBA_out Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.AirLeavingT Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.Speed Then FieldType = 2
        If nCol = CalcGrid_Util.CCols.TotaleW Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.Marg Then FieldType = 1
        If nCol = CalcGrid_Util.CCols.Modello Then FieldType = 2
        If nCol = CalcGrid_Util.CCols.DIMENSION Then FieldType = 2
    End Sub

    Private Sub grd_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        Dim selNum As Double
        Dim rowNum As Short
        Try
            nCol = e.ColumnIndex
            GiveFieldType(nCol)
            ' A column that cannot be sorted returns before the wait cursor is set.
            If FieldType = 0 Then
                Exit Sub
            End If
            grd.Cursor = Cursors.WaitCursor
            direction = asc
            If oldColumn > -1 Then
                ' A second click on a column already sorted ascending switches it to descending.
                ' Any other click sorts ascending and removes the sort arrow from the previous
                ' column.
                If oldColumn = nCol And grd_SortOrder = asc Then
                    direction = des
                Else
                    direction = asc
                    grd.Columns(oldColumn).HeaderCell.SortGlyphDirection = SortOrder.None
                End If
            Else
                direction = asc
            End If
            DO_SORT()
            ' HideSel must run while pRow still points at the old screen row, before FillData
            ' rearranges the rows.
            HideSel()
            ' The selection follows the unit rather than the screen row. Its num value is looked
            ' up again in the new Pos1 order. If no row matches, GRow stays unchanged.
            selNum = Val(grd.Rows(GRow - 1).Cells(CalcGrid_Util.CCols.num).Value)
            For rowNum = 1 To PUBLIC_DEFS.NumOfRows
                If Val(PUBLIC_DEFS.Txts(CalcGrid_Util.CCols.num, Pos1(rowNum))) = selNum Then
                    GRow = rowNum
                    Exit For
                End If
            Next
            ' CLICKSTOP stays set during FillData, so cell and paint events raised by the refill
            ' are ignored until ShowSel runs at the end.
            CLICKSTOP = -1
            FillData()
            Try
                If direction = asc Then
                    grd.Columns(nCol).HeaderCell.SortGlyphDirection = SortOrder.Ascending
                Else
                    grd.Columns(nCol).HeaderCell.SortGlyphDirection = SortOrder.Descending
                End If
                ' Only when the sorted column changes are all its cells and its header tinted
                ' ColorSorted, and the old column's tint removed.
                If oldColumn <> nCol Then
                    For i = 0 To PUBLIC_DEFS.NumOfRows - 1
                        grd.Rows(i).Cells(oldColumn).Style.BackColor = Color.White
                        grd.Rows(i).Cells(nCol).Style.BackColor = ColorSorted
                    Next
                    grd.Columns(oldColumn).HeaderCell.Style.BackColor = grd.ColumnHeadersDefaultCellStyle.BackColor
                    grd.Columns(nCol).HeaderCell.Style.BackColor = ColorSorted
                End If
            Catch exInner As Exception
                PUBLIC_DEFS.FANCOIL_SELECTION_ERROR_CODE = 54
                Utils.DoMsgBox(exInner.ToString(), 30000)
            End Try
            ' oldColumn and grd_SortOrder hold the state that the next header click compares
            ' against.
            oldColumn = nCol
            grd_SortOrder = direction
        Catch ex As Exception
            PUBLIC_DEFS.FANCOIL_SELECTION_ERROR_CODE = 54
            Utils.DoMsgBox(ex.ToString(), 30000)
            CLICKSTOP = 0
        End Try
        CLICKSTOP = 0
        ShowSel()
        grd.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Sorts entries 1..NumOf of Sort1 in ascending order by bubble sort and swaps Pos1 in step, so
    ''' each entry of Pos1 still names the unit its key came from. Each pass moves the largest
    ''' remaining key to the end. The strict &lt; keeps equal keys in their first order. Keys 3,1,2
    ''' become 1,2,3 after one pass. With 0 or 1 entries nothing moves.
    ''' </summary>
    Private Sub DoSortS(ByRef NumOf As Integer, ByRef Sort1() As String, ByRef Pos1() As Integer)
        Dim k As Integer
        Dim tmp As String = Sort1(1)
        For i = 1 To NumOf
            For k = 1 To NumOf - i
                If Sort1(k + 1) < Sort1(k) Then
                    tmp = Sort1(k + 1)
                    Sort1(k + 1) = Sort1(k)
                    Sort1(k) = tmp
                    j = Pos1(k + 1)
                    Pos1(k + 1) = Pos1(k)
                    Pos1(k) = j
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works the same as DoSortS but compares Single values, so "10" sorts after "9". As text, "10"
    ''' would sort before "9".
    ''' </summary>
    Private Sub DoSortF(ByRef NumOf As Integer, ByRef Sort1() As Single, ByRef Pos1() As Integer)
        Dim k As Integer
        Dim tmp As Single = Sort1(1)
        For i = 1 To NumOf
            For k = 1 To NumOf - i
                If Sort1(k + 1) < Sort1(k) Then
                    tmp = Sort1(k + 1)
                    Sort1(k + 1) = Sort1(k)
                    Sort1(k) = tmp
                    j = Pos1(k + 1)
                    Pos1(k + 1) = Pos1(k)
                    Pos1(k) = j
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Orders the units of the first block, rows ymin..ymax, by their texts in column nCol: as
    ''' numbers when FieldType is 1, else as text, reversed when direction is des. Pos1 then lists
    ''' them in that order, each unit's twin of the second block at the same place of its block, or
    ''' just below the unit when lines are grouped by model. FillData shows the new order.
    ''' </summary>
    Private Sub DO_SORT()
        Dim n As Integer = PUBLIC_DEFS.ymax - PUBLIC_DEFS.ymin + 1
        ' Entry 0 of units is left unused. Entries 1..n start as the row numbers ymin..ymax.
        Dim units(n) As Integer
        For k As Integer = 1 To n
            units(k) = PUBLIC_DEFS.ymin + k - 1
            CodS(k) = PUBLIC_DEFS.Txts(nCol, units(k))
            CodF(k) = Utils.DecP(CodS(k))
        Next
        If FieldType = 1 Then DoSortF(n, CodF, units) Else DoSortS(n, CodS, units)
        ' Reversing an ascending result also reverses the order of equal keys.
        If direction = des Then Array.Reverse(units, 1, n)
        ' twin is the distance from a unit to its twin in the second block. With ymin 1 and y2min
        ' 6 it is 5, so in couples mode units(1)=3 gives Pos1(1)=3 and Pos1(2)=8.
        Dim twin As Integer = PUBLIC_DEFS.y2min - PUBLIC_DEFS.ymin
        For k As Integer = 1 To n
            If ByCouples Then
                Pos1(2 * (PUBLIC_DEFS.ymin + k - 1) - 1) = units(k)
                Pos1(2 * (PUBLIC_DEFS.ymin + k - 1)) = units(k) + twin
            Else
                Pos1(PUBLIC_DEFS.ymin + k - 1) = units(k)
                ' The second block is filled only when y2max is at least ymax.
                If PUBLIC_DEFS.y2max >= PUBLIC_DEFS.ymax Then Pos1(PUBLIC_DEFS.y2min + k - 1) = units(k) + twin
            End If
        Next
    End Sub

    Private Sub grd_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)
        ' Only header cells are painted here (RowIndex -1), only when nothing else is running and
        ' the grid has 12 or more rows. Each sortable header gets its normal look plus the LblSort
        ' image at two-thirds size in its top-right corner.
        If CLICKSTOP = 0 AndAlso e.RowIndex <= -1 AndAlso PUBLIC_DEFS.NumOfRows >= 12 Then
            GiveFieldType(e.ColumnIndex)
            If FieldType <> 0 Then
                e.Paint(e.CellBounds, DataGridViewPaintParts.All)
                Dim imgHeight As Integer = CInt(LblSort.Image.Height * 0.6666)
                ' A 24-pixel image becomes CInt(15.998) = 16. With a column 80 wide starting at X
                ' 100, the image is drawn at X 163.
                Dim imgWidth As Integer = CInt(LblSort.Image.Width * 0.6666)
                Dim imgX As Integer = e.CellBounds.X + grd.Columns(e.ColumnIndex).Width - imgWidth - 1
                Dim imgY As Integer = e.CellBounds.Y
                Dim imgRect As New Rectangle(imgX, imgY, imgWidth, imgHeight)
                e.Graphics.DrawImage(LblSort.Image, imgRect)
                ' Handled stops the grid from painting the header again over the image.
                e.Handled = True
            End If
        End If
    End Sub

End Class

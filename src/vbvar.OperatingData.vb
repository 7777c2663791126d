' Prints the operating-data table of the current position for the selected speed range to the
' text, RTF, PDF and DOCX outputs. PrtOpDat picks the path: a single speed loaded by
' SetDataOfOneSpeed, three standard speeds through PrtOpDat3Speed, or wider ranges through
' PrtOpDat6Speed, the latter two fed by the H_ tables that TRASFDATA fills. PrtOpDatSpeeds and
' PrtOpDatRow build one row per line of text group 84. Each Wtabelle2.FramLin call takes the next
' line, so the reads must keep template order even for rows left out. USE_TABS, COLUMN_SELECTED
' and the PDF or DOCX table state are module-level and set around each table.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Module vbvar

    Private Property ActualModelName_1speed As String
        Get
            Return x_ActualModelName_1speed
        End Get
        Set(value As String)
            x_ActualModelName_1speed = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses how the performance data of the current position is printed, from SCELTA and the
    ''' selected speed range; COLUMN_SELECTED is reset to -1 on the way out.
    ''' </summary>
    Private Sub PrtOpDat()
        COLUMN_SELECTED = -1

        If SCELTA() Then ' If the prog is not used for the VC!

            SetDataOfOneSpeed()
            PrtOpDat1Speed() '--> the print
            GoTo PrtOpDat_END

        ElseIf (Selected_Speed_Range = InpPosSpeed_3Standard) Or (inp(ActualPos).ResaMax = -3) Then
            ' Three standard speeds, or a position whose ResaMax is -3, use the three-speed table;
            ' TRASFDATA loads the H_ tables first.
            TRASFDATA()
            PrtOpDat3Speed()

        ElseIf Selected_Speed_Range = InpPosSpeed_5Standard Then
            TRASFDATA()
            ' Five standard speeds, like all speeds and the 1-10 V range below, go through the
            ' many-speed writer.
            PrtOpDat6Speed()

        ElseIf (Selected_Speed_Range = InpPosSpeed_ALL) Or (Selected_Speed_Range = InpPosSpeed_1_TO_10V) Then
            TRASFDATA()
            PrtOpDat6Speed()

        Else
            ' Any other range prints the single speed.
            SetDataOfOneSpeed()
            PrtOpDat1Speed()
        End If

PrtOpDat_END:
        COLUMN_SELECTED = -1

    End Sub

    ''' <summary>
    ''' Writes the table of the saved speeds FIRST_POS_OF_SPEEDS_SAVED to LAST_POS_OF_SPEEDS_SAVED,
    ''' one column each, for the text, RTF, PDF and DOCX outputs. Word output is handed to
    ''' WORD_PrtOpDat3Speed.
    ''' </summary>
    Private Sub PrtOpDat3Speed()
        If OutType = OUT_TYPE.MS_WORD_INVISIB Or OutType = OUT_TYPE.MS_WORD_VISIB Then
            WORD_PrtOpDat3Speed()
            Exit Sub
        End If

        Try
            Dim Tlin As String

            Paragraf = -1
            Wtabelle2.FrameParm(84)

            TabCharPitch = 6

            Tlin = Wtabelle2.FramLin

            ' PDF and DOCX put the title in the table's merged first row instead of a separate
            ' line.
            If OutType <> OUT_TYPE.PDF2 AndAlso OutType <> OUT_TYPE.DOCX Then
                F = Tlin + " " + FunzNam(Fun)
                SendPrn()
            End If

            If OutType = OUT_TYPE.rtf_BOX Then
                SetTabStops_RTFBox({40, 50, 60})
            ElseIf OutType = OUT_TYPE.PDF2 Then
                Dim TabsWid() As Single = {40, 10, 10, 10}
                Dim Tabs_Orientation() As Integer = {-1, 0, 0, 0}

                ' With fewer than three speeds, both arrays are cut to NumOfSpeeds + 1 entries:
                ' for 2 speeds, widths {40, 10, 10}.
                If NumOfSpeeds < 3 Then
                    ReDim Preserve TabsWid(NumOfSpeeds)
                    ReDim Preserve Tabs_Orientation(NumOfSpeeds)
                End If

                PDF2_SET_TABLE_COLUMNS(TabsWid, Tabs_Orientation)

                TableAreaRight = PDF2_PageWidth - 2

                PDF2_SECTION_TYPE = PDF2_SECTION.Table_Box_AddText

                PDF2_TABLE_CENTER_PAGE_WIDTH = True

                PDF2_Create_TABLE()

                Tlin = Tlin.Replace("\", "")

                PDF2_Table.Header(0).Value = Trim(Tlin) + " " + FunzNam(Fun)
                PDF2_start_col = 0
                PDF2_end_col = NumOfSpeeds
                PDF2_MERGE_text = Trim(Tlin) + " " + FunzNam(Fun)

                CONNECTION2_row = -1
                CONNECTION_row = -1
                DIMENSIONS_row = -1
            ElseIf OutType = OUT_TYPE.DOCX Then
                DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs

                Dim Tabs_Orientation() As Integer = {-1, 0, 0, 0}
                DOCX_TABS_ALIGN = Tabs_Orientation

                DOCX_Current_Table = DOCX_Current_Paragraph.InsertTableAfterSelf(1, Tabs_Orientation.Length)
                DOCX_Current_Table.Design = Novacode.TableDesign.TableGrid
                DOCX_Current_Table.Alignment = Novacode.Alignment.center
                DOCX_TABLE_ROW = 0

                Tlin = Tlin.Replace("\", "")
                ' The title is put straight into cell 0, not through DOCX_TypeText, so
                ' DOCX_TABLE_ROW is set to 1 by hand below.
                DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.InsertText((Trim(Tlin) + " " + FunzNam(Fun)), False, DOCX_Current_Formatting)
                ' The upper bound is 3, so cells 0 to 3 are merged into one title cell.
                DOCX_Current_Table.Rows(0).MergeCells(0, Tabs_Orientation.GetUpperBound(0))
                DOCX_Current_Table.Rows(0).Cells(0).FillColor = System.Drawing.Color.Bisque

                For k As Short = DOCX_Current_Table.Rows(0).Paragraphs.Count - 1 To 1 Step -1
                    DOCX_Current_Table.Rows(0).Paragraphs(k).Remove(False)
                Next

                DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.Alignment = Novacode.Alignment.center
                DOCX_TABLE_ROW = 1
            End If

            F = Wtabelle2.FramLin
            ' Keeps the template up to and including its first space: "ABC DEF" gives "ABC ". With
            ' no space InStr is 0 and F becomes "".
            F = Left(F, InStr(F, " "))

            USE_TABS = True

            For sp As Short = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                F = F & "  " & H_SPEED_NAME(sp)
            Next sp
            PRINT_TABLE_ROW(F, LAST_POS_OF_SPEEDS_SAVED)

            ' Read even when the IS_CRS_ECM row is not printed, so the following reads stay in
            ' step.
            F = Wtabelle2.FramLin

            If IS_CRS_ECM() Then
                For sp As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                    F = F & "  " & H_SPEED_NAME(sp)
                Next sp
                PRINT_TABLE_ROW(F, LAST_POS_OF_SPEEDS_SAVED)
            End If

            U = Wtabelle2.FramLin
            ' The external-pressure row prints only when ExtPressIdx is above 0. With ResaMax -3,
            ' the line is cut before its first "#" and one fixed mask appended, then formatted
            ' with the single value by USING_.
            If ExtPressIdx > 0 Then
                V = EXT_PRESS_VAL()
                If inp(ActualPos).ResaMax = -3 Then
                    i = U.IndexOf("#", 0)
                    If i > 0 Then
                        U = Left(U, i) + "- ####0  -"
                    End If
                    F = USING_(U, V)
                    PRINT_TABLE_ROW(F, LAST_POS_OF_SPEEDS_SAVED)
                Else
                    Call PRINT_TABLE_ROW_2(U, V)
                End If
            End If

            U = Wtabelle2.FramLin
            V = TS
            Call PRINT_TABLE_ROW_2(U, V)

            U = Wtabelle2.FramLin
            If (Fun = 2) And IsAirRh Then
                V = inp(ActualPos).UR1
                Call PRINT_TABLE_ROW_2(U, V)
            End If

            U = Wtabelle2.FramLin
            If (Fun = 2) And IsAirTh Then
                V = inp(ActualPos).TH
                Call PRINT_TABLE_ROW_2(U, V)
            End If

            U = Wtabelle2.FramLin
            V = TE
            Call PRINT_TABLE_ROW_2(U, V)

            U = Wtabelle2.FramLin
            Call PRINT_TABLE_ROW_123(U, H_TU)

            U = Wtabelle2.FramLin
            Call PRINT_TABLE_ROW_123(U, H_qw)

            U = Wtabelle2.FramLin
            If Fun = 2 Then
                Call PRINT_TABLE_ROW_123(U, H_Power)
            End If

            U = Wtabelle2.FramLin
            If Fun = 2 Then
                Call PRINT_TABLE_ROW_123(U, H_PSE)
            End If

            U = Wtabelle2.FramLin
            If Fun <> 2 Then
                Call PRINT_TABLE_ROW_123(U, H_Power)
            End If

            U = Wtabelle2.FramLin
            ' Adds a decimal to the pressure-drop mask: "###0" becomes "###0.0".
            U = U.Replace("#0", "#0.0")
            Call PRINT_TABLE_ROW_123(U, H_dpw)

            ' Two lines are read: the glycol row uses U, and the read into F only moves on to the
            ' next line.
            U = Wtabelle2.FramLin
            F = Wtabelle2.FramLin

            V = GlycolConc_from_Index(GlycolConcIdx)
            ' The concentration is computed every time but printed only for a nonzero index.
            If GlycolConcIdx > 0 Then
                Call PRINT_TABLE_ROW_2(U, V)
            End If

            U = Wtabelle2.FramLin
            Call PRINT_TABLE_ROW_123(U, H_LAT)

            U = Wtabelle2.FramLin
            If Fun = 2 Then
                Call PRINT_TABLE_ROW_123(U, H_Condensed_water)
            End If

            ' The PDF table is closed, and the DOCX table fitted and ended, before the closing "\"
            ' line is sent.
            If OutType = OUT_TYPE.PDF2 Then
                Table_Closed = True
                PDF2_Table.Close()
                PDF2_Table = Nothing
            ElseIf OutType = OUT_TYPE.DOCX Then
                DOCX_Current_Table.AutoFit = Novacode.AutoFit.Contents
                DOCX_REFINE_TABLE()
            End If

            F = "\"
            SendPrn()

            USE_TABS = False

            Exit Sub

        Catch exp As Exception
            MsgBox(exp.Message + vbCr + exp.ToString + vbCr + exp.Source)
        End Try

    End Sub

    ''' <summary>
    ''' The performance table of the one speed loaded by SetDataOfOneSpeed, converted as TRASFDATA
    ''' converts the speed tables.
    ''' </summary>
    Private Sub PrtOpDat1Speed()
        SetVarOneSpeed()
        Dim water As Single = 0
        ' Condensed water shows 0 when Fun is 1.
        If Fun <> 1 Then water = Condensed_water_1speed
        ' Each array has two entries and First = Last = 1, so only index 1 is read. The PDF
        ' selection is not set, since that needs more than one column.
        PrtOpDatSpeeds(1, 1, 1, {"", Replace(Trim(SPEED_NAME_1speed), " ", ChrW(160))}, {0, VOLT_1speed}, {0, TU}, {0, QW / F3600},
            {0, Power / F860}, {0, PSE / F860}, {0, dpw * F10}, {0, L_A_T}, {0, water})
    End Sub

    ''' <summary>
    ''' The performance table of all the speeds of the range (5 standard speeds, all speeds or the
    ''' 1-10 V range) loaded by TRASFDATA, one column per speed, the selected one in bold.
    ''' </summary>
    Private Sub PrtOpDat6Speed()
        PrtOpDatSpeeds(FIRST_POS_OF_SPEEDS_SAVED, LAST_POS_OF_SPEEDS_SAVED, SELECTED_COLUMN, H_SPEED_NAME, H_VOLT, H_TU, H_qw,
            H_Power, H_PSE, H_dpw, H_LAT, H_Condensed_water)
    End Sub

    ''' <summary>
    ''' Writes the performance table of the speeds First to Last of the given tables, as
    ''' PrtOpDat3Speed writes three: the rows of text group 84, each with its label and one value
    ''' per speed in the format of the row's first field. Column Selected is bold in the PDF.
    ''' </summary>
    Private Sub PrtOpDatSpeeds(ByVal First As Integer, ByVal Last As Integer, ByVal Selected As Integer, ByVal Names() As String,
            ByVal Volt() As Single, ByVal TU() As Single, ByVal qw() As Single, ByVal Pow() As Single, ByVal PSE() As Single,
            ByVal dp() As Single, ByVal LAT() As Single, ByVal CondWater() As Single)
        If OutType = OUT_TYPE.MS_WORD_INVISIB Or OutType = OUT_TYPE.MS_WORD_VISIB Then
            ' Word output gets its tab stops here; the text then goes through the same steps as
            ' the text output.
            SetTabStops_WORD(40, "l", 55, "r", 65, "r", 75, "r", 85, "r", 95, "r", 100, "r", 100, "r")
        End If
        ' The number of speed columns: First 2 and Last 6 give 5.
        Dim n As Integer = Last - First + 1
        Try
            Paragraf = -1
            Wtabelle2.FrameParm(84)
            TabCharPitch = 6
            Dim Tlin As String = Wtabelle2.FramLin
            If OutType <> OUT_TYPE.PDF2 AndAlso OutType <> OUT_TYPE.DOCX Then
                F = Tlin + " " + FunzNam(Fun)
                SendPrn()
            End If
            Tlin = Trim(Tlin.Replace("\", "")) + " " + FunzNam(Fun)
            If OutType = OUT_TYPE.rtf_BOX Then
                Dim tabs(n - 1) As Single
                For k As Integer = 0 To n - 1
                    ' RTF stops start at 40 and step by the smaller of 10 and 55 \ n: 3 speeds
                    ' give 40, 50, 60, as in PrtOpDat3Speed, and 7 speeds give 40, 47, ... 82.
                    tabs(k) = 40 + k * Math.Min(10, 55 \ n)
                Next
                SetTabStops_RTFBox(tabs)
            ElseIf OutType = OUT_TYPE.PDF2 Then
                ' n + 1 columns: 40 for the label and 10 for each speed.
                Dim TabsWid(n) As Single
                Dim Tabs_Orientation(n) As Integer
                TabsWid(0) = 40
                For k As Integer = 1 To n
                    TabsWid(k) = 10
                Next
                Tabs_Orientation(0) = -1
                PDF2_SET_TABLE_COLUMNS(TabsWid, Tabs_Orientation)
                ' More than three speeds leave a narrower right margin (0.6 instead of 2).
                TableAreaRight = PDF2_PageWidth - If(n <= 3, 2, 0.6)
                PDF2_SECTION_TYPE = PDF2_SECTION.Table_Box_AddText
                PDF2_TABLE_CENTER_PAGE_WIDTH = True
                PDF2_Create_TABLE()
                ' Converts the selected speed to its table column, where column 0 is the label:
                ' First 2 and Selected 4 give 3. With one speed, COLUMN_SELECTED keeps the
                ' caller's value.
                If n > 1 Then COLUMN_SELECTED = Selected - First + 1
                PDF2_Table.Header(0).Value = Tlin
                PDF2_start_col = 0
                PDF2_end_col = n
                PDF2_MERGE_text = Tlin
            ElseIf OutType = OUT_TYPE.DOCX Then
                DOCX_SECTION_TYPE = DOCX_SECTION.Simple_Text_With_Tabs
                Dim Tabs_Orientation(n) As Integer
                Tabs_Orientation(0) = -1
                DOCX_TABS_ALIGN = Tabs_Orientation
                DOCX_Current_Table = DOCX_Current_Paragraph.InsertTableAfterSelf(1, n + 1)
                DOCX_Current_Table.Design = Novacode.TableDesign.TableGrid
                DOCX_Current_Table.Alignment = Novacode.Alignment.center
                ' Typed straight into cell 0 and merged across all n + 1 cells; DOCX_TABLE_ROW is
                ' then set to 1 by hand.
                DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.InsertText(Tlin, False, DOCX_Current_Formatting)
                DOCX_Current_Table.Rows(0).MergeCells(0, n)
                DOCX_Current_Table.Rows(0).Cells(0).FillColor = System.Drawing.Color.Bisque
                For k As Integer = DOCX_Current_Table.Rows(0).Paragraphs.Count - 1 To 1 Step -1
                    DOCX_Current_Table.Rows(0).Paragraphs(k).Remove(False)
                Next
                DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.Alignment = Novacode.Alignment.center
                DOCX_TABLE_ROW = 1
            End If
            USE_TABS = True

            ' The speed row: the first word of the template, then the speed names.
            F = Wtabelle2.FramLin
            F = Left(F, InStr(F, " "))
            For sp As Integer = First To Last
                F = F & "  " & Names(sp)
            Next
            ' The speed row has n values, one per speed column.
            PRINT_TABLE_ROW(F, n)

            U = Wtabelle2.FramLin
            If IS_CRS_ECM() Then PrtOpDatRow(U, Volt, First, Last)

            ' Each template line is read even when its row is left out, as in PrtOpDat3Speed.
            U = Wtabelle2.FramLin
            ' Rows given Nothing repeat one value in every speed column.
            If ExtPressIdx > 0 Then PrtOpDatRow(U, Nothing, First, Last, EXT_PRESS_VAL())
            U = Wtabelle2.FramLin
            PrtOpDatRow(U, Nothing, First, Last, TS)
            U = Wtabelle2.FramLin
            If (Fun = 2) And IsAirRh Then PrtOpDatRow(U, Nothing, First, Last, inp(ActualPos).UR1)
            U = Wtabelle2.FramLin
            If (Fun = 2) And IsAirTh Then PrtOpDatRow(U, Nothing, First, Last, inp(ActualPos).TH)
            U = Wtabelle2.FramLin
            PrtOpDatRow(U, Nothing, First, Last, TE)
            U = Wtabelle2.FramLin
            PrtOpDatRow(U, TU, First, Last)
            U = Wtabelle2.FramLin
            PrtOpDatRow(U, qw, First, Last)
            U = Wtabelle2.FramLin
            If Fun = 2 Then PrtOpDatRow(U, Pow, First, Last)
            U = Wtabelle2.FramLin
            If Fun = 2 Then PrtOpDatRow(U, PSE, First, Last)
            U = Wtabelle2.FramLin
            If Fun <> 2 Then PrtOpDatRow(U, Pow, First, Last)
            U = Wtabelle2.FramLin
            ' One more decimal for the pressure drop.
            PrtOpDatRow(U.Replace("#0", "#0.0"), dp, First, Last)
            U = Wtabelle2.FramLin
            ' Read only to move to the next line; the glycol row uses U.
            F = Wtabelle2.FramLin
            If GlycolConcIdx > 0 Then PrtOpDatRow(U, Nothing, First, Last, GlycolConc_from_Index(GlycolConcIdx))
            U = Wtabelle2.FramLin
            PrtOpDatRow(U, LAT, First, Last)
            U = Wtabelle2.FramLin
            If Fun = 2 Then PrtOpDatRow(U, CondWater, First, Last)

            If OutType = OUT_TYPE.PDF2 Then
                Table_Closed = True
                PDF2_Table.Close()
                PDF2_Table = Nothing
            ElseIf OutType = OUT_TYPE.DOCX Then
                DOCX_Current_Table.AutoFit = Novacode.AutoFit.Contents
                DOCX_REFINE_TABLE()
            End If
            F = "\"
            SendPrn()
            USE_TABS = False
        Catch exp As Exception
            MsgBox(exp.Message + vbCr + exp.ToString + vbCr + exp.Source)
        End Try
    End Sub

    ''' <summary>
    ''' One row of the performance table: the label of the template U (its text before the first
    ''' "#") and, in the format of its first field, the values V(First) to V(Last), or Value in
    ''' every column when V is Nothing.
    ''' </summary>
    Private Sub PrtOpDatRow(ByVal U As String, ByVal V() As Single, ByVal First As Integer, ByVal Last As Integer, Optional ByVal Value As Single = 0)
        Dim hashPos As Integer = InStr(U, "#")
        ' A template with no "#" prints no row.
        If hashPos < 1 Then Exit Sub
        ' The mask runs from the first "#" to the next space, so "LABEL ###0 UNIT" gives the label
        ' "LABEL" and the mask "###0"; text after the mask is not printed.
        Dim mask As String = Mid(U, hashPos).Split(" "c)(0)
        Dim values As New List(Of Object)
        F = RTrim(Left(U, hashPos - 1))
        For sp As Integer = First To Last
            ' One copy of the mask per speed, separated by spaces: three speeds give "LABEL ###0
            ' ###0 ###0", and USING_ fills them with the values in order.
            F = F & " " & mask
            values.Add(If(V Is Nothing, Value, V(sp)))
        Next
        F = USING_(F, values.ToArray())
        PRINT_TABLE_ROW(F, Last - First + 1)
    End Sub

End Module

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
    ''' Chooses the performance table layout. 5-speed, all-speed and 1-10 V ranges all use the
    ''' six-speed table. ResaMax -3 forces the three-speed table.
    ''' </summary>
    Private Sub PrtOpDat()
        COLUMN_SELECTED = -1

        If SCELTA() Then ' If the prog is not used for the VC!

            SetDataOfOneSpeed()
            PrtOpDat1Speed() '--> the print
            GoTo PrtOpDat_END

        ElseIf (Selected_Speed_Range = InpPosSpeed_3Standard) Or (inp(ActualPos).ResaMax = -3) Then
            TRASFDATA()
            PrtOpDat3Speed()

        ElseIf Selected_Speed_Range = InpPosSpeed_5Standard Then
            TRASFDATA()
            PrtOpDat6Speed()

        ElseIf (Selected_Speed_Range = InpPosSpeed_ALL) Or (Selected_Speed_Range = InpPosSpeed_1_TO_10V) Then
            TRASFDATA()
            PrtOpDat6Speed()

        Else
            SetDataOfOneSpeed()
            PrtOpDat1Speed()
        End If

PrtOpDat_END:
        COLUMN_SELECTED = -1

    End Sub

    ''' <summary>
    ''' Word outputs use their own routine. The other outputs build a title line and then one row
    ''' per quantity, with a column per stored speed.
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

            If OutType <> OUT_TYPE.PDF2 AndAlso OutType <> OUT_TYPE.DOCX Then
                F = Tlin + " " + FunzNam(Fun)
                SendPrn()
            End If

            If OutType = OUT_TYPE.RICH_TEXT_BOX Then
                SetTabStops_RTFBox({40, 50, 60})
            ElseIf OutType = OUT_TYPE.PDF2 Then
                Dim TabsWid() As Single = {40, 10, 10, 10}
                Dim Tabs_Orientation() As Integer = {-1, 0, 0, 0}

                ' With fewer than 3 speeds, the arrays shrink to one label column plus one column
                ' per speed. For example, 2 speeds gives 3 columns.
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
                DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.InsertText((Trim(Tlin) + " " + FunzNam(Fun)), False, DOCX_Current_Formatting)
                ' The Word table always has 4 columns, whatever NumOfSpeeds is, and the title is
                ' merged across cells 0 to 3.
                DOCX_Current_Table.Rows(0).MergeCells(0, Tabs_Orientation.GetUpperBound(0))
                DOCX_Current_Table.Rows(0).Cells(0).FillColor = System.Drawing.Color.Bisque

                For k As Short = DOCX_Current_Table.Rows(0).Paragraphs.Count - 1 To 1 Step -1
                    DOCX_Current_Table.Rows(0).Paragraphs(k).Remove(False)
                Next

                DOCX_Current_Table.Rows(0).Cells(0).Paragraphs.First.Alignment = Novacode.Alignment.center
                DOCX_TABLE_ROW = 1
            End If

            F = Wtabelle2.FramLin
            ' Keeps the text up to and including the first space. If there is no space, InStr
            ' gives 0 and F becomes empty.
            F = Left(F, InStr(F, " "))

            USE_TABS = True

            For sp As Short = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                F = F & "  " & H_SPEED_NAME(sp)
            Next sp
            PRINT_TABLE_ROW(F, LAST_POS_OF_SPEEDS_SAVED)

            ' Each template line is read even when its row is skipped, which keeps the following
            ' reads in step.
            F = Wtabelle2.FramLin

            If IS_CRS_ECM() Then
                For sp As Integer = FIRST_POS_OF_SPEEDS_SAVED To LAST_POS_OF_SPEEDS_SAVED
                    F = F & "  " & H_SPEED_NAME(sp)
                Next sp
                PRINT_TABLE_ROW(F, LAST_POS_OF_SPEEDS_SAVED)
            End If

            U = Wtabelle2.FramLin
            If ExtPressIdx > 0 Then
                V = EXT_PRESS_VAL()
                If inp(ActualPos).ResaMax = -3 Then
                    ' IndexOf is zero-based, so Left keeps everything before the first "#". A "#"
                    ' at position 0 leaves the format unchanged.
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
            ' Adds one decimal, for example "###0" becomes "###0.0".
            U = U.Replace("#0", "#0.0")
            Call PRINT_TABLE_ROW_123(U, H_dpw)

            U = Wtabelle2.FramLin
            F = Wtabelle2.FramLin

            V = GlycolConc_from_Index(GlycolConcIdx)
            ' The glycol row appears only when a concentration is selected.
            If GlycolConcIdx > 0 Then
                Call PRINT_TABLE_ROW_2(U, V)
            End If

            U = Wtabelle2.FramLin
            Call PRINT_TABLE_ROW_123(U, H_LAT)

            U = Wtabelle2.FramLin
            If Fun = 2 Then
                Call PRINT_TABLE_ROW_123(U, H_Condensed_water)
            End If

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
            ' The error is shown and not rethrown, so the caller goes on with a partly written
            ' table.
            MsgBox(exp.Message + vbCr + exp.ToString + vbCr + exp.Source)
        End Try

    End Sub

End Module

' Lays out offer text and table rows and sends each finished line through SendPrn, or types it
' straight into RtfBox in the rich text box output, and opens, fills and closes Microsoft Word
' documents for the offer. The routines share module fields rather than passing values: F holds
' the line about to be sent, u the text still to split, and X, l, i, f1 and LefPack are also
' overwritten here. The table-row helpers trim the row to NUM_OF_SPEEDS_FILLED value columns and
' then pass it to PRINT_TABLE_ROW, which places the values in tab columns. Word output must run
' WORD_START_DOC first and WORD_END_DOC last, because the message filter registered in the first
' is revoked only in the second.
Imports System.IO
Imports SpreadsheetLight
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Module vbvar




    ''' <summary>
    ''' Sends the frame's lines one at a time until FramLin gives "eof" or TextsActualPos reaches
    ''' the start of the next text group. Empty lines are skipped and not counted.
    ''' </summary>
    Private Sub PrintAll()
        Dim j As Integer
        j = 0
        FrameParm(X)
        Dim EndOfCurr_Gr_Txt As Integer
        ' The end position is fixed here, before the loop, so the test below compares against the
        ' group boundary as it was on entry.
        EndOfCurr_Gr_Txt = StartOfNextTextGrup
        Do
            F = FramLin()
            If F = "eof" Then
                Exit Do
            End If
            If (F <> "") Then
                j = j + 1
                ' Justification is switched on at the second non-empty line and stays on, so only
                ' the first line of the group is sent without it.
                If j = 2 Then
                    PDF_JUSTIFY = True
                End If
                SendPrn()
            End If
        Loop Until TextsActualPos >= EndOfCurr_Gr_Txt
    End Sub
    ''' <summary>
    ''' Splits u at its first "#": F gets the text before it and u keeps the word that starts with
    ''' "#", with every "#" turned into a space. For example, "Air flow: #m3/h rest" gives F = "Air
    ''' flow" and u = "m3/h".
    ''' </summary>
    Private Sub Split_Text()
        Dim i As Integer
        i = u.IndexOf("#")
        ' Without a "#", the whole text becomes F and nothing is left in u.
        If i < 0 Then
            F = u
            u = ""
            Return
        End If

        If i <> 0 Then
            F = u.Substring(0, i)
            u = u.Substring(i)
            i = u.IndexOf(" ")
            If i > 0 Then
                u = u.Substring(0, i)
            End If
        Else
            F = ""
            i = u.IndexOf(" ")
            If i > 0 Then u = u.Substring(0, i)
        End If
        ' Any "#" inside the kept word becomes a space as well, so "#a#b" ends as "a b".
        u = Trim(u.Replace("#", " "))
        F = F.Replace(":", " ")
        F = F.Replace("\", " ")

        ' Each pass turns a run of n spaces into ceil(n/2), so these eight passes reduce any run
        ' of up to 256 spaces to one.
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = F.Replace("  ", " ")
        F = Trim(F)
    End Sub
    ''' <summary>
    ''' Repeats the replacement until the length stops changing, so a run of spaces of any length
    ''' collapses to a single space.
    ''' </summary>
    Private Sub Compress(ByRef f As String)
        Dim LenStr As Integer
        Do
            LenStr = Len(f)
            f = Replace(f, "  ", " ")
        Loop Until Len(f) = LenStr
    End Sub
    ''' <summary>
    ''' Treats the last Speed_Cols words of F as value columns and every earlier word as the
    ''' description. F is ByRef, and the callers here pass the module's F, so each assignment below
    ''' changes that field.
    ''' </summary>
    Private Sub PRINT_TABLE_ROW(ByRef F As String, Speed_Cols As Integer)
        Dim R, PN As Integer
        Compress(F)
        Dim s() As String
        s = Split(F, " ")
        Dim LASTUBOUND As Integer
        Dim UBND As Integer
        UBND = s.Length - 1
        LASTUBOUND = UBND
        ' A trailing space leaves an empty last word, and that word is left out of the rich text
        ' box columns.
        If s(UBND) = "" Then
            LASTUBOUND -= 1
        End If
        Dim lenF, Last_Index, Start_Index As Integer
        ' For "Air flow 100 200 300" with Speed_Cols 3, "Air flow " is sent as text. Then 100, 200
        ' and 300 are typed in the fixed font, each after a tab and, with TabCharPitch 6, padded
        ' on the left to six characters.
        If OutType = OUT_TYPE.rtf_BOX Then
            F = ""
            Last_Index = LASTUBOUND - Speed_Cols
            For R = 0 To Last_Index
                F += s(R) & " "
            Next
            If F <> "" Then
                SendPrn()
            End If

            SelFontName = SelFontNameFixed
            SelectionFontChangeName()
            Start_Index = LASTUBOUND - Speed_Cols + 1
            ' When the row has no more words than value columns, the first word is sent on its own
            ' and the columns start from the second word.
            If Start_Index < 1 Then
                Start_Index = 1
                F = s(0)
                SendPrn()
            End If
            For R = Start_Index To LASTUBOUND
                F = s(R)
                If TabCharPitch > 0 Then
                    lenF = Len(F)
                    If lenF < TabCharPitch Then
                        F = Space(TabCharPitch - lenF) & F
                    End If
                End If
                F = Chr(9) & F
                RtfBox.SelectedText = F
            Next
            SelFontName = SelFontNameProp
            SelectionFontChangeName()
        Else
            ' Here every word, including an empty last one, is counted, and a tab follows each of
            ' the last Speed_Cols + 1 words. "Air flow 100 200 300" with 3 speeds gives "Air flow"
            ' then tab, "100" then tab, "200" then tab, "300" then tab.
            F = ""
            For PN = 0 To UBound(s)
                F += s(PN)
                If PN >= UBound(s) - Speed_Cols Then
                    F += Chr(9)
                Else
                    F += " "
                End If
            Next
            SendPrn()
        End If

        Return
    End Sub
    ''' <summary>
    ''' True when the current position's ResaMax is 0.
    ''' </summary>
    Private Function SCELTA() As Boolean
        SCELTA = inp(ActualPos).ResaMax = 0
    End Function
    ''' <summary>
    ''' Breaks F at spaces into lines of about DescrWidth characters and sends each part followed by
    ''' a "\" line. The rest gets tb appended and is sent last. Returns True when at least one break
    ''' was made.
    ''' </summary>
    Private Function WRAP_TEXT() As Boolean
        WRAP_TEXT = False
        Do
            l = CShort(Len(F))
            X = DescrWidth
            TrovSpace = 0
            If l <= X Then
                Exit Do
            End If
            ' The search starts 10 characters past the width, so a sent part can be up to
            ' DescrWidth + 9 characters long. With width 20 and spaces at 12 and 25 in a
            ' 35-character line, it breaks at 25: 24 characters are sent and the last 10 fit.
            i = X + 10
            Do While i >= 1
                If Mid(F, i, 1) = " " Then
                    f1 = Mid(F, i + 1)
                    F = Left(F, i - 1)
                    SendPrn()
                    F = "\"
                    SendPrn()
                    WRAP_TEXT = True
                    F = f1
                    ' If no space is found, TrovSpace stays 0, the loop ends and the over-long
                    ' text is sent unbroken.
                    TrovSpace = -1
                    Exit Do
                End If
                i -= 1
            Loop

        Loop Until Not TrovSpace

        F += tb
        SendPrn()
        LefPack = 0
    End Function
    ''' <summary>
    ''' In text box mode ExtPressIdx is itself the pressure. Otherwise it is an index into the fan
    ''' type's ExtPress table.
    ''' </summary>
    Private Function EXT_PRESS_VAL() As Single
        If EXT_PRESS_BY_TEXT_BOX() Then
            EXT_PRESS_VAL = ExtPressIdx
        Else
            EXT_PRESS_VAL = FC(FanType).ExtPress(ExtPressIdx)
        End If
    End Function
    Private Sub PRINT_TABLE_ROW_3(u As String)
        Dim PN As Integer
        u = Trim(u)
        ' Each unfilled speed drops one trailing word, so with 1 speed "A B C D E" becomes "A B
        ' C". When no space is left, PN is -1 and nothing is removed.
        If NUM_OF_SPEEDS_FILLED = 2 Then
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
        ElseIf NUM_OF_SPEEDS_FILLED = 1 Then
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
        End If

        F = u
        PRINT_TABLE_ROW(F, NUM_OF_SPEEDS_FILLED)
    End Sub
    Private Sub PRINT_TABLE_ROW_2(u As String, v As Single)
        Dim PN As Integer
        u = Trim(u)
        If NUM_OF_SPEEDS_FILLED = 2 Then
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            ' The same value v is passed once for each filled speed. Any count other than 1 or 2
            ' takes the three-value branch.
            F = USING_(u, v, v)
        ElseIf NUM_OF_SPEEDS_FILLED = 1 Then
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            F = USING_(u, v)
        Else
            F = USING_(u, v, v, v)
        End If
        PRINT_TABLE_ROW(F, NUM_OF_SPEEDS_FILLED)
    End Sub
    ''' <summary>
    ''' v is read from index 1 upward and v(0) is never used, so three speeds need an array of at
    ''' least four elements.
    ''' </summary>
    Private Sub PRINT_TABLE_ROW_123(u As String, v As Single())
        Dim PN As Integer
        u = Trim(u)
        If NUM_OF_SPEEDS_FILLED = 2 Then
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            F = USING_(u, v(1), v(2))
        ElseIf NUM_OF_SPEEDS_FILLED = 1 Then
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            PN = u.LastIndexOf(" ")
            If PN > 0 Then
                u = u.Substring(0, PN)
                u = Trim(u)
            End If
            F = USING_(u, v(1))
        Else
            F = USING_(u, v(1), v(2), v(3))
        End If
        PRINT_TABLE_ROW(F, NUM_OF_SPEEDS_FILLED)
    End Sub
    Private Sub Prt_ONE_OpDat6Speed()

        ' The selected speed column is printed in bold unless SCELTA holds. The same test is
        ' repeated after Print2, so bold is switched off only when it was switched on.
        If SpeedIdx = SELECTED_COLUMN And Not SCELTA() Then
            SelectionFontBold(True)
        End If
        LefPack = 0
        Print2()
        If SpeedIdx = SELECTED_COLUMN And Not SCELTA() Then
            SelectionFontBold(False)
        End If
        Return
    End Sub
    ''' <summary>
    ''' Both connections default to 1/2 inch. DESCR2 stays empty unless there are two coils, though
    ''' conne2 is still filled.
    ''' </summary>
    Private Sub Give_Connections(ByRef DESCR1 As String, ByRef conne1 As String, ByRef DESCR2 As String, ByRef conne2 As String)

        conne1 = "1/2" & """"
        conne2 = "1/2" & """"
        If IS_MTL() Then
            ' Index 0 is empty, so mdIdx should be 1 to 7 here. For example, mdIdx 4 gives 1 1/4"
            ' for the main connection and 1" for the auxiliary one.
            Dim s1 As String() = {"", "3/4", "1", "1", "1 1/4", "1 1/4", "1 1/4", "1 1/4"}
            Dim s2 As String() = {"", "3/4", "3/4", "3/4", "1", "1", "1", "1"}
            conne1 = s1(mdIdx) + """"
            conne2 = s2(mdIdx) + """"

        End If
        If NumOfCoils = 1 Then
            DESCR1 = "In/out water connections"
        Else
            DESCR1 = "In/out water connections main coil"
        End If
        DESCR2 = ""
        If NumOfCoils = 2 Then
            DESCR2 = "In/out water connections auxiliary coil"
        End If

        Return
    End Sub
    Private Sub Give_Dimensions(ByRef DESCR As String, ByRef VALUE As String, ByRef NOTE As String)
        DESCR = "Dimensions (mm) Width, Depth, Height"
        NOTE = ""
        VALUE = ""
        ' And binds tighter than Or, so this reads (MELREMEX and one of the listed series) or OEM.
        ' OEM users take this branch for every series, and only they can reach the CRC, CRT and SK
        ' notes below.
        If (IsUser("MELREMEX") And (IS_CRSO() Or IS_CRS_ECM() Or IS_CVP() Or IS_CVP_ECM() Or IS_MTL() Or IS_MTL_ECM()) Or IsUser("OEM")) Then

            If IS_CRC() Or IS_CRC_ECM() Or IS_CRT() Or IS_CRTECM() Then
                ' The "Without feet" note is given only for Esec 1, 2 or 5.
                If Esec = 1 Or Esec = 5 Or Esec = 2 Then
                    NOTE = "(Without feet)"
                End If
            ElseIf IS_SK() Or IS_SKECM() Then
                NOTE = "(Without grid)"
            End If
            If IsUser("MELREMEX") Then
                VALUE = FC(FanType).SZ(mdIdx).DIMENSION
            Else
                VALUE = H_DIMENSION
            End If
            Return
        End If
        ' These MELREMEX series give H_DIMENSION with the description but never a note.
        If IsUser("MELREMEX") And (IS_CCN() Or IS_CCN_ECM()) Then
            VALUE = H_DIMENSION
            Return
        End If
        If IsUser("MELREMEX") And (IS_CRC() Or IS_CRC_ECM()) Then
            VALUE = H_DIMENSION
            Return
        End If
        If IsUser("MELREMEX") And (IS_SK() Or IS_SKECM()) Then
            VALUE = H_DIMENSION
            Return
        End If
        ' Every other case clears all three outputs, so the caller gets no dimension line at all.
        DESCR = ""
        VALUE = ""
        NOTE = ""
    End Sub
    Private Function REPLACE_CURRENCY_SYMBOLS(ByVal A As String) As String
        ' Only currency code 1 changes the text: each euro sign, with or without brackets, becomes
        ' CHF. Any other code returns A unchanged.
        If CURRENCY_CODE = 1 Then
            A = A.Replace("(€)", "(CHF)")
            A = A.Replace("€", "CHF")
        End If
        Return A
    End Function
    ''' <summary>
    ''' Cuts F at its first "|". A "|" in the first position is left in place, because i is then 1.
    ''' </summary>
    Private Sub Pulisci()
        i = InStr(F, "|")
        If i > 1 Then
            F = Left(F, i - 1)
        End If
    End Sub
    Private Function VERSIONS_CRS_MELREMEX() As String
        Dim Filter As Short
        Dim Conn As Short
        Filter = inp(ActualPos).Filter
        Conn = inp(ActualPos).Connection_Side
        Dim VERS As Short
        ' Treats Filter and Connection_Side as two bits, VERS = 2 × Filter + Conn, so Filter 1
        ' with Conn 0 gives 2. A value other than 0 or 1 matches no test and leaves VERS at 0.
        If Filter = 0 And Conn = 0 Then VERS = 0
        If Filter = 0 And Conn = 1 Then VERS = 1
        If Filter = 1 And Conn = 0 Then VERS = 2
        If Filter = 1 And Conn = 1 Then VERS = 3
        VERSIONS_CRS_MELREMEX = DescrOfVERSIONS_CRS_MELREMEX(VERS)
    End Function

    Private Sub WORD_END_DOC()

        If Not IsUser("MELREMEX") Then
            WORD_Add_Picture()
        End If
        WORD_HeaderFooter()

        ' In visible mode Word is left open for the user, with the selection moved to the
        ' document's first line (wdGoToLine, wdGoToFirst).
        If OutType = OUT_TYPE.MS_WORD_VISIB Then
            Dim What As Integer
            What = 3
            Dim Which As Integer
            Which = 1
            Selection.GoTo(What, Which)
            Application.Visible = True
            Application.ScreenUpdating = True
            Application.DisplayAlerts = -1    'PREVENTS ASKING SAVE THE FILE
        Else
            System.Windows.Forms.Application.DoEvents()
            Application.Application.PrintPreview = False
            Dim Range As Integer
            Range = 0   '0=PRINT WHOLE DOC wdPrintAllDocument = 0
            Dim Item_ As Integer
            Item_ = 0
            Dim PageType As Integer    '    wdPrintAllPages = 0,   wdPrintEvenPagesOnly = 1
            PageType = 0
            ' The print runs in the foreground, covers the whole document and makes one copy.
            ThisDocument.PrintOut(Background:=False, Append:=False, Range:=Range, Item:=Item_, Copies:=1, PageType:=PageType,
                                      PrintToFile:=False, ManualDuplexPrint:=False)

            ' Messages are pumped for one second before Close and again before Quit, giving Word
            ' time between the calls.
            Dim t3 As Date = Date.UtcNow.AddSeconds(1)
            Do While Date.UtcNow < t3
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            Dim SaveChanges As Integer
            SaveChanges = 0
            ' 0 closes the document without saving, and Quit gets the same value.
            ThisDocument.Close(SaveChanges)
            t3 = Date.UtcNow.AddSeconds(1)
            Do While Date.UtcNow < t3
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop

            Application.Application.Quit(SaveChanges)
        End If
        ' References are dropped on both paths before the filter registered by WORD_START_DOC is
        ' revoked.
        Application = Nothing
        ThisDocument = Nothing
        Selection = Nothing
        WdRng = Nothing
        MessageFilter.Revoke()
    End Sub
    Private Sub WORD_Add_Picture()
        ' No drawing is added when accessories are being selected or StampoDISE is 0.
        If AccesoriesSelection OrElse InOff.StampoDISE = 0 Then Return

        b = Get_Drawing_File_Name()
        If b = "" Then
            Exit Sub
        End If
        Dim PicFile As String = b
        ' Names containing "PELNEDOR." are embedded resources. They are saved to DRAWING.jpg in
        ' the user's data folder, overwriting it each time, because AddPicture needs a file path.
        If PicFile.Contains("PELNEDOR.") Then
            Dim myStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(PicFile)
            Dim bmp As New Bitmap(myStream)
            PicFile = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "DRAWING.jpg")
            bmp.Save(PicFile, Imaging.ImageFormat.Jpeg)
            bmp.Dispose() : myStream.Dispose()

        ElseIf Not File.Exists(PicFile) Then
            Exit Sub

        End If
        ' The drawing goes on a new page after the end of the current section.
        Selection.EndOf(wdSection, wdMove)
        Selection.Collapse(Direction:=wdCollapseEnd)
        Selection.TypeParagraph()
        Selection.TypeText(" ")
        Dim wdPageBreak As Integer
        wdPageBreak = 7 ' wdPageBreak = 7 WD.COSTANT VALUE
        Selection.InsertBreak(wdPageBreak)
        Selection.TypeParagraph()
        Selection.TypeText(" ")
        Dim PageWidth As Single = ThisDocument.PageSetup.PageWidth
        Dim LeftMargin As Single = ThisDocument.PageSetup.LeftMargin
        Dim RightMargin As Single = ThisDocument.PageSetup.RightMargin
        Dim UsableWidth As Single = PageWidth - LeftMargin - RightMargin

        Dim PageHeight As Single = ThisDocument.PageSetup.PageHeight
        Dim TopMargin As Single = ThisDocument.PageSetup.TopMargin
        Dim BottomMargin As Single = ThisDocument.PageSetup.BottomMargin
        Dim UsableHeight As Single = PageHeight - BottomMargin - TopMargin

        ' Not linked, but saved in the document, and stretched to the page size less the margins.
        ThisDocument.Shapes.AddPicture(PicFile, False, True, 0.0F, 0.0F, UsableWidth, UsableHeight)

        Selection.EndOf(wdSection, wdMove)
        Selection.Collapse(Direction:=wdCollapseEnd)
        Selection.TypeParagraph()
        ' A page break follows the drawing for every position except the last.
        If ActualPos <> InOff.NumOfPositions Then
            Selection.InsertBreak(wdPageBreak)
        End If

    End Sub
    ''' <summary>
    ''' Creates Word when App holds none yet. WordUnavailableMsg says why the offer cannot go to Word,
    ''' and is empty when it can: Word must start and be 2002 (10) or later, the first with the table
    ''' styles WORD_PrtPrez adds.
    ''' </summary>
    Private Sub Word_VerifyVersion(ByRef App As Object)
        WordUnavailableMsg = ""
        Try
            If App Is Nothing Then App = CreateObject("Word.Application")
            ' Val reads only the leading number, so a version such as "16.0" gives 16. When the
            ' version is too old, App is kept and only the message is set.
            If Val(App.Version) < 10 Then WordUnavailableMsg = "MS Word " & App.Version & " is too old for the offer: Word 2002 or later is needed."
        Catch ex As Exception
            App = Nothing
            WordUnavailableMsg = "MS Word is not available, so the offer cannot be written to Word." & vbCr & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new document on Word's default template, hidden while the offer is written into it, and
    ''' points ThisDocument and Selection at it. The table style of WORD_PrtPrez belongs to a document,
    ''' so it is made anew in each one. Pairs with MessageFilter.Revoke in WORD_END_DOC.
    ''' </summary>
    Private Sub WORD_START_DOC()
        MessageFilter.Register()
        ' Word stays hidden and does not redraw until WORD_END_DOC makes it visible, or prints and
        ' quits.
        Application.Visible = False
        Application.ScreenUpdating = False
        ThisDocument = Application.Documents.Add
        Selection = Application.Selection
        MyTableStyleName = ""
    End Sub

End Module

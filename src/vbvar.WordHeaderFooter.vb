' Sets up the Word report's page headers and footers, and adds a conditional page break.
' WORD_HeaderFooter picks a logo and size by the current user and writes a right-aligned bold
' italic line into header 1, followed by a page-number field and the logo. It then calls
' WORD_PRINT_FOOT_NOTE to fill both footers of the first section. Finally it adds the same logo to
' header 2, reusing the path it settled on earlier. WORD_CHK_PAGE_BREAK works on its own and
' inserts a break when the space left above the bottom margin is between one and two inches.
Option Explicit On
Imports System.Reflection
Imports System.Threading

Partial Module vbvar

    Private Sub WORD_HeaderFooter()
        Dim Chemin As String
        Dim Header, FirstPageHeader, HeaderRange As Object
        Dim _w, _h As Single
        Dim T As String, HeaderIndex As Integer
        Dim AlignRight As Integer
        ' Chemin ends up as one of three things: a name starting with "PELNEDOR." for an image
        ' embedded in the assembly, a logo.bmp path in the current directory, or empty for no
        ' logo. _w and _h are the size later passed to AddPicture.
        Chemin = ""
        'logo PELNEDOR
        If IsUser("JALRAREL") Then
            If PROG_USER2 = "HITACHI" Then
                Chemin = "PELNEDOR.logo HITACHI.jpg"
                _w = 117
                _h = 43
            Else
                Chemin = "PELNEDOR.MarchioJALRAREL-1.jpg"
                _w = 124
                _h = 42
            End If
        ElseIf IsUser("FAIR") Then
            Chemin = "PELNEDOR.FRANCE-AIR-logo FA Quadri noir.jpg"
            _w = 110 : _h = 19
        ElseIf IsUser("FLAKT") Then
            Chemin = "PELNEDOR.logo.bmp"
            _w = 102 : _h = 37.5
        ElseIf IsUser("TRANE") Then
            Chemin = "PELNEDOR.LOGO_TRANE.jpg"
            _w = 150 : _h = 50.25
        ElseIf IsUser("VENTERRA") Then
            Chemin = "PELNEDOR.Logo_Systemair.jpg"
            _w = 140 : _h = 29.2
        ElseIf IsUser("ARBONIA") Then
            Chemin = "PELNEDOR.Arbonia.jpg"
            _w = 75 : _h = 21.760798
        ElseIf IsUser("HOVAL") Then
            Chemin = "PELNEDOR.HO_Logo_4c_rot.jpg"
            _w = 80 : _h = 28.4
        ElseIf IsUser("SABIANA") Then
            Chemin = "PELNEDOR.LOGO_CATALOGO.JPG"
            _w = 75 : _h = 42.5
        ElseIf IsUser("ALARKO OEM") Then
            Chemin = ""
        ElseIf IsUser("FAIR") Then
            Chemin = ""
        Else
            Chemin = CurDir() & "\logo.bmp"
            _w = 29.25
            _h = 48.5
        End If

        FrameParm(39)
        ' T is built from padding, the FramLin() text, InOff.NumOff and FramLin() again.
        ' FrameParm(39) runs before either FramLin call.
        T = "                   " & FramLin()
        T = T & " " & InOff.NumOff & "  "
        ' For this user everything built so far is replaced by spaces of the same length, so the
        ' right-aligned line keeps its width.
        If IsUser("VENTERRA") Then T = Space(Len(T))
        T = T & "    " & FramLin() & " "
        HeaderIndex = 1
        Header = ThisDocument.Sections(1).Headers(HeaderIndex)
        AlignRight = 2
        HeaderRange = Header.Range
        With HeaderRange
            .ParagraphFormat.Alignment = AlignRight
            .Font.Size = 12
            .Font.Bold = True
            .Font.Italic = True
            ' Collapse(wdCollapseEnd) moves to the end of the text, so the page-number field
            ' (type 33) is added after it rather than over it.
            .Text = T : .Collapse(wdCollapseEnd)

            Try
                .Fields.Add(HeaderRange, 33)       'VBA fields
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            Header.Range.Move(6)
            Header.Range.insertAfter(" -")      'rajoute le 030214

            ' Only a plain file path is checked on disk. An embedded name is not a file and an
            ' empty path means no logo, so neither raises the warning.
            If Not (Chemin.Contains("PELNEDOR.")) And (Chemin <> "") And (Dir$(Chemin, vbNormal) = "") Then
                MsgBox("image file missing")
            Else
                'logo PELNEDOR
                If Chemin.Contains("PELNEDOR.") Then
                    Dim stream As System.IO.Stream
                    Dim Logo As Bitmap
                    ' AddPicture needs a file, so the embedded image is saved as DRAWING.JPG in
                    ' the user's application-data folder. Chemin is repointed at that file, so
                    ' header 2 picks up the same picture later.
                    stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(Chemin)
                    Logo = New Bitmap(stream)
                    Chemin = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "DRAWING.JPG")
                    Logo.Save(Chemin, System.Drawing.Imaging.ImageFormat.Jpeg)
                    Logo.Dispose() : stream.Dispose()
                End If

                If Chemin <> "" Then
                    Header.Shapes.AddPicture(Chemin, False, True, 0, 0, _w, _h)  'autre méthode avec fichier image
                End If
            End If
        End With
        HeaderIndex = 2      '26/02/14 modif footer impair 4
        ' Header 2 gets only the right alignment and the logo, not the text line. The footers are
        ' written between the two logo insertions.
        FirstPageHeader = ThisDocument.Sections(1).Headers(HeaderIndex)

        'PRINT the footnote bloc
        FirstPageHeader.Range.ParagraphFormat.Alignment = AlignRight

        WORD_PRINT_FOOT_NOTE()

        If Chemin <> "" Then
            'Cherche si le fichier image personnalisé est présent dans CurrentUserApp
            If Dir$(Chemin, vbNormal) <> "" Then
                FirstPageHeader.Shapes.AddPicture(Chemin, False, True, 0, 0, _w, _h)  'autre méthode avec fichier image
            End If
        End If
    End Sub

    Private Sub WORD_PRINT_FOOT_NOTE()
        Dim Footer, FooterRange As Object
        ' Footer 1 always gets the certification and version text. A second paragraph with the
        ' message and link is added only when a message is set.
        Footer = ThisDocument.Sections(1).Footers(1) 'PRINT the footnote  01/01/16
        FooterRange = Footer.Range
        FooterRange.Font.Bold = -1 : FooterRange.Font.Size = 10

        FooterRange.Text = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
        If Certif_Message_EUROVENT <> "" Then FooterRange.Text = FooterRange.Text & vbCr & Certif_Message_EUROVENT & " http://" & Certif_Link_EUROVENT

        FooterRange.ParagraphFormat.Alignment = 1
        FooterRange = Nothing
        ' The page number goes in after the text, which would replace it.
        Footer.PageNumbers.Add(2)

        ' Footer 2 repeats footer 1's text, bold and size, but is given no page number.
        Footer = ThisDocument.Sections(1).Footers(2) 'PRINT the footnote
        With Footer.Range
            .Text = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
            If Certif_Message_EUROVENT <> "" Then .Text = .Text & vbCr & Certif_Message_EUROVENT & " http://" & Certif_Link_EUROVENT
            .Font.Bold = -1 : .Font.Size = 10
            .ParagraphFormat.Alignment = 1
        End With
    End Sub

    Private Sub WORD_CHK_PAGE_BREAK()
        'Chk forced page break --> add line 17/06/2014
        Selection.EndOf(wdSection, wdMove) : Selection.TypeParagraph() : Selection.TypeText(" ") : System.Windows.Forms.Application.DoEvents()
        ' The pause and the DoEvents calls around it let Word lay out the typed paragraph before
        ' the cursor's position is read.
        Thread.Sleep(100)
        System.Windows.Forms.Application.DoEvents()
        Dim ysel, marge As Single
        ' The position and page measures are divided by 72, turning points into inches to match
        ' the one- and two-inch tests. Example: an 11-inch page with a 1-inch bottom margin and
        ' the cursor at 9 inches gives marge = 11 - 1 - 9 = 1, which falls to Case Else, so a
        ' break is inserted. With the cursor at 9.5 inches, marge is 0.5 and nothing is inserted.
        ysel = Selection.Information(6) / 72.0F
        marge = CSng(ThisDocument.PageSetup.PageHeight / 72.0F) - (ThisDocument.PageSetup.BottomMargin / 72.0F) - ysel
        Select Case marge
            Case Is < 1  'test infèrieur à 1 pouce--> pas de rupture
            Case Is >= 2
            Case Else 'si marge entre 1 et 2 pouce --> rupture
                Dim wdPageBreak As Integer = 7
                Selection.InsertBreak(wdPageBreak)
        End Select
    End Sub

End Module

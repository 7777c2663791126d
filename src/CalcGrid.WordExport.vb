Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Drawing
Imports PdfFileWriter

Partial Friend Class CalcGrid

    Private ThisDocument As Object
    Private WdSln As Object
    Private Wdtbl As Object

    'This procedure prints the EUROVENT foot note with company logo.
    '--------------------------------------------------------------------------
    Private Sub PDF2_PRINT_FOOT_NOTE()
        Dim EUROVENT_Y As Single = 0.6
        Dim EUROVENT_X As Single = 0.6
        Dim TxtHeig As Single = 10

        'This section has to be customized by company 
        If IsUser("CARRIER") Then
            'I print the text of the footer with the company logo 
            '-----------------------------------------------------
            Const Perc_Wid As Short = 20    'Percentage width of the logo on the page
            ' Leaves a half-inch margin on each side, gives 80% of the rest to the note and keeps
            ' 0.1 in as a gap. On an 8.5 in page this is 7.5 * 0.8 - 0.1 = 5.9 in.
            Dim Box_Wid As Single = (PDF2_PageWidth - 1) * (1 - (Perc_Wid / 100)) - 0.1
            Dim Foot_Note As PdfFileWriter.TextBox = New PdfFileWriter.TextBox(Box_Wid, 0, 0.5)
            ' This puts the right edge of the note on the right margin. On an 8.5 in page, X = 8.5
            ' - 0.5 - 5.9 = 2.1 in.
            EUROVENT_X = PDF2_PageWidth - 0.5 - Box_Wid 'Calculate the position of the note 
            Foot_Note.AddText(ArialBold, TxtHeig, DrawStyle.Normal, "CONTOSO participates in the ECP program for Fan Coil Units (Ducted and non Ducted). The certified performances, conditions and the certification of the software must be verified at: ")

            Dim HTTP As String = "http://www.eurovent-Certification.com"
            Dim ArialItalic As PdfFont = PdfFont.CreatePdfFont(Document, "Arial", FontStyle.Italic, True)
            Foot_Note.AddText(ArialItalic, TxtHeig, DrawStyle.Normal, Drawing.Color.Blue, HTTP, HTTP)
            a = vbCrLf & EUROVENT_CERTIFIED & "  --  Software " & ProgramVersionEUROVENT
            Foot_Note.AddText(ArialBold, TxtHeig, DrawStyle.Normal, a)
            'this is necessary to allineate the picture to the right of text-box
            Dim Posy As Single = PDF_Y + 0.5
            Contents.DrawText(EUROVENT_X, Posy, 0.6, 0, 0, 0, TextBoxJustify.Left, Foot_Note, Page)

            'Draws the full image onto a PDF
            '---------------------------------
            Dim oImage As System.Drawing.Bitmap = Nothing
            a = "PELNEDOR.CARRIER EUROVENT Verde2.jpg"
            ' The name must match the embedded resource including the namespace prefix. If it does
            ' not, S is Nothing and the Bitmap constructor throws.
            Dim S As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(a)
            oImage = New Bitmap(S)
            If oImage IsNot Nothing Then
                'Calculate the ratio between height and width of the image
                Dim ImageAspectRatio As Single = oImage.Height / oImage.Width
                'Get the image object
                Dim oImageCtrl As PdfImageControl = New PdfImageControl
                oImageCtrl.ImageQuality = 75
                Dim oPdfImg As PdfImage = New PdfImage(Document, oImage, oImageCtrl)
                ' The logo takes the other 20%. On an 8.5 in page it is 1.5 in wide, from 0.5 to
                ' 2.0 in, which leaves the 0.1 in gap before the note at 2.1 in.
                Dim Img_Width As Single = (PDF2_PageWidth - 1) * Perc_Wid * 0.01
                Dim Img_Height As Single = Img_Width * ImageAspectRatio
                Dim Img_x As Single = 0.5
                ' Img_y is the bottom of the image, so its top edge sits 0.05 in below the top of
                ' the note at PDF_Y + 0.5.
                Dim Img_y As Single = PDF_Y + 0.5 - Img_Height - 0.05
                Contents.DrawImage(oPdfImg, Img_x, Img_y, Img_Width, Img_Height)
                oImage.Dispose() : S.Dispose()
            End If
        Else
            If ATLAS_PROGRAM_VERSION Then
                EUROVENT_Y = EUROVENT_Y - ArialBold.LineSpacing(TxtHeig)
                Contents.DrawText(ArialBold, TxtHeig, EUROVENT_X, EUROVENT_Y, TextJustify.Left, DrawStyle.Normal, Drawing.Color.Black, EUROVENT_CERTIFIED & "  --  Software " & ProgramVersionEUROVENT)
            Else
                If Certif_Message_EUROVENT <> "" Then
                    Contents.DrawText(ArialBold, TxtHeig, EUROVENT_X, EUROVENT_Y, TextJustify.Left, DrawStyle.Normal, Drawing.Color.Black, EUROVENT_CERTIFIED & " - " & ProgramVersionEUROVENT & " - " & Certif_Message_EUROVENT)
                    EUROVENT_Y = EUROVENT_Y - ArialBold.LineSpacing(TxtHeig)
                    Contents.DrawWebLink(Page, ArialBold, TxtHeig, EUROVENT_X, EUROVENT_Y, Certif_Link_EUROVENT, "http://" & Certif_Link_EUROVENT)
                End If
            End If
            'This section is the same for everyone 
            EUROVENT_X = PDF2_PageWidth - 0.8F
            ' The page number goes on the same line as the last footer line drawn. PageCount
            ' equals the number of the page most recently added.
            Contents.DrawText(ArialBold, TxtHeig, EUROVENT_X, EUROVENT_Y, TextJustify.Left, DrawStyle.Normal, Drawing.Color.Black, "- " & Document.PageCount & " -")
        End If
    End Sub

    Private Sub PDF2_Table_TableStartEvent(ByVal Table As PdfTable, ByVal TableStartPos As Double) Handles PDF2_Table.TableStartEvent
        Table_Closed = False
    End Sub

    ''' <summary>
    ''' On return, a holds the saved file path instead of the resource name. Every call overwrites
    ''' the same DRAWING.JPG.
    ''' </summary>
    Private Sub SAVE_FILE(ByRef a As String)
        Dim ImgStream As Stream
        ImgStream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(a)
        Dim Img As Drawing.Bitmap = New Bitmap(ImgStream)
        a = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "DRAWING.JPG")
        Img.Save(a, System.Drawing.Imaging.ImageFormat.Jpeg)
        Img.Dispose() : ImgStream.Dispose()
    End Sub

    'Adds a picture to a Word document, at the location of the insertion point
    '-----------------------------------------------------------------------------
    Private Sub WORD_Add_Picture(ByVal File_Name As String, Optional ByVal PercWid As Single = 25, Optional ByVal ImgWid As Single = 2089, Optional ByVal ImgHig As Single = 631)
        ' Any failure is swallowed, and the picture is simply not added.
        Try
            ' Page dimensions in points.
            WdSln.TypeText(" ")
            Dim PageWidth As Single = ThisDocument.PageSetup.PageWidth
            Dim LeftMargin As Single = ThisDocument.PageSetup.LeftMargin
            Dim RightMargin As Single = ThisDocument.PageSetup.RightMargin
            'calculate the width and the height of the picture
            Dim LargeW As Single = PageWidth - LeftMargin - RightMargin
            Dim newW As Single = (LargeW) * PercWid / 100
            ' The defaults give the logo's proportions. With a 468 pt usable width, newW = 117 and
            ' newH = 117 * 631 / 2089, about 35.3 pt.
            Dim newH As Single = newW * ImgHig / ImgWid
            Dim TopMargin As Single = ThisDocument.PageSetup.TopMargin
            Dim DocShapes As Object = ThisDocument.Shapes
            Dim Fl_Name As String
            ' Only a path containing ":\" is taken as absolute. Anything else is resolved against
            ' the current directory.
            If InStr(File_Name, ":\", CompareMethod.Binary) > 0 Then
                Fl_Name = File_Name
            Else
                Fl_Name = CurDir() & "\" & File_Name
            End If

            ' This offset makes the picture end at the right edge of the usable width.
            Dim orgH_Position As Single = LargeW - newW
            Dim orgV_Position As Single = 0

            If File.Exists(Fl_Name) Then
                ' The picture is embedded rather than linked, so the file on disk is not needed
                ' later.
                DocShapes.AddPicture(Fl_Name, False, True, orgH_Position, orgV_Position, newW, newH)
            End If
        Catch ex As Exception
        End Try
    End Sub


    'This procedure prints the EUROVENT for WORD file format. it is executed when the program ends
    '=================================================================================================
    Private Sub WORD_PRINT_FOOT_NOTE()

        ' Returns here so the common footer below is not written for this company.
        If IsUser("CARRIER") Then 'this is for the company that participates at Eurovent CBT other than this macro.
            Call WORD_PRINT_FOOT_NOTE_CARRIER()
            Return
        End If
        'This section is the same for everyone 
        Dim myFooter As Object
        myFooter = ThisDocument.Sections(1).Footers(1)
        With myFooter.Range
            .Font.Bold = -1
            .Font.Size = 12
            .Font.color = vbBlack
            If ATLAS_PROGRAM_VERSION Then
                .Text = EUROVENT_CERTIFIED & "  --  Software " & ProgramVersionEUROVENT
            Else
                .Text = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
                ' Assigning .Text replaces the whole footer text. vbCr starts a second paragraph.
                If Certif_Message_EUROVENT <> "" Then .Text = .Text & vbCr & Certif_Message_EUROVENT & " http://" & Certif_Link_EUROVENT
            End If
            .ParagraphFormat.Alignment = 1
        End With
        ' 2 aligns the page number to the right. It is added after the text, which would replace it.
        myFooter.PageNumbers.Add(2)
    End Sub

    Private Sub WORD_PrintOneLin(ByVal Print_Accessory As Short)
        Dim cln As Integer

        ' Lets the form repaint during the export, but other events can run here too.
        System.Windows.Forms.Application.DoEvents()
        ' Rows are 1-based and advance after every line, so a row is added once the preset rows
        ' run out.
        If Wd_Tbl_row > NumOfRows Then Wdtbl.Rows.Add
        cln = 0
        If Print_Accessory > 0 Then         'This code print the accessories in NORMAL FONT AND NOT IN COLOR
            ' This loop uses the form field i, so its value changes for any caller.
            For i = 1 To 2
                'Print cell with its attributes. 
                Wdtbl.Cell(Wd_Tbl_row, i).Range.Text = Trim(TextAtCol(i))
                Wdtbl.Cell(Wd_Tbl_row, i).Borders.Enable = 1
            Next
        Else                                ' This print condensator and coils line
            With Me
                For i = 1 To LastTxtsPrint
                    ' Zero-width columns are skipped and the rest are packed into consecutive Word
                    ' columns. The table needs one column per nonzero width.
                    If Col_Wid(i) > 0 Then
                        cln = cln + 1
                        Wdtbl.Cell(Wd_Tbl_row, cln).Range.Text = Trim(TextAtCol(i))
                    End If
                Next i
            End With
            Dim ColorCell As Object = Wdtbl.Rows(Wd_Tbl_row).Range
            If Fun = 2 Then                 'This is a condensator 
                ColorCell.Font.Color = &HFF0000 '= vbBlue
            Else
                ColorCell.Font.Color = vbRed
            End If
            ColorCell.font.Bold = -1
            ColorCell.ParagraphFormat.Alignment = 1
        End If
        Wd_Tbl_row = Wd_Tbl_row + 1
    End Sub

    'it prints a text on the word file
    '===========================================================================
    Private Sub WORD_Print_TEXT(ByVal a As String)
        WdSln.TypeText(a)
        WdSln.TypeParagraph()
    End Sub
    'This procedure Is used to initialize the header of the file.
    Private Sub WORD_Header()
        Dim NameIm As String = ""
        Dim WidIm As Single
        Dim HigIm As Single
        Dim SecHead As Object

        NameIm = "PELNEDOR.Carrier_Standard_CMYK.jpg"
        Dim ApBuffer As Bitmap = Image.FromStream(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(NameIm))
        ' The logo is saved to the current directory under its resource name, which is where the
        ' Dir check looks for it.
        ApBuffer.Save(NameIm, System.Drawing.Imaging.ImageFormat.Jpeg)
        ApBuffer.Dispose()

        ' The size is in points: 78 wide by about 42.7 high.
        WidIm = 12 * 6.5
        HigIm = 8 * 16 / 3

        'Create the message that has to be printed on the header
        '=========================================================
        Dim MessageOnHeader As String = EUROVENT_CERTIFIED & " - Software " & ProgramVersionEUROVENT
        Dim CrrDate As String = "Date: " & Date.Today.ToShortDateString
        Dim HeaderType As Integer = 1
        SecHead = ThisDocument.Sections(1).Headers(HeaderType)
        Dim HeaderAlign As Integer = 2
        With SecHead.Range
            .ParagraphFormat.Alignment = HeaderAlign
            .Font.Size = 12
            .Font.Bold = True
            .Font.ColorIndex = 1
            .Font.Italic = False
            .Text = CrrDate & vbCr & MessageOnHeader
            ' 0 collapses the range to its end, after the header text.
            .Collapse(0)
            If NameIm <> "" Then
                If Dir(NameIm) = "" Then
                    MsgBox("image file missing")
                Else
                    ' The anchor for an inline picture is the range in which it is inserted. Word
                    ' takes a bare name from its own folder, so it gets the full path.
                    SecHead.Shapes.AddPicture(IO.Path.GetFullPath(NameIm), False, True, 0, 0, WidIm, HigIm)
                End If
            End If
        End With
    End Sub
    ' This procedure prints the company foot note
    '------------------------------------------------------
    Private Sub WORD_PRINT_FOOT_NOTE_CARRIER()
    End Sub
End Class

Imports Xunit
Imports PELNEDOR
Imports DocumentFormat.OpenXml.Packaging

Public Class OfferTests
    Implements IDisposable

    ' PATH and the folder as they were before the test put its stand-ins first; put back after each test.
    Private ReadOnly SavedPath As String = Environment.GetEnvironmentVariable("PATH")
    Private ReadOnly SavedDir As String = Environment.CurrentDirectory

    ''' <summary>
    ''' Runs after each test, since xUnit makes one instance per test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PATH", SavedPath)
        Environment.CurrentDirectory = SavedDir
    End Sub

    ''' <summary>Starts on the sample project: A1 an SK (4 units, 2 accessories), B2 a CRC (3 speeds), C3 a CRS ECM.</summary>
    Private Shared Sub LoadSample()
        MainProg.LoadProgramData(MainProg.DataFile("sample.prj"))
    End Sub

    ''' <summary>The files handed to the stand-in Command (xdg-open or lp), waiting for one when one is expected.</summary>
    Private Shared Function CallsIn(ByVal Folder As String, ByVal Command As String, ByVal Expected As Boolean) As String
        ' The expected flag becomes the count to wait for: 1 when a call should come, 0 otherwise.
        Return String.Join(vbLf, StandIns.Logged(Folder, Command, If(Expected, 1, 0)))
    End Function

    <Fact>
    Public Sub OfferWindowShowsTheOfferOfAllPositionsAndBackReturns()
        LoadSample()
        Dim shown As String = ""
        ' A WinForms Timer keeps ticking inside ShowDialog's message loop.
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 200}
        ' The offer is built when the window is shown; the build lets the timer tick meanwhile.
        AddHandler tmr.Tick, Sub()
                                 shown = PELNEDOR.My.MyProject.Forms.OfferShow.Rich_Text.Text
                                 ' The user data comes last, so "e-mail: " in the text means the
                                 ' build has finished.
                                 If Not shown.Contains("e-mail: ") Then Exit Sub
                                 tmr.Stop()
                                 ' Back ends the dialog with Retry, the result the assertion
                                 ' expects.
                                 PELNEDOR.My.MyProject.Forms.OfferShow.Cmd_Back.PerformClick()
                             End Sub
        tmr.Start()
        Assert.Equal(System.Windows.Forms.DialogResult.Retry, PELNEDOR.My.MyProject.Forms.OfferShow.ShowDialog())
        ' Carriage returns are removed so the expected strings can use vbLf alone.
        Dim t As String = shown.Replace(vbCr, "")
        ' Header, every position with its model, conditions, performance and technical data.
        Assert.Contains("Customer: " & vbTab & "Example Building Services Ltd" & vbTab & "15/12/2026", t)
        Assert.Contains("Offer No.: " & vbTab & "2026/117" & vbTab & "Page 1", t)
        Assert.Contains("Position A1 - Open-plan offices", t)
        Assert.Contains("SkyStar SK 20-S grid 600x600 - 2-pipe system (1 coil)", t)
        Assert.Contains("Cooling capacity: 2000 W", t)
        Assert.Contains("Water flow rate l/h  " & vbTab & "   353", t)
        Assert.Contains("Heating capacity W  " & vbTab & "  3300", t)
        Assert.Contains("Position B2 - Meeting rooms", t)
        Assert.Contains("Fan coil unit CRC 30-MV", t)
        Assert.Contains("Total cooling capacity W  " & vbTab & "  2500" & vbTab & "  3100" & vbTab & "  3600", t)
        Assert.Contains("Air flow (m3/h) " & vbTab & "      380 " & vbTab & "      500 " & vbTab & "      620", t)
        Assert.Contains("Position C3 - Reception", t)
        Assert.Contains("Heating capacity:   3000 W", t)
        Assert.Contains("Water inlet temperature °C  " & vbTab & "  50.0", t)
        ' Accessories with their pieces and prices, the prices and the totals of each position.
        Assert.Contains("Accessories" & vbLf & vbLf & "Wall-mounted electronic thermostat (9060110 / TC-SK)", t)
        ' Columns are price, pieces, total, discount % and net: 690.00 × 4 = 2760.00, and 30 % off
        ' gives 1932.00.
        Assert.Contains("SK 20-S grid 600x600 (SK20S)" & vbTab & " 690.00" & vbTab & " 4" & vbTab & " 2760.00" & vbTab & " 30.00" & vbTab & " 1932.00", t)
        ' 64.50 × 4 = 258.00; 258.00 × 0.70 = 180.60.
        Assert.Contains("Condensate drain pump (9060130 / PSC-SK)" & vbTab & " 64.50" & vbTab & " 4" & vbTab & " 258.00" & vbTab & " 30.00" & vbTab & " 180.60", t)
        ' Position A1: 2760 + 340 (thermostat) + 258 = 3358.00 gross, and 1932 + 238 + 180.60 =
        ' 2350.60 net.
        Assert.Contains("Total " & vbTab & vbTab & vbTab & "3358.00 " & vbTab & vbTab & "2350.60", t)
        ' Positions B2 and C3 have a single line each: 1640 × 0.70 = 1148 and 1150 × 0.70 = 805.
        Assert.Contains("Total " & vbTab & vbTab & vbTab & "1640.00 " & vbTab & vbTab & "1148.00", t)
        Assert.Contains("Total " & vbTab & vbTab & vbTab & "1150.00 " & vbTab & vbTab & "805.00", t)
        ' The closing conditions and the user data.
        Assert.Contains("Validity: 30 days from the offer date.", t)
        Assert.Contains("Demo Climate Sales Ltd", t)
        Assert.Contains("e-mail: sales@example.com", t)
    End Sub

    <Theory>
    <InlineData("SAVE", False, False)>
    <InlineData("PRINT", False, True)>
    Public Sub OfferToPdfIsSavedThenViewedOrPrinted(ByVal View As String, ByVal Viewed As Boolean, ByVal Printed As Boolean)
        LoadSample()
        Dim calls As String = StandIns.RecordInto()
        Dim pdf As String = IO.Path.Combine(IO.Path.GetTempPath(), "offer.pdf")
        ' Deleted first, so opening it below proves this export wrote it.
        IO.File.Delete(pdf)
        PUBLIC_DEFS.ProjArchiv = pdf
        ' The text from InlineData is turned into the PDF_VIEW member of the same name.
        vbvar.PDFVIEW = CType([Enum].Parse(GetType(Utils.PDF_VIEW), View), Utils.PDF_VIEW)
        vbvar.PDF2_EXPORT_OFFER()
        ' Import mode opens the file for reading, which is enough to count its pages.
        Dim doc = PdfSharp.Pdf.IO.PdfReader.Open(pdf, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        ' Three positions with their tables, descriptions and the closing text take five pages.
        Assert.Equal(5, doc.PageCount)
        ' SAVE makes neither call; PRINT makes only the lp call.
        Assert.Equal(Viewed, CallsIn(calls, "xdg-open", Viewed).Contains(pdf))
        Assert.Equal(Printed, CallsIn(calls, "lp", Printed).Contains(pdf))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub PdfButtonSavesWhereTheDialogSaysOrNothingWhenCancelled(ByVal Save As Boolean)
        LoadSample()
        Dim calls As String = StandIns.RecordInto()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "offer-tests-projects")
        IO.Directory.CreateDirectory(folder)
        ' The offer number appears in the file name with a dash in place of its slash.
        Dim pdf As String = IO.Path.Combine(folder, "Offer 2026-117.pdf")
        IO.File.Delete(pdf)
        ' The save dialog opens in the projects folder taken from this setting.
        NotDLL.My_Settings.PercorsoArchiviazioneProgetti = folder
        Dim window = PELNEDOR.My.MyProject.Forms.OfferShow
        Dim opened As New System.Windows.Forms.Timer With {.Interval = 200}
        ' Started just before the PDF click, because that click blocks in the save dialog; 500 ms
        ' gives the dialog time to open.
        Dim answer As New System.Windows.Forms.Timer With {.Interval = 500}
        ' Once the offer is shown: PDF, then Save or Cancel in the save dialog, then Back.
        AddHandler answer.Tick, Sub()
                                    answer.Stop()
                                    ' The save dialog is the one open form that is not the offer
                                    ' window.
                                    Dim dialog As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().First(Function(f) f IsNot window)
                                    If Save Then dialog.AcceptButton.PerformClick() Else dialog.CancelButton.PerformClick()
                                End Sub
        AddHandler opened.Tick, Sub()
                                    If Not window.Rich_Text.Text.Contains("e-mail: ") Then Exit Sub
                                    opened.Stop()
                                    answer.Start()
                                    ' PDF blocks until the dialog is answered, and only then does
                                    ' Back close the offer window.
                                    window.Cmd_PDF.PerformClick()
                                    window.Cmd_Back.PerformClick()
                                End Sub
        opened.Start()
        Assert.Equal(System.Windows.Forms.DialogResult.Retry, PELNEDOR.My.MyProject.Forms.OfferShow.ShowDialog())
        Assert.Equal(Save, IO.File.Exists(pdf))
        ' The settings ship with PdfView=SAVE_AND_VIEW.
        Assert.Equal(Save, CallsIn(calls, "xdg-open", Save).Contains(pdf))
    End Sub

    <Fact>
    Public Sub OfferToDocxIsWrittenToTheTempFileAndShown()
        LoadSample()
        Dim calls As String = StandIns.RecordInto()
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.DOCX)
        ' TrimEnd removes the trailing "/" that GetTempPath returns, so the expected path matches.
        Assert.Equal(IO.Path.Combine(IO.Path.GetTempPath().TrimEnd("/"c), "DEMO_FC__0.docx"), PUBLIC_DEFS.ProjArchiv)
        Assert.Contains(PUBLIC_DEFS.ProjArchiv, CallsIn(calls, "xdg-open", True))
        Dim text As String
        Using doc = WordprocessingDocument.Open(PUBLIC_DEFS.ProjArchiv, False)
            ' The cells of each table row are joined with "|" and the rows with vbLf, so a whole
            ' row can be matched as one string; the body text is added for text outside tables.
            text = String.Join(vbLf, doc.MainDocumentPart.Document.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.TableRow)().
                Select(Function(r) String.Join("|", r.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.TableCell)().Select(Function(c) c.InnerText))))
            text &= vbLf & doc.MainDocumentPart.Document.Body.InnerText
        End Using
        Assert.Contains("Customer:|Example Building Services Ltd|15/12/2026", text)
        Assert.Contains("2.|Condensate drain pump (9060130 / PSC-SK)", text)
        ' The three speeds of position B2, one cell each.
        Assert.Contains("Water flow rate l/h|430|533|619", text)
        Assert.Contains("Air flow (m3/h)|380|500|620", text)
        Assert.Contains("SK 20-S grid 600x600 (SK20S)|690.00|4|2760.00|30.00|1932.00", text)
        Assert.Contains("Wall-mounted electronic thermostat (9060110 / TC-SK)|85.00|4|340.00|30.00|238.00", text)
        Assert.Contains("Total|||3358.00||2350.60", text)
        Assert.Contains("CRS ECM 20 cased, vertical (CRSE20)|1150.00|1|1150.00|30.00|805.00", text)
        Assert.Contains("e-mail: sales@example.com", text)
    End Sub

    <Fact>
    Public Sub AHeatingOnlyUnitKeptInTheResultsPrintsItsCoilRows()
        ' A copy is loaded because Cmd_NEXT keeps the choice in the project.
        CoreTests.LoadCopyOfSample()
        StandIns.RecordInto()
        PUBLIC_DEFS.ActualPos = 3
        ExeCalc()
        Dim g As New CalcGrid()
        g.Show()
        ' NEXT keeps the heating-only unit of position 3, whose coil rows the DOCX must then
        ' print.
        g.Cmd_NEXT.PerformClick()
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.DOCX)
        Using doc = WordprocessingDocument.Open(PUBLIC_DEFS.ProjArchiv, False)
            Dim text As String = doc.MainDocumentPart.Document.Body.InnerText
            Assert.Contains("Fan coil unit CRS ECM 20 - 2-pipe system (1 coil) Coil with 3 rows", text)
        End Using
    End Sub

    <Fact>
    Public Sub SectionNameHelpersCleanTheNameBeforeTheTag()
        ' u and F are private Shared fields, set and read through reflection.
        Dim u = GetType(vbvar).GetField("u", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim f = GetType(vbvar).GetField("F", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim helpers As New vbvar.SectionNameHelpers
        ' The part before "#" is cleaned into F and the tag after it goes to u: "Heating:  \
        ' Data#12 more" gives "Heating Data" and "12".
        u.SetValue(Nothing, "Heating:  \ Data#12 more")
        helpers.FEED_SECTION_NAME()
        Assert.Equal("Heating Data", f.GetValue(Nothing))
        Assert.Equal("12", u.GetValue(Nothing))
        ' With no "#", the whole text goes to F and u is left empty.
        u.SetValue(Nothing, "No tag at all")
        helpers.FEED_SECTION_NAME()
        Assert.Equal("No tag at all", f.GetValue(Nothing))
        Assert.Equal("", u.GetValue(Nothing))
        ' A leading "#" leaves F empty and puts "5 W" in u.
        u.SetValue(Nothing, "#5 W")
        helpers.FEED_SECTION_NAME()
        Assert.Equal("", f.GetValue(Nothing))
        Assert.Equal("5 W", u.GetValue(Nothing))
        ' CLEAN_SECTION_NAME drops colons and backslashes, joins runs of spaces into one and trims
        ' the ends.
        f.SetValue(Nothing, " Air:\  flow   rate ")
        helpers.CLEAN_SECTION_NAME()
        Assert.Equal("Air flow rate", f.GetValue(Nothing))
    End Sub

End Class

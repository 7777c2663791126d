Imports Xunit
Imports PELNEDOR
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class WordExcelTests

    ''' <summary>
    ''' Starts on the sample project (A1 an SK with 2 accessories, B2 a CRC, C3 a CRS ECM) in a folder
    ''' holding the user's logo that the Word header reads (the program's own folder name holds
    ''' "PELNEDOR.", which the header takes for a resource name), recording the viewer and the printer.
    ''' </summary>
    Private Shared Function LoadSampleAndRecordCalls() As String
        MainProg.LoadProgramData(MainProg.DataFile("sample.prj"))
        Dim dir As String = StandIns.RecordInto()
        ' The copy goes into the folder RecordInto has just made current, and it overwrites any
        ' earlier copy; the expected header pictures name logo.bmp at 29 x 49 pt.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.bmp"), IO.Path.Combine(dir, "logo.bmp"), True)
        Return dir
    End Function

    ''' <summary>The one recorded call (waiting up to 5 s for it), as command and file.</summary>
    Private Shared Function TheCall(ByVal Folder As String) As String()
        Dim logs = {"xdg-open", "lp"}.Select(Function(c) IO.Path.Combine(Folder, c & ".log"))
        Dim until As Date = Now.AddSeconds(5)
        ' This polls every 50 ms until either log exists or 5 s pass. Unlike StandIns.Logged, it
        ' waits only for a file to appear, not for a count of lines.
        Do Until logs.Any(AddressOf IO.File.Exists) OrElse Now > until
            Threading.Thread.Sleep(50)
        Loop
        ' Each logged line becomes a pair {command, file}, where the command is the log's name
        ' without ".log"; for example, one line in lp.log gives {"lp", thatFile}.
        Dim calls = logs.Where(AddressOf IO.File.Exists).SelectMany(Function(l) IO.File.ReadAllLines(l).Select(Function(f) {IO.Path.GetFileNameWithoutExtension(l), f})).ToList()
        Assert.Single(calls)
        Return calls(0)
    End Function

    ''' <summary>Every position with its model and accessory rows, prices and the totals of the price tables.</summary>
    Private Shared Sub AssertWholeOffer(ByVal Text As String)
        ' Cells are separated by " | ". SK: 690.00 x 4 = 2760.00, less 30 % = 1932.00. Pump: 64.50
        ' x 4 = 258.00, giving 180.60. Totals: 2760.00 + 258.00 = 3358.00 and 1932.00 + 180.60 =
        ' 2350.60.
        For Each s As String In {"Position A1 - Open-plan offices", "Position B2 - Meeting rooms", "Position C3 - Reception",
                "1. | Wall-mounted electronic thermostat (9060110 / TC-SK)",
                "SK 20-S grid 600x600 (SK20S) | 690.00 | 4 | 2760.00 | 30.00 | 1932.00",
                "Condensate drain pump (9060130 / PSC-SK) | 64.50 | 4 | 258.00 | 30.00 | 180.60",
                "Total |  |  | 3358.00 |  | 2350.60",
                "CRC 30-MV cased, vertical (CRC30MV) | 820.00 | 2 | 1640.00 | 30.00 | 1148.00",
                "CRS ECM 20 cased, vertical (CRSE20) | 1150.00 | 1 | 1150.00 | 30.00 | 805.00",
                "Total cooling capacity W" & vbTab & "2500" & vbTab & "3100" & vbTab & "3600",
                "Offer No. 2026/117", "Demo Climate Sales Ltd"}
            ' This is a substring check, so the order of these parts in the document is not
            ' tested.
            Assert.Contains(s, Text)
        Next
    End Sub

    ''' <summary>The pictures of the document as the Word stand-in lists them: the first-page header's, the header's, then the body's.</summary>
    Private Shared Function Pictures(ByVal Document As String) As String()
        ' Lines keep the order of the file, so comparing whole arrays checks order as well as
        ' names and sizes.
        Return IO.File.ReadAllLines(Document).Where(Function(l) l.StartsWith("[picture ")).ToArray()
    End Function

    ''' <summary>With the drawing on: the user's logo from the current folder in both headers, and the drawing.</summary>
    <Fact>
    Public Sub OfferToWordVisibleShowsTheDocument()
        Dim record As String = LoadSampleAndRecordCalls()
        PUBLIC_DEFS.InOff.StampoDISE = 1
        ' The visible Word output must reach xdg-open, which is the first element of the recorded
        ' call.
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.MS_WORD_VISIB)
        Dim c() As String = TheCall(record)
        Assert.Equal("xdg-open", c(0))
        AssertWholeOffer(IO.File.ReadAllText(c(1)))
        Assert.Equal({"[picture logo.bmp, 29 x 49 pt]", "[picture logo.bmp, 29 x 49 pt]", "[picture DRAWING.jpg, 482 x 729 pt]"}, Pictures(c(1)))
        ' The footer, the last story written, keeps its page number.
        Dim text As String = IO.File.ReadAllText(c(1))
        ' The search starts at the first "[footer] ", so a {PAGE} field elsewhere does not satisfy
        ' it; if no footer is there, IndexOf gives -1 and Substring throws.
        Assert.Contains("{PAGE}", text.Substring(text.IndexOf("[footer] ")))
    End Sub

    ''' <summary>A user's logo in both headers, and the drawings (JALRAREL's and MELREMEX's own; MELREMEX's of each position).</summary>
    <Theory>
    <InlineData("FAIR", "DRAWING.JPG, 110 x 19", 1)>
    <InlineData("TRANE", "DRAWING.JPG, 150 x 50", 1)>
    <InlineData("JALRAREL", "DRAWING.JPG, 124 x 42", 1)>
    <InlineData("MELREMEX", "logo.bmp, 29 x 49", 3)>
    Public Sub OfferToWordPutsTheUsersLogoInBothHeadersAndTheDrawing(ByVal User As String, ByVal Logo As String, ByVal Drawings As Integer)
        Dim record As String = LoadSampleAndRecordCalls()
        ' The user is set after the project loads and before the output is made, since that user
        ' picks the header logo and the number of drawings.
        PUBLIC_DEFS.PROG_USER = User
        PUBLIC_DEFS.InOff.StampoDISE = 1
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.MS_WORD_VISIB)
        ' Logo carries the name and size without " pt]", which is added here; "FAIR" gives
        ' "[picture DRAWING.JPG, 110 x 19 pt]".
        Dim header As String = "[picture " & Logo & " pt]"
        ' The header picture comes twice, then the drawing Drawings times, so MELREMEX's 3 expects
        ' five pictures in all.
        Assert.Equal({header, header}.Concat(Enumerable.Repeat("[picture DRAWING.jpg, 482 x 729 pt]", Drawings)), Pictures(TheCall(record)(1)))
    End Sub

    ''' <summary>
    ''' The invisible Word output must go to lp instead, and the offer text must still be whole.
    ''' </summary>
    <Fact>
    Public Sub OfferToWordInvisiblePrintsTheDocumentAndShowsNothing()
        Dim record As String = LoadSampleAndRecordCalls()
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.MS_WORD_INVISIB)
        Dim c() As String = TheCall(record)
        Assert.Equal("lp", c(0))
        AssertWholeOffer(IO.File.ReadAllText(c(1)))
    End Sub

    <Fact>
    Public Sub OfferToExcelWritesEveryPriceRowAndTheTotals()
        Dim record As String = LoadSampleAndRecordCalls()
        vbvar.XLS_EXPORT()
        Dim c() As String = TheCall(record)
        Assert.Equal("xdg-open", c(0))
        Dim rows() As String = IO.File.ReadAllLines(c(1))
        Assert.Contains(",Rif.: A1 - Open-plan offices,,,,,,,,,,,,,,", rows)
        ' The formulas point at their own row: N12 = L12*M12 = 690*4 = 2760, and P12 takes O12
        ' percent off N12, rounded to one decimal. Price rows sit two apart: 12, 14, 16 and 18.
        Assert.Contains(",SK 20-S grid 600x600,,,,,,,,SK 20,SK20S,690,4,=L12*M12,30,""=ROUND((N12*(100-O12)/100),1)""", rows)
        Assert.Contains(",Condensate drain pump,,,,,,,,PSC-SK,9060130,64.5,4,=L14*M14,30,""=ROUND((N14*(100-O14)/100),1)""", rows)
        Assert.Contains(",""CRC 30-MV cased, vertical"",,,,,,,,CRC 30,CRC30MV,820,2,=L16*M16,30,""=ROUND((N16*(100-O16)/100),1)""", rows)
        Assert.Contains(",""CRS ECM 20 cased, vertical"",,,,,,,,CRS ECM 20,CRSE20,1150,1,=L18*M18,30,""=ROUND((N18*(100-O18)/100),1)""", rows)
        ' Both sums span rows 11 to 18, which cover the four price rows of the three positions.
        Assert.Contains(",Total amount,,,,,,,,,,,,=SUM(N11:N18),,=SUM(P11:P18)", rows)
        Assert.Contains(",,,Demo Climate Sales Ltd,,,,,,,,,,,,", rows)
    End Sub

    ''' <summary>FAIR's logo at its own size (the placeholder's 300 x 100) over its factor.</summary>
    <Fact>
    Public Sub OfferToExcelSizesFairsLogo()
        Dim record As String = LoadSampleAndRecordCalls()
        PUBLIC_DEFS.PROG_USER = "FAIR"
        vbvar.XLS_EXPORT()
        ' 300 x 100 shrinks to 33 x 11 pt, about 9.1 times smaller on each side.
        Assert.Contains("[picture LOGO.JPG, 33 x 11 pt]", IO.File.ReadAllLines(TheCall(record)(1)))
    End Sub

    <Fact>
    Public Sub OfferToXlsxSavesTheChosenFileAndShowsIt()
        Dim record As String = LoadSampleAndRecordCalls()
        ' Deleting the file first means that the file read below can only be this run's.
        PUBLIC_DEFS.ProjArchiv = IO.Path.Combine(IO.Path.GetTempPath(), "wordexcel-offer.xlsx")
        IO.File.Delete(PUBLIC_DEFS.ProjArchiv)
        vbvar.XLSX_EXPORT()
        Assert.Equal({"xdg-open", PUBLIC_DEFS.ProjArchiv}, TheCall(record))
        Dim rows As New List(Of String)
        Using doc = SpreadsheetDocument.Open(PUBLIC_DEFS.ProjArchiv, False)
            Dim strings = doc.WorkbookPart.SharedStringTablePart?.SharedStringTable.Elements(Of SharedStringItem)().Select(Function(s) s.InnerText).ToList()
            Dim sheet = doc.WorkbookPart.WorksheetParts.First().Worksheet
            For Each r As Row In sheet.Descendants(Of Row)()
                ' Empty cells are dropped, so each row becomes its non-empty texts joined by "|"
                ' and column positions are lost.
                rows.Add(String.Join("|", r.Elements(Of Cell)().Select(Function(x)
                                                                        ' The formula is checked first, since a formula cell
                                                                        ' can also hold a cached value; its text has no
                                                                        ' leading "=", so one is added.
                                                                        If x.CellFormula IsNot Nothing Then Return "=" & x.CellFormula.Text
                                                                        ' A shared-string cell stores an index into the list
                                                                        ' read above.
                                                                        If x.DataType IsNot Nothing AndAlso x.DataType.Value = CellValues.SharedString Then Return strings(CInt(x.CellValue.Text))
                                                                        If x.DataType IsNot Nothing AndAlso x.DataType.Value = CellValues.InlineString Then Return x.InnerText
                                                                        Return If(x.CellValue?.Text, "")
                                                                    End Function).Where(Function(v) v <> "")))
            Next
        End Using
        Assert.Contains("Rif.: A1 - Open-plan offices", rows)
        Assert.Contains("SK 20-S grid 600x600|SK 20|" & ChrW(160) & "SK20S|690|4|=E12*F12|30|=ROUND((G12*(100-H12)/100),1)", rows)
        Assert.Contains("Condensate drain pump|PSC-SK|" & ChrW(160) & "9060130|64.5|4|=E14*F14|30|=ROUND((G14*(100-H14)/100),1)", rows)
        Assert.Contains("CRC 30-MV cased, vertical|CRC 30|" & ChrW(160) & "CRC30MV|820|2|=E16*F16|30|=ROUND((G16*(100-H16)/100),1)", rows)
        Assert.Contains("CRS ECM 20 cased, vertical|CRS ECM 20|" & ChrW(160) & "CRSE20|1150|1|=E18*F18|30|=ROUND((G18*(100-H18)/100),1)", rows)
        ' The total row reads "TOTALE" here, not "Total amount" as in the .xls export.
        Assert.Contains("TOTALE|=SUM(G11:G18)|=SUM(I11:I18)", rows)
        Assert.Contains("Demo Climate Sales Ltd", rows)
    End Sub

End Class

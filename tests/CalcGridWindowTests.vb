Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PELNEDOR

''' <summary>The jobs of the results window, driven through its own handlers on the sample project.</summary>
Public Class CalcGridWindowTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own folder and
    ''' its saved files and recorded command calls never mix with another test's.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "calcgrid_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Kept so a test can reload the project with MainProg.LoadProgramData and check whether the
    ''' window wrote the chosen unit back into the file.
    ''' </summary>
    Private ProjectCopy As String

    ''' <summary>Loads a copy of the sample project, as User, and calculates position Pos after Change has set its input.</summary>
    Private Function OpenWindow(ByVal Pos As Short, Optional ByVal User As String = "DEMO", Optional ByVal Change As Action(Of Integer) = Nothing) As CalcGrid
        ' The window works on a copy, so a test that keeps a choice changes only the copy and
        ' every test starts from the same sample.
        ProjectCopy = CoreTests.LoadCopyOfSample()
        ' Set after loading, so it overrides the user the project load put in PROG_USER ("DEMO"
        ' for the sample, per CoreTests).
        PUBLIC_DEFS.PROG_USER = User
        PUBLIC_DEFS.ActualPos = Pos
        ' Change runs after the position is chosen and before ExeCalc, so its edits to inp(Pos)
        ' take part in the calculation the grid shows.
        If Change IsNot Nothing Then Change(Pos)
        StandIns.RecordInto(Folder)
        ' The calculation must run before the window is built, since CalcGrid shows its results.
        ExeCalc()
        Dim g As New CalcGrid()
        g.Show()
        ' Show is not modal; DoEvents lets the window's load and shown handlers finish before the
        ' test reads the grid.
        Application.DoEvents()
        Return g
    End Function

    ''' <summary>Closes, without keeping a choice, what a failed test left open.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the collection first, because each Close removes its form from
        ' Application.OpenForms during the loop.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' 10 is the value EscClosesWithoutKeepingTheChoice finds after Esc, so a form closing
            ' here sees the same "do not keep" state.
            PUBLIC_DEFS.Parm.PressedKey = 10
            f.Close()
        Next
    End Sub

    Private Shared Sub Handler(ByVal g As CalcGrid, ByVal Name As String, ByVal e As EventArgs)
        ' The handlers are private, so they are found by name and called with (sender, e) as
        ' WinForms would call them; a renamed handler makes GetMethod return Nothing and the call
        ' fail.
        GetType(CalcGrid).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {g, e})
    End Sub

    Private Shared Sub Esc(ByVal g As CalcGrid)
        ' Escape through the form's KeyDown handler is the path that closes the window without
        ' keeping the choice, as the last test shows.
        Handler(g, "Me_KeyDown", New KeyEventArgs(Keys.Escape))
    End Sub

    Private Shared Sub ClickHeader(ByVal g As CalcGrid, ByVal Col As CCols)
        ' Row -1 is how DataGridView reports a click on the column header row.
        Handler(g, "grd_ColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(Col, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
    End Sub

    Private Shared Function Cell(ByVal g As CalcGrid, ByVal Row As Integer, ByVal Col As CCols) As String
        Return CStr(g.grd.Rows(Row).Cells(Col).Value)
    End Function

    ''' <summary>
    ''' While a modal window runs, clicks the buttons named in Answers, in turn, in the window that
    ''' shows them (the save dialog, a message box); after the tick, as a click that opens another
    ''' modal window would hold up the ticks.
    ''' </summary>
    Private Shared Function Answer(ByVal ParamArray Answers() As String) As Timer
        ' A WinForms Timer ticks through the message loop, which a modal dialog keeps running, so
        ' this handler runs while the PerformClick that opened the dialog is still blocked.
        Dim t As New Timer With {.Interval = 200}
        ' Counts the answers already given; the lambda captures it, so it carries over from tick
        ' to tick.
        Dim n As Integer = 0
        AddHandler t.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    ' Stops once every answer is given; a leftover tick then does nothing.
                    If n >= Answers.Length Then t.Stop() : Return
                    ' Ampersands are dropped so "&Save" matches "Save"; hidden buttons are
                    ' skipped.
                    Dim b = AllControls(f).OfType(Of Button)().FirstOrDefault(Function(c) c.Visible AndAlso c.Text.Replace("&", "") = Answers(n))
                    ' One answer per tick, posted with BeginInvoke so the tick returns first;
                    ' Answer("Save", "OK", "OK") therefore needs at least three ticks, about 600
                    ' ms.
                    If b IsNot Nothing Then n += 1 : f.BeginInvoke(New Action(AddressOf b.PerformClick)) : Return
                Next
            End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
        ' Depth first: each control is followed by all of its children, so buttons nested inside
        ' panels of a dialog are found too.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>Runs Inspect on the first open window of type T while a modal window runs, then closes it.</summary>
    Private Shared Sub WhenOpen(Of T As Form)(ByVal Inspect As Action(Of T))
        Dim tm As New Timer With {.Interval = 200}
        AddHandler tm.Tick,
            Sub()
                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                If f Is Nothing Then Return
                ' Stopped before Inspect, so a slow Inspect or the close it makes cannot run it a
                ' second time.
                tm.Stop()
                Inspect(f)
            End Sub
        tm.Start()
    End Sub

    Private Function Logged(ByVal Name As String, ByVal Count As Integer) As String()
        ' Count is how many calls to wait for before reading the log.
        Return StandIns.Logged(Folder, Name, Count)
    End Function

    Private Function SaveAs(ByVal g As CalcGrid, ByVal Name As String, ByVal Btn As Button) As String
        Dim file As String = IO.Path.Combine(Folder, Name)
        ' The dialog opens with this name already filled in, so answering "Save" writes to Folder.
        g.SaveFileDialog1.FileName = file
        ' The timer stops itself after its single answer, so it is not kept.
        Answer("Save")
        Btn.PerformClick()
        Return file
    End Function

    <Fact>
    Public Sub SortByAColumnAscendingThenDescendingKeepsEachTwin()
        Dim g As CalcGrid = OpenWindow(1)
        ' The grid holds the units twice, the second block starting at y2min; row r of the first
        ' block and row twin + r must show the same unit number.
        Dim twin As Integer = PUBLIC_DEFS.y2min - 1
        For Each descending As Boolean In {False, True}
            ' Each header click flips the order: the first pass sorts ascending, the second
            ' descending.
            ClickHeader(g, CCols.TotaleW)
            Dim w = Enumerable.Range(0, PUBLIC_DEFS.ymax).Select(Function(r) Utils.DecP(Cell(g, r, CCols.TotaleW))).ToList()
            ' The column is compared with its own sorted copy, which proves the order without
            ' fixing any values.
            Assert.Equal(If(descending, w.OrderByDescending(Function(x) x), w.OrderBy(Function(x) x)), w)
            ' Without this, a column of equal values would pass either order.
            Assert.NotEqual(w.First(), w.Last())
            For r As Integer = 0 To PUBLIC_DEFS.ymax - 1
                ' Sorting must move each row of the second block together with its counterpart in
                ' the first.
                Assert.Equal(Cell(g, r, CCols.num), Cell(g, twin + r, CCols.num))
            Next
        Next
        Esc(g)
    End Sub

    <Fact>
    Public Sub TickedRowsAloneAreExportedAndClearAllAndSelectAllSetEveryTick()
        ' The test relies on this user and ResaMax = -2 to make the tick column and CmdClearAll
        ' visible.
        Dim g As CalcGrid = OpenWindow(1, "LENNOX", Sub(p) PUBLIC_DEFS.inp(p).ResaMax = -2)
        ClickHeader(g, CCols.TotaleW)
        ' After the second click the order is descending, so row 0 holds the largest TotaleW.
        ClickHeader(g, CCols.TotaleW)
        Assert.True(g.CmdClearAll.Visible)
        g.CmdClearAll.PerformClick()
        ' Assert.Same checks identity: every Selection cell must hold the very Image object of
        ' LblUnchecked.
        Assert.All(Enumerable.Range(0, PUBLIC_DEFS.NumOfRows), Sub(r) Assert.Same(g.LblUnchecked.Image, g.grd.Rows(r).Cells(CCols.Selection).Value))
        ' Ticks row 0 only; the export must then hold that row alone.
        Handler(g, "grd_CellClick", New DataGridViewCellEventArgs(CCols.Selection, 0))
        Dim ticked As String = Cell(g, 0, CCols.num)
        Dim lines = IO.File.ReadAllLines(SaveAs(g, "ticked.txt", g.CmdExport))
        ' Table lines carry the model name " SK ", so counting them counts the exported units.
        Dim rows = lines.Where(Function(l) l.Contains(" SK ")).ToList()
        Assert.Single(rows)
        ' A table line starts with the unit number and a space, as in "    1 SK 10 Speed 1 ..."
        ' once trimmed.
        Assert.StartsWith(ticked & " ", rows(0).Trim())
        g.CmdSelectAll.PerformClick()
        Assert.All(Enumerable.Range(0, PUBLIC_DEFS.NumOfRows), Sub(r) Assert.Same(g.LblChecked.Image, g.grd.Rows(r).Cells(CCols.Selection).Value))
        Esc(g)
    End Sub

    <Fact>
    Public Sub GroupingByModelPutsEachUnitBesideItsTwin()
        Dim g As CalcGrid = OpenWindow(1)
        Assert.True(g.GroupBox1.Visible)
        g.GrupLinesByModel.Checked = True
        ' Grouped by model, each unit sits beside its twin: unit numbers 1, 1, 2, 2.
        Assert.Equal({"1", "1", "2", "2"}, Enumerable.Range(0, 4).Select(Function(r) Cell(g, r, CCols.num)))
        ' Twins share a number but not their values, so grouping pairs two different rows.
        Assert.NotEqual(Cell(g, 0, CCols.TotaleW), Cell(g, 1, CCols.TotaleW))
        g.GrupLinesByFunction.Checked = True
        ' Grouping by function goes back to one row per unit in number order.
        Assert.Equal({"1", "2", "3", "4"}, Enumerable.Range(0, 4).Select(Function(r) Cell(g, r, CCols.num)))
        Esc(g)
    End Sub

    <Fact>
    Public Sub TxtExportWritesOperatingDataTableUserDataAndNote()
        Dim g As CalcGrid = OpenWindow(1)
        Dim text As String = IO.File.ReadAllText(SaveAs(g, "out.txt", g.CmdExport))
        Assert.Contains("Operating conditions - cooling", text)
        ' Row 1 of the sample project with its fixed values, including the column spacing.
        Assert.Contains("    1 SK 10 Speed 1  168  1155", text)
        Assert.Contains("Demo Climate Sales Ltd", text)
        Assert.Contains("Eurovent certified performance", text)
        Esc(g)
    End Sub

    ''' <summary>A file held open elsewhere: the export says so, keeps nothing chosen and writes nothing.</summary>
    <Fact>
    Public Sub TxtExportToAFileThatCannotBeOpenedSaysSo()
        Dim g As CalcGrid = OpenWindow(1)
        Dim file As String = IO.Path.Combine(Folder, "held.txt")
        IO.File.WriteAllText(file, "kept")
        ' FileShare.None holds the file exclusively, so the export cannot open it while this block
        ' runs.
        Using held As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
            g.SaveFileDialog1.FileName = file
            ' Save in the dialog, then OK for up to two message boxes; the timer is stopped
            ' afterwards in case fewer boxes came.
            Dim t As Timer = Answer("Save", "OK", "OK")
            g.CmdExport.PerformClick()
            t.Stop()
        End Using
        ' After the failed export the test expects 4 here, not the 10 that Esc leaves.
        Assert.Equal(4, PUBLIC_DEFS.Parm.PressedKey)
        ' The file still holds only what was written before; no table row reached it.
        Assert.DoesNotContain("SK 40", IO.File.ReadAllText(file))
        Esc(g)
    End Sub

    <Fact>
    Public Sub TxtExportAfterAPdfExportStillWritesItsFile()
        Dim g As CalcGrid = OpenWindow(1)
        ' A PDF export runs first, so the check below shows the text export still writes after it.
        SaveAs(g, "first.pdf", g.Cmd_PDF)
        Assert.Contains("SK 40", IO.File.ReadAllText(SaveAs(g, "then.txt", g.CmdExport)))
        Esc(g)
    End Sub

    <Fact>
    Public Sub PdfExportIsA4PortraitOrLandscapeAndViewOpensIt()
        Dim g As CalcGrid = OpenWindow(1)
        Dim portrait As String = SaveAs(g, "portrait.pdf", g.Cmd_PDF)
        ' Encoding 28591 (ISO-8859-1) maps each byte to one character, so the binary PDF reads
        ' without replacement; 595.276 × 841.89 points is A4 portrait.
        Assert.Contains("MediaBox[0 0 595.276 841.89]", IO.File.ReadAllText(portrait, Text.Encoding.GetEncoding(28591)))
        g.ORIEN_LANDSCAPE.Checked = True
        ' The landscape MediaBox swaps width and height.
        Dim landscape As String = SaveAs(g, "landscape.pdf", g.CMD_PDF_VIEW)
        Assert.Contains("MediaBox[0 0 841.89 595.276]", IO.File.ReadAllText(landscape, Text.Encoding.GetEncoding(28591)))
        ' The view button saves and then hands exactly that file to xdg-open.
        Assert.Equal({landscape}, Logged("xdg-open", 1))
        Esc(g)
    End Sub

    <Fact>
    Public Sub PrintHandsThePdfToLp()
        Dim g As CalcGrid = OpenWindow(1)
        g.CMD_print.PerformClick()
        ' Printing first writes PROVA.PDF, which the test expects in Folder, and then passes its
        ' path to lp.
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "PROVA.PDF")))
        Assert.Contains("PROVA.PDF", Logged("lp", 1)(0))
        Esc(g)
    End Sub

    ''' <summary>As CARRIER: its logo and the Eurovent picture go in (an error box is answered, so a fault fails the test).</summary>
    <Fact>
    Public Sub BothWordButtonsWriteTheDocxAndOpenIt()
        Dim g As CalcGrid = OpenWindow(1, "CARRIER")
        Dim box As Timer = Answer("OK")
        For Each b As Button In {g.Cmd_WORD_EXPORT_VISIB, g.Cmd_WORD_EXPORT_INVISIB}
            ' Deleted before each click, so the document opened below can only be the one that
            ' click wrote.
            IO.File.Delete(PUBLIC_DEFS.ProjArchiv)
            b.PerformClick()
            Using doc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(PUBLIC_DEFS.ProjArchiv, False)
                Dim text As String = doc.MainDocumentPart.Document.InnerText
                Assert.Contains("Operating conditions - heating", text)
                Assert.Contains("SK 40", text)
                ' Two image parts: the logo and the certification picture.
                Assert.Equal(2, doc.MainDocumentPart.ImageParts.Count())
            End Using
        Next
        box.Stop()
        ' Waits for both calls; each button opens its own .docx.
        Assert.Equal(2, Logged("xdg-open", 2).Count(Function(l) l.EndsWith(".docx")))
        Esc(g)
    End Sub

    ''' <summary>As SYROTOR: its logo goes in (the box of a missing logo is answered, so a fault fails the test).</summary>
    <Fact>
    Public Sub XlsxExportWritesTheTable()
        Dim g As CalcGrid = OpenWindow(1, "SYROTOR")
        Dim box As Timer = Answer("OK")
        g.CmdExcel.PerformClick()
        box.Stop()
        ' The export leaves its path in ProjArchiv, in upper case.
        Assert.EndsWith(".XLSX", PUBLIC_DEFS.ProjArchiv)
        Using doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(PUBLIC_DEFS.ProjArchiv, False)
            Dim sheet As String = doc.WorkbookPart.WorksheetParts.First().Worksheet.InnerText
            Assert.Contains("SK 40", sheet)
            Assert.Contains("Operating conditions - cooling", sheet)
            ' Exactly one picture, the user's logo, sits in the sheet's drawing.
            Assert.Single(doc.WorkbookPart.WorksheetParts.First().DrawingsPart.ImageParts)
        End Using
        Esc(g)
    End Sub

    <Fact>
    Public Sub DiagramOfA1To10VPositionDrawsALinePerSize()
        ' Position 3 set to a 1-10 V speed input before calculating, which makes the diagram
        ' button appear.
        Dim g As CalcGrid = OpenWindow(3, Change:=Sub(p)
                                                      Speed_Functions.Def_Params_Of_Speed_Input()
                                                      PUBLIC_DEFS.inp(p).speed = Speed_Functions.InpPosSpeed_1_TO_10V
                                                  End Sub)
        Assert.True(g.Cmd_Diagram.Visible)
        ' Filled in by the callback on the UI thread while the chart window is modal, then checked
        ' after it closes.
        Dim lines, points As Integer, notes As String = ""
        ' Registered before the click, because the click blocks until the chart window closes.
        WhenOpen(Of CalcGrid_Chart)(Sub(d)
                                        lines = d.Chart1.GraphPane.CurveList.Count
                                        points = d.Chart1.GraphPane.CurveList(0).Points.Count
                                        notes = d.lbl_NOTES.Text
                                        d.Close()
                                    End Sub)
        g.Cmd_Diagram.PerformClick()
        ' One curve per ten rows, by integer division: with ymax = 40 there are 4 curves.
        Assert.Equal(PUBLIC_DEFS.ymax \ 10, lines)
        Assert.Equal(10, points)
        Assert.Contains("Fan speed: 1-10 V", notes)
        Esc(g)
    End Sub

    <Fact>
    Public Sub AOneBlockListOpensScrolledToTheChosenUnit()
        Dim g As CalcGrid = OpenWindow(3, Change:=Sub(p)
                                                      Speed_Functions.Def_Params_Of_Speed_Input()
                                                      PUBLIC_DEFS.inp(p).speed = Speed_Functions.InpPosSpeed_1_TO_10V
                                                      PUBLIC_DEFS.inp(p).SelectedUnit = 25
                                                  End Sub)
        ' y2max = 0 means this list has a single block, with no twin rows.
        Assert.Equal(0, PUBLIC_DEFS.y2max)
        Dim first As Integer = g.grd.FirstDisplayedScrollingRowIndex
        ' SelectedUnit 25 is row index 24; it must lie between the first displayed row and the
        ' last one, inclusive.
        Assert.InRange(24, first, first + g.grd.DisplayedRowCount(False) - 1)
        Esc(g)
    End Sub

    <Fact>
    Public Sub ThreeSpeedViewShowsTheChosenSizeAndKeepsTheChoice()
        Dim g As CalcGrid = OpenWindow(2, "TRANE", Sub(p) PUBLIC_DEFS.inp(p).ResaMax = 0)
        Assert.True(g.Cmd_Trane_View_3Speeds.Visible)
        ' Clicking the model cell of row 7 chooses unit 8, the value the reload checks at the end.
        Handler(g, "grd_CellClick", New DataGridViewCellEventArgs(CCols.Modello, 7))
        Dim models As New List(Of String)
        Dim tm As New Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                ' The detail view is a second CalcGrid, told apart from g by its
                                ' SHOW_DETAILS_3SPEEDS flag.
                                Dim d = Application.OpenForms.OfType(Of CalcGrid)().FirstOrDefault(Function(f) f.SHOW_DETAILS_3SPEEDS)
                                If d Is Nothing Then Return
                                tm.Stop()
                                ' One row per speed, all of the chosen size.
                                models.AddRange(Enumerable.Range(0, d.grd.RowCount).Select(Function(r) Cell(d, r, CCols.Modello)))
                                Esc(d)
                            End Sub
        tm.Start()
        g.Cmd_Trane_View_3Speeds.PerformClick()
        Assert.Equal({"CRC 30", "CRC 30", "CRC 30"}, models)
        ' The three-speed view closes the results window too.
        Assert.True(g.IsDisposed)
        ' The reload reads the file, proving the choice was written rather than only kept in
        ' memory.
        MainProg.LoadProgramData(ProjectCopy)
        Assert.Equal(8, PUBLIC_DEFS.inp(2).SelectedUnit)
    End Sub

    <Fact>
    Public Sub EscClosesWithoutKeepingTheChoice()
        Dim g As CalcGrid = OpenWindow(1)
        ' Clicks row 2, which would choose unit 3.
        Handler(g, "grd_CellClick", New DataGridViewCellEventArgs(CCols.Modello, 2))
        Esc(g)
        Assert.True(g.IsDisposed)
        Assert.Equal(10, PUBLIC_DEFS.Parm.PressedKey)
        MainProg.LoadProgramData(ProjectCopy)
        ' 5 is the unit the sample project already held, so nothing was saved.
        Assert.Equal(5, PUBLIC_DEFS.inp(1).SelectedUnit)
    End Sub

End Class

Imports Xunit
Imports PELNEDOR
Imports System.Windows.Forms

Public Class AccessoryWindowTests

    ''' <summary>
    ''' Starts on a copy of the sample project for the user given, opens the accessory window of
    ''' position 1 (the SK with 4 units) as the sequence does and, once it is shown, reads its two
    ''' lists and lets Act press the buttons. Returns the window's result.
    ''' </summary>
    Private Shared Function OpenWindow(ByVal User As String, ByVal Act As Action(Of AccessoriesWindow), ByRef Items As String(), ByRef LeftOut As String(), ByRef Copy As String) As DialogResult
        Copy = CoreTests.LoadCopyOfSample()
        PUBLIC_DEFS.PROG_USER = User
        Return ShowWindow(Act, Items, LeftOut)
    End Function

    ''' <summary>Opens the accessory window of position ActualPos as OpenWindow does.</summary>
    Private Shared Function ShowWindow(ByVal Act As Action(Of AccessoriesWindow), ByRef Items As String(), ByRef LeftOut As String()) As DialogResult
        Dim itemRows As String() = Nothing, leftOutRows As String() = Nothing
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 Dim w As AccessoriesWindow = Application.OpenForms.OfType(Of AccessoriesWindow)().FirstOrDefault()
                                 If w Is Nothing OrElse Not w.Visible Then Exit Sub
                                 tmr.Stop()
                                 itemRows = Rows(w.Grd_Acc)
                                 leftOutRows = Rows(w.Grd_Left_Out)
                                 Act(w)
                             End Sub
        tmr.Start()
        Using win As New AccessoriesWindow
            ShowWindow = win.ShowDialog()
        End Using
        Items = itemRows
        LeftOut = leftOutRows
    End Function

    Private Shared Function Rows(ByVal Grid As DataGridView) As String()
        Return Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value)))).ToArray()
    End Function

    <Fact>
    Public Sub SkPositionListsTheCoilPackAndTheChosenAccessoriesAndBackStoresNothing()
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        Dim before As String = IO.File.ReadAllText(MainProg.DataFile("sample.prj"))
        Dim result = OpenWindow("DEMO", Sub(w)
                                            w.Grd_Acc.Rows(0).Cells(2).Value = 9S
                                            w.Cmd_Back.PerformClick()
                                        End Sub, items, leftOut, copy)
        Assert.Equal(DialogResult.Retry, result)
        ' The coil pack gets the 4 units; the sample's thermostat and pump keep their 4 pieces.
        Assert.Equal({"HTB2|Hot water coil pack, sizes 1-2 (9060120)|4",
                      "TC-SK|Wall-mounted electronic thermostat (9060110)|4",
                      "PSC-SK|Condensate drain pump (9060130)|4"}, items)
        Assert.Equal(4, AccessoriesCalcs.Give_Acc_Pieces(2S))
        Assert.Equal(before, IO.File.ReadAllText(copy))
    End Sub

    <Fact>
    Public Sub NewAccessorySheetListsEveryRowForFairOnTheSkPosition()
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        OpenWindow("FAIR", Sub(w) w.Cmd_Back.PerformClick(), items, leftOut, copy)
        ' Each row shows its code, is named through its ACC_NUM (slot + 2) and given one piece;
        ' the sheet fill gives no reasons.
        Assert.Equal(7, items.Length)
        Assert.Equal("TCN-SK|Wall-mounted touch thermostat (TCN-SK)|1", items(0))
        Assert.Equal("PSCN-SK|Condensate drain pump, low noise (PSCN-SK)|1", items(2))
        Assert.Equal("FG3N-SK|G3 filter (FG3N-SK)|1", items(6))
        Assert.Empty(leftOut)
    End Sub

    <Fact>
    Public Sub ChangedPiecesAreSavedAndPrintedByTheOffer()
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        Dim result = OpenWindow("DEMO", Sub(w)
                                            w.Grd_Acc.Rows(1).Cells(2).Value = 7S
                                            w.Grd_Acc.Rows(2).Cells(2).Value = 0S
                                            w.Cmd_Next.PerformClick()
                                        End Sub, items, leftOut, copy)
        Assert.Equal(DialogResult.OK, result)
        MainProg.LoadProgramData(copy)
        Dim box As RichTextBox = PELNEDOR.My.MyProject.Forms.OfferShow.Rich_Text
        box.Clear()
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.rtf_BOX)
        Dim text As String = box.Text
        Assert.Contains("Hot water coil pack, sizes 1-2 (9060120 / HTB2)" & vbTab & " 120.00" & vbTab & " 4" & vbTab & " 480.00", text)
        ' The price table wraps the thermostat's name before its code.
        Assert.Contains("TC-SK)" & vbTab & " 85.00" & vbTab & " 7" & vbTab & " 595.00", text)
        Assert.DoesNotContain("Condensate drain pump", text)
        Assert.Contains("Total " & vbTab & vbTab & vbTab & "3835.00 ", text)
    End Sub

    <Fact>
    Public Sub RecordsLeftOutAreListedWithTheirReasons()
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        OpenWindow("DEMO", Sub(w) w.Cmd_Back.PerformClick(), items, leftOut, copy)
        Assert.Equal(PUBLIC_DEFS.AcsryNumOfRec - 3, leftOut.Length)
        Assert.Equal("HTC4|Hot water coil pack, sizes 3-4 (9060140)|not for size 2", leftOut(0))
        Assert.Equal("FAK-SK|Fresh air kit (9060150)|not for GARREREL", leftOut(1))
        Assert.Contains("FG3-SK|G3 filter (9060170)|only for MELREMEX", leftOut)
    End Sub

    ' MELREMEX and JALRAREL: the fill tests the catalogue records, each item is named from the row
    ' of the user's sheet with the record's ACC_NUM, and its pieces go to the record's slot.
    <Theory>
    <InlineData("MELREMEX", "HTB2|Hot water coil pack, sizes 1-2 (MX-HW02)|0;TC-SK|Wall-mounted electronic thermostat (MX-TH01)|4;PSC-SK|Condensate drain pump (MX-CP03)|4;FG3-SK|G3 filter (MX-FG06)|0", 12, "G3 filter (MX-FG06)" & vbTab & " 20.80" & vbTab & " 3" & vbTab & " 62.40")>
    <InlineData("JALRAREL", "HTB2|Hot water coil pack, sizes 1-2 (YK-HW2)|4;TC-SK|Wall-mounted electronic thermostat (YK-TH1)|4;PSC-SK|Condensate drain pump (YK-CP3)|4", 3, "Condensate drain pump (YK-CP3)" & vbTab & " 61.90" & vbTab & " 3" & vbTab & " 185.70")>
    Public Sub SheetUsersListTheirSheetRowsAndTheOfferPrintsTheChangedPieces(ByVal User As String, ByVal Expected As String, ByVal LastSlot As Short, ByVal PriceRow As String)
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        OpenWindow(User, Sub(w)
                             w.Grd_Acc.Rows(w.Grd_Acc.RowCount - 1).Cells(2).Value = 3S
                             w.Cmd_Next.PerformClick()
                         End Sub, items, leftOut, copy)
        Assert.Equal(Expected.Split(";"c), items)
        Assert.Contains("FAK-SK|Fresh air kit|not for " & If(User = "MELREMEX", "MELREMEX2", User), leftOut)
        MainProg.LoadProgramData(copy)
        PUBLIC_DEFS.PROG_USER = User
        Assert.Equal(3, AccessoriesCalcs.Give_Acc_Pieces(LastSlot))
        Assert.Contains(PriceRow, AccessoryTests.OfferText())
    End Sub

    <Fact>
    Public Sub JalrarelOpensTheWindowOfEachPositionThoughItsSheetLacksTheSeries()
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        OpenWindow("JALRAREL", Sub(w) w.Cmd_Next.PerformClick(), items, leftOut, copy)
        PUBLIC_DEFS.ActualPos = 2
        ShowWindow(Sub(w) w.Cmd_Next.PerformClick(), items, leftOut)
        Assert.Equal("TC-CRC|Wall-mounted electronic thermostat (YF-TH1)|0", items(0))
        ' No JALRAREL sheet has the CRS ECM series: the catalogue names its items.
        PUBLIC_DEFS.ActualPos = 3
        Assert.Equal(DialogResult.OK, ShowWindow(Sub(w) w.Cmd_Next.PerformClick(), items, leftOut))
        Assert.Equal({"SB-CRS|0-10 V control board|0", "BR-CRS|Drip tray for vertical units|0"}, items)
        Dim text As String = AccessoryTests.OfferText()
        Assert.Contains("Condensate drain pump (YK-CP3)" & vbTab & " 61.90" & vbTab & " 4", text)
        Assert.Contains("Position C3 - Reception", text)
    End Sub

    ' The new-accessory fill clears the pieces of a row it drops (DEMO on an SKJ ECM; FAIR's fill
    ' takes every row of the SK sheet).
    <Fact>
    Public Sub NewAccessoryRowDroppedAfterAChangeOfUnitLosesItsPieces()
        Dim items As String() = Nothing, leftOut As String() = Nothing, copy As String = Nothing
        copy = CoreTests.LoadCopyOfSample()
        PUBLIC_DEFS.PROG_USER = "DEMO"
        PUBLIC_DEFS.inp(1).FanType = Utils.srs.SKJECM
        ShowWindow(Sub(w)
                       w.Grd_Acc.Rows(1).Cells(2).Value = 3S
                       w.Cmd_Next.PerformClick()
                   End Sub, items, leftOut)
        Assert.Equal("HTB2N|Hot water coil pack, sizes 1-2 (HTB2N)|1", items(1))
        Assert.Equal(3, AccessoriesCalcs.Give_Acc_Pieces(2S))
        PUBLIC_DEFS.inp(1).mdIdx = 4
        ShowWindow(Sub(w) w.Cmd_Next.PerformClick(), items, leftOut)
        Assert.DoesNotContain(items, Function(i) i.StartsWith("HTB2N"))
        MainProg.LoadProgramData(copy)
        Assert.Equal(0, AccessoriesCalcs.Give_Acc_Pieces(2S))
    End Sub

End Class

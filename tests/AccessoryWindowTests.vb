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
            OpenWindow = win.ShowDialog()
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
        ' Each row is named through its ACC_NUM (slot + 2) and given one piece; the sheet fill
        ' gives no reasons.
        Assert.Equal(7, items.Length)
        Assert.Equal("|Wall-mounted touch thermostat (TCN-SK)|1", items(0))
        Assert.Equal("|Condensate drain pump, low noise (PSCN-SK)|1", items(2))
        Assert.Equal("|G3 filter (FG3N-SK)|1", items(6))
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

End Class

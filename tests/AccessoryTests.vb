Imports Xunit
Imports PELNEDOR

''' <summary>
''' Each test loads the sample project again, so none of them depends on the global state left by an
''' earlier one.
''' </summary>
Public Class AccessoryTests

    ''' <summary>Starts on the sample project (position 1 is an SK with 4 units) for the user given.</summary>
    Private Shared Sub LoadSample(ByVal User As String)
        MainProg.LoadProgramData(MainProg.DataFile("sample.prj"))
        ' The user is set after the load, so the fills and the printing that follow run for the
        ' given user.
        PUBLIC_DEFS.PROG_USER = User
        ' Copies position 1's model index into the global one, so code reading PUBLIC_DEFS.mdIdx
        ' sees the sample's SK size.
        PUBLIC_DEFS.mdIdx = PUBLIC_DEFS.inp(1).mdIdx
        ' Cleared so that the zero checks in the tests reflect only the fill under test.
        PUBLIC_DEFS.FANCOIL_SELECTION_ERROR_CODE = 0
    End Sub

    ''' <summary>
    ''' Prints the offer into the offer window's rich text box and returns its plain text; the
    ''' window tests also use it.
    ''' </summary>
    Friend Shared Function OfferText() As String
        Dim box As System.Windows.Forms.RichTextBox = PELNEDOR.My.MyProject.Forms.OfferShow.Rich_Text
        ' Cleared first so text printed by an earlier call cannot satisfy an Assert.Contains.
        box.Clear()
        vbvar.FaiTestoStampa(vbvar.OUT_TYPE.rtf_BOX)
        Return box.Text
    End Function

    ' The sample's SK position has 4 pieces in slots 1 and 3: catalogue records 1 and 3, sheet
    ' rows with ACC_NUM 1 and 3, and for the new accessories (FAIR on SK) the rows of ACC_NUM 3 and 5.
    <Theory>
    <InlineData("DEMO", "SK 20-S grid 600x600 (SK20S)", "Wall-mounted electronic thermostat (9060110 / TC-SK)", "Condensate drain pump (9060130 / PSC-SK)" & vbTab & " 64.50" & vbTab & " 4" & vbTab & " 258.00")>
    <InlineData("FAIR", "SK 20-S grid 600x600 (SK20S)", "Wall-mounted touch thermostat (TCN-SK)", "Condensate drain pump, low noise (PSCN-SK)" & vbTab & " 71.50" & vbTab & " 4" & vbTab & " 286.00")>
    <InlineData("MELREMEX", "SK 20-S grid 600x600" & vbTab, "Wall-mounted electronic thermostat (MX-TH01)", "Condensate drain pump (MX-CP03)" & vbTab & " 63.20" & vbTab & " 4" & vbTab & " 252.80")>
    <InlineData("JALRAREL", "Fan coil YHK 20-2P-MV, 2-pipe, cased, vertical" & vbTab, "Wall-mounted electronic thermostat (YK-TH1)", "Condensate drain pump (YK-CP3)" & vbTab & " 61.90" & vbTab & " 4" & vbTab & " 247.60")>
    Public Sub OfferPrintsTheAccessoriesOfEachUser(ByVal User As String, ByVal ModelRow As String, ByVal FirstAccessory As String, ByVal PriceRow As String)
        LoadSample(User)
        Dim text As String = OfferText()
        Assert.Contains(ModelRow, text)
        Assert.Contains(FirstAccessory, text)
        ' The price row is unit price, pieces and line total, e.g. for DEMO 64.50 × 4 = 258.00.
        Assert.Contains(PriceRow, text)
    End Sub

    <Fact>
    Public Sub NewAccessoryNameCarriesItsCodeOnlyWhenAsked()
        LoadSample("FAIR")
        OfferText()
        PUBLIC_DEFS.ActualPos = 1
        ' Record 5 is FAIR's new low-noise pump, the ACC_NUM 5 row of the sheet.
        PUBLIC_DEFS.AcsryRecNum = 5
        vbvar.GetFileAcsry()
        ' Element 0 holds the plain name and element 1 the same name with the code in brackets.
        Assert.Equal("Condensate drain pump, low noise", vbvar.accNam(0))
        Assert.Equal("Condensate drain pump, low noise (PSCN-SK)", vbvar.accNam(1))
    End Sub

    <Theory>
    <InlineData("4", 1)>
    <InlineData("8", 255)>
    <InlineData("9", 300)>
    Public Sub PiecesInTheThreeProgramVersionEncodings(ByVal ProgramVersion As String, ByVal PiecesOf300 As Integer)
        LoadSample("DEMO")
        PUBLIC_DEFS.InOff.ProgramVersion = ProgramVersion
        ' 300 pieces go into slot 5: version "4" reads them back as 1, "8" as 255 and "9" as 300.
        AccessoriesCalcs.Set_Accessory_Pieces(5S, 300S)
        Assert.Equal(PiecesOf300, AccessoriesCalcs.Give_Acc_Pieces(5S))
        Assert.True(AccessoriesCalcs.IsAccSelected(5S))
        ' Setting zero pieces also clears the slot's selection, so IsAccSelected turns False.
        AccessoriesCalcs.Set_Accessory_Pieces(5S, 0S)
        Assert.Equal(0, AccessoriesCalcs.Give_Acc_Pieces(5S))
        Assert.False(AccessoriesCalcs.IsAccSelected(5S))
    End Sub

    <Fact>
    Public Sub FillDataOnTheSkPositionPresetsTheCoilPackAndGivesTheReasons()
        LoadSample("DEMO")
        AccessoriesCalcs.AccessoriesFillData()
        Assert.Equal(0, PUBLIC_DEFS.FANCOIL_SELECTION_ERROR_CODE)
        Assert.Equal(3, AccessoriesCalcs.AccGridNumOfItems)
        ' Slot 1 gets the coil pack (record 2) ahead of the thermostat (record 1) and the pump
        ' (record 3).
        Assert.Equal({"HTB2", "TC-SK", "PSC-SK"}, AccessoriesCalcs.AcsorySIGLA.Skip(1).Take(3))
        Assert.Equal({2S, 1S, 3S}, AccessoriesCalcs.AcsoryRecno.Skip(1).Take(3))
        ' The coil pack gets the position's 4 units; the sample's choice keeps its pieces.
        Assert.Equal({4, 4, 4}, {2S, 1S, 3S}.Select(Function(r) AccessoriesCalcs.Give_Acc_Pieces(r)))
        ' Reasons are looked up by catalogue record; record 11 fails two tests, joined by " / ".
        Assert.Equal("not for size 2", AccessoriesCalcs.Why_Not_Included(4))
        Assert.Equal("not for GARREREL", AccessoriesCalcs.Why_Not_Included(5))
        Assert.Equal("not for series SK", AccessoriesCalcs.Why_Not_Included(6))
        Assert.Equal("not for size 2 / not for 2T", AccessoriesCalcs.Why_Not_Included(11))
        Assert.Equal("only for MELREMEX", AccessoriesCalcs.Why_Not_Included(12))
    End Sub

    <Fact>
    Public Sub NewSheetFillForFairOnTheSkPositionTakesEveryRow()
        LoadSample("FAIR")
        AccessoriesCalcs.OPENXML_FillData_NEW()
        Assert.Equal(0, PUBLIC_DEFS.FANCOIL_SELECTION_ERROR_CODE)
        Assert.Equal(7, AccessoriesCalcs.AccGridNumOfItems)
        ' The new-sheet fill puts record N in slot N with one piece each.
        For slot As Short = 1 To 7
            Assert.Equal(slot, AccessoriesCalcs.AcsoryRecno(slot))
            Assert.Equal(1, AccessoriesCalcs.Give_Acc_Pieces(slot))
        Next
    End Sub

End Class

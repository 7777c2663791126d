Imports Xunit
Imports PELNEDOR

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute above turns off parallel runs, because every test class reads and writes
''' the shared fields of PUBLIC_DEFS.
''' </summary>
Public Class CoreTests

    ''' <summary>Starts on a copy of the sample project in the temp folder; returns the copy's path.</summary>
    Friend Shared Function LoadCopyOfSample() As String
        ' GetTempFileName creates an empty file, so the copy must overwrite it.
        Dim copy As String = IO.Path.GetTempFileName()
        IO.File.Copy(MainProg.DataFile("sample.prj"), copy, True)
        ' Loading the copy makes later saves go to the copy.
        MainProg.LoadProgramData(copy)
        Return copy
    End Function

    <Fact>
    Public Sub StartLoadsSettingsAndTheSampleProject()
        MainProg.LoadProgramData(MainProg.DataFile("sample.prj"))
        Assert.Equal("DEMO", PUBLIC_DEFS.PROG_USER)
        Assert.Equal("Demo Climate Sales Ltd", NotDLL.My_Settings.Societa)
        Assert.Equal(3, PUBLIC_DEFS.InOff.NumOfPositions)
        Assert.Equal(1, PUBLIC_DEFS.ActualPos)
        ' IS_SK and IS_CRC answer for the position in ActualPos: position 1 is an SK, position 2 a
        ' CRC.
        Assert.True(Utils.IS_SK())
        PUBLIC_DEFS.ActualPos = 2
        Assert.True(Utils.IS_CRC())
        ' Indexed by position, then speed.
        Assert.Equal("CRC 30", PUBLIC_DEFS.Values_For_Proj_Saving(2, 3).ActualModelName)
    End Sub

    <Fact>
    Public Sub IsUserFindsTheUserInAList()
        PUBLIC_DEFS.PROG_USER = "QUAVEVEL"
        Assert.True(Utils.IsUser("ROVER QUAVEVEL"))
        Assert.True(Utils.IsUser("QUAVEVEL"))
        ' Matches whole words of the space-separated list only, so neither "ROVER" alone nor the
        ' prefix "QUAVE" counts.
        Assert.False(Utils.IsUser("ROVER"))
        Assert.False(Utils.IsUser("QUAVE"))
    End Sub

    <Fact>
    Public Sub DecPReadsEitherDecimalSign()
        Assert.Equal(12.5, Utils.DecP("12,50"))
        Assert.Equal(12.5, Utils.DecP(" 12.50 "))
        ' The sign that comes last is the decimal one: "1.234,50" and "1,234.50" both give 1234.5.
        Assert.Equal(1234.5, Utils.DecP("1.234,50"))
        Assert.Equal(1234.5, Utils.DecP("1,234.50"))
        ' An empty string gives 0 instead of an error.
        Assert.Equal(0, Utils.DecP(""))
    End Sub

    <Fact>
    Public Sub FramLinReadsTheSelectedGroupUpToEof()
        Dim texts As String = IO.Path.GetTempFileName()
        ' A group runs from its "[n]" line up to the next header; the blank line inside group 29
        ' is returned as "".
        IO.File.WriteAllLines(texts, {"[29]", "Title", "", "[30]", "Model"})
        Wtabelle2.LoadTexts(texts)
        Wtabelle2.FrameParm(29)
        Assert.Equal("Title", Wtabelle2.FramLin())
        Assert.Equal("", Wtabelle2.FramLin())
        Assert.Equal("eof", Wtabelle2.FramLin())
        ' Past the end of a group every call keeps returning "eof".
        Assert.Equal("eof", Wtabelle2.FramLin())
        Wtabelle2.FrameParm(30)
        Assert.Equal("Model", Wtabelle2.FramLin())
        Assert.Equal("eof", Wtabelle2.FramLin())
        Wtabelle2.FrameParm(31)
        ' Choosing a group that does not exist gives "eof" on the first read.
        Assert.Equal("eof", Wtabelle2.FramLin())
    End Sub

    <Fact>
    Public Sub UsingFillsTheMaskFields()
        ' Each run of # is one right-aligned field, rounded: 21.25 in "###.#" gives " 21.3", and 7
        ' in "##.#" gives " 7.0".
        Assert.Equal("Air  21.3  7.0 C", Utils.USING_("Air ###.# ##.# C", 21.25, 7))
        ' With no value left, the final "##" stays as literal text.
        Assert.Equal("Flow    320 m3/h ##", Utils.USING_("Flow #####0 m3/h ##", 320))
    End Sub

    <Fact>
    Public Sub SaveSelectionKeepsTheChosenUnitInTheProjectFile()
        Dim project As String = LoadCopyOfSample()
        PUBLIC_DEFS.ActualPos = 2
        Dim chosen As New CalcValues With {.md = 4}
        ' Speeds runs 1 to 2, so speed 3 is left unset.
        ReDim chosen.Speeds(2)
        chosen.Speeds(1).ActualModelName = "CRC 40"
        chosen.Speeds(1).RaffPower = 3850.5
        chosen.Speeds(2).ActualModelName = "CRC 40"
        ' A backslash and a line break in the name check that the saved text reads back unchanged.
        chosen.Speeds(2).SPEED_NAME = "Speed \2" & vbCrLf
        ' Values_From_Calc is indexed by SelectedUnit, so unit 3 needs a size of at least 4 (0 to
        ' 3).
        ReDim PUBLIC_DEFS.Values_From_Calc(3)
        PUBLIC_DEFS.Values_From_Calc(3) = chosen
        PUBLIC_DEFS.inp(2).SelectedUnit = 3
        ' Starts at -1, so a 0 afterwards shows that SaveSelection set it.
        Dim errCode As Integer = -1
        SaveSele.SaveSelection(errCode)
        Assert.Equal(0, errCode)

        MainProg.LoadProgramData(project)
        Assert.Equal(3, PUBLIC_DEFS.inp(2).SelectedUnit)
        Assert.Equal("CRC 40", PUBLIC_DEFS.Values_For_Proj_Saving(2, 1).ActualModelName)
        Assert.Equal(3850.5F, PUBLIC_DEFS.Values_For_Proj_Saving(2, 1).RaffPower)
        Assert.Equal("Speed \2" & vbCrLf, PUBLIC_DEFS.Values_For_Proj_Saving(2, 2).SPEED_NAME)
        ' The unset speed 3 reads back as Nothing, replacing the CRC 30 of the sample.
        Assert.Null(PUBLIC_DEFS.Values_For_Proj_Saving(2, 3).ActualModelName)
        ' The other positions come back unchanged, down to their 1000-character accessory string.
        Assert.Equal("SK 20", PUBLIC_DEFS.Values_For_Proj_Saving(1, 3).ActualModelName)
        Assert.Equal(4, AscW(PUBLIC_DEFS.inp(1).AccSelected(2)))
        Assert.Equal(1000, PUBLIC_DEFS.inp(1).AccSelected.Length)
    End Sub

End Class

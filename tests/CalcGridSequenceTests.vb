Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports PELNEDOR

''' <summary>
''' The start's window sequence as the program runs it (MainProg.RunSequence: ExeCalc, then the
''' results window and the accessory window of each position, then the offer), driven by a timer that acts in the open window as a user would.
''' </summary>
Public Class CalcGridSequenceTests

    Private Shared Function OpenGrid() As CalcGrid
        Return Application.OpenForms.OfType(Of CalcGrid)().LastOrDefault(Function(f) f.Visible)
    End Function

    Private Shared Sub Raise(ByVal Target As Object, ByVal Method As String, ByVal ParamArray Args() As Object)
        Dim t As Type = Target.GetType()
        Do While t.GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).
                All(Function(m) m.Name <> Method OrElse m.GetParameters().Length <> Args.Length)
            t = t.BaseType
        Loop
        t.GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).
            First(Function(m) m.Name = Method AndAlso m.GetParameters().Length = Args.Length).Invoke(Target, Args)
    End Sub

    Private Shared Sub Key(ByVal f As CalcGrid, ByVal k As Keys)
        Raise(f, "OnKeyDown", New KeyEventArgs(k))
    End Sub

    ' The accessory and offer windows the sequence showed: "A" and the position, Next or Back; "O".
    Private Shared ReadOnly Others As New List(Of String)

    ''' <summary>
    ''' Runs the sequence; at each tick the next step acts in the open results window (or in the
    ''' message box) and returns True once done; an accessory window goes on the way the sequence
    ''' goes (Back when its position is before the last results window's), the offer window is closed,
    ''' which ends the sequence; after 30 s the sequence is ended. Returns the position of the window
    ''' of each step.
    ''' </summary>
    Private Shared Function RunWith(ByVal ParamArray Steps() As Func(Of CalcGrid, Boolean)) As List(Of Short)
        Dim seen As New List(Of Short)
        Dim n As Integer = 0, ticks As Integer = 0
        Others.Clear()
        ' A fresh offer window, not the one an earlier test left closed with Back.
        PELNEDOR.My.MyProject.Forms.OfferShow = Nothing
        Using tmr As New Timer With {.Interval = 150}
            AddHandler tmr.Tick,
                Sub()
                    Dim acc As AccessoriesWindow = Application.OpenForms.OfType(Of AccessoriesWindow)().FirstOrDefault(Function(w) w.Visible)
                    Dim offer As OfferShow = Application.OpenForms.OfType(Of OfferShow)().FirstOrDefault(Function(w) w.Visible)
                    Dim f As CalcGrid = OpenGrid()
                    ticks += 1
                    If ticks > 200 Then
                        tmr.Stop()
                        MainProg.ExitProg()
                    ElseIf acc IsNot Nothing Then
                        Dim back As Boolean = PUBLIC_DEFS.ActualPos < seen.LastOrDefault()
                        Others.Add("A" & PUBLIC_DEFS.ActualPos & If(back, " Back", " Next"))
                        If back Then acc.Cmd_Back.PerformClick() Else acc.Cmd_Next.PerformClick()
                    ElseIf offer IsNot Nothing Then
                        Others.Add("O")
                        offer.Close()
                    ElseIf n >= Steps.Length Then
                        If f IsNot Nothing Then tmr.Stop() : MainProg.ExitProg()
                    ElseIf Steps(n)(f) Then
                        seen.Add(PUBLIC_DEFS.ActualPos)
                        n += 1
                    End If
                End Sub
            tmr.Start()
            MainProg.RunSequence()
        End Using
        ' ExitProg's Application.Exit leaves a quit message that would end the next test's window;
        ' the program itself ends there.
        Application.DoEvents()
        Assert.True(Steps.Length = n, "steps done " & n & ", windows " & String.Join(" ", seen))
        Return seen
    End Function

    Private Shared ReadOnly NextButton As Func(Of CalcGrid, Boolean) =
        Function(f)
            If f Is Nothing Then Return False
            f.Cmd_NEXT.PerformClick()
            Return True
        End Function

    <Fact>
    Public Sub TheStartShowsTheResultsOfEachPositionAndTheLastNextEnds()
        CoreTests.LoadCopyOfSample()
        Dim shown As New List(Of String)
        Dim look As Func(Of CalcGrid, Boolean) =
            Function(f)
                If f Is Nothing Then Return False
                shown.Add(PUBLIC_DEFS.ActualPos & ": " & f.grd.RowCount & " " & f.grd.Rows(0).Cells(CalcGrid_Util.CCols.Modello).Value &
                    " " & f.grd.Rows(0).Cells(CalcGrid_Util.CCols.Speed).Value & " " & f.grd.Rows(0).Cells(CalcGrid_Util.CCols.TotaleW).Value)
                f.Cmd_NEXT.PerformClick()
                Return True
            End Function
        RunWith(look, look, look)
        ' Position 1 asks for both functions: 12 units of 4 sizes at 3 speeds, a blank row and their
        ' twins; position 2 a single size; position 3 the ECM series, its speeds named by voltage.
        Assert.Equal({"1: 25 SK 10 Speed 1 1155", "2: 3 CRC 30 Speed 1 2500", "3: 9 CRS ECM 10 Speed 1 (3.5 Volt) 2325"}, shown)
        Assert.Equal(3, PUBLIC_DEFS.ActualPos)
        ' Each position's accessories follow its results; the offer comes after the last position.
        Assert.Equal({"A1 Next", "A2 Next", "A3 Next", "O"}, Others)
    End Sub

    <Fact>
    Public Sub TheUnitChosenByClickArrowsAndTabIsKeptByEnter()
        Dim project As String = CoreTests.LoadCopyOfSample()
        Dim choose As Func(Of CalcGrid, Boolean) =
            Function(f)
                If f Is Nothing Then Return False
                Raise(f.grd, "OnCellClick", New DataGridViewCellEventArgs(CalcGrid_Util.CCols.Modello, 5))
                Key(f, Keys.Down)
                Key(f, Keys.Down)
                Key(f, Keys.Up)
                f.grd.Focus()
                Raise(f, "ProcessCmdKey", New Message, Keys.Tab)
                Key(f, Keys.Enter)
                Return True
            End Function
        Assert.Equal(New Short() {1, 2, 3}, RunWith(choose, NextButton, NextButton).ToArray())

        ' Row 6, two down and one up, then Tab: unit 8, SK 30 at speed 2, kept with its three speeds.
        ProjFile.LoadProject(project)
        Assert.Equal(8, PUBLIC_DEFS.inp(1).SelectedUnit)
        Assert.Equal(3, PUBLIC_DEFS.inp(1).mdIdx)
        Assert.Equal(2, PUBLIC_DEFS.inp(1).SelectSpeedValue)
        Assert.Equal("SK 30", PUBLIC_DEFS.Values_For_Proj_Saving(1, 1).ActualModelName)
        Assert.Equal("Speed 3", PUBLIC_DEFS.Values_For_Proj_Saving(1, 3).SPEED_NAME)
        Assert.Equal(3240.0F, PUBLIC_DEFS.Values_For_Proj_Saving(1, 3).RaffPower)
        Assert.Equal(4455.0F, PUBLIC_DEFS.Values_For_Proj_Saving(1, 2).RiscPower)
        Assert.Equal(3.0F, PUBLIC_DEFS.Values_For_Proj_Saving(1, 3).RaffRows)
    End Sub

    <Fact>
    Public Sub BackAndEscOpenThePreviousPosition()
        CoreTests.LoadCopyOfSample()
        Dim back As Func(Of CalcGrid, Boolean) =
            Function(f)
                If f Is Nothing Then Return False
                f.Cmd_BACK.PerformClick()
                Return True
            End Function
        Dim esc As Func(Of CalcGrid, Boolean) =
            Function(f)
                If f Is Nothing Then Return False
                Key(f, Keys.Escape)
                Return True
            End Function
        ' Back from position 1 opens position 1 again.
        Assert.Equal(New Short() {1, 2, 3, 2, 1, 1, 2, 3}, RunWith(NextButton, NextButton, back, esc, back, NextButton, NextButton, NextButton).ToArray())
        ' Back walks back through the accessory window of the previous position.
        Assert.Equal({"A1 Next", "A2 Next", "A2 Back", "A1 Back", "A1 Next", "A2 Next", "A3 Next", "O"}, Others)
    End Sub

    <Fact>
    Public Sub ExitAsksAndEndsOnlyOnYes()
        Dim project As String = CoreTests.LoadCopyOfSample()
        Dim answers As New List(Of String)
        Dim exitClick As Func(Of CalcGrid, Boolean) =
            Function(f)
                If f Is Nothing Then Return False
                f.BeginInvoke(New Action(AddressOf f.Cmd_EXIT.PerformClick))
                Return True
            End Function
        Dim answer = Function(Reply As String) As Func(Of CalcGrid, Boolean)
                         Return Function(f)
                                    Dim box As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(b) Not TypeOf b Is CalcGrid AndAlso b.Visible)
                                    If box Is Nothing Then Return False
                                    answers.Add(String.Join(" ", box.Controls.OfType(Of Button)().Select(Function(b) b.Text.Replace("&", "")).OrderBy(Function(t) t)))
                                    box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = Reply).PerformClick()
                                    Return True
                                End Function
                     End Function
        Dim stillOpen As Func(Of CalcGrid, Boolean) =
            Function(f)
                answers.Add(If(f Is Nothing, "closed", "open"))
                Return True
            End Function
        Assert.Equal(New Short() {1, 1, 1, 1, 1}, RunWith(exitClick, answer("No"), stillOpen, exitClick, answer("Yes")).ToArray())
        Assert.Equal({"No Yes", "open", "No Yes"}, answers)
        Assert.Equal(1, PUBLIC_DEFS.ActualPos)
        Assert.Equal(IO.File.ReadAllText(MainProg.DataFile("sample.prj")), IO.File.ReadAllText(project))
    End Sub

End Class

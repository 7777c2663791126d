''' <summary>The program's sequence: what the start loads and the step from window to window.</summary>
Module MainProg

    Public Const PROGRAM_VERSION_TO_PRINTER As String = "PELNEDOR 1.0"

    ''' <summary>The path of a file of the data folder that ships with the program.</summary>
    Public Function DataFile(ByVal Name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", Name)
    End Function

    ''' <summary>Loads the settings, the offer texts, the accessory table, the price list and the project file.</summary>
    Public Sub LoadProgramData(ByVal ProjectFile As String)
        NotDLL.LoadSettings(DataFile("settings.ini"))
        Wtabelle2.LoadTexts(DataFile("texts.txt"))
        WTAB_DATITEC2.LoadAccessoryTable(DataFile("accessories.txt"))
        WTAB_DATITEC2.LoadPriceList(DataFile("prices.txt"))
        ProjFile.LoadProject(ProjectFile)
    End Sub

    ''' <summary>
    ''' Closes the window Frm and asks the sequence for the next window (Stp 1) or the previous one
    ''' (Stp 2). The close counts as a confirmation, so the window keeps its choice.
    ''' </summary>
    Public Sub SetReqNextStep(ByVal Stp As Integer, ByVal Frm As Form)
        Parm.PressedKey = 4
        ReqNextStep = Stp
        Frm.Close()
    End Sub

    Public Sub ExitProg()
        Ending = True
        Application.Exit()
    End Sub

    ' The window sequence. Each step makes its window ready and returns it (Nothing when it has none
    ' to show): the steps of each position in turn (its results, then its accessories), then the
    ' steps after the last position (the offer).
    Public ReadOnly PositionSteps As New List(Of Func(Of Form)) From {AddressOf ResultsWindow, Function() New AccessoriesWindow}
    Public ReadOnly FinalSteps As New List(Of Func(Of Form)) From {Function() OfferShow}
    Private ReqNextStep As Integer
    Private Ending As Boolean

    ''' <summary>The results window of the current position, after its calculation; Nothing when the calculation found no unit.</summary>
    Private Function ResultsWindow() As Form
        ExeCalc()
        If FANCOIL_SELECTION_ERROR_MESSAGE = "" Then Return New CalcGrid
        MsgBox(FANCOIL_SELECTION_ERROR_MESSAGE)
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the windows of the sequence one after the other, from the first window of position 1.
    ''' Next (SetReqNextStep 1) and Enter go on, Back (SetReqNextStep 2, or a window closed with
    ''' DialogResult.Retry) and Esc go back (from the first window to itself); the sequence ends after its last window or at ExitProg.
    ''' </summary>
    Public Sub RunSequence()
        Dim seq As New List(Of KeyValuePair(Of Short, Func(Of Form)))
        For p As Short = 1 To InOff.NumOfPositions
            Dim pos As Short = p
            seq.AddRange(PositionSteps.Select(Function(s) New KeyValuePair(Of Short, Func(Of Form))(pos, s)))
        Next
        seq.AddRange(FinalSteps.Select(Function(s) New KeyValuePair(Of Short, Func(Of Form))(InOff.NumOfPositions, s)))
        Dim i As Integer = 0, way As Integer = 1
        Ending = False
        Do While i < seq.Count And Not Ending
            ActualPos = seq(i).Key
            ReqNextStep = 0
            Parm.PressedKey = 0
            Using frm As Form = seq(i).Value.Invoke()
                If frm IsNot Nothing Then
                    Dim result As DialogResult = frm.ShowDialog()
                    way = If(ReqNextStep = 2 Or (ReqNextStep = 0 And (Parm.PressedKey = 10 Or result = DialogResult.Retry)), -1, 1)
                End If
            End Using
            i += way
            If i < 0 Then i = 0 : way = 1
        Loop
    End Sub

End Module

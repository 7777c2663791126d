''' <summary>The program's sequence: what the start loads and the step from window to window.</summary>
Module MainProg

    Public Const PROGRAM_VERSION_TO_PRINTER As String = "PELNEDOR 1.0"

    ''' <summary>The path of a file of the data folder that ships with the program.</summary>
    Public Function DataFile(ByVal Name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", Name)
    End Function

    ''' <summary>Loads the settings, the offer texts and the project file.</summary>
    Public Sub LoadProgramData(ByVal ProjectFile As String)
        NotDLL.LoadSettings(DataFile("settings.ini"))
        Wtabelle2.LoadTexts(DataFile("texts.txt"))
        ProjFile.LoadProject(ProjectFile)
    End Sub

    ''' <summary>
    ''' Closes the window Frm and goes to the next position (Stp 1) or the previous one (Stp 2). The
    ''' close counts as a confirmation, so the window keeps its choice.
    ''' </summary>
    Public Sub SetReqNextStep(ByVal Stp As Integer, ByVal Frm As Form)
        Parm.PressedKey = 4
        Frm.Close()
        If Stp = 1 And ActualPos < InOff.NumOfPositions Then ActualPos += 1S
        If Stp = 2 And ActualPos > 1 Then ActualPos -= 1S
    End Sub

    Public Sub ExitProg()
        Application.Exit()
    End Sub

End Module

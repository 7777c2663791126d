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
    ''' Closes the window Frm and goes to the next position (Stp 1) or the previous one (Stp 2). The
    ''' close counts as a confirmation, so the window keeps its choice.
    ''' </summary>
    Public Sub SetReqNextStep(ByVal Stp As Integer, ByVal Frm As Form)
        Parm.PressedKey = 4
        Frm.Close()
        If Stp = 1 And ActualPos < InOff.NumOfPositions Then ActualPos += 1S
        If Stp = 2 And ActualPos > 1 Then ActualPos -= 1S
    End Sub

    ''' <summary>
    ''' Opens the offer window on the offer of all positions and waits until it closes. True when
    ''' the user pressed Back, to return to the last position's window.
    ''' </summary>
    Public Function ShowOffer() As Boolean
        Return OfferShow.ShowDialog() = DialogResult.Retry
    End Function

    ''' <summary>
    ''' Opens the accessory window of position ActualPos and waits until it closes: OK for Next (the
    ''' pieces stored and the project file saved), Retry for Back and Cancel when closed (nothing stored).
    ''' </summary>
    Public Function ShowAccessories() As DialogResult
        Using w As New AccessoriesWindow
            Return w.ShowDialog()
        End Using
    End Function

    Public Sub ExitProg()
        Application.Exit()
    End Sub

End Module

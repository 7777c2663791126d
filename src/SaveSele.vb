''' <summary>Keeps the unit chosen in the results window.</summary>
Module SaveSele

    ''' <summary>
    ''' Writes the results of the chosen unit, inp(ActualPos).SelectedUnit, at each of its speeds
    ''' into Values_For_Proj_Saving(ActualPos, speed), its size and speed into the position, and
    ''' saves the project file. ErrCode is 1 when
    ''' no calculated unit has that number, 2 when the file cannot be written, else 0.
    ''' </summary>
    Public Sub SaveSelection(ByRef ErrCode As Integer)
        ErrCode = 0
        Dim unit As Integer = inp(ActualPos).SelectedUnit
        If Values_From_Calc Is Nothing OrElse unit < 1 OrElse unit > UBound(Values_From_Calc) Then
            ErrCode = 1
            DoMsgBox("No calculated unit " & unit & " to keep.", 30000)
            Return
        End If
        Dim speeds() As ProjSavingValues = Values_From_Calc(unit).Speeds
        For s As Integer = 1 To ProjFile.MAX_SPEEDS
            Values_For_Proj_Saving(ActualPos, s) = If(s <= UBound(speeds), speeds(s), New ProjSavingValues)
        Next
        inp(ActualPos).mdIdx = Values_From_Calc(unit).md
        inp(ActualPos).FirstSpeed_FILLED = 1
        inp(ActualPos).LastSpeed_FILLED = CShort(UBound(speeds))
        inp(ActualPos).SelectSpeedValue = Values_From_Calc(unit).Speed
        inp(ActualPos).SELECTED_SPEED_COLUMN = Values_From_Calc(unit).Speed
        Try
            ProjFile.SaveProject(ProjFile.ProjectFileName)
        Catch ex As Exception
            ErrCode = 2
            DoMsgBox(ex.Message, 30000)
        End Try
    End Sub

End Module

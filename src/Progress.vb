''' <summary>The small window that shows the progress of a long fill or printout.</summary>
Module Progress

    ''' <summary>
    ''' The single progress window, built on first load and kept until unloaded; Nothing means none
    ''' is showing.
    ''' </summary>
    Private ProgressForm As Form
    Private ProgressText As Label

    Public Sub Load_PROGRESS_OF_CALC(ByVal KeepOnTop As Boolean)
        ' A repeated load reuses the window and only resets TopMost.
        If ProgressForm Is Nothing Then
            ProgressText = New Label With {.AutoSize = True, .Padding = New Padding(20), .Text = "...."}
            ProgressForm = New Form With {.Text = My.Application.Info.Title, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = False, .StartPosition = FormStartPosition.CenterScreen}
            ProgressForm.Controls.Add(ProgressText)
        End If
        ProgressForm.TopMost = KeepOnTop
        ProgressForm.Show()
        ' Refresh paints it at once instead of waiting for the message loop.
        ProgressForm.Refresh()
    End Sub

    Public Sub Update_PROGRESS_OF_CALC(ByVal Msg As String)
        ' Updates before a load, or after an unload, are ignored.
        If ProgressForm Is Nothing Then Return
        ProgressText.Text = Msg
        ProgressForm.Refresh()
    End Sub

    Public Sub Unload_PROGRESS_OF_CALC()
        If ProgressForm Is Nothing Then Return
        ProgressForm.Dispose()
        ' Clearing the field makes the next load build a new window and label.
        ProgressForm = Nothing
    End Sub

End Module

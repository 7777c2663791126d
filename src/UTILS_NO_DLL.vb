''' <summary>Helpers for the files the program writes.</summary>
Module UTILS_NO_DLL

    ''' <summary>Opens the written file ProjArchiv, a document of type Ext, in the application the system gives that type.</summary>
    Public Sub OPEN_APPLICATION_TO_SHOW_FILE(ByVal Ext As String)
        Process.Start(New ProcessStartInfo("xdg-open", """" & ProjArchiv & """") With {.UseShellExecute = False})
    End Sub

    ''' <summary>Sends the written file FileName to the default printer (lp) and waits for the job to be queued.</summary>
    Public Sub PRINT_FILE(ByVal FileName As String)
        Using lp As Process = Process.Start(New ProcessStartInfo("lp", """" & FileName & """") With {.UseShellExecute = False})
            lp.WaitForExit(20000)
        End Using
    End Sub

    ''' <summary>True when the file exists and another program holds it open.</summary>
    Public Function FileInUse(ByVal FileName As String) As Boolean
        If Not IO.File.Exists(FileName) Then Return False
        Try
            Using New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
            Return False
        Catch ex As IO.IOException
            Return True
        End Try
    End Function

End Module

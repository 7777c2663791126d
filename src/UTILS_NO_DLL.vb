''' <summary>Helpers for the files the program writes.</summary>
Module UTILS_NO_DLL

    ''' <summary>Opens the written file ProjArchiv, a document of type Ext, through xdg-open, in the application the system gives that type.</summary>
    Public Sub OPEN_APPLICATION_TO_SHOW_FILE(ByVal Ext As String)
        Process.Start(New ProcessStartInfo("xdg-open", FileArgument(ProjArchiv)) With {.UseShellExecute = False})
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

    ' What the export being written is: a text file (-1 or True) or a PDF (-1), else 0.
    Public File_Is_for_Save_TEXTS As Integer
    Public File_Is_for_Save_PDF As Integer

    ''' <summary>Opens file number 1 for output on ProjArchiv, for the text lines of an export.</summary>
    Public Sub OpenArchDat()
        FileOpen(1, ProjArchiv, OpenMode.Output)
    End Sub

    ''' <summary>The file name as one argument of an outside command, quoted, with the separators of this system.</summary>
    Public Function FileArgument(ByVal FileName As String) As String
        Return """" & FileName.Replace("\"c, IO.Path.DirectorySeparatorChar) & """"
    End Function

End Module

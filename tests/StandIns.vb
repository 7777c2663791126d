Imports System.Runtime.CompilerServices

''' <summary>
''' The program hands documents to xdg-open and prints to lp; the tests run the stand-ins of stubs/,
''' which log the file handed to them into TMPDIR. A test records into a folder of its own, which is
''' also the current folder (Mono looks for a command there before PATH).
''' </summary>
Friend Module StandIns

    Private ReadOnly TempBase As String = IO.Path.GetTempPath()

    ''' <summary>
    ''' Makes Folder (a new one when none is named) the TMPDIR and the current folder, with stubs/ first on PATH, and
    ''' drops the pictures an earlier run saved in the user's data folder, where the outputs read them back.
    ''' </summary>
    Public Function RecordInto(Optional ByVal Folder As String = Nothing, <CallerFilePath> Optional ByVal Here As String = "") As String
        If Folder Is Nothing Then Folder = IO.Path.Combine(TempBase, "pelnedor_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim stubs As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(Here)), "stubs")
        Dim others = Environment.GetEnvironmentVariable("PATH").Split(":"c).Where(Function(p) p <> stubs)
        Environment.SetEnvironmentVariable("PATH", stubs & ":" & String.Join(":", others))
        Environment.SetEnvironmentVariable("TMPDIR", Folder)
        Environment.CurrentDirectory = Folder
        For Each f As String In {"LOGO.jpg", "DRAWING.JPG", "DRAWING.jpg", "CARRIER_EUROVENT_Verde2.jpg"}
            IO.File.Delete(IO.Path.Combine(FileIO.SpecialDirectories.CurrentUserApplicationData, f))
        Next
        Return Folder
    End Function

    ''' <summary>The files the stand-in Name (xdg-open or lp) was handed, once Count of them are there (it runs on its own).</summary>
    Public Function Logged(ByVal Folder As String, ByVal Name As String, ByVal Count As Integer) As String()
        Dim file As String = IO.Path.Combine(Folder, Name & ".log")
        For k As Integer = 1 To If(Count = 0, 5, 50)
            If IO.File.Exists(file) AndAlso IO.File.ReadAllLines(file).Length >= Count And Count > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
    End Function

End Module

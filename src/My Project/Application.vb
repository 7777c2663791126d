Namespace My

    ' The start of the program: Startup loads the settings, the texts and the project named on the
    ' command line, else the sample project, then runs the window sequence from the results of
    ' position 1; the program ends with the sequence.
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            MainProg.LoadProgramData(If(e.CommandLine.Count > 0, e.CommandLine(0), MainProg.DataFile("sample.prj")))
            MainProg.RunSequence()
            e.Cancel = True
        End Sub

    End Class

End Namespace

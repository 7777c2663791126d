Namespace My

    ' The start of the program: Startup loads the settings, the texts and the project named on the
    ' command line, else the sample project.
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            MainProg.LoadProgramData(If(e.CommandLine.Count > 0, e.CommandLine(0), MainProg.DataFile("sample.prj")))
            ' No window is in the build yet.
            e.Cancel = True
        End Sub

    End Class

End Namespace

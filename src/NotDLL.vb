''' <summary>
''' The settings file data\settings.ini: one "name=value" per line. A name is a field of
''' My_Settings (the user's own data) or else of PUBLIC_DEFS (user, language, currency, factors).
''' </summary>
Module NotDLL

    Public Structure UserSettings
        Public Nome, Cognome, Societa, Indirizzo, CAP, Citta, Provincia, Stato, Telefono, Fax, Email As String
        Public PrintUserData As Boolean
        Public PercorsoArchiviazioneProgetti As String
        Public PdfView As Utils.PDF_VIEW
    End Structure

    Public My_Settings As UserSettings

    Public Sub LoadSettings(ByVal FileName As String)
        Dim userData As ValueType = New UserSettings
        For Each line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
            Dim eq As Integer = line.IndexOf("="c)
            If eq < 0 Then Continue For
            Dim name As String = line.Substring(0, eq).Trim()
            If GetType(UserSettings).GetField(name) IsNot Nothing Then
                ProjFile.SetField(userData, name, line.Substring(eq + 1))
            Else
                Dim f = GetType(PUBLIC_DEFS).GetField(name)
                f.SetValue(Nothing, ProjFile.FromText(line.Substring(eq + 1), f.FieldType))
            End If
        Next
        My_Settings = CType(userData, UserSettings)
        F860 = If(UniMis, 1, 1 / 0.86)
    End Sub

End Module

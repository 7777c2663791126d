''' <summary>
''' The offer window: shows the offer of all positions in Rich_Text when it opens, and writes it
''' to the other outputs from its buttons. Back closes it with DialogResult.Retry, to return to the
''' last position.
''' </summary>
Public Class OfferShow
    Inherits Form

    Friend WithEvents Rich_Text As RichTextBox
    Friend WithEvents ButtonPanel As FlowLayoutPanel
    Friend WithEvents Cmd_WordVisible As Button
    Friend WithEvents Cmd_WordInvisible As Button
    Friend WithEvents Cmd_PDF As Button
    Friend WithEvents Cmd_DOCX As Button
    Friend WithEvents Cmd_Excel As Button
    Friend WithEvents Cmd_XLSX As Button
    Friend WithEvents Cmd_Back As Button

    Public Sub New()
        Text = "Offer"
        ClientSize = New Size(900, 700)
        StartPosition = FormStartPosition.CenterScreen
        Rich_Text = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.White,
            .Font = New Font("Arial", 10), .WordWrap = True}
        ButtonPanel = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(4)}
        Cmd_WordVisible = NewButton("Word")
        Cmd_WordInvisible = NewButton("Word (print)")
        Cmd_PDF = NewButton("PDF")
        Cmd_DOCX = NewButton("DOCX")
        Cmd_Excel = NewButton("Excel")
        Cmd_XLSX = NewButton("XLSX")
        Cmd_Back = NewButton("Back")
        Controls.Add(Rich_Text)
        Controls.Add(ButtonPanel)
    End Sub

    Private Function NewButton(ByVal Caption As String) As Button
        Dim b As New Button With {.Text = Caption, .AutoSize = True, .MinimumSize = New Size(90, 28)}
        ButtonPanel.Controls.Add(b)
        Return b
    End Function

    Private Sub OfferShow_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Rich_Text.Clear()
        FaiTestoStampa(OUT_TYPE.rtf_BOX)
        Rich_Text.SelectionStart = 0
        Rich_Text.ScrollToCaret()
    End Sub

    Private Sub Cmd_WordVisible_Click(sender As Object, e As EventArgs) Handles Cmd_WordVisible.Click
        FaiTestoStampa(OUT_TYPE.MS_WORD_VISIB)
    End Sub

    Private Sub Cmd_WordInvisible_Click(sender As Object, e As EventArgs) Handles Cmd_WordInvisible.Click
        FaiTestoStampa(OUT_TYPE.MS_WORD_INVISIB)
    End Sub

    ''' <summary>Asks where to save the PDF, in the projects folder of the settings; writes it and views or prints it as the settings say.</summary>
    Private Sub Cmd_PDF_Click(sender As Object, e As EventArgs) Handles Cmd_PDF.Click
        Using dlg As New SaveFileDialog With {.Filter = "PDF (*.pdf)|*.pdf", .DefaultExt = "pdf", .AddExtension = True,
                .InitialDirectory = My_Settings.PercorsoArchiviazioneProgetti, .FileName = "Offer " & InOff.NumOff.Replace("/", "-") & ".pdf"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ProjArchiv = dlg.FileName
        End Using
        PDFVIEW = My_Settings.PdfView
        PDF2_EXPORT_OFFER()
    End Sub

    Private Sub Cmd_DOCX_Click(sender As Object, e As EventArgs) Handles Cmd_DOCX.Click
        FaiTestoStampa(OUT_TYPE.DOCX)
    End Sub

    Private Sub Cmd_Excel_Click(sender As Object, e As EventArgs) Handles Cmd_Excel.Click
        XLS_EXPORT()
    End Sub

    ''' <summary>Asks where to save the .xlsx, in the projects folder of the settings; writes it and shows it.</summary>
    Private Sub Cmd_XLSX_Click(sender As Object, e As EventArgs) Handles Cmd_XLSX.Click
        Using dlg As New SaveFileDialog With {.Filter = "Excel (*.xlsx)|*.xlsx", .DefaultExt = "xlsx", .AddExtension = True,
                .InitialDirectory = My_Settings.PercorsoArchiviazioneProgetti, .FileName = "Offer " & InOff.NumOff.Replace("/", "-") & ".xlsx"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ProjArchiv = dlg.FileName
        End Using
        XLSX_EXPORT()
    End Sub

    Private Sub Cmd_Back_Click(sender As Object, e As EventArgs) Handles Cmd_Back.Click
        DialogResult = DialogResult.Retry
    End Sub

End Class

' Declares the module's output, section, tab-alignment and Excel-format enums and a parameterless
' delegate. It also declares a helper class that splits the shared string u at its first '#' into
' a name in F and a tag left in u, and then tidies F.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports System.Windows.Forms.DataVisualization.Charting

Partial Module vbvar
#Region " File Type: Documents and Excel Names Extensions"

    Enum OUT_TYPE
        rtf_BOX = 0
        MS_WORD_VISIB = 1
        MS_WORD_INVISIB = 2
        PDF2 = 4
        DOCX = 5
        XLSX = 6
    End Enum

    ''' <summary>
    ''' Each member takes its value from PDF2_SECTION, so a section value keeps the same number in
    ''' both enums.
    ''' </summary>
    Private Enum DOCX_SECTION
        Simple_Text = PDF2_SECTION.Simple_Text
        Simple_Text_With_Tabs = PDF2_SECTION.Simple_Text_With_Tabs
        Box_AddText = PDF2_SECTION.Box_AddText
        Table_Box_AddText = PDF2_SECTION.Table_Box_AddText
    End Enum

    Private Enum PDF2_SECTION
        Simple_Text = 0
        Simple_Text_With_Tabs = 3
        Box_AddText = 1
        Table_Box_AddText = 2
    End Enum

    Private Enum PDF_TAB_ALIGN
        Left = -1
        Center = 0
        Right = 1
    End Enum

    Private Enum Excel_Formats
        xls = 1
        xlsx = 2
        xlsx3 = 3
    End Enum

    Private Delegate Sub LAMBDA_GOSUB()


#End Region

    Class SectionNameHelpers

        ''' <summary>
        ''' For u = "Main: Part#SEC1 extra", F becomes "Main Part" and u becomes "SEC1".
        ''' </summary>
        Friend Sub FEED_SECTION_NAME()

            Dim pos As Integer = vbvar.u.IndexOf("#")
            ' With no '#', the whole text moves to F and u is emptied. The sub returns before the
            ' cleanup below, so F is left untidied.
            If pos < 0 Then
                vbvar.F = vbvar.u
                vbvar.u = ""
                Exit Sub
            Else
                ' With '#' first, F is empty and u keeps its full text, with every '#' turned into
                ' a space and then trimmed.
                If pos = 0 Then
                    vbvar.F = ""
                Else
                    vbvar.F = vbvar.u.Substring(0, pos)
                    vbvar.u = vbvar.u.Substring(pos)
                    pos = vbvar.u.IndexOf(" ")
                    If pos > 0 Then vbvar.u = vbvar.u.Substring(0, pos)
                End If
                vbvar.u = Trim(vbvar.u.Replace("#", " "))
            End If

            vbvar.F = vbvar.F.Replace(":", " ")
            vbvar.F = vbvar.F.Replace("\", " ")
            ' Each pass halves runs of spaces, so ten passes reduce a run of up to 1024 spaces to
            ' one.
            For pos = 1 To 10
                vbvar.F = vbvar.F.Replace("  ", " ")
            Next
            vbvar.F = Trim(vbvar.F)
        End Sub

        Friend Sub CLEAN_SECTION_NAME()
            vbvar.F = vbvar.F.Replace(":", " ")
            vbvar.F = vbvar.F.Replace("\", " ")
            ' The loop counter is the shared vbvar.i, so its value is changed by this call.
            For vbvar.i = 1 To 10
                vbvar.F = vbvar.F.Replace("  ", " ")
            Next
            vbvar.F = Trim(vbvar.F)
        End Sub

    End Class


End Module

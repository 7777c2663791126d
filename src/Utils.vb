''' <summary>
''' Helpers every part uses: the user test, price texts, messages, the series of the current
''' position and the print masks.
''' </summary>
Module Utils

    ''' <summary>What happens to a PDF once it is written.</summary>
    Public Enum PDF_VIEW
        SAVE
        SAVE_AND_VIEW
        PRINT
    End Enum

    ''' <summary>The fan-coil series; a position's FanType is one of these.</summary>
    Public Enum srs
        CRSO = 1
        CRSL
        MTL
        CRC
        SK
        CVP
        CRT
        CCN
        CRS_ECM
        CFR
        CVP_ECM
        CRC_ECM
        SKECM
        CRR
        CRR_ECM
        MTL_ECM
        CRSL_ECM
        CRTECM
        CCN_ECM
        CFF_ECM
        SKJECM
    End Enum

    ''' <summary>True when PROG_USER is one of the space-separated names in Users.</summary>
    Public Function IsUser(ByVal Users As String) As Boolean
        Return Array.IndexOf(UCase(Users).Split(" "c), UCase(Trim(PROG_USER))) >= 0
    End Function

    ''' <summary>
    ''' Reads a price text whatever its decimal sign: "12,50" and "12.50" give 12.5. When both signs
    ''' appear the last one is the decimal sign, so "1.234,50" gives 1234.5. Empty text gives 0.
    ''' </summary>
    Public Function DecP(ByVal Txt As String) As Double
        Txt = Trim(Txt)
        Dim decimalPos As Integer = Math.Max(Txt.LastIndexOf("."c), Txt.LastIndexOf(","c))
        If decimalPos >= 0 Then
            Txt = Txt.Substring(0, decimalPos).Replace(".", "").Replace(",", "") & "." & Txt.Substring(decimalPos + 1)
        End If
        Return Val(Txt)
    End Function

    ''' <summary>Shows a message that closes by itself after ms milliseconds.</summary>
    Public Sub DoMsgBox(ByVal Msg As String, ByVal ms As Integer)
        Using frm As New Form, lbl As New Label, tmr As New Timer
            lbl.Text = Msg
            lbl.AutoSize = True
            lbl.Padding = New Padding(12)
            frm.Controls.Add(lbl)
            frm.AutoSize = True
            frm.AutoSizeMode = AutoSizeMode.GrowAndShrink
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.Text = My.Application.Info.Title
            tmr.Interval = Math.Max(ms, 1)
            AddHandler tmr.Tick, Sub() frm.Close()
            tmr.Start()
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Fills the "#" fields of Mask with the values, in order, like PRINT USING: a field is a run of
    ''' "#" (with "0", "," and "." inside it), the digits after "." give the decimals, and the value
    ''' is right-aligned in the field's width. "T ##.# W" with 21.25 gives "T 21.3 W". Fields left
    ''' without a value stay as they are.
    ''' </summary>
    Public Function USING_(ByVal Mask As String, ByVal ParamArray Values() As Object) As String
        Dim n As Integer = 0
        Return System.Text.RegularExpressions.Regex.Replace(Mask, "#[#0,.]*",
            Function(m)
                If n > UBound(Values) Then Return m.Value
                Dim decimals As Integer = If(m.Value.Contains("."), m.Value.Length - m.Value.IndexOf(".") - 1, 0)
                n += 1
                Return Format(CDbl(Values(n - 1)), "0." & New String("0"c, decimals)).TrimEnd("."c).Replace(",", ".").PadLeft(m.Length)
            End Function)
    End Function

    ''' <summary>Loads the heating conditions of the current position into TS and TE.</summary>
    Public Sub SetRiscVar()
        TS = inp(ActualPos).Risc.TS
        TE = inp(ActualPos).Risc.TE
    End Sub

    ''' <summary>Loads the cooling conditions of the current position into TS and TE.</summary>
    Public Sub SetRaffVar()
        TS = inp(ActualPos).Raff.TS
        TE = inp(ActualPos).Raff.TE
    End Sub

    ''' <summary>True when the external pressure of the position is typed as a value: its series has no pressure table.</summary>
    Public Function EXT_PRESS_BY_TEXT_BOX() As Boolean
        Return FC(inp(ActualPos).FanType).ExtPress Is Nothing
    End Function

    Private Function IsSeries(ByVal s As srs) As Boolean
        Return inp(ActualPos).FanType = s
    End Function

    ' The series of the current position.
    Public Function IS_SK() As Boolean
        Return IsSeries(srs.SK)
    End Function
    Public Function IS_SKECM() As Boolean
        Return IsSeries(srs.SKECM)
    End Function
    Public Function IS_SKJECM() As Boolean
        Return IsSeries(srs.SKJECM)
    End Function
    Public Function IS_CRSO() As Boolean
        Return IsSeries(srs.CRSO)
    End Function
    Public Function IS_CRS_ECM() As Boolean
        Return IsSeries(srs.CRS_ECM)
    End Function
    Public Function IS_CRSL() As Boolean
        Return IsSeries(srs.CRSL)
    End Function
    Public Function IS_CRSL_ECM() As Boolean
        Return IsSeries(srs.CRSL_ECM)
    End Function
    Public Function IS_MTL() As Boolean
        Return IsSeries(srs.MTL)
    End Function
    Public Function IS_MTL_ECM() As Boolean
        Return IsSeries(srs.MTL_ECM)
    End Function
    Public Function IS_CVP() As Boolean
        Return IsSeries(srs.CVP)
    End Function
    Public Function IS_CVP_ECM() As Boolean
        Return IsSeries(srs.CVP_ECM)
    End Function
    Public Function IS_CRR() As Boolean
        Return IsSeries(srs.CRR)
    End Function
    Public Function IS_CRR_ECM() As Boolean
        Return IsSeries(srs.CRR_ECM)
    End Function
    Public Function IS_CFR() As Boolean
        Return IsSeries(srs.CFR)
    End Function
    Public Function IS_CFF_ECM() As Boolean
        Return IsSeries(srs.CFF_ECM)
    End Function
    Public Function IS_CRT() As Boolean
        Return IsSeries(srs.CRT)
    End Function
    Public Function IS_CRTECM() As Boolean
        Return IsSeries(srs.CRTECM)
    End Function
    Public Function IS_CRC() As Boolean
        Return IsSeries(srs.CRC)
    End Function
    Public Function IS_CRC_ECM() As Boolean
        Return IsSeries(srs.CRC_ECM)
    End Function
    Public Function IS_CCN() As Boolean
        Return IsSeries(srs.CCN)
    End Function
    Public Function IS_CCN_ECM() As Boolean
        Return IsSeries(srs.CCN_ECM)
    End Function

    ' The old Visual Basic colour constants (RGB values with red in the low byte).
    Public Const vbBlack As Integer = &H0
    Public Const vbRed As Integer = &HFF

    ''' <summary>Gives the window Frm the program's icon.</summary>
    Public Sub SetFormIcon(ByVal Frm As Form)
        Frm.Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
    End Sub

End Module

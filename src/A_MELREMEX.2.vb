''' <summary>
''' The MELREMEX code and description of the unit of the current position, which its offers print
''' in place of the own model name.
''' </summary>
Partial Module A_MELREMEX

    Public MELREMEX_MODEL As String
    Public MELREMEX_MODELDESCR As String

    ' The unit's kind in each language (Lang 0 to 4), and the words of its options.
    Private ReadOnly MELREMEX_UNIT_NAME() As String = {"Fan coil unit", "Ventilconvettore", "Ventilo-convecteur", "Gebläsekonvektor", "Фанкойл"}
    Private ReadOnly MELREMEX_PIPES() As String = {"2-pipe", "2 tubi", "2 tubes", "2-Leiter", "2-трубный"}
    Private ReadOnly MELREMEX_PIPES_4() As String = {"4-pipe", "4 tubi", "4 tubes", "4-Leiter", "4-трубный"}
    Private ReadOnly MELREMEX_BOARD_MB() As String = {"electronic board MB", "scheda elettronica MB", "carte électronique MB", "Elektronikplatine MB", "плата MB"}
    Private ReadOnly MELREMEX_HEATER() As String = {"electric heater", "resistenza elettrica", "résistance électrique", "Elektroheizung", "электронагреватель"}

    ''' <summary>
    ''' The SKJ ECM cassette descriptions by language, size (from 0), coil type (from 0), board (0
    ''' without, 1 with the MB board) and heater (0 without, 1 with the electric heater).
    ''' </summary>
    Public MELREMEX_SKJ_MODELDESCR(,,,,) As String = SkjDescriptions()

    ''' <summary>
    ''' Sets MELREMEX_MODEL, e.g. "MX-SK-2-2T" for an SK of size 2 with one coil, and
    ''' MELREMEX_MODELDESCR in the offer's language; the SKJ ECM series takes its description from
    ''' MELREMEX_SKJ_MODELDESCR.
    ''' </summary>
    Public Sub MELREMEX_MODEL_AND_MODELDESCR()
        Dim series As String = Replace(FC(inp(ActualPos).FanType).Model, " ", "")
        Dim pipes As String = If(CoilType = 2, "4T", "2T")
        MELREMEX_MODEL = "MX-" & series & "-" & mdIdx & "-" & pipes
        If IS_SKJECM() Then
            MELREMEX_MODELDESCR = MELREMEX_SKJ_MODELDESCR(Lang, mdIdx - 1, CoilType - 1,
                If(inp(ActualPos).SK_Version_MB > 0, 1, 0), If(inp(ActualPos).SK_Version_Eectric_Res > 0, 1, 0))
        Else
            MELREMEX_MODELDESCR = MELREMEX_UNIT_NAME(Lang) & " " & MELREMEX_MODEL & " " &
                If(CoilType = 2, MELREMEX_PIPES_4(Lang), MELREMEX_PIPES(Lang))
        End If
    End Sub

    Private Function SkjDescriptions() As String(,,,,)
        Dim t(4, 5, 1, 1, 1) As String
        For lng As Integer = 0 To 4
            For md As Integer = 0 To 5
                For coil As Integer = 0 To 1
                    For board As Integer = 0 To 1
                        For heater As Integer = 0 To 1
                            Dim s As String = MELREMEX_UNIT_NAME(lng) & " SKJ ECM " & (md + 1) & " " & If(coil = 1, MELREMEX_PIPES_4(lng), MELREMEX_PIPES(lng))
                            If board = 1 Then s &= ", " & MELREMEX_BOARD_MB(lng)
                            If heater = 1 Then s &= ", " & MELREMEX_HEATER(lng)
                            t(lng, md, coil, board, heater) = s
                        Next
                    Next
                Next
            Next
        Next
        Return t
    End Function

End Module

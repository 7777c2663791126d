''' <summary>
''' The names of the versions and executions of the series, as the offer prints them after the
''' model: tables by execution (Esecuz, from 1) or by option index, and the functions that pick
''' the name for the current position.
''' </summary>
Partial Module WTAB_DATITEC2

    ' SK versions, by execution, and the SK ECM executions with the electronic board (MB) with and
    ' without the electric heater.
    Public SkDescrOfVERSIONS() As String = {"", "standard version", "version with electric heater", "version with electronic control", "version with electronic control and electric heater"}
    Public Sk_ECM_DescrOfVERSIONS() As String = {"", "EC motor, standard version", "EC motor, version with electric heater", "EC motor, electronic board MB", "EC motor, electronic board MB and electric heater"}
    Public Const SK_ECM_VERSION_MB As Short = 3
    Public Const SK_ECM_VERSION_MB_ElecRes As Short = 4

    ' The grid of the SK cassette by size: sizes 1 to 3 take the 600x600 grid, larger sizes the 800x800 one.
    Private ReadOnly SkGridOfSize() As String = {"", "600x600", "600x600", "600x600", "800x800", "800x800", "800x800"}

    Public DescrOfVERSIONS_CCN_FAIR() As String = {"", "horizontal ducted unit, rear air inlet", "horizontal ducted unit, bottom air inlet", "vertical ducted unit, rear air inlet", "vertical ducted unit, bottom air inlet"}
    Public DescrOfVERSIONS_CRRECM() As String = {"", "recessed unit, vertical", "recessed unit, horizontal", "recessed unit, vertical, front air inlet", "recessed unit, horizontal, rear air inlet"}
    ' CRS versions by filter (0/1) and connection side (0 left, 1 right): Filter * 2 + side.
    Public DescrOfVERSIONS_CRS_MELREMEX() As String = {"standard filter - connections left", "standard filter - connections right", "G3 filter - connections left", "G3 filter - connections right"}

    ' The parts of the CRC version name of the MELREMEX offers.
    Public Const idx_CRC_MELREMEX_Return_Bottom As Integer = 0
    Public Const idx_CRC_MELREMEX_Return_Front As Integer = 1
    Public Const idx_CRC_MELREMEX_Uncased As Integer = 2
    Public Const idx_CRC_MELREMEX_Standard_Speed As Integer = 3
    Public Const idx_CRC_MELREMEX_Special_Speed As Integer = 4
    Public Const idx_CRC_MELREMEX_Standard_filter As Integer = 5
    Public Const idx_CRC_MELREMEX_G3_filter As Integer = 6
    Public Const idx_CRC_MELREMEX_LeftSide As Integer = 7
    Public Const idx_CRC_MELREMEX_RightSide As Integer = 8
    Public DescrOfVERSIONS_CRC_Melremex() As String = {"air return from the bottom", "air return from the front", "uncased", "standard speeds", "special speeds", "standard filter", "G3 filter", "connections left", "connections right"}

    ' The parts of the CCN version name of the MELREMEX offers.
    Public Const CCN_Melremex_idxFilter_1 As Integer = 0
    Public Const CCN_Melremex_idxFilter_2 As Integer = 1
    Public Const CCN_Melremex_idxHeight_1 As Integer = 2
    Public Const CCN_Melremex_idxHeight_2 As Integer = 3
    Public Const CCN_Melremex_idxSpeedRange_1 As Integer = 4
    Public Const CCN_Melremex_idxSpeedRange_2 As Integer = 5
    Public Const CCN_Melremex_idxLeftSide As Integer = 6
    Public Const CCN_Melremex_idxRightSide As Integer = 7
    Public DescrOfVERSIONS_CCN_Melremex() As String = {"standard filter", "G3 filter", "standard height", "reduced height", "standard speeds", "special speeds", "connections left", "connections right"}

    ' Executions of the MTL and CFF ECM series, by Esecuz.
    Private ReadOnly MTO_EXEC_NAMES() As String = {"", "horizontal, rear air inlet", "horizontal, bottom air inlet", "vertical, rear air inlet", "vertical, bottom air inlet"}
    Private ReadOnly CFF_EXEC_NAMES() As String = {"", "2-pipe, standard filter", "2-pipe, high-efficiency filter", "4-pipe, standard filter", "4-pipe, high-efficiency filter"}

    ''' <summary>The grid of an SK unit of size md, e.g. "grid 600x600" for size 2.</summary>
    Public Function GET_SK_VERSION_NAME(ByVal md As Short) As String
        Return "grid " & SkGridOfSize(Math.Min(md, SkGridOfSize.Length - 1))
    End Function

    ''' <summary>The execution name of the current MTL position.</summary>
    Public Function MTO_EsecuzName() As String
        Return ExecName(MTO_EXEC_NAMES)
    End Function

    ''' <summary>The execution name of the current CFF ECM position.</summary>
    Public Function CFF_EsecuzName() As String
        Return ExecName(CFF_EXEC_NAMES)
    End Function

    ''' <summary>
    ''' The options of the current CVP position, whose Esecuz holds one bit (CVP_CodeOf) for each:
    ''' e.g. "with remote control, 3-way valve".
    ''' </summary>
    Public Function CVP_EsecuzName() As String
        Dim esecuz As Integer = inp(ActualPos).Esecuz
        Dim names As New List(Of String)
        If (esecuz And CVP_CodeOf(CVP_indexof_RemoteControl)) <> 0 Then names.Add("remote control")
        If (esecuz And CVP_CodeOf(CVP_indexof_MBelectronicBoard)) <> 0 Then names.Add("electronic board MB")
        If (esecuz And CVP_CodeOf(CVP_indexof_ElectricHeater)) <> 0 Then names.Add("electric heater")
        If (esecuz And CVP_CodeOf(CVP_indexof_TwoWayValve)) <> 0 Then names.Add("2-way valve")
        If (esecuz And CVP_CodeOf(CVP_indexof_ThreeWayValve)) <> 0 Then names.Add("3-way valve")
        If names.Count = 0 Then Return ""
        Return "with " & String.Join(", ", names)
    End Function

    ''' <summary>True when the water connections of the current position are on the right (Connection_Side 1).</summary>
    Public Function Is_Melremex_Connection_Side_Right() As Boolean
        Return inp(ActualPos).Connection_Side = 1
    End Function

    Private Function ExecName(ByVal Names() As String) As String
        Dim e As Integer = inp(ActualPos).Esecuz
        If e < 0 Or e > UBound(Names) Then Return ""
        Return Names(e)
    End Function

End Module

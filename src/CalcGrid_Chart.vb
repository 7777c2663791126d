Option Strict Off
Option Explicit On
Imports ZedGraph

''' <summary>
''' The diagram of the results window: the power of each unit of the first block of the results
''' table against its speed (or voltage), one line per unit, above the operating data that
''' CalcGrid writes into lbl_NOTES. The chart is a ZedGraph control: Mono's Chart of
''' System.Windows.Forms.DataVisualization cannot hold a series.
''' </summary>
Friend Class CalcGrid_Chart
    Inherits System.Windows.Forms.Form

    Friend lbl_NOTES As System.Windows.Forms.Label
    Friend Chart1 As ZedGraphControl

    Private Shared ReadOnly LineColors() As Color = {Color.Red, Color.Blue, Color.Green, Color.DarkOrange, Color.Purple, Color.Brown, Color.Magenta, Color.Teal}

    Public Sub New()
        lbl_NOTES = New System.Windows.Forms.Label With {.Dock = DockStyle.Fill, .AutoSize = False}
        Chart1 = New ZedGraphControl With {.Dock = DockStyle.Top, .Height = 430}
        Controls.Add(lbl_NOTES)
        Controls.Add(Chart1)
        ClientSize = New Size(900, 640)
        StartPosition = FormStartPosition.CenterScreen
        Text = "Diagram"
        FillChart()
    End Sub

    ''' <summary>
    ''' One line per model of rows ymin..ymax of Txts: X is the speed text, read as a number when
    ''' every speed text starts with one ("5.5 V" gives 5.5), else taken as a label in the order
    ''' met; Y is the total power.
    ''' </summary>
    Private Sub FillChart()
        Dim pane As GraphPane = Chart1.GraphPane
        pane.Title.Text = Trim(inp(ActualPos).Posiz)
        pane.XAxis.Title.Text = Trim(Txts(CCols.Speed, 0))
        pane.YAxis.Title.Text = Trim(Txts(CCols.TotaleW, 0))
        Dim numeric As Boolean = True
        Dim labels As New List(Of String)
        For r As Integer = ymin To ymax
            If DecP(Txts(CCols.Speed, r)) <= 0 Then numeric = False
            If Not labels.Contains(Trim(Txts(CCols.Speed, r))) Then labels.Add(Trim(Txts(CCols.Speed, r)))
        Next
        If Not numeric Then
            pane.XAxis.Type = AxisType.Text
            pane.XAxis.Scale.TextLabels = labels.ToArray()
        End If
        For r As Integer = ymin To ymax
            Dim model As String = Trim(Txts(CCols.Modello, r))
            If model = "" Then Continue For
            Dim line As CurveItem = pane.CurveList(model)
            If line Is Nothing Then
                line = pane.AddCurve(model, New PointPairList(), LineColors(pane.CurveList.Count Mod LineColors.Length), SymbolType.Circle)
            End If
            Dim x As Double = If(numeric, DecP(Txts(CCols.Speed, r)), labels.IndexOf(Trim(Txts(CCols.Speed, r))) + 1)
            line.AddPoint(x, DecP(Txts(CCols.TotaleW, r)))
        Next
        Chart1.AxisChange()
    End Sub

End Class

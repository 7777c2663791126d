''' <summary>
''' The accessory window of position ActualPos: the accessories that fit its chosen unit, with their
''' pieces to edit, and below them the catalogue records left out with their reasons. Next stores
''' the pieces, saves the project file and closes with DialogResult.OK; Back closes with
''' DialogResult.Retry and stores nothing.
''' </summary>
Public Class AccessoriesWindow
    Inherits Form

    Friend WithEvents Grd_Acc As DataGridView
    Friend WithEvents Grd_Left_Out As DataGridView
    Friend WithEvents ButtonPanel As FlowLayoutPanel
    Friend WithEvents Cmd_Back As Button
    Friend WithEvents Cmd_Next As Button

    Public Sub New()
        Text = "Accessories"
        ClientSize = New Size(800, 600)
        StartPosition = FormStartPosition.CenterScreen
        Grd_Acc = NewGrid("Code", "Accessory", "Pieces")
        Grd_Acc.Columns(2).ValueType = GetType(Short)
        For c As Integer = 0 To 1
            Grd_Acc.Columns(c).ReadOnly = True
        Next
        Grd_Left_Out = NewGrid("Code", "Accessory", "Not included because")
        Grd_Left_Out.ReadOnly = True
        Grd_Left_Out.Columns(2).FillWeight = 250
        Grd_Left_Out.Dock = DockStyle.Bottom
        Grd_Left_Out.Height = 200
        ButtonPanel = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(4)}
        Cmd_Back = New Button With {.Text = "Back", .AutoSize = True, .MinimumSize = New Size(90, 28)}
        Cmd_Next = New Button With {.Text = "Next", .AutoSize = True, .MinimumSize = New Size(90, 28)}
        ButtonPanel.Controls.AddRange({Cmd_Back, Cmd_Next})
        Controls.AddRange({Grd_Acc, Grd_Left_Out, ButtonPanel})
    End Sub

    Private Function NewGrid(ParamArray Headers() As String) As DataGridView
        Dim g As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For Each h As String In Headers
            g.Columns.Add(h, h)
        Next
        g.Columns(1).FillWeight = 400
        Return g
    End Function

    ''' <summary>
    ''' Takes the position's data (mdIdx of the chosen unit, the accessory sheet of the user or
    ''' series), runs the fill of its series and lists the grid items and the records left out; only
    ''' the catalogue fill gives reasons.
    ''' </summary>
    Private Sub AccessoriesWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = "Accessories - Position " & inp(ActualPos).Posiz
        vbvar.SetDataOfOnePos()
        Dim NewAcc As Boolean = IS_NEW_ACC()
        If NewAcc Then OPENXML_FillData_NEW() Else AccessoriesFillData()
        For i As Short = 1 To AccGridNumOfItems
            ' The new accessories find their row by ACC_NUM, which is the slot + 2.
            Grd_Acc.Rows.Add(AcsorySIGLA(i), AccName(AcsoryRecno(i) + If(NewAcc, 2, 0)), CShort(Give_Acc_Pieces(AcsoryRecno(i))))
        Next
        If NewAcc Then Exit Sub
        For rec As Short = 1 To AcsryNumOfRec
            If Why_Not_Included(rec) <> "OK" Then Grd_Left_Out.Rows.Add(Trim(AccLins(rec).SIGLA), AccName(rec), Why_Not_Included(rec))
        Next
    End Sub

    ''' <summary>
    ''' The name of record Rec; the users MELREMEX and JALRAREL name it from the row of their sheet
    ''' with that ACC_NUM, or where the sheet has none (or there is no sheet) from the catalogue.
    ''' </summary>
    Private Function AccName(ByVal Rec As Short) As String
        AcsryRecNum = Rec
        Dim loaded As String() = AccLin_MELREMEX_JALRAREL
        AccLin_MELREMEX_JALRAREL = Nothing
        vbvar.GetFileAcsry()
        If IsUser("MELREMEX JALRAREL") And AccLin_MELREMEX_JALRAREL Is Nothing Then
            AccLin_MELREMEX_JALRAREL = loaded
            Return Trim(AccLins(Rec).DESCR)
        End If
        Return vbvar.accNam(1)
    End Function

    Private Sub Cmd_Next_Click(sender As Object, e As EventArgs) Handles Cmd_Next.Click
        Grd_Acc.EndEdit()
        For i As Short = 1 To AccGridNumOfItems
            Set_Accessory_Pieces(AcsoryRecno(i), CShort(Grd_Acc.Rows(i - 1).Cells(2).Value))
        Next
        ProjFile.SaveProject(ProjFile.ProjectFileName)
        DialogResult = DialogResult.OK
    End Sub

    Private Sub Cmd_Back_Click(sender As Object, e As EventArgs) Handles Cmd_Back.Click
        DialogResult = DialogResult.Retry
    End Sub

End Class

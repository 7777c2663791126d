Option Strict Off
Option Explicit On

Partial Friend Class CalcGrid
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents GrupLinesByModel As System.Windows.Forms.RadioButton
    Friend WithEvents PageOrientation As System.Windows.Forms.GroupBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        grd = New DataGridView()
        Cmd_BACK = New Button()
        Cmd_NEXT = New Button()
        Cmd_EXIT = New Button()
        CmdExport = New Button()
        CMD_print = New Button()
        Cmd_PDF = New Button()
        CMD_PDF_VIEW = New Button()
        Cmd_WORD_EXPORT_VISIB = New Button()
        Cmd_WORD_EXPORT_INVISIB = New Button()
        CmdExcel = New Button()
        CmdClearAll = New Button()
        CmdSelectAll = New Button()
        Cmd_Trane_View_3Speeds = New Button()
        Cmd_Diagram = New Button()
        GroupBox1 = New GroupBox()
        GrupLinesByFunction = New RadioButton()
        GrupLinesByModel = New RadioButton()
        PageOrientation = New GroupBox()
        ORIEN_PORTRAIT = New RadioButton()
        ORIEN_LANDSCAPE = New RadioButton()
        StatusStrip1 = New StatusStrip()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        SaveFileDialog1 = New SaveFileDialog()
        PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        LblChecked = New Label()
        LblUnchecked = New Label()
        LblSort = New Label()

        SuspendLayout()
        ClientSize = New Size(1100, 600)

        grd.Location = New Point(12, 12)
        grd.Size = New Size(1076, 466)
        grd.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grd.AllowUserToAddRows = False
        grd.AllowUserToDeleteRows = False
        grd.AllowUserToResizeRows = False
        grd.ReadOnly = True
        grd.RowsDefaultCellStyle.Font = New Font("Arial", 10.0F)
        grd.Columns.Add(New DataGridViewImageColumn())
        grd.TabIndex = 0

        ' Upper row under the grid: the diagram and 3-speed buttons take the left place (set at
        ' load), then the grouping, the page orientation and the steps.
        SetButton(Cmd_Trane_View_3Speeds, "View 3 speeds", 16, 494, False)
        SetButton(Cmd_Diagram, "Diagram", 16, 494, False)
        GroupBox1.Text = "Group lines"
        GroupBox1.Location = New Point(180, 482)
        GroupBox1.Size = New Size(290, 46)
        GroupBox1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        SetRadio(GrupLinesByFunction, "By function", 10, 18, GroupBox1)
        SetRadio(GrupLinesByModel, "By model", 150, 18, GroupBox1)
        PageOrientation.Text = "Page"
        PageOrientation.Location = New Point(480, 482)
        PageOrientation.Size = New Size(250, 46)
        PageOrientation.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        SetRadio(ORIEN_PORTRAIT, "Portrait", 10, 18, PageOrientation)
        SetRadio(ORIEN_LANDSCAPE, "Landscape", 130, 18, PageOrientation)
        SetButton(Cmd_BACK, "Back", 768, 494)
        SetButton(Cmd_NEXT, "Next", 878, 494)
        SetButton(Cmd_EXIT, "Exit", 988, 494)
        For Each b As Button In {Cmd_BACK, Cmd_NEXT, Cmd_EXIT}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Next

        ' Lower row: the exports and the row ticks.
        SetButton(CmdExport, "TXT", 12, 536)
        SetButton(CMD_print, "Print", 122, 536)
        SetButton(Cmd_PDF, "PDF", 232, 536)
        SetButton(CMD_PDF_VIEW, "PDF + view", 342, 536)
        SetButton(Cmd_WORD_EXPORT_VISIB, "Word", 452, 536)
        SetButton(Cmd_WORD_EXPORT_INVISIB, "Word (hidden)", 562, 536)
        SetButton(CmdExcel, "Excel", 672, 536)
        SetButton(CmdClearAll, "Clear all", 878, 536, False)
        SetButton(CmdSelectAll, "Select all", 988, 536, False)
        CmdClearAll.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        CmdSelectAll.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right

        StatusStrip1.Items.Add(ToolStripStatusLabel1)

        ' Holders of the images of the tick column and of the sort mark; never shown.
        LblChecked.Image = TickBox(True)
        LblUnchecked.Image = TickBox(False)
        LblSort.Image = SortArrow()
        For Each l As Label In {LblChecked, LblUnchecked, LblSort}
            l.Visible = False
            Controls.Add(l)
        Next

        Controls.Add(grd)
        Controls.Add(GroupBox1)
        Controls.Add(PageOrientation)
        Controls.Add(StatusStrip1)

        MinimumSize = New Size(800, 400)
        StartPosition = FormStartPosition.Manual
        Text = "Results"

        AddHandler Load, AddressOf _Load
        AddHandler KeyDown, AddressOf Me_KeyDown
        AddHandler KeyPress, AddressOf CalcGrid_KeyPress
        AddHandler FormClosing, AddressOf CalcGrid_FormClosing
        AddHandler FormClosed, AddressOf _FormClosed
        AddHandler Layout, AddressOf MyForm_Layout
        AddHandler grd.CellClick, AddressOf grd_CellClick
        AddHandler grd.ColumnHeaderMouseClick, AddressOf grd_ColumnHeaderMouseClick
        AddHandler grd.CellPainting, AddressOf grd_CellPainting
        AddHandler grd.DataError, AddressOf grd_DataError
        AddHandler Cmd_NEXT.Click, AddressOf Cmd_NEXT_Click
        AddHandler Cmd_BACK.Click, AddressOf Cmd_BACK_Click
        AddHandler Cmd_EXIT.Click, AddressOf Cmd_EXIT_Click
        AddHandler CMD_print.Click, AddressOf print_Click
        AddHandler Cmd_PDF.Click, AddressOf Cmd_PDF_Click
        AddHandler CMD_PDF_VIEW.Click, AddressOf CMD_PDF_VIEW_Click
        AddHandler Cmd_WORD_EXPORT_VISIB.Click, AddressOf Cmd_WORD_EXPORT_VISIB_Click
        AddHandler Cmd_WORD_EXPORT_INVISIB.Click, AddressOf Cmd_WORD_EXPORT_INVISIB_Click
        AddHandler CmdClearAll.Click, AddressOf CmdClearAll_Click
        AddHandler CmdSelectAll.Click, AddressOf SelectAll_Click
        AddHandler CmdExcel.Click, AddressOf CmdExcel_Click
        AddHandler CmdExport.Click, AddressOf CmdExport_Click
        AddHandler Cmd_Trane_View_3Speeds.Click, AddressOf Cmd_Trane_View_3Speeds_Click
        AddHandler Cmd_Diagram.Click, AddressOf Cmd_Diagram_Click
        AddHandler GrupLinesByFunction.CheckedChanged, AddressOf GrupLinesByFunction_CheckedChanged
        AddHandler GrupLinesByFunction.Click, AddressOf GrupLinesByFunction_Click
        AddHandler GrupLinesByModel.Click, AddressOf GrupLinesByModel_Click
        AddHandler ORIEN_LANDSCAPE.Click, AddressOf ORIEN_LANDSCAPE_Click
        AddHandler ORIEN_PORTRAIT.Click, AddressOf ORIEN_PORTRAIT_Click

        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private Sub SetButton(ByVal b As Button, ByVal Caption As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal Shown As Boolean = True)
        b.Text = Caption
        b.Location = New Point(x, y)
        b.Size = New Size(100, 30)
        b.Visible = Shown
        b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(b)
    End Sub

    Private Sub SetRadio(ByVal r As RadioButton, ByVal Caption As String, ByVal x As Integer, ByVal y As Integer, ByVal Box As GroupBox)
        r.Text = Caption
        r.Location = New Point(x, y)
        r.AutoSize = True
        Box.Controls.Add(r)
    End Sub

    ''' <summary>A 16 x 16 box, ticked or empty.</summary>
    Private Shared Function TickBox(ByVal Ticked As Boolean) As Bitmap
        Dim bmp As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.DrawRectangle(Pens.Black, 1, 1, 13, 13)
            If Ticked Then
                g.DrawLines(New Pen(Color.Black, 2), {New Point(4, 8), New Point(7, 11), New Point(12, 4)})
            End If
        End Using
        Return bmp
    End Function

    ''' <summary>A 24 x 24 up-and-down arrow on a clear ground.</summary>
    Private Shared Function SortArrow() As Bitmap
        Dim bmp As New Bitmap(24, 24)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.FillPolygon(Brushes.DimGray, {New Point(12, 1), New Point(19, 9), New Point(5, 9)})
            g.FillPolygon(Brushes.DimGray, {New Point(12, 23), New Point(19, 15), New Point(5, 15)})
        End Using
        Return bmp
    End Function

End Class

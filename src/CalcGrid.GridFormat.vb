Option Strict Off
Option Explicit On
Partial Friend Class CalcGrid

	''' <summary>
	''' Converts the relative widths in Col_Wid into pixel widths that fill 90% of the grid's client
	''' width. Widths 1, 2, 1 in an 800-pixel grid give 180, 360, 180. Col_Wid is overwritten, so
	''' later code sees pixels.
	''' </summary>
	Private Sub FORMAT_GRID()

		Dim totwid, scl_fac As Single
		'make sure size is OK
		For i = 0 To LastTxts
			totwid = totwid + Col_Wid(i)
		Next i
		scl_fac = grd.ClientSize.Width

		With Me
			'convert to the %width - need clientsize to get actualsize
			For i = 0 To LastTxts
				Col_Wid(i) = scl_fac * Col_Wid(i) / totwid * 0.9
			Next i


			grd.ColumnCount = LastTxts + 1
			For i = 0 To grd.ColumnCount - 1
				grd.Columns.Item(i).Visible = True
			Next i
			grd.BackgroundColor = System.Drawing.Color.White
			grd.RowsDefaultCellStyle.Font = New System.Drawing.Font(grd.RowsDefaultCellStyle.Font, System.Drawing.FontStyle.Bold)

			grd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill ' make the cells fill in the width of the grid
			With grd.ColumnHeadersDefaultCellStyle
				.BackColor = System.Drawing.Color.LightCyan
				.Font = New System.Drawing.Font(grd.Font.FontFamily, 15, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel)
				.WrapMode = DataGridViewTriState.True
				.Alignment = DataGridViewContentAlignment.MiddleCenter
			End With
			grd.ColumnHeadersHeight = 32
			grd.EditMode = DataGridViewEditMode.EditProgrammatically
			grd.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

			grd.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised
			grd.CellBorderStyle = DataGridViewCellBorderStyle.Single
			grd.GridColor = System.Drawing.Color.Black
			grd.DefaultCellStyle.BackColor = System.Drawing.Color.White
			grd.RowHeadersVisible = False
            grd.SelectionMode = DataGridViewSelectionMode.CellSelect
            grd.MultiSelect = False
			With grd.RowsDefaultCellStyle
				.WrapMode = DataGridViewTriState.True
				.BackColor = System.Drawing.Color.White

			End With

			grd.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightCyan
			grd.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
			grd.DefaultCellStyle.WrapMode = DataGridViewTriState.True
			' set font height
			grd.RowsDefaultCellStyle.Font = New System.Drawing.Font(New System.Drawing.FontFamily("Arial"), 15, System.Drawing.FontStyle.Bold, GraphicsUnit.Pixel)

			' Starting at 1 leaves column 0 without centring.
			For i = 1 To grd.ColumnCount - 1
				' center cell contents
				Dim objCell As DataGridViewCell = New DataGridViewTextBoxCell
				' Set on the column: Mono's copies of the template cell share its style.
				grd.Columns.Item(i).DefaultCellStyle.BackColor = System.Drawing.Color.White
				grd.Columns.Item(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
				grd.Columns.Item(i).CellTemplate = objCell
			Next i

			For i = 0 To grd.ColumnCount - 1
				' Clamped to MinimumWidth as .NET does; Mono throws below it.
				grd.Columns.Item(i).Width = Math.Max(Col_Wid(i), grd.Columns.Item(i).MinimumWidth)
				If Col_Wid(i) < 1 Then grd.Columns.Item(i).Visible = False
				grd.Columns.Item(i).SortMode = DataGridViewColumnSortMode.Programmatic
			Next i

		End With

	End Sub

	Private Enum OUT_TYPE
		FILE
		PRINT
		EXCEL
		PRINT_NEW 'this is a new print routine
		PDF
		''' <summary>
		''' Later members without a value count on from the one before: EXCEL_xlsx is 8 and DOCX is
		''' 9.
		''' </summary>
		PDF2 = 6
		WORD = 5
		LABEL = 7
		EXCEL_xlsx
        DOCX
	End Enum

End Class

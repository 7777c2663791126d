''' <summary>The column widths of the PDF table being drawn, shared with the results window.</summary>
Module CalcGrid_Util

    Public PDF2_ColumnWidth() As Single

End Module

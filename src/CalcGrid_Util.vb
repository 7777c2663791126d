''' <summary>
''' The columns of the results table Txts(column, row) and the work buffers the results window
''' uses to size, print and export them.
''' </summary>
Module CalcGrid_Util

    ''' <summary>
    ''' The column of each result in Txts and in the grid. Column 0 holds the tick of the row.
    ''' A negative index marks a column this version does not have.
    ''' </summary>
    Public Enum CCols
        LWdBA_in = -1
        LpdBA_in = -1
        LWdBA_out = -1
        LpdBA_out = -1
        Ext_Press = -1
        Selection = 0
        num
        Modello
        DIMENSION
        Speed
        Ariam3s
        TotaleW
        SensibW
        Marg
        AirLeavingT
        mgm3
        AcquaTu
        Acquadm3s
        AcquakPa
        LWdBA
        LpdBA
        NoiseCriteria
        NoiseRating
        ThrowDistance
        motorW
        Listino
    End Enum

    ''' <summary>The width of each column: relative on entry to the window, in pixels after FORMAT_GRID.</summary>
    Public Col_Wid(CCols.Listino) As Single

    ''' <summary>The texts of the line being printed, padded to their column, and the header texts still to print.</summary>
    Public TextAtCol(CCols.Listino) As String
    Public Text0AtCol(CCols.Listino) As String

    ''' <summary>The PDF width (inch) of each column, and of each printed column in print order.</summary>
    Public PDF_ColumnWidth(CCols.Listino) As Single
    Public PDF2_ColumnWidth() As Single

End Module

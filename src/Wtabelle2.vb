''' <summary>
''' The offer texts: numbered groups of lines read from data\texts.txt, where a line "[n]" starts
''' group n. FrameParm(n) selects a group and each FramLin() returns its next line, "eof" after the
''' last one. The lines of all groups lie in one list; TextsActualPos is the next line to read and
''' StartOfNextTextGrup the end of the selected group.
''' </summary>
Module Wtabelle2

    Public StartOfNextTextGrup As Integer
    Private ReadOnly TextLines As New List(Of String)
    Private ReadOnly GroupStart As New Dictionary(Of Integer, Integer)
    Private ReadOnly GroupEnd As New Dictionary(Of Integer, Integer)

    Public Sub LoadTexts(ByVal FileName As String)
        TextLines.Clear()
        GroupStart.Clear()
        GroupEnd.Clear()
        Dim group As Integer = -1
        For Each line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
            Dim m = System.Text.RegularExpressions.Regex.Match(line, "^\[(\d+)\]$")
            If m.Success Then
                group = CInt(m.Groups(1).Value)
                GroupStart(group) = TextLines.Count
            ElseIf group >= 0 Then
                TextLines.Add(line)
            End If
            If group >= 0 Then GroupEnd(group) = TextLines.Count
        Next
    End Sub

    Public Sub FrameParm(ByVal n As Integer)
        If GroupStart.ContainsKey(n) Then
            TextsActualPos = GroupStart(n)
            StartOfNextTextGrup = GroupEnd(n)
        Else
            TextsActualPos = 0
            StartOfNextTextGrup = 0
        End If
    End Sub

    Public Function FramLin() As String
        If TextsActualPos >= StartOfNextTextGrup Then Return "eof"
        TextsActualPos += 1
        Return TextLines(TextsActualPos - 1)
    End Function

End Module

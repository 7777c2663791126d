Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The project file: the offer header, its positions and their saved results in a plain text
''' file of sections, "[OFFER]", "[POS p]" and "[RESULT p s]" (position p, speed s), each followed
''' by "field=value" lines; fields of an inner record are written "Raff.PS=...". In values a "\"
''' is written "\\" and a control character "\xNN".
''' </summary>
Module ProjFile

    Public ProjectFileName As String
    Public Const MAX_SPEEDS As Integer = 20

    Public Sub LoadProject(ByVal FileName As String)
        Dim sections As New List(Of KeyValuePair(Of String, List(Of String)))
        For Each line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
            If line.StartsWith("[") Then
                sections.Add(New KeyValuePair(Of String, List(Of String))(line.Trim("["c, "]"c), New List(Of String)))
            ElseIf line.Contains("=") Then
                sections(sections.Count - 1).Value.Add(line)
            End If
        Next
        InOff = CType(Fill(New OfferHeader, sections(0).Value), OfferHeader)
        ReDim inp(InOff.NumOfPositions)
        ReDim Values_For_Proj_Saving(InOff.NumOfPositions, MAX_SPEEDS)
        For Each section In sections.Skip(1)
            Dim key() As String = section.Key.Split(" "c)
            If key(0) = "POS" Then
                inp(CInt(key(1))) = CType(Fill(New InpDatEachUnit, section.Value), InpDatEachUnit)
            Else
                Values_For_Proj_Saving(CInt(key(1)), CInt(key(2))) = CType(Fill(New ProjSavingValues, section.Value), ProjSavingValues)
            End If
        Next
        ' The accessory strings keep one character for each of their 1000 slots.
        For p As Integer = 1 To InOff.NumOfPositions
            AccessoriesCalcs.SET_LENGTH_AccSelected(inp(p))
        Next
        ProjectFileName = FileName
        ActualPos = 1
    End Sub

    Public Sub SaveProject(ByVal FileName As String)
        Using w As New IO.StreamWriter(FileName, False, New System.Text.UTF8Encoding(False))
            w.WriteLine("[OFFER]")
            WriteFields(w, InOff, "")
            For p As Integer = 1 To InOff.NumOfPositions
                w.WriteLine("[POS " & p & "]")
                WriteFields(w, inp(p), "")
                For s As Integer = 1 To MAX_SPEEDS
                    If Values_For_Proj_Saving(p, s).ActualModelName IsNot Nothing Then
                        w.WriteLine("[RESULT " & p & " " & s & "]")
                        WriteFields(w, Values_For_Proj_Saving(p, s), "")
                    End If
                Next
            Next
        End Using
    End Sub

    Private Function Fill(ByVal Rec As ValueType, ByVal Lines As List(Of String)) As ValueType
        For Each line As String In Lines
            Dim eq As Integer = line.IndexOf("="c)
            SetField(Rec, line.Substring(0, eq), Unescape(line.Substring(eq + 1)))
        Next
        Return Rec
    End Function

    ''' <summary>
    ''' Sets the field Name (or "Inner.Name") of the boxed record Rec from its text. Rec is typed
    ''' ValueType because an Object variable would hand on a copy of the box.
    ''' </summary>
    Friend Sub SetField(ByVal Rec As ValueType, ByVal Name As String, ByVal Value As String)
        Dim dot As Integer = Name.IndexOf("."c)
        Dim f As FieldInfo = Rec.GetType().GetField(If(dot < 0, Name, Name.Substring(0, dot)))
        If dot < 0 Then
            f.SetValue(Rec, FromText(Value, f.FieldType))
        Else
            Dim inner As ValueType = CType(f.GetValue(Rec), ValueType)
            SetField(inner, Name.Substring(dot + 1), Value)
            f.SetValue(Rec, inner)
        End If
    End Sub

    Friend Function FromText(ByVal Value As String, ByVal T As Type) As Object
        If T.IsEnum Then Return [Enum].Parse(T, Value, True)
        Return Convert.ChangeType(Value, T, CultureInfo.InvariantCulture)
    End Function

    Private Sub WriteFields(ByVal w As IO.TextWriter, ByVal Rec As Object, ByVal Prefix As String)
        For Each f As FieldInfo In Rec.GetType().GetFields()
            Dim v As Object = f.GetValue(Rec)
            If f.FieldType.IsValueType AndAlso Not f.FieldType.IsPrimitive Then
                WriteFields(w, v, Prefix & f.Name & ".")
            ElseIf v IsNot Nothing Then
                w.WriteLine(Prefix & f.Name & "=" & Escape(Convert.ToString(v, CultureInfo.InvariantCulture)))
            End If
        Next
    End Sub

    Private Function Escape(ByVal s As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(s, "[\\\x00-\x1f]",
            Function(m) If(m.Value = "\", "\\", "\x" & AscW(m.Value).ToString("X2")))
    End Function

    Private Function Unescape(ByVal s As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(s, "\\(\\|x[0-9A-F]{2})",
            Function(m) If(m.Value = "\\", "\", ChrW(Convert.ToInt32(m.Value.Substring(2), 16)).ToString()))
    End Function

End Module

' Stand-in for the maker's string helpers (TORTERIO.TORTERIOTools.TORTERIOString).
Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOString

        ''' <summary>
        ''' The Index-th part (0-based) of Text split at Separator; -1 is the last part. A part that does
        ''' not exist gives "".
        ''' </summary>
        Public Function TORTERIO_StringPart(Text As String, Index As Integer, Separator As String) As String
            If Text Is Nothing Then Return ""
            Dim parts() As String
            If String.IsNullOrEmpty(Separator) Then
                parts = New String() {Text}
            Else
                parts = Text.Split(New String() {Separator}, StringSplitOptions.None)
            End If
            If Index < 0 Then Index = parts.Length + Index
            If Index < 0 OrElse Index >= parts.Length Then Return ""
            Return parts(Index)
        End Function

        ''' <summary>
        ''' The text between the Index-th (0-based) StartDelim and the next EndDelim after it, e.g.
        ''' ("NAME(12)", 0, "(", ")") gives "12". With IncludeDelimiters the two delimiters are part of
        ''' the result. "" when a delimiter is missing.
        ''' </summary>
        Public Function TORTERIO_StringPart2(Text As String, Index As Integer, StartDelim As String, EndDelim As String, IncludeDelimiters As Boolean) As String
            If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(StartDelim) OrElse String.IsNullOrEmpty(EndDelim) OrElse Index < 0 Then Return ""
            Dim startPos As Integer = -1
            Dim searchFrom As Integer = 0
            For i As Integer = 0 To Index
                startPos = Text.IndexOf(StartDelim, searchFrom, StringComparison.Ordinal)
                If startPos < 0 Then Return ""
                searchFrom = startPos + StartDelim.Length
            Next
            Dim endPos As Integer = Text.IndexOf(EndDelim, searchFrom, StringComparison.Ordinal)
            If endPos < 0 Then Return ""
            If IncludeDelimiters Then Return Text.Substring(startPos, endPos + EndDelim.Length - startPos)
            Return Text.Substring(searchFrom, endPos - searchFrom)
        End Function

        ''' <summary>
        ''' Replaces Find by Replacement as Strings.Replace does (from Start on, Count times, -1 = all,
        ''' with the given comparison). With KeepStart the text before Start is kept in the result
        ''' (Strings.Replace drops it).
        ''' </summary>
        Public Function TORTERIO_StringReplace(Text As String, Find As String, Replacement As String, Optional KeepStart As Boolean = True, Optional Start As Integer = 1, Optional Count As Integer = -1, Optional Compare As CompareMethod = CompareMethod.Binary) As String
            If Text Is Nothing Then Return ""
            If Start < 1 Then Start = 1
            If Start > Text.Length Then Return If(KeepStart, Text, "")
            If String.IsNullOrEmpty(Find) Then Return If(KeepStart, Text, Text.Substring(Start - 1))
            Dim result As String = Strings.Replace(Text, Find, If(Replacement, ""), Start, Count, Compare)
            If result Is Nothing Then result = ""
            If KeepStart AndAlso Start > 1 Then result = Text.Substring(0, Start - 1) & result
            Return result
        End Function

        ''' <summary>How often Chars occurs in Text (non-overlapping).</summary>
        Public Function TORTERIO_CharCount(Text As String, Chars As String) As Integer
            If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Chars) Then Return 0
            Dim n As Integer = 0
            Dim pos As Integer = Text.IndexOf(Chars, 0, StringComparison.Ordinal)
            While pos >= 0
                n += 1
                pos = Text.IndexOf(Chars, pos + Chars.Length, StringComparison.Ordinal)
            End While
            Return n
        End Function

    End Module

End Namespace

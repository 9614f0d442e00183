' Stand-in for the CAD host's wildcard matching, the one behind its selection filters and WCMATCH. Public,
' though no host API, so that the stand-ins of the maker's libraries match names as the host does.
Namespace CadHost

    Public NotInheritable Class Wildcards

        Private Sub New()
        End Sub

        ''' <summary>The host's wildcard match (any case): "*" any text, "?" one character, "#" a digit,
        ''' "@" a letter, "." a character that is no letter or digit, "[…]" / "[~…]" one of / none of the
        ''' characters, "~" before a pattern: anything but it, "`" takes the next character as it is, ","
        ''' separates patterns of which one must match.</summary>
        Public Shared Function Match(text As String, pattern As String) As Boolean
            text = If(text, "")
            For Each alt In SplitPatterns(If(pattern, ""))
                Dim negate = alt.StartsWith("~")
                If negate Then alt = alt.Substring(1)
                Dim re = "^" & ToRegex(alt) & "$"
                Dim m = System.Text.RegularExpressions.Regex.IsMatch(text, re, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                If m <> negate Then Return True
            Next
            Return False
        End Function

        Private Shared Function SplitPatterns(pattern As String) As List(Of String)
            Dim r As New List(Of String)
            Dim sb As New System.Text.StringBuilder()
            Dim i = 0
            Do While i < pattern.Length
                Dim c = pattern(i)
                If c = "`"c AndAlso i + 1 < pattern.Length Then
                    sb.Append(c).Append(pattern(i + 1))
                    i += 2
                    Continue Do
                End If
                If c = ","c Then
                    r.Add(sb.ToString())
                    sb.Clear()
                Else
                    sb.Append(c)
                End If
                i += 1
            Loop
            r.Add(sb.ToString())
            Return r
        End Function

        Private Shared Function ToRegex(p As String) As String
            Dim sb As New System.Text.StringBuilder()
            Dim i = 0
            Do While i < p.Length
                Dim c = p(i)
                Select Case c
                    Case "`"c
                        If i + 1 < p.Length Then sb.Append(System.Text.RegularExpressions.Regex.Escape(p(i + 1).ToString()))
                        i += 1
                    Case "*"c : sb.Append(".*")
                    Case "?"c : sb.Append(".")
                    Case "#"c : sb.Append("[0-9]")
                    Case "@"c : sb.Append("[A-Za-z]")
                    Case "."c : sb.Append("[^A-Za-z0-9]")
                    Case "["c
                        Dim e = p.IndexOf("]"c, i + 1)
                        If e < 0 Then
                            sb.Append("\[")
                        Else
                            Dim body = p.Substring(i + 1, e - i - 1)
                            Dim neg = body.StartsWith("~")
                            If neg Then body = body.Substring(1)
                            sb.Append("[").Append(If(neg, "^", "")).Append(body.Replace("\", "\\").Replace("^", "\^")).Append("]")
                            i = e
                        End If
                    Case Else
                        sb.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()))
                End Select
                i += 1
            Loop
            Return sb.ToString()
        End Function
    End Class

End Namespace

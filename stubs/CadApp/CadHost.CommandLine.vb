' Stand-in for the CAD host program's command line: where messages and prompts are printed and
' where the typed input (command lines and prompt answers) is read, with the text typed ahead by
' SendStringToExecute and the program's facts (version, system variables).
Namespace CadHost

    ''' <summary>Facts of the host program: its name, version and the start values of its system variables.</summary>
    Friend Module HostInfo

        Friend ReadOnly Property ProductName As String
            Get
                Return Teigha.DatabaseServices.HostApplicationServices.Current.Product
            End Get
        End Property

        Friend ReadOnly Property Version As System.Version = New System.Version(22, 1, 0, 0)

        ''' <summary>The application's system variables with their start values (and types).</summary>
        Friend Function ApplicationVariables() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"CPROFILE", "Default"},
                {"OSMODE", CShort(0)},
                {"BACKGROUNDPLOT", CShort(0)},
                {"OFFSETGAPTYPE", CShort(0)},
                {"PICKBOX", CShort(3)},
                {"SCREENSIZE", New Teigha.Geometry.Point2d(1000, 800)}}
        End Function

        ''' <summary>The system variables kept per drawing with their start values (CLAYER comes from the
    ''' database). The view of a new drawing shows 0,0 .. 100,80.</summary>
        Friend Function DocumentVariables() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"CTAB", "Model"},
                {"VIEWCTR", New Teigha.Geometry.Point3d(50, 40, 0)},
                {"VIEWSIZE", 80.0}}
        End Function
    End Module

    ''' <summary>The host's command line: output (to a writer, and to every running capture) and
    ''' input (the text typed ahead first, then the input reader).</summary>
    Friend NotInheritable Class CommandLineIO

        Private Class TypedLine
            Public Text As String
            Public Echo As Boolean
        End Class

        Private ReadOnly _typedAhead As New LinkedList(Of TypedLine)
        Private ReadOnly _captures As New List(Of System.Text.StringBuilder)
        Private _atLineStart As Boolean = True

        Friend Property Output As IO.TextWriter = Console.Out
        Friend Property Input As IO.TextReader = IO.TextReader.Null

        ''' <summary>Whether an answer read from Input is printed after its prompt (not when a person
        ''' types it at the console, whose terminal shows it already).</summary>
        Private ReadOnly Property EchoInput As Boolean
            Get
                Return Not (Input Is Console.In AndAlso Not Console.IsInputRedirected)
            End Get
        End Property

        Friend ReadOnly Property HasTypedAhead As Boolean
            Get
                Return _typedAhead.Count > 0
            End Get
        End Property

        ''' <summary>Writes text; CR, LF and CR LF all end a line.</summary>
        Friend Sub Write(text As String)
            If String.IsNullOrEmpty(text) Then Return
            text = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            _atLineStart = text.EndsWith(vbLf)
            text = text.Replace(vbLf, Environment.NewLine)
            Output.Write(text)
            Output.Flush()
            For Each c In _captures
                c.Append(text)
            Next
        End Sub

        ''' <summary>Shows the prompt on a line of its own and reads one answer line: the text typed
        ''' ahead first, then Input. Nothing at the end of the input.</summary>
        Friend Function ReadLine(prompt As String) As String
            WritePrompt(prompt)
            Dim line As String
            Dim echo As Boolean
            If _typedAhead.Count > 0 Then
                Dim t = _typedAhead.First.Value
                _typedAhead.RemoveFirst()
                line = t.Text
                echo = t.Echo
            Else
                line = Input.ReadLine()
                echo = EchoInput
                If line Is Nothing Then
                    EndLine()
                    Return Nothing
                End If
            End If
            If echo Then
                Write(line.Replace(ChrW(27), "<ESC>") & vbLf)
            Else
                _atLineStart = True
            End If
            Return line
        End Function

        ''' <summary>Ends the current line, if text was written on it.</summary>
        Friend Sub EndLine()
            If Not _atLineStart Then Write(vbLf)
        End Sub

        ''' <summary>Writes text at the start of a line.</summary>
        Friend Sub WriteLineStart(text As String)
            EndLine()
            Write(text)
        End Sub

        ''' <summary>Writes the prompt at the start of a line (leading line ends of the prompt start it).</summary>
        Friend Sub WritePrompt(prompt As String)
            WriteLineStart(If(prompt, "").TrimStart(ChrW(13), ChrW(10)))
        End Sub

        ''' <summary>Puts text in front of the typed-ahead input (the rest of a line that a space ended).</summary>
        Friend Sub TypeAhead(text As String)
            If String.IsNullOrEmpty(text) Then Return
            _typedAhead.AddFirst(New TypedLine With {.Text = text, .Echo = True})
        End Sub

        ''' <summary>Appends text as typed input after what is typed ahead already; CR and LF end lines.</summary>
        Friend Sub TypeAtEnd(text As String, echo As Boolean)
            If text Is Nothing Then Return
            text = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            If text.EndsWith(vbLf) Then text = text.Substring(0, text.Length - 1)
            For Each part In text.Split(ChrW(10))
                _typedAhead.AddLast(New TypedLine With {.Text = part, .Echo = echo})
            Next
        End Sub

        Friend Sub ClearTypedAhead()
            _typedAhead.Clear()
        End Sub

        Friend Function BeginCapture() As System.Text.StringBuilder
            Dim sb As New System.Text.StringBuilder()
            _captures.Add(sb)
            Return sb
        End Function

        Friend Function EndCapture(sb As System.Text.StringBuilder) As String
            _captures.Remove(sb)
            Return sb.ToString()
        End Function
    End Class

End Namespace

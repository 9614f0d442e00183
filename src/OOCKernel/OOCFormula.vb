Namespace OOCKernel

    ''' <summary>
    ''' Formulas as JavaScript (the Jint engine): &lt;&lt;NAME&gt;&gt; placeholders replaced by values,
    ''' the named values as variables, the result as text.
    ''' </summary>
    Friend Module OOCFormula

        Private ReadOnly PlaceholderPattern As New System.Text.RegularExpressions.Regex("<<([^<>;]+)>>")
        Private ReadOnly IdentifierPattern As New System.Text.RegularExpressions.Regex("^[\p{L}_$][\p{L}\p{Nd}_$]*$")

        ''' <summary>A value as formula text: numbers with a decimal point, Nothing/DBNull as "".</summary>
        Friend Function ValueText(ByVal Value As Object) As String
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return ""
            If TypeOf Value Is Double OrElse TypeOf Value Is Single OrElse TypeOf Value Is Decimal Then Return CDbl(Value).ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            If TypeOf Value Is IFormattable Then Return CType(Value, IFormattable).ToString(Nothing, System.Globalization.CultureInfo.InvariantCulture)
            Return Value.ToString()
        End Function

        ''' <summary>Formula with each &lt;&lt;NAME&gt;&gt; whose name Lookup knows replaced by its value text.</summary>
        Friend Function ReplacePlaceholders(ByVal Formula As String, ByVal Lookup As Func(Of String, Object), ByVal Known As Func(Of String, Boolean)) As String
            Return PlaceholderPattern.Replace(Formula, Function(M) If(Known(M.Groups(1).Value.Trim), ValueText(Lookup(M.Groups(1).Value.Trim)), M.Value))
        End Function

        ''' <summary>A new engine with the values as variables (texts that read as numbers as numbers).</summary>
        Friend Function NewEngine(ByVal Values As IDictionary(Of String, Object)) As Jint.Engine
            Dim Engine As New Jint.Engine()
            If Values IsNot Nothing Then
                For Each Entry As KeyValuePair(Of String, Object) In Values
                    If Not IdentifierPattern.IsMatch(Entry.Key) Then Continue For
                    Dim Number As Double
                    If TypeOf Entry.Value Is String AndAlso Double.TryParse(CStr(Entry.Value), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Number) Then
                        Engine.SetValue(Entry.Key, Number)
                    ElseIf Entry.Value Is Nothing OrElse TypeOf Entry.Value Is DBNull Then
                        Engine.SetValue(Entry.Key, "")
                    ElseIf TypeOf Entry.Value Is Boolean Then
                        Engine.SetValue(Entry.Key, CBool(Entry.Value))
                    ElseIf TypeOf Entry.Value Is String Then
                        Engine.SetValue(Entry.Key, CStr(Entry.Value))
                    ElseIf IsNumeric(Entry.Value) Then
                        Engine.SetValue(Entry.Key, CDbl(Entry.Value))
                    Else
                        Engine.SetValue(Entry.Key, Entry.Value.ToString())
                    End If
                Next
            End If
            Return Engine
        End Function

        ''' <summary>The JavaScript value as .NET value: Boolean, Double, String (undefined/null: "").</summary>
        Friend Function ToValue(ByVal Result As Jint.Native.JsValue) As Object
            If Result Is Nothing OrElse Jint.JsValueExtensions.IsUndefined(Result) OrElse Jint.JsValueExtensions.IsNull(Result) Then Return ""
            If Jint.JsValueExtensions.IsBoolean(Result) Then Return Jint.JsValueExtensions.AsBoolean(Result)
            If Jint.JsValueExtensions.IsNumber(Result) Then Return Jint.JsValueExtensions.AsNumber(Result)
            Return Result.ToString()
        End Function

        ''' <summary>
        ''' The formula (a leading "=" dropped) with its placeholders replaced, evaluated as
        ''' JavaScript; a text that is no JavaScript gives the replaced text itself. A value that
        ''' is a formula itself (a formula attribute, "=...") that the formula names is evaluated
        ''' first.
        ''' </summary>
        Friend Function Evaluate(ByVal Formula As String, ByVal Values As IDictionary(Of String, Object), Optional ByVal Depth As Integer = 0) As String
            If Depth < 5 Then
                For Each Name As String In Values.Keys.ToList()
                    Dim Value As String = TryCast(Values(Name), String)
                    If Value IsNot Nothing AndAlso Value.StartsWith("=") AndAlso Formula.IndexOf(Name, StringComparison.OrdinalIgnoreCase) >= 0 Then Values(Name) = Evaluate(Value, Values.Where(Function(V) V.Key <> Name).ToDictionary(Function(V) V.Key, Function(V) V.Value, StringComparer.OrdinalIgnoreCase), Depth + 1)
                Next
            End If
            Dim Script As String = Formula.Trim()
            If Script.StartsWith("=") Then Script = Script.Substring(1)
            Script = ReplacePlaceholders(Script, Function(Name) Values(Name), Function(Name) Values.ContainsKey(Name))
            If Script.Trim().Length = 0 Then Return Script
            Try
                Return ValueText(ToValue(NewEngine(Values).Evaluate(Script)))
            Catch ex As Exception
                Return Script
            End Try
        End Function

    End Module

End Namespace

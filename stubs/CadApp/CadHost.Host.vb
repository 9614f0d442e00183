' Stand-in for the CAD host program's core: it loads a plug-in as the host's NETLOAD does, holds
' the documents and runs typed command lines with their prompts, command events, the commands
' queued by SendStringToExecute and the Idle event.
'
' Public API (namespace CadHost), used by the host program stubs/CadHost and by tests:
'
'   Dim host = CadHost.Host.Create()           ' the application anew, with a new drawing "Drawing1.dwg" active
'   Dim host = CadHost.Host.Create(fileName)   ' ... with that drawing file opened instead
'   host.Output = New IO.StringWriter()        ' where the command line prints (default: Console.Out)
'   Dim text = host.LoadPlugin("plugin.dll")   ' NETLOAD: registers every <CommandMethod> of the assembly's
'                                              ' types and calls IExtensionApplication.Initialize of the
'                                              ' classes that implement it; an exception of Initialize is
'                                              ' reported on the command line and the load goes on.
'                                              ' Answers what the command line printed meanwhile.
'   Dim text = host.RunCommand("OOCLoad", "answer 1", "answer 2")
'                                              ' runs one command line; its prompts read the given lines
'                                              ' (after any text typed ahead); then the lines queued with
'                                              ' SendStringToExecute run, then Application.Idle is raised.
'                                              ' Answers what the command line printed meanwhile.
'   host.Run(Console.In)                       ' the command loop: reads command lines (and prompt answers)
'                                              ' from the reader until QUIT or the end of the input
'   host.RegisterPlugInCommands(asm)          ' registers the assembly's commands only, without Initialize
'                                              ' (tests and tries start the plug-in behind its licence check)
'   host.TypeAhead("12,5")                     ' types answers for prompts that come outside a command
'                                              ' (the drop point of Application.DoDragDrop)
'   host.Quit()                                ' closes the documents and calls Terminate of the
'                                              ' initialized extension applications
'   host.CommandNames, host.LastException      ' the registered global command names (the host's own first,
'                                              ' see BuiltInCommands), the last exception
'                                              ' that a command or Initialize threw (Nothing when none)
'
' A command line is a command name, optionally with leading "_" and/or "." (as "_.LINE"); the text
' after a space stays typed ahead for the prompts. A point "x,y" typed instead of a command selects the
' entity under it into the pick-first selection (as a click at the command prompt), ESC clears that
' selection. Prompt answers: see Bricscad.EditorInput (ESC character, "^C" or "ESC" cancels; an empty
' line is Enter). A line starting with "(" is a LISP expression: it goes to LispEvaluator.
Namespace CadHost

    ''' <summary>A registered command: its global name, flags and method.</summary>
    Friend NotInheritable Class CommandInfo
        Friend GlobalName As String
        Friend Flags As Teigha.Runtime.CommandFlags
        Friend Method As Reflection.MethodInfo
        ''' <summary>One of the host's own commands (CadHost.BuiltInCommands).</summary>
        Friend HostOwn As Boolean
    End Class

    ''' <summary>A line queued by SendStringToExecute while a command runs in its document.</summary>
    Friend NotInheritable Class QueuedLine
        Friend Document As Bricscad.ApplicationServices.Document
        Friend Text As String
        Friend Activate As Boolean
        Friend Echo As Boolean
    End Class

    ''' <summary>The host program's core. See the top of this file.</summary>
    Public NotInheritable Class Host

        Private Shared s_current As Host
        Private Shared ReadOnly s_commandLine As New CommandLineIO()

        Private ReadOnly _commands As New Dictionary(Of String, CommandInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _extensionApps As New List(Of Teigha.Runtime.IExtensionApplication)
        Private ReadOnly _queued As New List(Of QueuedLine)

        Private Const MaxIdleRounds As Integer = 100

        ''' <summary>The host with its own commands registered (see BuiltInCommands); a plug-in command of
        ''' the same name is then reported as a duplicate and not registered, as the host keeps its own
        ''' command unless it is undefined.</summary>
        Private Sub New()
            RegisterCommands(GetType(BuiltInCommands))
            For Each c In _commands.Values
                c.HostOwn = True
            Next
        End Sub

        ''' <summary>The evaluator of a LISP expression typed at the command line (a line starting with "(");
        ''' the host has no LISP engine of its own: the maker's stand-in (TORTERIOAcadLisp) registers itself
        ''' here. Nothing: such a line is an unknown command.</summary>
        Public Shared Property LispEvaluator As Action(Of String)

        ''' <summary>The host created last (Nothing before the first Create).</summary>
        Public Shared ReadOnly Property Current As Host
            Get
                Return s_current
            End Get
        End Property

        Friend Shared ReadOnly Property CommandLine As CommandLineIO
            Get
                Return s_commandLine
            End Get
        End Property

        ''' <summary>Starts the application anew (no plug-in, no documents, default system
        ''' variables) and opens a new drawing, or the drawing file named.</summary>
        Public Shared Function Create(Optional drawingFileName As String = Nothing) As Host
            Bricscad.ApplicationServices.Application.Reset()
            s_commandLine.ClearTypedAhead()
            s_commandLine.Output = Console.Out
            s_commandLine.Input = IO.TextReader.Null
            Teigha.DatabaseServices.DBObject.AcadObjectFactory = AddressOf BricscadDb.AcadEntity.FromDBObject
            Teigha.DatabaseServices.HostApplicationServices.SupportPathProvider =
                Function() DirectCast(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.AcadApplication).Preferences.Files.SupportPath
            Dim host As New Host()
            s_current = host
            If String.IsNullOrEmpty(drawingFileName) Then
                Bricscad.ApplicationServices.Application.DocumentManager.AddNew()
            Else
                Bricscad.ApplicationServices.Application.DocumentManager.Open(drawingFileName, False)
            End If
            Return host
        End Function

        ''' <summary>Where the command line prints (Console.Out at the start).</summary>
        Public Property Output As IO.TextWriter
            Get
                Return s_commandLine.Output
            End Get
            Set(value As IO.TextWriter)
                s_commandLine.Output = If(value, IO.TextWriter.Null)
            End Set
        End Property

        ''' <summary>The global names of the registered commands.</summary>
        Public ReadOnly Property CommandNames As IList(Of String)
            Get
                Return _commands.Values.Select(Function(c) c.GlobalName).ToList()
            End Get
        End Property

        ''' <summary>The exception that the last failed command or Initialize threw; Nothing when none.</summary>
        Public Property LastException As System.Exception

        ' ---------------- NETLOAD ----------------

        ''' <summary>Loads the plug-in assembly file and registers it (see LoadAssembly). A file that
        ''' can't be loaded is reported. Answers what the command line printed.</summary>
        Public Function LoadPlugin(assemblyFileName As String) As String
            Dim capture = s_commandLine.BeginCapture()
            Try
                Dim asm As Reflection.Assembly = Nothing
                Try
                    asm = Reflection.Assembly.LoadFrom(IO.Path.GetFullPath(assemblyFileName))
                Catch ex As System.Exception
                    LastException = ex
                    s_commandLine.Write("Unable to load " & assemblyFileName & ": " & ex.Message & vbLf)
                End Try
                If asm IsNot Nothing Then LoadAssembly(asm)
            Finally
                s_commandLine.EndCapture(capture)
            End Try
            Return capture.ToString()
        End Function

        ''' <summary>Registers every CommandMethod of the assembly's types, then creates each class
        ''' implementing IExtensionApplication and calls its Initialize; an exception there is
        ''' reported on the command line and the load goes on.</summary>
        Private Sub LoadAssembly(asm As Reflection.Assembly)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                For Each le In ex.LoaderExceptions.Take(5)
                    s_commandLine.Write("Load error in " & asm.GetName().Name & ": " & le.Message & vbLf)
                Next
            End Try

            For Each t In types
                RegisterCommands(t)
            Next

            For Each t In types
                If t.IsAbstract OrElse t.IsInterface OrElse t.ContainsGenericParameters Then Continue For
                If Not GetType(Teigha.Runtime.IExtensionApplication).IsAssignableFrom(t) Then Continue For
                Dim app As Teigha.Runtime.IExtensionApplication = Nothing
                Try
                    app = CType(Activator.CreateInstance(t), Teigha.Runtime.IExtensionApplication)
                    app.Initialize()
                    _extensionApps.Add(app)
                Catch ex As System.Exception
                    Dim inner = Unwrap(ex)
                    LastException = inner
                    s_commandLine.WriteLineStart("Exception in " & t.FullName.Replace("+"c, "."c) & ".Initialize: " & inner.Message & vbLf)
                End Try
            Next
        End Sub

        ''' <summary>Registers every CommandMethod of the assembly's types, without calling any
        ''' Initialize.</summary>
        Public Sub RegisterPlugInCommands(asm As Reflection.Assembly)
            For Each t In asm.GetTypes()
                RegisterCommands(t)
            Next
        End Sub

        Private Sub RegisterCommands(t As Type)
            Const flags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or
                          Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly
            For Each m In t.GetMethods(flags)
                Dim attrs = m.GetCustomAttributes(GetType(Teigha.Runtime.CommandMethodAttribute), False)
                For Each a As Teigha.Runtime.CommandMethodAttribute In attrs
                    Dim name = If(a.GlobalName, "").Trim().ToUpperInvariant()
                    If name.Length = 0 Then Continue For
                    If m.GetParameters().Length > 0 OrElse m.ContainsGenericParameters OrElse (Not m.IsStatic AndAlso t.IsAbstract) Then
                        s_commandLine.Write("Command " & name & " can't be registered: " & t.FullName & "." & m.Name & " is no callable command method." & vbLf)
                        Continue For
                    End If
                    If _commands.ContainsKey(name) Then
                        s_commandLine.Write("Command " & name & " is defined already; " & t.FullName & "." & m.Name & " is not registered." & vbLf)
                        Continue For
                    End If
                    _commands(name) = New CommandInfo With {.GlobalName = name, .Flags = a.Flags, .Method = m}
                Next
            Next
        End Sub

        ' ---------------- running commands ----------------

        ''' <summary>Runs one command line whose prompts read the given input lines, then the queued
        ''' lines, then raises Idle. Answers what the command line printed.</summary>
        Public Function RunCommand(commandLine As String, ParamArray input As String()) As String
            Dim capture = s_commandLine.BeginCapture()
            Dim oldInput = s_commandLine.Input
            Try
                ' one line per answer (a last "" is an Enter too)
                Dim answers = If(input, New String() {})
                s_commandLine.Input = New IO.StringReader(If(answers.Length = 0, "", String.Join(vbLf, answers) & vbLf))
                ' lines queued while no command ran are run first, as the host runs them when it is idle
                Do While s_commandLine.HasTypedAhead
                    ExecuteLine(s_commandLine.ReadLine(CommandPrompt))
                Loop
                s_commandLine.WritePrompt(CommandPrompt)
                s_commandLine.Write(If(commandLine, "") & vbLf)
                ExecuteLine(commandLine)
                ' the lines typed ahead (queued ones among them), then Idle, until nothing is left
                Dim rounds = 0
                Do
                    Do While s_commandLine.HasTypedAhead
                        Dim queuedLine = s_commandLine.ReadLine(CommandPrompt)
                        If queuedLine Is Nothing Then Exit Do
                        ExecuteLine(queuedLine)
                    Loop
                    RaiseIdle()
                    rounds += 1
                Loop While s_commandLine.HasTypedAhead AndAlso rounds < MaxIdleRounds
            Finally
                s_commandLine.Input = oldInput
                s_commandLine.EndCapture(capture)
            End Try
            Return capture.ToString()
        End Function

        ''' <summary>The command loop: raises Idle whenever nothing is typed ahead, reads a command
        ''' line and runs it, until QUIT (or EXIT) or the end of the input.</summary>
        Public Sub Run(input As IO.TextReader)
            Dim oldInput = s_commandLine.Input
            s_commandLine.Input = If(input, IO.TextReader.Null)
            Try
                Do
                    If Not s_commandLine.HasTypedAhead Then RaiseIdle()
                    Dim line = s_commandLine.ReadLine(CommandPrompt)
                    If line Is Nothing Then Exit Do
                    Dim name = CommandName(line)
                    If name = "QUIT" OrElse name = "EXIT" Then Exit Do
                    ExecuteLine(line)
                Loop
            Finally
                s_commandLine.Input = oldInput
            End Try
        End Sub

        ''' <summary>Types the lines ahead, as answers for prompts that come outside a command (the drop
        ''' point of a drag from a palette, a prompt of a palette button); they are read before the input.</summary>
        Public Sub TypeAhead(ParamArray lines As String())
            For Each l In If(lines, New String() {})
                s_commandLine.TypeAtEnd(l, True)
            Next
        End Sub

        ''' <summary>Closes every document (DocumentToBeDestroyed each) and calls Terminate of the
        ''' extension applications whose Initialize succeeded; exceptions are reported.</summary>
        Public Sub Quit()
            Dim docs = Bricscad.ApplicationServices.Application.DocumentManager
            For Each d In docs.Cast(Of Bricscad.ApplicationServices.Document)().ToList()
                Try
                    docs.CloseDocument(d)
                Catch ex As System.Exception
                    ReportException("closing " & d.Name, ex)
                End Try
            Next
            For Each app In _extensionApps
                Try
                    app.Terminate()
                Catch ex As System.Exception
                    ReportException(app.GetType().FullName & ".Terminate", ex)
                End Try
            Next
            _extensionApps.Clear()
        End Sub

        Private Const CommandPrompt As String = "Command: "

        ''' <summary>The command name of a command line: its first word, without leading "_" and "."; upper case.</summary>
        Private Shared Function CommandName(line As String) As String
            Dim name = If(line, "").Trim()
            Dim sp = name.IndexOf(" "c)
            If sp > 0 Then name = name.Substring(0, sp)
            Return name.TrimStart("_"c, "."c).ToUpperInvariant()
        End Function

        ''' <summary>Runs a command line: the first word names the command, the rest stays typed ahead. A
        ''' point picks into the pick-first selection (see Editor), ESC clears it.</summary>
        Private Sub ExecuteLine(line As String)
            Dim text = If(line, "").Trim()
            If text.Length = 0 Then Return
            Dim pnt As Teigha.Geometry.Point3d
            Dim cancel = Bricscad.EditorInput.Editor.IsCancel(text)
            If cancel OrElse Bricscad.EditorInput.Editor.TryParseUcsPoint(text, pnt) Then
                Dim activeDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                If activeDoc Is Nothing Then Return
                Try
                    If cancel Then
                        activeDoc.Editor.ClearPickFirst()
                    Else
                        activeDoc.Editor.PickAtCommandPrompt(text)
                    End If
                    activeDoc.Editor.OnEnteringQuiescentState()
                Catch ex As System.Exception
                    ReportException("selecting at the command prompt", ex)
                End Try
                Return
            End If
            If text.StartsWith("(") AndAlso LispEvaluator IsNot Nothing Then
                Try
                    LispEvaluator.Invoke(text)
                Catch ex As System.Exception
                    ReportException("the LISP expression " & text, ex)
                End Try
                Return
            End If
            Dim sp = text.IndexOf(" "c)
            If sp > 0 Then
                s_commandLine.TypeAhead(text.Substring(sp + 1).Trim())
            End If
            Dim name = CommandName(text)
            Dim info As CommandInfo = Nothing
            If name.Length = 0 OrElse Not _commands.TryGetValue(name, info) Then
                s_commandLine.Write("Unknown command """ & name & """." & vbLf)
                Return
            End If
            Execute(info)
        End Sub

        Private Sub Execute(info As CommandInfo)
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then
                If info.HostOwn AndAlso (info.Flags And Teigha.Runtime.CommandFlags.Session) <> 0 Then
                    ' NEW and OPEN run without a drawing; there is no document for the command events
                    Try
                        info.Method.Invoke(Nothing, Nothing)
                    Catch ex As System.Exception
                        ReportException("command " & info.GlobalName, ex)
                    End Try
                    Return
                End If
                s_commandLine.Write("Command " & info.GlobalName & " needs an open drawing." & vbLf)
                Return
            End If
            Dim ed = doc.Editor
            Dim outerCancelled = ed.CancelledInCommand
            ed.CancelledInCommand = False
            ' a command without UsePickSet ends the pick-first selection; one with it may take it
            Dim outerPickFirst = ed.PickFirstUsable
            If (info.Flags And Teigha.Runtime.CommandFlags.UsePickSet) = 0 Then
                ed.DropPickFirst()
                ed.PickFirstUsable = False
            Else
                ed.PickFirstUsable = True
            End If
            doc.RunningCommands.Add(info.GlobalName)
            ' the changes of the command (and of its event handlers) are one step for UNDO
            Dim db = doc.Database
            Dim recording = (info.Flags And Teigha.Runtime.CommandFlags.NoUndoMarker) = 0 AndAlso db.BeginUndoGroup(info.GlobalName)
            Dim failed As System.Exception = Nothing
            Try
                doc.OnCommandWillStart(info.GlobalName)
                Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
                If (info.Flags And Teigha.Runtime.CommandFlags.Session) = 0 Then docLock = doc.LockDocument()
                Try
                    Dim target As Object = Nothing
                    If Not info.Method.IsStatic Then
                        Dim t = info.Method.DeclaringType
                        If Not doc.CommandClassInstances.TryGetValue(t, target) Then
                            target = Activator.CreateInstance(t, True)
                            doc.CommandClassInstances(t) = target
                        End If
                    End If
                    info.Method.Invoke(target, Nothing)
                Finally
                    If docLock IsNot Nothing Then docLock.Dispose()
                End Try
            Catch ex As System.Exception
                failed = Unwrap(ex)
            End Try
            doc.RunningCommands.RemoveAt(doc.RunningCommands.Count - 1)
            ed.PickFirstUsable = outerPickFirst
            Dim cancelled = ed.CancelledInCommand
            ed.CancelledInCommand = outerCancelled
            Try
                If failed IsNot Nothing Then
                    LastException = failed
                    s_commandLine.WriteLineStart("Exception in command " & info.GlobalName & ": " & failed.GetType().FullName & ": " & failed.Message & vbLf)
                    doc.OnCommandFailed(info.GlobalName)
                ElseIf cancelled Then
                    doc.OnCommandCancelled(info.GlobalName)
                Else
                    doc.OnCommandEnded(info.GlobalName)
                End If
            Catch ex As System.Exception
                ReportException("a command event handler", ex)
            End Try
            If recording Then db.EndUndoGroup()
            s_commandLine.EndLine()
            If doc.RunningCommands.Count = 0 Then
                ' the command has ended: the queued lines become typed input, the editor is quiescent
                Dim queued = _queued.ToList()
                _queued.Clear()
                For Each q In queued
                    TypeQueued(q)
                Next
                Try
                    ed.OnEnteringQuiescentState()
                Catch ex As System.Exception
                    ReportException("EnteringQuiescentState", ex)
                End Try
            End If
        End Sub

        ''' <summary>SendStringToExecute: while a command runs in the document, the text waits until
        ''' it has ended; else it is typed ahead at once.</summary>
        Friend Sub Queue(doc As Bricscad.ApplicationServices.Document, text As String, activate As Boolean, echo As Boolean)
            Dim q As New QueuedLine With {.Document = doc, .Text = text, .Activate = activate, .Echo = echo}
            If doc.RunningCommands.Count > 0 Then
                _queued.Add(q)
            Else
                TypeQueued(q)
            End If
        End Sub

        ''' <summary>Types the queued text ahead, after activating its document when asked to.</summary>
        Private Sub TypeQueued(q As QueuedLine)
            If q.Activate AndAlso Not q.Document.IsActive AndAlso Not q.Document.IsDisposed Then
                Bricscad.ApplicationServices.Application.DocumentManager.Activate(q.Document)
            End If
            s_commandLine.TypeAtEnd(q.Text, q.Echo)
        End Sub

        Private Sub RaiseIdle()
            Try
                Bricscad.ApplicationServices.Application.RaiseIdle()
            Catch ex As System.Exception
                ReportException("an Idle handler", ex)
            End Try
        End Sub

        Private Sub ReportException(where As String, ex As System.Exception)
            Dim inner = Unwrap(ex)
            LastException = inner
            s_commandLine.WriteLineStart("Exception in " & where & ": " & inner.GetType().FullName & ": " & inner.Message & vbLf)
        End Sub

        Private Shared Function Unwrap(ex As System.Exception) As System.Exception
            Do While TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            Loop
            Return ex
        End Function
    End Class

End Namespace

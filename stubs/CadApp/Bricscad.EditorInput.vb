' Stand-in for the CAD host's Bricscad.EditorInput namespace: the editor of a document (messages
' on the command line, prompts, the implied selection, editor events), the prompt options and
' results, selection sets. Every prompt is answered from the host's typed input, one
' line per answer, as the host does with FILEDIA=0: the ESC character, "^C" or "ESC" cancels, an
' empty line is Enter, a keyword of the prompt (or an unambiguous start of it) answers with that
' keyword. Points are typed "x,y" or "x,y,z" (in the current UCS).
Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None = 5000
        OK = 5100
        Keyword = -5005
        Cancel = -5002
        [Error] = -5001
    End Enum

    ' ---------------- keywords and options ----------------

    ''' <summary>The keywords a prompt accepts.</summary>
    Public Class KeywordCollection
        Private ReadOnly _names As New List(Of String)

        Friend Sub New()
        End Sub

        Public Sub Add(globalAndLocalName As String)
            If String.IsNullOrEmpty(globalAndLocalName) Then Throw New ArgumentException("Empty keyword", NameOf(globalAndLocalName))
            _names.Add(globalAndLocalName)
        End Sub

        ''' <summary>The keyword that Enter answers at GetKeywords (shown as the prompt's default).</summary>
        Public Property [Default] As String

        ''' <summary>The keyword typed (the whole name, or an unambiguous start of it, in any case; a
        ''' leading "_" asks for the global name); Nothing when the text names none.</summary>
        Friend Function Match(text As String) As String
            If text IsNot Nothing AndAlso text.StartsWith("_") Then text = text.Substring(1)
            If String.IsNullOrEmpty(text) Then Return Nothing
            For Each name In _names
                If String.Equals(name, text, StringComparison.OrdinalIgnoreCase) Then Return name
            Next
            Dim found As String = Nothing
            For Each name In _names
                If name.StartsWith(text, StringComparison.OrdinalIgnoreCase) Then
                    If found IsNot Nothing Then Return Nothing
                    found = name
                End If
            Next
            Return found
        End Function

        ''' <summary>The keywords as the prompt shows them: "[A/B/C]"; "" when there are none.</summary>
        Friend Function PromptText() As String
            If _names.Count = 0 Then Return ""
            Return "[" & String.Join("/", _names) & "]"
        End Function
    End Class

    Public MustInherit Class PromptOptions
        Protected Sub New(message As String)
            Me.Message = message
        End Sub

        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection()

        ''' <summary>The prompt as the command line shows it: the message, the keywords in brackets,
        ''' the default in angle brackets.</summary>
        Friend Function PromptText(defaultText As String) As String
            Dim text = If(Message, "")
            Dim keywordText = Keywords.PromptText()
            If keywordText.Length = 0 AndAlso defaultText Is Nothing Then Return text
            text = text.TrimEnd(" "c, ":"c)
            If keywordText.Length > 0 Then text &= " " & keywordText
            If defaultText IsNot Nothing Then text &= " <" & defaultText & ">"
            Return text & ": "
        End Function
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions

        Public Sub New(messageAndKeywords As String)
            MyBase.New(messageAndKeywords)
        End Sub

        Public Property AllowNone As Boolean
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowSpaces As Boolean
        Public Property DefaultValue As String = ""
        Public Property UseDefaultValue As Boolean
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property AllowZero As Boolean = True
        Public Property AllowNegative As Boolean = True
    End Class

    Public Class PromptSelectionOptions
        Public Sub New()
        End Sub

        Public Property MessageForAdding As String = ""
        Public Property MessageForRemoval As String = ""
        ''' <summary>The selection ends after the first pick or option that selects something.</summary>
        Public Property SingleOnly As Boolean
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Teigha.Geometry.Point3d
    End Class

    Public Class PromptCornerOptions
        Inherits PromptOptions

        Public Sub New(message As String, basePoint As Teigha.Geometry.Point3d)
            MyBase.New(message)
            Me.BasePoint = basePoint
        End Sub

        Public Property BasePoint As Teigha.Geometry.Point3d
        Public Property AllowNone As Boolean
    End Class

    Public Class PromptAngleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Teigha.Geometry.Point3d
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean

    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Property AllowNone As Boolean
        ''' <summary>Pick at NonInteractivePickPoint without asking.</summary>
        Public Property UseNonInteractivePickPoint As Boolean
        Public Property NonInteractivePickPoint As Teigha.Geometry.Point3d
    End Class

    ' ---------------- results ----------------

    Public Class PromptResult
        Friend Sub New(status As PromptStatus, stringResult As String)
            Me.Status = status
            Me.StringResult = stringResult
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Double)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Double
    End Class

    Public Class PromptIntegerResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Integer)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Integer
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, objectId As Teigha.DatabaseServices.ObjectId)
            MyBase.New(status, stringResult)
            Me.ObjectId = objectId
        End Sub

        Friend Sub New(status As PromptStatus, stringResult As String, objectId As Teigha.DatabaseServices.ObjectId, pickedPoint As Teigha.Geometry.Point3d)
            Me.New(status, stringResult, objectId)
            Me.PickedPoint = pickedPoint
        End Sub

        Public ReadOnly Property ObjectId As Teigha.DatabaseServices.ObjectId
        ''' <summary>The point that picked the entity (UCS).</summary>
        Public ReadOnly Property PickedPoint As Teigha.Geometry.Point3d
    End Class

    ''' <summary>An entity picked inside block references: the entity of the block definition, the
    ''' transform from the definition to the drawing, the references it lies in (innermost first).</summary>
    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult

        Friend Sub New(status As PromptStatus, stringResult As String, objectId As Teigha.DatabaseServices.ObjectId, pickedPoint As Teigha.Geometry.Point3d,
                       transform As Teigha.Geometry.Matrix3d)
            MyBase.New(status, stringResult, objectId, pickedPoint)
            Me.Transform = transform
        End Sub

        Public ReadOnly Property Transform As Teigha.Geometry.Matrix3d
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Friend Sub New(status As PromptStatus, stringResult As String, value As Teigha.Geometry.Point3d)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub

        ''' <summary>The point (UCS).</summary>
        Public ReadOnly Property Value As Teigha.Geometry.Point3d
    End Class

    Public Class PromptSelectionResult
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
        ''' <summary>The selected objects; Nothing unless Status is OK.</summary>
        Public ReadOnly Property Value As SelectionSet
    End Class

    ' ---------------- selection ----------------

    Public Class SelectedObject
        Friend Sub New(objectId As Teigha.DatabaseServices.ObjectId)
            Me.ObjectId = objectId
        End Sub

        Public ReadOnly Property ObjectId As Teigha.DatabaseServices.ObjectId
    End Class

    ''' <summary>A set of selected objects, in the order of their selection.</summary>
    Public Class SelectionSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of SelectedObject)

        Friend Sub New(ids As IEnumerable(Of Teigha.DatabaseServices.ObjectId))
            For Each id In ids
                _items.Add(New SelectedObject(id))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetObjectIds() As Teigha.DatabaseServices.ObjectId()
            Return _items.Select(Function(o) o.ObjectId).ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ' ---------------- events ----------------

    ''' <summary>The arguments of the editor's SelectionAdded event: the objects just added and the whole selection.</summary>
    Public Class SelectionAddedEventArgs
        Inherits EventArgs

        Friend Sub New(added As SelectionSet, selection As SelectionSet)
            AddedObjects = added
            Me.Selection = selection
        End Sub

        Public ReadOnly Property AddedObjects As SelectionSet
        Public ReadOnly Property Selection As SelectionSet
    End Class

    ''' <summary>The arguments of the editor's SelectionRemoved event: the objects just removed and the selection left.</summary>
    Public Class SelectionRemovedEventArgs
        Inherits EventArgs

        Friend Sub New(removed As SelectionSet, selection As SelectionSet)
            RemovedObjects = removed
            Me.Selection = selection
        End Sub

        Public ReadOnly Property RemovedObjects As SelectionSet
        Public ReadOnly Property Selection As SelectionSet
    End Class

    ''' <summary>A modal window stepped aside for the user's work in the drawing (Editor.StartUserInteraction).</summary>
    Public NotInheritable Class EditorUserInteraction
        Implements IDisposable

        Private _form As System.Windows.Forms.Form

        Friend Sub New(form As System.Windows.Forms.Form)
            _form = form
            _form.Visible = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _form IsNot Nothing Then _form.Visible = True
            _form = Nothing
        End Sub
    End Class

    ' ---------------- the editor ----------------

    ''' <summary>The editor of a document: the command line's messages and prompts, the implied
    ''' (pick-first) selection.</summary>
    Partial Public NotInheritable Class Editor

        Private _implied As Teigha.DatabaseServices.ObjectId() = New Teigha.DatabaseServices.ObjectId() {}

        Public Event SelectionAdded As EventHandler(Of SelectionAddedEventArgs)
        Public Event SelectionRemoved As EventHandler(Of SelectionRemovedEventArgs)
        Public Event EnteringQuiescentState As EventHandler

        Friend Sub New(document As Bricscad.ApplicationServices.Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Bricscad.ApplicationServices.Document

        ''' <summary>True while no command runs in the document.</summary>
        Public ReadOnly Property IsQuiescent As Boolean
            Get
                Return Document.RunningCommands.Count = 0
            End Get
        End Property

        ''' <summary>The current user coordinate system (at the start the identity: the world system).</summary>
        Public Property CurrentUserCoordinateSystem As Teigha.Geometry.Matrix3d

        ''' <summary>Writes the text on the command line; with parameters, as a .NET format string.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Dim text = If(message, "")
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then text = String.Format(text, parameter)
            CadHost.Host.CommandLine.Write(text)
        End Sub

        ''' <summary>Shows the command prompt again: the host ends the current line, so that its next
        ''' prompt starts on a line of its own.</summary>
        Public Sub PostCommandPrompt()
            CadHost.Host.CommandLine.EndLine()
        End Sub

        ''' <summary>Lets the user work in the drawing while a modal window waits: its form steps
        ''' aside until the returned interaction is disposed, then shows again.</summary>
        Public Function StartUserInteraction(modalDialog As System.Windows.Forms.Control) As EditorUserInteraction
            Return New EditorUserInteraction(modalDialog.FindForm())
        End Function

        ''' <summary>Brings the drawing's display up to date. The host stand-in has no display to refresh.</summary>
        Public Sub UpdateScreen()
        End Sub

        ' ---- prompts ----

        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function

        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim line = Ask(options.PromptText(If(options.UseDefaultValue, options.DefaultValue, Nothing)), options.AllowSpaces)
            If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            If line.Length = 0 AndAlso options.UseDefaultValue Then Return New PromptResult(PromptStatus.OK, options.DefaultValue)
            Return New PromptResult(PromptStatus.OK, line)
        End Function

        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Do
                Dim line = Ask(options.PromptText(If(String.IsNullOrEmpty(options.Keywords.Default), Nothing, options.Keywords.Default)), False)
                If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
                If line.Length = 0 Then
                    If Not String.IsNullOrEmpty(options.Keywords.Default) Then Return New PromptResult(PromptStatus.OK, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None, "")
                Else
                    Dim keyword = options.Keywords.Match(line)
                    If keyword IsNot Nothing Then Return New PromptResult(PromptStatus.OK, keyword)
                End If
                Say("Invalid option keyword.")
            Loop
        End Function

        Public Function GetKeywords(message As String, ParamArray globalKeywords As String()) As PromptResult
            Dim options As New PromptKeywordOptions(message)
            For Each k In If(globalKeywords, New String() {})
                options.Keywords.Add(k)
            Next
            Return GetKeywords(options)
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Do
                Dim line = Ask(options.PromptText(Nothing), False)
                If line Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                If line.Length = 0 Then
                    If options.AllowNone Then Return New PromptDoubleResult(PromptStatus.None, "", 0)
                    Say("Requires numeric value.")
                    Continue Do
                End If
                Dim keyword = options.Keywords.Match(line)
                If keyword IsNot Nothing Then Return New PromptDoubleResult(PromptStatus.Keyword, keyword, 0)
                Dim value As Double
                If Not TryParseDouble(line, value) Then
                    Say("Requires numeric value.")
                ElseIf value = 0 AndAlso Not options.AllowZero Then
                    Say("Value must be nonzero.")
                ElseIf value < 0 AndAlso Not options.AllowNegative Then
                    Say("Value must be positive.")
                Else
                    Return New PromptDoubleResult(PromptStatus.OK, "", value)
                End If
            Loop
        End Function

        ''' <summary>A distance: a number (not negative), or two points typed one after the other.</summary>
        Public Function GetDistance(message As String) As PromptDoubleResult
            Do
                Dim line = Ask(If(message, ""), False)
                If line Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                Dim value As Double
                Dim first As Teigha.Geometry.Point3d
                If line.Length = 0 Then
                    Say("Requires numeric distance or two points.")
                ElseIf TryParseDouble(line, value) Then
                    If value >= 0 Then Return New PromptDoubleResult(PromptStatus.OK, "", value)
                    Say("Value must be positive.")
                ElseIf TryParsePoint(line, first) Then
                    Do
                        Dim line2 = Ask("Second point: ", False)
                        If line2 Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                        Dim second As Teigha.Geometry.Point3d
                        If TryParsePoint(line2, second) Then Return New PromptDoubleResult(PromptStatus.OK, "", first.DistanceTo(second))
                        Say("Requires a point.")
                    Loop
                Else
                    Say("Requires numeric distance or two points.")
                End If
            Loop
        End Function

        Public Function GetInteger(message As String) As PromptIntegerResult
            Do
                Dim line = Ask(If(message, ""), False)
                If line Is Nothing Then Return New PromptIntegerResult(PromptStatus.Cancel, "", 0)
                Dim value As Integer
                If line.Length > 0 AndAlso Integer.TryParse(line, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then
                    Return New PromptIntegerResult(PromptStatus.OK, "", value)
                End If
                Say("Requires an integer value.")
            Loop
        End Function

        ' ---------------- host side ----------------

        ''' <summary>Set when a prompt of the running command was cancelled.</summary>
        Friend Property CancelledInCommand As Boolean

        Friend Sub OnEnteringQuiescentState()
            RaiseEvent EnteringQuiescentState(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Shows the prompt and reads the answer: Nothing for a cancel (or the end of the
        ''' input), "" for Enter, else the trimmed text. Without allowSpaces a space ends the answer
        ''' as Enter does, and the rest stays typed ahead.</summary>
        Private Function Ask(prompt As String, allowSpaces As Boolean) As String
            Dim line = CadHost.Host.CommandLine.ReadLine(prompt)
            If line Is Nothing OrElse IsCancel(line) Then
                CancelledInCommand = True
                Say("*Cancel*")
                Return Nothing
            End If
            If allowSpaces Then Return line.Trim()
            line = line.Trim()
            Dim sp = line.IndexOf(" "c)
            If sp > 0 Then
                CadHost.Host.CommandLine.TypeAhead(line.Substring(sp + 1).Trim())
                line = line.Substring(0, sp)
            End If
            Return line
        End Function

        Friend Shared Function IsCancel(line As String) As Boolean
            Dim t = line.Trim()
            Return line.IndexOf(ChrW(27)) >= 0 OrElse t = "^C" OrElse String.Equals(t, "ESC", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Sub Say(text As String)
            CadHost.Host.CommandLine.Write(text & vbLf)
        End Sub

        Private Shared Function TryParseDouble(text As String, ByRef value As Double) As Boolean
            Return Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
        End Function

        ''' <summary>"x,y" or "x,y,z" in the current UCS, answered in world coordinates.</summary>
        Private Function TryParsePoint(text As String, ByRef point As Teigha.Geometry.Point3d) As Boolean
            If Not TryParseUcsPoint(text, point) Then Return False
            point = point.TransformBy(CurrentUserCoordinateSystem)
            Return True
        End Function

        ''' <summary>"x,y" or "x,y,z" as typed (UCS).</summary>
        Friend Shared Function TryParseUcsPoint(text As String, ByRef point As Teigha.Geometry.Point3d) As Boolean
            If text Is Nothing Then Return False
            Dim parts = text.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim xyz(2) As Double
            For i = 0 To parts.Length - 1
                If Not TryParseDouble(parts(i).Trim(), xyz(i)) Then Return False
            Next
            point = New Teigha.Geometry.Point3d(xyz(0), xyz(1), xyz(2))
            Return True
        End Function
    End Class

End Namespace

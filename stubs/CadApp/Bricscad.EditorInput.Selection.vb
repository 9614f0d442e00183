' Stand-in for the CAD host's picking and selecting (Bricscad.EditorInput): point, corner and angle prompts,
' entity and nested entity prompts (a typed point picks the entity under it: the nearest one within the pick
' box), selection prompts (points, W, C, ALL, L, P, R/A, Enter), the Select* methods, selection filters with
' wildcards and logical groups, the pick-first (implied) selection with its events, and the view that maps
' drawing points to screen pixels.
Namespace Bricscad.EditorInput

    ''' <summary>A selection filter: DXF group codes and values (0 type, 2 block name, 6 linetype, 7 text
    ''' style, 8 layer, 40 radius or height, 60 visibility, 62 colour, 67 space, 70 flags, 410 layout, 1001
    ''' XData application), names with wildcards, and "-4" operators: the groups "&lt;AND" … "AND&gt;",
    ''' "&lt;OR", "&lt;XOR", "&lt;NOT", and relational tests ("=", "!=", "&lt;", "&gt;", "*", "&amp;",
    ''' "&amp;=") before a value.</summary>
    Public NotInheritable Class SelectionFilter
        Private ReadOnly _values As Teigha.DatabaseServices.TypedValue()

        Public Sub New(value As Teigha.DatabaseServices.TypedValue())
            _values = If(value, New Teigha.DatabaseServices.TypedValue() {})
        End Sub

        ''' <summary>True when the entity passes the filter.</summary>
        Friend Function Matches(ent As Teigha.DatabaseServices.Entity) As Boolean
            Dim i = 0
            Dim all = ParseList(i, Nothing)
            Return all.All(Function(n) n(ent))
        End Function

        Private Function ParseList(ByRef i As Integer, closing As String) As List(Of Func(Of Teigha.DatabaseServices.Entity, Boolean))
            Dim r As New List(Of Func(Of Teigha.DatabaseServices.Entity, Boolean))
            Do While i < _values.Length
                Dim tv = _values(i)
                If tv.TypeCode = -4 Then
                    Dim op = CStr(tv.Value).Trim().ToUpperInvariant()
                    If closing IsNot Nothing AndAlso op = closing Then
                        i += 1
                        Return r
                    End If
                    If op.StartsWith("<") Then
                        i += 1
                        Dim kind = op.Substring(1)
                        Dim inner = ParseList(i, kind & ">")
                        Select Case kind
                            Case "AND" : r.Add(Function(e) inner.All(Function(n) n(e)))
                            Case "OR" : r.Add(Function(e) inner.Any(Function(n) n(e)))
                            Case "XOR" : r.Add(Function(e) inner.Where(Function(n) n(e)).Count() = 1)
                            Case "NOT" : r.Add(Function(e) Not inner.All(Function(n) n(e)))
                            Case Else : Throw New ArgumentException("Unknown filter group " & op)
                        End Select
                        Continue Do
                    End If
                    ' a relational test for the next value
                    i += 1
                    If i >= _values.Length Then Throw New ArgumentException("Filter ends after " & op)
                    Dim leaf = _values(i)
                    i += 1
                    r.Add(Function(e) Test(e, leaf, op))
                    Continue Do
                End If
                i += 1
                r.Add(Function(e) Test(e, tv, "="))
            Loop
            If closing IsNot Nothing Then Throw New ArgumentException("Filter group not closed: " & closing)
            Return r
        End Function

        Private Shared Function Test(ent As Teigha.DatabaseServices.Entity, tv As Teigha.DatabaseServices.TypedValue, op As String) As Boolean
            Dim want = tv.Value
            Select Case tv.TypeCode
                Case 0 : Return TextTest(ent.ObjectClassDxfName(), want, op)
                Case 8 : Return TextTest(ent.Layer, want, op)
                Case 6 : Return TextTest(ent.Linetype, want, op)
                Case 2
                    Dim br = TryCast(ent, Teigha.DatabaseServices.BlockReference)
                    If br Is Nothing OrElse br.BlockTableRecord.IsNull Then Return False
                    Return TextTest(DirectCast(br.BlockTableRecord.Target, Teigha.DatabaseServices.BlockTableRecord).Name, want, op)
                Case 7
                    Dim t = TryCast(ent, Teigha.DatabaseServices.DBText)
                    If t Is Nothing OrElse t.TextStyleId.IsNull Then Return False
                    Return TextTest(DirectCast(t.TextStyleId.Target, Teigha.DatabaseServices.TextStyleTableRecord).Name, want, op)
                Case 410 : Return TextTest(LayoutName(ent), want, op)
                Case 1001
                    Dim xd = ent.XData
                    If xd Is Nothing Then Return False
                    Return xd.AsArray().Any(Function(x) x.TypeCode = 1001 AndAlso TextTest(CStr(x.Value), want, op))
                Case 62 : Return NumberTest(ent.ColorIndex, want, op)
                Case 60 : Return NumberTest(If(ent.Visible, 0, 1), want, op)
                Case 67 : Return NumberTest(If(LayoutName(ent) = "Model", 0, 1), want, op)
                Case 70
                    Dim c = TryCast(ent, Teigha.DatabaseServices.Curve)
                    If c Is Nothing Then Return False
                    Return NumberTest(If(c.Closed, 1, 0), want, op)
                Case 40
                    If TypeOf ent Is Teigha.DatabaseServices.Circle Then Return NumberTest(DirectCast(ent, Teigha.DatabaseServices.Circle).Radius, want, op)
                    If TypeOf ent Is Teigha.DatabaseServices.Arc Then Return NumberTest(DirectCast(ent, Teigha.DatabaseServices.Arc).Radius, want, op)
                    If TypeOf ent Is Teigha.DatabaseServices.DBText Then Return NumberTest(DirectCast(ent, Teigha.DatabaseServices.DBText).Height, want, op)
                    Return False
                Case Else
                    Return False
            End Select
        End Function

        Private Shared Function LayoutName(ent As Teigha.DatabaseServices.Entity) As String
            Dim owner = ent.OwnerId
            If owner.IsNull Then Return ""
            Dim btr = TryCast(owner.Target, Teigha.DatabaseServices.BlockTableRecord)
            If btr Is Nothing OrElse btr.LayoutId.IsNull Then Return ""
            Return DirectCast(btr.LayoutId.Target, Teigha.DatabaseServices.Layout).LayoutName
        End Function

        Private Shared Function TextTest(actual As String, want As Object, op As String) As Boolean
            Dim m = CadHost.Wildcards.Match(actual, CStr(want))
            Select Case op
                Case "!=", "/=", "<>" : Return Not m
                Case "*" : Return True
                Case Else : Return m
            End Select
        End Function

        Private Shared Function NumberTest(actual As Double, want As Object, op As String) As Boolean
            Dim w = Convert.ToDouble(want, Globalization.CultureInfo.InvariantCulture)
            Select Case op
                Case "=" : Return actual = w
                Case "!=", "/=", "<>" : Return actual <> w
                Case "<" : Return actual < w
                Case "<=" : Return actual <= w
                Case ">" : Return actual > w
                Case ">=" : Return actual >= w
                Case "*" : Return True
                Case "&" : Return (CLng(actual) And CLng(w)) <> 0
                Case "&=" : Return (CLng(actual) And CLng(w)) = CLng(w)
                Case Else : Throw New ArgumentException("Unknown filter test " & op)
            End Select
        End Function
    End Class

    Partial Public NotInheritable Class Editor

        Private _previous As Teigha.DatabaseServices.ObjectId() = New Teigha.DatabaseServices.ObjectId() {}

        ''' <summary>Set by the host while a command with the UsePickSet flag runs: its first selection
        ''' prompt takes the pick-first selection.</summary>
        Friend Property PickFirstUsable As Boolean

        ' ---------------- implied (pick-first) selection ----------------

        ''' <summary>The pick-first selection: what was selected at the command prompt (or set by
        ''' SetImpliedSelection); Error when it is empty.</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Dim ids = _implied.Where(Function(id) id.IsValid AndAlso Not id.IsErased).ToArray()
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        ''' <summary>Sets the pick-first selection (the document raises ImpliedSelectionChanged).</summary>
        Public Sub SetImpliedSelection(selectedObjects As Teigha.DatabaseServices.ObjectId())
            SetImplied(If(selectedObjects, New Teigha.DatabaseServices.ObjectId() {}).Distinct().ToArray())
        End Sub

        Private Sub SetImplied(ids As Teigha.DatabaseServices.ObjectId())
            Dim changed = Not ids.SequenceEqual(_implied)
            _implied = ids
            If changed Then Document.OnImpliedSelectionChanged()
        End Sub

        ''' <summary>Host side: a point typed at the command prompt selects the entity under it into the
        ''' pick-first selection (a miss starts a window: the next point is its other corner).</summary>
        Friend Sub PickAtCommandPrompt(line As String)
            Dim p As Teigha.Geometry.Point3d
            If Not TryParsePoint(line, p) Then Return
            Dim found = PointOrWindow(p, Nothing)
            If found Is Nothing Then Return
            Dim added = found.Where(Function(id) Not _implied.Contains(id)).ToArray()
            If added.Length = 0 Then Return
            SetImplied(_implied.Concat(added).ToArray())
            RaiseEvent SelectionAdded(Me, New SelectionAddedEventArgs(New SelectionSet(added), New SelectionSet(_implied)))
        End Sub

        ''' <summary>Host side: ESC at the command prompt clears the pick-first selection.</summary>
        Friend Sub ClearPickFirst()
            If _implied.Length = 0 Then Return
            Dim removed = _implied
            SetImplied(New Teigha.DatabaseServices.ObjectId() {})
            RaiseEvent SelectionRemoved(Me, New SelectionRemovedEventArgs(New SelectionSet(removed), New SelectionSet(_implied)))
        End Sub

        ''' <summary>Host side: a command without the UsePickSet flag starts; the pick-first selection ends.</summary>
        Friend Sub DropPickFirst()
            SetImplied(New Teigha.DatabaseServices.ObjectId() {})
        End Sub

        ' ---------------- point, corner, angle ----------------

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        ''' <summary>A point typed "x,y[,z]" (UCS); Enter answers None when allowed; a keyword answers Keyword.</summary>
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Dim line = Ask(options.PromptText(Nothing), False)
                If line Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, "", Nothing)
                If line.Length = 0 Then
                    If options.AllowNone Then Return New PromptPointResult(PromptStatus.None, "", Nothing)
                    Say("Requires a point.")
                    Continue Do
                End If
                Dim p As Teigha.Geometry.Point3d
                If TryParseUcsPoint(line, p) Then Return New PromptPointResult(PromptStatus.OK, "", p)
                Dim keyword = options.Keywords.Match(line)
                If keyword IsNot Nothing Then Return New PromptPointResult(PromptStatus.Keyword, keyword, Nothing)
                Say("Requires a point" & If(options.Keywords.PromptText().Length > 0, " or option keyword.", "."))
            Loop
        End Function

        Public Function GetCorner(message As String, basePoint As Teigha.Geometry.Point3d) As PromptPointResult
            Return GetCorner(New PromptCornerOptions(message, basePoint))
        End Function

        ''' <summary>The other corner of a rectangle from the base point: a point typed as at GetPoint.</summary>
        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Dim o As New PromptPointOptions(options.Message) With {.AllowNone = options.AllowNone, .UseBasePoint = True, .BasePoint = options.BasePoint}
            Return GetPoint(o)
        End Function

        Public Function GetAngle(message As String) As PromptDoubleResult
            Return GetAngle(New PromptAngleOptions(message))
        End Function

        ''' <summary>An angle: a number of degrees (counter-clockwise from the X axis), or a point (the angle
        ''' from the base point to it; without a base point two points are asked for). Answered in radians.</summary>
        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Do
                Dim line = Ask(options.PromptText(Nothing), False)
                If line Is Nothing Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                If line.Length = 0 Then
                    If options.AllowNone Then Return New PromptDoubleResult(PromptStatus.None, "", 0)
                    Say("Requires an angle or two points.")
                    Continue Do
                End If
                Dim deg As Double
                If TryParseDouble(line, deg) Then Return New PromptDoubleResult(PromptStatus.OK, "", deg * Math.PI / 180)
                Dim p As Teigha.Geometry.Point3d
                If TryParseUcsPoint(line, p) Then
                    Dim b = options.BasePoint
                    If Not options.UseBasePoint Then
                        b = p
                        Dim second = GetPoint(New PromptPointOptions("Second point: "))
                        If second.Status <> PromptStatus.OK Then Return New PromptDoubleResult(PromptStatus.Cancel, "", 0)
                        p = second.Value
                    End If
                    Dim a = Math.Atan2(p.Y - b.Y, p.X - b.X)
                    If a < 0 Then a += 2 * Math.PI
                    Return New PromptDoubleResult(PromptStatus.OK, "", a)
                End If
                Dim keyword = options.Keywords.Match(line)
                If keyword IsNot Nothing Then Return New PromptDoubleResult(PromptStatus.Keyword, keyword, 0)
                Say("Requires an angle or two points.")
            Loop
        End Function

        ' ---------------- entities ----------------

        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function

        ''' <summary>Picks one entity: a typed point picks the entity under it (nearest within the pick
        ''' box), "L" the last one made; a miss or a refused kind asks again; Enter answers None when
        ''' allowed, else Error.</summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim line = Ask(options.PromptText(Nothing), False)
                If line Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, "", Teigha.DatabaseServices.ObjectId.Null)
                If line.Length = 0 Then Return New PromptEntityResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), "", Teigha.DatabaseServices.ObjectId.Null)
                Dim ucs As Teigha.Geometry.Point3d
                Dim id = Teigha.DatabaseServices.ObjectId.Null
                If TryParseUcsPoint(line, ucs) Then
                    id = PickAt(ucs.TransformBy(CurrentUserCoordinateSystem), Nothing)
                ElseIf String.Equals(line, "L", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(line, "LAST", StringComparison.OrdinalIgnoreCase) Then
                    id = LastEntity(Nothing)
                Else
                    Dim keyword = options.Keywords.Match(line)
                    If keyword IsNot Nothing Then Return New PromptEntityResult(PromptStatus.Keyword, keyword, Teigha.DatabaseServices.ObjectId.Null)
                    Say("Requires a point" & If(options.Keywords.PromptText().Length > 0, " or option keyword.", "."))
                    Continue Do
                End If
                If Not id.IsNull Then Return New PromptEntityResult(PromptStatus.OK, "", id, ucs)
                Say("Nothing selected.")
            Loop
        End Function

        Public Function GetNestedEntity(message As String) As PromptNestedEntityResult
            Return GetNestedEntity(New PromptNestedEntityOptions(message))
        End Function

        ''' <summary>Picks an entity inside block references: the entity under the point, and inside a block
        ''' reference the entity of its definition under it (nested references too). An attribute is
        ''' picked as itself.</summary>
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Do
                Dim ucs As Teigha.Geometry.Point3d
                If options.UseNonInteractivePickPoint Then
                    ucs = options.NonInteractivePickPoint
                Else
                    Dim line = Ask(options.PromptText(Nothing), False)
                    If line Is Nothing Then Return New PromptNestedEntityResult(PromptStatus.Cancel, "", Teigha.DatabaseServices.ObjectId.Null, Nothing, Nothing)
                    If line.Length = 0 Then Return New PromptNestedEntityResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), "", Teigha.DatabaseServices.ObjectId.Null, Nothing, Nothing)
                    If Not TryParseUcsPoint(line, ucs) Then
                        Dim keyword = options.Keywords.Match(line)
                        If keyword IsNot Nothing Then Return New PromptNestedEntityResult(PromptStatus.Keyword, keyword, Teigha.DatabaseServices.ObjectId.Null, Nothing, Nothing)
                        Say("Requires a point.")
                        Continue Do
                    End If
                End If
                Dim world = ucs.TransformBy(CurrentUserCoordinateSystem)
                Dim id = PickAt(world, Nothing)
                If id.IsNull Then
                    Say("Nothing selected.")
                    If options.UseNonInteractivePickPoint Then Return New PromptNestedEntityResult(PromptStatus.Error, "", id, ucs, Nothing)
                    Continue Do
                End If
                Dim nested = False
                Dim transform As Teigha.Geometry.Matrix3d = Nothing
                Dim br = TryCast(id.Target, Teigha.DatabaseServices.BlockReference)
                Do While br IsNot Nothing
                    Dim ownTransform = transform.Multiply(br.BlockTransform)
                    ' the pick inside the reference: an attribute of it, else the nearest entity of its definition
                    Dim attr = br._attributes.Where(Function(a) Not a.IsErased).OrderBy(Function(a) DirectCast(a.Target, Teigha.DatabaseServices.Entity).PickDistanceXY(world)).FirstOrDefault()
                    Dim best = Teigha.DatabaseServices.ObjectId.Null
                    Dim bestD = Double.MaxValue
                    For Each sub_ As Teigha.DatabaseServices.ObjectId In DirectCast(br.BlockTableRecord.Target, Teigha.DatabaseServices.BlockTableRecord)
                        Dim ent = TryCast(sub_.Target, Teigha.DatabaseServices.Entity)
                        If ent Is Nothing OrElse TypeOf ent Is Teigha.DatabaseServices.AttributeDefinition Then Continue For
                        Dim copy = DirectCast(ent.Clone(), Teigha.DatabaseServices.Entity)
                        copy.TransformBy(ownTransform)
                        Dim d = copy.PickDistanceXY(world)
                        If d <= bestD Then
                            bestD = d
                            best = sub_
                        End If
                    Next
                    If Not attr.IsNull AndAlso DirectCast(attr.Target, Teigha.DatabaseServices.Entity).PickDistanceXY(world) <= bestD AndAlso Not nested Then
                        id = attr
                        Exit Do
                    End If
                    If best.IsNull Then Exit Do
                    nested = True
                    transform = ownTransform
                    id = best
                    br = TryCast(id.Target, Teigha.DatabaseServices.BlockReference)
                Loop
                Return New PromptNestedEntityResult(PromptStatus.OK, "", id, ucs, transform)
            Loop
        End Function

        ' ---------------- selections ----------------

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>
        ''' Selects objects, as the host does: in a command with the UsePickSet flag the pick-first selection
        ''' is taken without asking (once); else each answer adds to the selection: a point picks the entity
        ''' under it (a miss starts a window whose other corner is the next point: window to the right,
        ''' crossing to the left), "W" / "C" a window / crossing by two corners, "ALL" everything, "L" the
        ''' last entity made, "P" the previous selection; "R" switches to removing, "A" back to adding. Enter
        ''' ends it (Error when nothing is selected), ESC cancels. The filter applies to every way.
        ''' </summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            If options Is Nothing Then options = New PromptSelectionOptions()
            If PickFirstUsable Then
                PickFirstUsable = False
                Dim pre = _implied.Where(Function(id) Usable(id, filter, False)).ToArray()
                If pre.Length > 0 Then
                    SetImplied(New Teigha.DatabaseServices.ObjectId() {})
                    Return Finish(pre)
                End If
            End If
            Dim selected As New List(Of Teigha.DatabaseServices.ObjectId)
            Dim removing = False
            Do
                Dim prompt = If(removing, If(String.IsNullOrEmpty(options.MessageForRemoval), "Remove objects: ", options.MessageForRemoval),
                                          If(String.IsNullOrEmpty(options.MessageForAdding), "Select entities: ", options.MessageForAdding))
                Dim line = Ask(prompt, False)
                If line Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                If line.Length = 0 Then Exit Do
                Dim found As Teigha.DatabaseServices.ObjectId() = Nothing
                Dim p As Teigha.Geometry.Point3d
                Select Case line.ToUpperInvariant()
                    Case "W", "WINDOW", "C", "CROSSING"
                        Dim c1 = GetPoint("First corner: ")
                        If c1.Status <> PromptStatus.OK Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                        Dim c2 = GetCorner("Opposite corner: ", c1.Value)
                        If c2.Status <> PromptStatus.OK Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                        found = InBox(c1.Value.TransformBy(CurrentUserCoordinateSystem), c2.Value.TransformBy(CurrentUserCoordinateSystem), line.ToUpperInvariant().StartsWith("C"), filter)
                    Case "ALL"
                        found = SpaceEntities().Where(Function(id) Usable(id, filter, True)).ToArray()
                    Case "L", "LAST"
                        Dim last = LastEntity(filter)
                        found = If(last.IsNull, New Teigha.DatabaseServices.ObjectId() {}, {last})
                    Case "P", "PREVIOUS"
                        found = _previous.Where(Function(id) Usable(id, filter, True)).ToArray()
                    Case "R", "REMOVE"
                        removing = True
                        Continue Do
                    Case "A", "ADD"
                        removing = False
                        Continue Do
                    Case Else
                        If TryParsePoint(line, p) Then
                            found = PointOrWindow(p, filter)
                            If found Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                        Else
                            Say("*Invalid selection*")
                            Say("Expects a point or Window/Crossing/ALL/Last/Previous/Remove/Add")
                            Continue Do
                        End If
                End Select
                If removing Then
                    Dim removed = found.Where(Function(id) selected.Contains(id)).ToArray()
                    selected.RemoveAll(Function(id) removed.Contains(id))
                    Say(found.Length & " found, " & removed.Length & " removed, " & selected.Count & " total")
                    If removed.Length > 0 Then RaiseEvent SelectionRemoved(Me, New SelectionRemovedEventArgs(New SelectionSet(removed), New SelectionSet(selected)))
                Else
                    Dim added = found.Where(Function(id) Not selected.Contains(id)).Distinct().ToArray()
                    selected.AddRange(added)
                    Dim dup = found.Length - added.Length
                    Say(found.Length & " found" & If(dup > 0, " (" & dup & " duplicate)", "") & ", " & selected.Count & " total")
                    If added.Length > 0 Then RaiseEvent SelectionAdded(Me, New SelectionAddedEventArgs(New SelectionSet(added), New SelectionSet(selected)))
                    If options.SingleOnly AndAlso selected.Count > 0 Then Exit Do
                End If
            Loop
            If selected.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return Finish(selected.ToArray())
        End Function

        Private Function Finish(ids As Teigha.DatabaseServices.ObjectId()) As PromptSelectionResult
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            _previous = ids
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function

        ''' <summary>Every entity of the current space that passes the filter (not on frozen layers).</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Finish(SpaceEntities().Where(Function(id) Usable(id, filter, True)).ToArray())
        End Function

        Public Function SelectWindow(pt1 As Teigha.Geometry.Point3d, pt2 As Teigha.Geometry.Point3d) As PromptSelectionResult
            Return SelectWindow(pt1, pt2, Nothing)
        End Function

        ''' <summary>The entities wholly inside the window (corners in the UCS).</summary>
        Public Function SelectWindow(pt1 As Teigha.Geometry.Point3d, pt2 As Teigha.Geometry.Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return Finish(InBox(pt1.TransformBy(CurrentUserCoordinateSystem), pt2.TransformBy(CurrentUserCoordinateSystem), False, filter))
        End Function

        Public Function SelectCrossingWindow(pt1 As Teigha.Geometry.Point3d, pt2 As Teigha.Geometry.Point3d) As PromptSelectionResult
            Return SelectCrossingWindow(pt1, pt2, Nothing)
        End Function

        ''' <summary>The entities inside or crossing the window (corners in the UCS).</summary>
        Public Function SelectCrossingWindow(pt1 As Teigha.Geometry.Point3d, pt2 As Teigha.Geometry.Point3d, filter As SelectionFilter) As PromptSelectionResult
            Return Finish(InBox(pt1.TransformBy(CurrentUserCoordinateSystem), pt2.TransformBy(CurrentUserCoordinateSystem), True, filter))
        End Function

        ' ---------------- what is under a point, in a window ----------------

        ''' <summary>The entities of the current space (model space, or the layout of CTAB), in the order
        ''' they were made.</summary>
        Private Function SpaceEntities() As List(Of Teigha.DatabaseServices.ObjectId)
            Return CurrentSpace().Cast(Of Teigha.DatabaseServices.ObjectId)().ToList()
        End Function

        ''' <summary>The current space: model space, or the layout of CTAB.</summary>
        Friend Function CurrentSpace() As Teigha.DatabaseServices.BlockTableRecord
            Dim db = Document.Database
            Dim bt = DirectCast(db.BlockTableId.Target, Teigha.DatabaseServices.BlockTable)
            Dim tab = CStr(Document.GetVariable("CTAB"))
            Dim space As Teigha.DatabaseServices.BlockTableRecord = Nothing
            For Each bid As Teigha.DatabaseServices.ObjectId In bt
                Dim btr = DirectCast(bid.Target, Teigha.DatabaseServices.BlockTableRecord)
                If btr.LayoutId.IsNull Then Continue For
                If String.Equals(DirectCast(btr.LayoutId.Target, Teigha.DatabaseServices.Layout).LayoutName, tab, StringComparison.OrdinalIgnoreCase) Then space = btr
            Next
            If space Is Nothing Then space = DirectCast(bt(Teigha.DatabaseServices.BlockTableRecord.ModelSpace).Target, Teigha.DatabaseServices.BlockTableRecord)
            Return space
        End Function

        ''' <summary>True for a live entity of the space that passes the filter, is visible and not on a
        ''' frozen layer (nor on a layer that is off, unless offToo).</summary>
        Private Function Usable(id As Teigha.DatabaseServices.ObjectId, filter As SelectionFilter, offToo As Boolean) As Boolean
            If id.IsNull OrElse Not id.IsValid OrElse id.IsErased Then Return False
            Dim ent = TryCast(id.Target, Teigha.DatabaseServices.Entity)
            If ent Is Nothing OrElse Not ent.Visible Then Return False
            Dim layerId = ent.LayerId
            If Not layerId.IsNull Then
                Dim layer = DirectCast(layerId.Target, Teigha.DatabaseServices.LayerTableRecord)
                If layer.IsFrozen OrElse (layer.IsOff AndAlso Not offToo) Then Return False
            End If
            Return filter Is Nothing OrElse filter.Matches(ent)
        End Function

        ''' <summary>The size of the pick box in drawing units (PICKBOX pixels of the current view).</summary>
        Friend ReadOnly Property PickBoxSize As Double
            Get
                Return CDbl(Bricscad.ApplicationServices.Application.GetApplicationVariable("PICKBOX")) * UnitsPerPixel
            End Get
        End Property

        ''' <summary>The entity under the point: the nearest one within the pick box (the one made last on a
        ''' tie); Null when there is none.</summary>
        Friend Function PickAt(world As Teigha.Geometry.Point3d, filter As SelectionFilter) As Teigha.DatabaseServices.ObjectId
            Dim box = PickBoxSize
            Dim best = Teigha.DatabaseServices.ObjectId.Null
            Dim bestD = Double.MaxValue
            For Each id In SpaceEntities()
                If Not Usable(id, filter, False) Then Continue For
                Dim d As Double
                Try
                    d = DirectCast(id.Target, Teigha.DatabaseServices.Entity).PickDistanceXY(world)
                Catch ex As Teigha.Runtime.Exception
                    Continue For
                End Try
                If d <= box AndAlso d <= bestD Then
                    bestD = d
                    best = id
                End If
            Next
            Return best
        End Function

        ''' <summary>The entity at the point, or (on a miss) the entities of a window whose other corner is
        ''' asked for; Nothing when that prompt is cancelled.</summary>
        Private Function PointOrWindow(p As Teigha.Geometry.Point3d, filter As SelectionFilter) As Teigha.DatabaseServices.ObjectId()
            Dim id = PickAt(p, filter)
            If Not id.IsNull Then Return {id}
            Dim c2 = GetCorner("Specify opposite corner: ", p)
            If c2.Status <> PromptStatus.OK Then Return Nothing
            Dim q = c2.Value.TransformBy(CurrentUserCoordinateSystem)
            Return InBox(p, q, q.X < p.X, filter)
        End Function

        Private Function InBox(a As Teigha.Geometry.Point3d, b As Teigha.Geometry.Point3d, crossing As Boolean, filter As SelectionFilter) As Teigha.DatabaseServices.ObjectId()
            Dim x0 = Math.Min(a.X, b.X), x1 = Math.Max(a.X, b.X), y0 = Math.Min(a.Y, b.Y), y1 = Math.Max(a.Y, b.Y)
            Return SpaceEntities().Where(Function(id)
                                             If Not Usable(id, filter, False) Then Return False
                                             Dim ent = DirectCast(id.Target, Teigha.DatabaseServices.Entity)
                                             Try
                                                 Return If(crossing, ent.CrossesWindowXY(x0, y0, x1, y1), ent.InsideWindowXY(x0, y0, x1, y1))
                                             Catch ex As Teigha.Runtime.Exception
                                                 Return False
                                             End Try
                                         End Function).ToArray()
        End Function

        ''' <summary>The entity of the space made last that is visible (and passes the filter).</summary>
        Private Function LastEntity(filter As SelectionFilter) As Teigha.DatabaseServices.ObjectId
            Dim ids = SpaceEntities()
            For i = ids.Count - 1 To 0 Step -1
                If Usable(ids(i), filter, False) Then Return ids(i)
            Next
            Return Teigha.DatabaseServices.ObjectId.Null
        End Function

        ''' <summary>The boundary around the seed point (world), as BPOLY finds it: from the curves of the
        ''' current space that are visible in the current view (see CadHost.BoundarySet). New closed
        ''' polylines, not in the drawing: the outer boundary, then (detectIslands) the islands in it;
        ''' empty when no closed boundary holds the point.</summary>
        Public Function TraceBoundary(seedPoint As Teigha.Geometry.Point3d, detectIslands As Boolean) As Teigha.DatabaseServices.DBObjectCollection
            Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetApplicationVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
            Dim inView = InBox(PointToWorld(New System.Drawing.Point(0, 0)), PointToWorld(New System.Drawing.Point(CInt(screen.X), CInt(screen.Y))), True, Nothing)
            Dim curves = inView.Select(Function(id) TryCast(id.Target, Teigha.DatabaseServices.Curve)).Where(Function(c) c IsNot Nothing)
            Return New CadHost.BoundarySet(curves).Trace(seedPoint, detectIslands)
        End Function

        ' ---------------- the view ----------------

        ''' <summary>Drawing units per screen pixel of the current view (VIEWSIZE over the height of SCREENSIZE).</summary>
        Friend ReadOnly Property UnitsPerPixel As Double
            Get
                Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetApplicationVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
                Return CDbl(Document.GetVariable("VIEWSIZE")) / screen.Y
            End Get
        End Property

        ''' <summary>The screen pixel of a drawing point in the current view: the drawing window fills the
        ''' screen from its top left corner (SCREENSIZE pixels), its centre shows VIEWCTR, its height VIEWSIZE
        ''' drawing units; y grows downwards. PointToWorld is the way back.</summary>
        Public Function PointToScreen(pt As Teigha.Geometry.Point3d, viewportNumber As Integer) As System.Drawing.Point
            Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetApplicationVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
            Dim ctr = DirectCast(Document.GetVariable("VIEWCTR"), Teigha.Geometry.Point3d)
            Dim u = UnitsPerPixel
            Return New System.Drawing.Point(CInt(Math.Round(screen.X / 2 + (pt.X - ctr.X) / u)), CInt(Math.Round(screen.Y / 2 - (pt.Y - ctr.Y) / u)))
        End Function

        ''' <summary>The drawing point (on the XY plane) under a screen pixel of the current view; see PointToScreen.</summary>
        Public Function PointToWorld(pt As System.Drawing.Point) As Teigha.Geometry.Point3d
            Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetApplicationVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
            Dim ctr = DirectCast(Document.GetVariable("VIEWCTR"), Teigha.Geometry.Point3d)
            Dim u = UnitsPerPixel
            Return New Teigha.Geometry.Point3d(ctr.X + (pt.X - screen.X / 2) * u, ctr.Y - (pt.Y - screen.Y / 2) * u, 0)
        End Function

        ''' <summary>Host side: pans the view so that it shows the point (centred), when it lies outside.</summary>
        Friend Sub ShowPoint(world As Teigha.Geometry.Point3d)
            Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetApplicationVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
            Dim px = PointToScreen(world, 0)
            If px.X < 1 OrElse px.Y < 1 OrElse px.X >= screen.X OrElse px.Y >= screen.Y Then
                Document.SetViewInternal(New Teigha.Geometry.Point3d(world.X, world.Y, 0), CDbl(Document.GetVariable("VIEWSIZE")))
            End If
        End Sub
    End Class

End Namespace

Namespace OOCKernel

    ''' <summary>
    ''' The kernel's topology: cutting, splitting, joining and dissolving objects, islands and
    ''' overlaps, clipping, vertices, and the outlines, centre lines, strips and positions the
    ''' display representations are drawn from.
    ''' </summary>
    ''' <remarks>
    ''' Polygon work runs on the objects' outlines (arcs segmented by the kernel's settings) with
    ''' NetTopologySuite (OOCTopoCalc); a polygon's islands are objects of their own (ChildObjects),
    ''' so a polygon stands for its outline. An edit changes objects in place (IsChanged), makes new
    ''' ones (negative ExternalID, IsNew, attributes copied from the object they come from) and
    ''' removes others; it ends in TopoFinish: parents (islands, annotations) looked up again, then
    ''' the delete and draw callbacks, so the drawing follows.
    ''' </remarks>
    Partial Public Class Application

#Region "Topology helpers"

        ''' <summary>The tolerance of the topology (GeomTolerance, at least 1e-6).</summary>
        Private ReadOnly Property TopoTol As Double
            Get
                Return Math.Max(GeomTolerance, 0.000001)
            End Get
        End Property

        ''' <summary>Pieces with less area are slivers of the computation.</summary>
        Private ReadOnly Property TopoMinArea As Double
            Get
                Return TopoTol * TopoTol
            End Get
        End Property

        ''' <summary>The polygon of the object's outline (Nothing without area).</summary>
        Private Function TopoPolygon(ByVal Obj As OOCGeom.OOCGeomBase) As NetTopologySuite.Geometries.Geometry
            Return OOCTopoCalc.PolygonOf(Ring(Obj))
        End Function

        ''' <summary>The object's geometry: its polygon for a polygon theme, else its line (or point).</summary>
        Private Function TopoGeometry(ByVal Obj As OOCGeom.OOCGeomBase) As NetTopologySuite.Geometries.Geometry
            If Obj.Theme.Type = cOOCTheme.OOCThemeType.Polygon Then Return TopoPolygon(Obj)
            Dim Path As List(Of Double()) = Ring(Obj)
            If Path.Count = 1 Then Return OOCTopoCalc.Factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(Path(0)(0), Path(0)(1)))
            Return OOCTopoCalc.LineOf(Path)
        End Function

        ''' <summary>The objects of the theme given by their external IDs (unknown ones left out, each once).</summary>
        Private Function TopoObjects(ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray) As List(Of OOCGeom.OOCGeomBase)
            Dim Result As New List(Of OOCGeom.OOCGeomBase)
            If ExternalIDs Is Nothing Then Return Result
            For Each ID As Object In ExternalIDs
                Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, CLng(ID))
                If Obj IsNot Nothing AndAlso Not Result.Contains(Obj) Then Result.Add(Obj)
            Next
            Return Result
        End Function

        ''' <summary>Gives the object new vertices and marks it to be drawn.</summary>
        Private Sub TopoSetVertizes(ByVal Obj As OOCGeom.OOCGeomBase, ByVal Vertizes As TORTERIOArray, ByVal Changes As OOCKernelChanges)
            Obj.Vertizes = Vertizes
            Obj.IsChanged = True
            Obj.IsNew = Obj.ExternalID < 0
            Changes.AddDraw(Obj)
        End Sub

        ''' <summary>A new object of the theme of From with a copy of its attributes, to be drawn as new.</summary>
        Private Function TopoAddPiece(ByVal From As OOCGeom.OOCGeomBase, ByVal Vertizes As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal Changes As OOCKernelChanges) As OOCGeom.OOCGeomBase
            Dim Obj As OOCGeom.OOCGeomBase = NewGeomObject(From.Theme)
            Obj.ExternalID = -1
            Obj.Vertizes = Vertizes
            Obj.Attributes = CopyAttributes(If(Attributes, From.Attributes))
            Obj.IsNew = True
            Obj.IsChanged = True
            ObjAdd(Obj)
            Changes.AddDraw(Obj)
            Return Obj
        End Function

        ''' <summary>
        ''' Takes the object out of the kernel and has the drawing erase it (its annotations too,
        ''' with RemoveAnnotations; else they look for their object again).
        ''' </summary>
        Private Sub TopoRemove(ByVal Obj As OOCGeom.OOCGeomBase, ByVal RemoveAnnotations As Boolean, ByVal Changes As OOCKernelChanges, ByVal Touched As List(Of OOCGeom.OOCGeomBase))
            Touched.AddRange(Obj.ChildObjects.Cast(Of OOCGeom.OOCGeomBase))
            Touched.Remove(Obj)
            ObjRemove(Obj, RemoveAnnotations, Changes)
            Changes.AddDelete(Obj)
        End Sub

        ''' <summary>
        ''' Ends an edit: the touched objects, their islands and annotations look for their parents
        ''' again, then the drawing is told what was removed and what to draw.
        ''' </summary>
        Private Sub TopoFinish(ByVal MsgID As OOCKernelMessage, ByVal Touched As List(Of OOCGeom.OOCGeomBase), ByVal Changes As OOCKernelChanges)
            Dim Todo As New List(Of OOCGeom.OOCGeomBase)
            For Each Obj As OOCGeom.OOCGeomBase In Touched
                If Not ObjContains(Obj) Then Continue For
                Todo.Add(Obj)
                Todo.AddRange(Obj.ChildObjects.Cast(Of OOCGeom.OOCGeomBase))
                Todo.AddRange(Obj.LabelObjects.Cast(Of OOCGeom.OOCGeomBase))
            Next
            CalcParentsOrKeep(Todo, Changes)
            RaiseDebugDraw(MsgID, Changes)
            RaiseChanges(MsgID, Changes)
        End Sub

        ''' <summary>A warning of the kernel in the message log.</summary>
        Private Shared Sub TopoMessage(ByVal Text As String)
            Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kernel: " & Text, Nothing, Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
        End Sub

        ''' <summary>
        ''' True when the polygons A and B (polygons of objects) are neighbours: they share a
        ''' stretch of outline and do not overlap.
        ''' </summary>
        Private Function TopoTouches(ByVal A As NetTopologySuite.Geometries.Geometry, ByVal B As NetTopologySuite.Geometries.Geometry) As Boolean
            If A Is Nothing OrElse B Is Nothing Then Return False
            Dim EnvA As NetTopologySuite.Geometries.Envelope = A.EnvelopeInternal.Copy()
            EnvA.ExpandBy(TopoTol)
            If Not EnvA.Intersects(B.EnvelopeInternal) Then Return False
            If A.Intersection(B).Area > Math.Max(TopoMinArea, TopoTol * Math.Min(A.Length, B.Length)) Then Return False
            Return B.Boundary.Intersection(A.Buffer(TopoTol)).Length > 2 * TopoTol
        End Function

        ''' <summary>The attribute values of the names (all attributes: Names Nothing) as one text, for comparing.</summary>
        Private Shared Function AttributesKey(ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal Names As String()) As String
            Dim Parts As New List(Of String)
            If Names Is Nothing Then
                For Each Att As TORTERIOAttribute In Attributes
                    Parts.Add(Att.Key & "=" & CStr(If(Att.Value, "")))
                Next
                Parts.Sort(StringComparer.Ordinal)
            Else
                For Each Name As String In Names
                    Dim Key As String = New TORTERIOAttribute(Name, Nothing).Key
                    Parts.Add(Key & "=" & If(Attributes.Contains(Key), CStr(If(CType(Attributes(Key), TORTERIOAttribute).Value, "")), ""))
                Next
            End If
            Return String.Join(ChrW(1), Parts)
        End Function

        ''' <summary>True when the attributes match one of the filter collections of FilterArr.</summary>
        Private Shared Function AttributesMatchAny(ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal FilterArr As TORTERIOArray) As Boolean
            If FilterArr Is Nothing Then Return False
            Return FilterArr.Cast(Of Object).Any(Function(F) TypeOf F Is Microsoft.VisualBasic.Collection AndAlso AttributesMatch(Attributes, CType(F, Microsoft.VisualBasic.Collection)))
        End Function

        ''' <summary>The external IDs of a ";"-separated list of decimal IDs.</summary>
        Private Shared Function IDList(ByVal ExternalIDs As String) As HashSet(Of Long)
            Dim Result As New HashSet(Of Long)
            If ExternalIDs Is Nothing Then Return Result
            For Each Part As String In ExternalIDs.Split(";"c)
                Dim ID As Long
                If Long.TryParse(Part.Trim, ID) Then Result.Add(ID)
            Next
            Return Result
        End Function

        ''' <summary>The vertices reversed; each arc keeps its shape (bulges moved to the other end of their segment, sign turned).</summary>
        Private Shared Function ReversedVertizes(ByVal Vertizes As TORTERIOArray) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim N As Integer = Vertizes.Count
            For k As Integer = 0 To N - 1
                Dim P As OOCGeom.OOCGeomBaseXYZR = CType(Vertizes(N - 1 - k), OOCGeom.OOCGeomBaseXYZR).Clone()
                P.Buldge = If(k < N - 1, -CType(Vertizes(N - 2 - k), OOCGeom.OOCGeomBaseXYZR).Buldge, 0.0)
                Result.Add(P)
            Next
            Return Result
        End Function

        ''' <summary>The segmented path of a vertex list (Nothing: empty).</summary>
        Private Function TopoPath(ByVal Vertizes As TORTERIOArray) As List(Of Double())
            Return OOCGeomCalc.Segmented(Vertizes, MaxBulgeDist, MinCircleSegments)
        End Function

        ''' <summary>The points {x, y} of a path as open kernel vertices.</summary>
        Private Shared Function PathVertizes(ByVal Path As List(Of Double())) As TORTERIOArray
            Dim Result As New TORTERIOArray
            For Each P As Double() In Path
                Result.Add(New OOCGeom.OOCGeomBaseXYZR(P(0), P(1), 0))
            Next
            Return Result
        End Function

#End Region

#Region "Cut and split"

        ''' <summary>
        ''' Cuts each polygon along the cut line: the largest piece stays the object, the others
        ''' become new objects with its attributes. A polygon the line does not cut through stays
        ''' as it is (message). Returns the number of new objects.
        ''' </summary>
        Private Function TopoPolyCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray, ByVal CutLine As TORTERIOArray) As Integer
            Dim Cutter As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.LineOf(TopoPath(CutLine))
            If Cutter Is Nothing Then Return 0
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            Dim Count As Integer = 0
            For Each Obj As OOCGeom.OOCGeomBase In TopoObjects(ThemeID, ObjColl)
                If Obj.Theme.Type <> cOOCTheme.OOCThemeType.Polygon Then Continue For
                Count += TopoCutOne(Obj, Cutter, Nothing, Changes, Touched)
            Next
            TopoFinish(MsgID, Touched, Changes)
            Return Count
        End Function

        ''' <summary>
        ''' Cuts one polygon along the cutter (see TopoPolyCut); pieces inside Inside get the
        ''' attributes InsideAttributes (when given). Returns the number of new objects.
        ''' </summary>
        Private Function TopoCutOne(ByVal Obj As OOCGeom.OOCGeomBase, ByVal Cutter As NetTopologySuite.Geometries.Geometry, ByVal Inside As Tuple(Of NetTopologySuite.Geometries.Geometry, Microsoft.VisualBasic.Collection), ByVal Changes As OOCKernelChanges, ByVal Touched As List(Of OOCGeom.OOCGeomBase)) As Integer
            Dim Poly As NetTopologySuite.Geometries.Geometry = TopoPolygon(Obj)
            If Poly Is Nothing Then Return 0
            Dim Pieces As List(Of NetTopologySuite.Geometries.Polygon) = OOCTopoCalc.SplitPolygon(Poly, Cutter, TopoMinArea)
            If Pieces.Count < 2 Then
                TopoMessage("Schnittlinie teilt die Fläche nicht (Handle: '" & Hex(Obj.ExternalID) & "')")
                Return 0
            End If
            Touched.Add(Obj)
            For i As Integer = 0 To Pieces.Count - 1
                Dim Atts As Microsoft.VisualBasic.Collection = Nothing
                If Inside IsNot Nothing AndAlso Inside.Item2 IsNot Nothing AndAlso Inside.Item1.Contains(Pieces(i).InteriorPoint) Then Atts = Inside.Item2
                Dim Vertizes As TORTERIOArray = OOCTopoCalc.ShellVertizes(Pieces(i), TopoTol)
                If i = 0 Then
                    TopoSetVertizes(Obj, Vertizes, Changes)
                    If Atts IsNot Nothing Then SetAttributes(Obj, Atts)
                Else
                    Touched.Add(TopoAddPiece(Obj, Vertizes, Atts, Changes))
                End If
            Next
            Return Pieces.Count - 1
        End Function

        ''' <summary>
        ''' Splits the theme's polygons along the outlines (vertex lists): every polygon an outline
        ''' cuts through is cut along it; with AttributesArr (a collection per outline, or Nothing)
        ''' the pieces inside an outline get its attributes.
        ''' </summary>
        Private Sub TopoSplitPolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray)
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing Then Throw New ArgumentException("Kernel: Thema " & ThemeID & " unbekannt")
            If PolyArr Is Nothing Then Return
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            For i As Integer = 0 To PolyArr.Count - 1
                Dim Path As List(Of Double()) = TopoPath(TryCast(PolyArr(i), TORTERIOArray))
                Dim Cutter As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.LineOf(Path)
                If Cutter Is Nothing Then Continue For
                Dim Atts As Microsoft.VisualBasic.Collection = Nothing
                If AttributesArr IsNot Nothing AndAlso i < AttributesArr.Count Then Atts = TryCast(AttributesArr(i), Microsoft.VisualBasic.Collection)
                Dim Inside As Tuple(Of NetTopologySuite.Geometries.Geometry, Microsoft.VisualBasic.Collection) = Nothing
                If Atts IsNot Nothing Then Inside = Tuple.Create(OOCTopoCalc.PolygonOf(Path), Atts)
                For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects.Cast(Of OOCGeom.OOCGeomBase).ToList()
                    Dim Poly As NetTopologySuite.Geometries.Geometry = TopoPolygon(Obj)
                    If Poly Is Nothing OrElse Not Poly.Intersects(Cutter) Then Continue For
                    If OOCTopoCalc.SplitPolygon(Poly, Cutter, TopoMinArea).Count < 2 Then Continue For
                    TopoCutOne(Obj, Cutter, Inside, Changes, Touched)
                Next
            Next
            TopoFinish(MsgID, Touched, Changes)
        End Sub

        ''' <summary>
        ''' Cuts the line: at one point (Pnt1 and Pnt2 the same) into two lines, or between the two
        ''' points (the part between them taken out); a closed line is opened there. The first
        ''' piece stays the object, the second becomes a new one. Returns the number of new objects,
        ''' -1 when nothing is cut (message).
        ''' </summary>
        Private Function TopoArcCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeom.OOCGeomBaseXYZR) As Integer
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            If Obj Is Nothing OrElse Obj.Theme.Type <> cOOCTheme.OOCThemeType.Line OrElse Pnt1 Is Nothing OrElse Pnt2 Is Nothing Then Return -1
            Dim Path As List(Of Double()) = Ring(Obj)
            Dim Station As Double() = OOCTopoCalc.Stations(Path)
            Dim Length As Double = Station(Path.Count - 1)
            Dim D1 As Double = OOCTopoCalc.ProjectOnPath(Path, Station, Pnt1.X, Pnt1.Y)
            Dim D2 As Double = OOCTopoCalc.ProjectOnPath(Path, Station, Pnt2.X, Pnt2.Y)
            If D1 > D2 Then
                Dim D As Double = D1 : D1 = D2 : D2 = D
            End If
            Dim Closed As Boolean = Path.Count > 2 AndAlso Math.Abs(Path(0)(0) - Path(Path.Count - 1)(0)) <= TopoTol AndAlso Math.Abs(Path(0)(1) - Path(Path.Count - 1)(1)) <= TopoTol
            Dim Pieces As New List(Of List(Of Double()))
            If Closed Then
                ' The ring twice around: opened at D1, or the part from D2 round to D1 kept.
                Dim Around As New List(Of Double())(Path)
                Around.AddRange(Path.Skip(1))
                Pieces.Add(OOCTopoCalc.SubPath(Around, OOCTopoCalc.Stations(Around), If(D2 - D1 <= TopoTol, D1, D2), D1 + Length))
            Else
                If D1 > TopoTol Then Pieces.Add(OOCTopoCalc.SubPath(Path, Station, 0, D1))
                If D2 < Length - TopoTol Then Pieces.Add(OOCTopoCalc.SubPath(Path, Station, D2, Length))
                If Pieces.Count = 0 OrElse (Pieces.Count = 1 AndAlso D2 - D1 <= TopoTol) Then
                    TopoMessage("Teilungspunkt liegt am Linienende, Linie nicht geteilt (Handle: '" & Hex(Obj.ExternalID) & "')")
                    Return -1
                End If
            End If
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase) From {Obj}
            TopoSetVertizes(Obj, PathVertizes(Pieces(0)), Changes)
            For i As Integer = 1 To Pieces.Count - 1
                Touched.Add(TopoAddPiece(Obj, PathVertizes(Pieces(i)), Nothing, Changes))
            Next
            TopoFinish(MsgID, Touched, Changes)
            Return Pieces.Count - 1
        End Function

        ''' <summary>Splits the theme's lines where the given lines (vertex lists) cross them; the first piece of each stays the object.</summary>
        Private Sub TopoSplitArcs(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray)
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing Then Throw New ArgumentException("Kernel: Thema " & ThemeID & " unbekannt")
            Dim Cutters As New List(Of NetTopologySuite.Geometries.Geometry)
            If PolyArr IsNot Nothing Then
                For Each Item As Object In PolyArr
                    Cutters.Add(OOCTopoCalc.LineOf(TopoPath(TryCast(Item, TORTERIOArray))))
                Next
            End If
            Dim Cutter As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Cutters)
            If Cutter Is Nothing Then Return
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects.Cast(Of OOCGeom.OOCGeomBase).ToList()
                Dim Path As List(Of Double()) = Ring(Obj)
                Dim Line As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.LineOf(Path)
                If Line Is Nothing OrElse Not Line.Intersects(Cutter) Then Continue For
                Dim Station As Double() = OOCTopoCalc.Stations(Path)
                Dim Length As Double = Station(Path.Count - 1)
                Dim Cuts As New SortedSet(Of Double) From {0.0, Length}
                For Each C As NetTopologySuite.Geometries.Coordinate In Line.Intersection(Cutter).Coordinates
                    Cuts.Add(OOCTopoCalc.ProjectOnPath(Path, Station, C.X, C.Y))
                Next
                Dim At As List(Of Double) = Cuts.ToList()
                Dim Pieces As New List(Of List(Of Double()))
                For i As Integer = 0 To At.Count - 2
                    If At(i + 1) - At(i) > TopoTol Then Pieces.Add(OOCTopoCalc.SubPath(Path, Station, At(i), At(i + 1)))
                Next
                If Pieces.Count < 2 Then Continue For
                Touched.Add(Obj)
                TopoSetVertizes(Obj, PathVertizes(Pieces(0)), Changes)
                For i As Integer = 1 To Pieces.Count - 1
                    Touched.Add(TopoAddPiece(Obj, PathVertizes(Pieces(i)), Nothing, Changes))
                Next
            Next
            TopoFinish(MsgID, Touched, Changes)
        End Sub

        ''' <summary>
        ''' Clips all objects (of the kinds asked for) to the boundaries (vertex lists): KeepInside
        ''' keeps what lies inside them, else what lies outside. Objects with nothing left are
        ''' removed (with their annotations); a piece more becomes a new object.
        ''' </summary>
        Private Sub TopoClipObjectsAll(ByVal ClipBoundaries As TORTERIOArray, ByVal KeepInside As Boolean, ByVal ClipPolys As Boolean, ByVal ClipArcs As Boolean, ByVal ClipPoints As Boolean)
            Dim Areas As New List(Of NetTopologySuite.Geometries.Geometry)
            If ClipBoundaries IsNot Nothing Then
                For Each Item As Object In ClipBoundaries
                    Areas.Add(OOCTopoCalc.PolygonOf(TopoPath(TryCast(Item, TORTERIOArray))))
                Next
            End If
            Dim Clip As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Areas)
            If Clip Is Nothing Then Return
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            For Each Theme As cOOCTheme In pThemes
                Dim Wanted As Boolean = (Theme.Type = cOOCTheme.OOCThemeType.Polygon AndAlso ClipPolys) OrElse (Theme.Type = cOOCTheme.OOCThemeType.Line AndAlso ClipArcs) OrElse (Theme.Type = cOOCTheme.OOCThemeType.Node AndAlso ClipPoints)
                If Not Wanted Then Continue For
                For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects.Cast(Of OOCGeom.OOCGeomBase).ToList()
                    Dim G As NetTopologySuite.Geometries.Geometry = TopoGeometry(Obj)
                    If G Is Nothing Then Continue For
                    Dim Rest As NetTopologySuite.Geometries.Geometry = If(KeepInside, G.Intersection(Clip), G.Difference(Clip))
                    Dim Pieces As New List(Of TORTERIOArray)
                    Select Case Theme.Type
                        Case cOOCTheme.OOCThemeType.Polygon
                            If Math.Abs(Rest.Area - G.Area) <= TopoMinArea Then Continue For
                            For Each P As NetTopologySuite.Geometries.Polygon In OOCTopoCalc.PolygonsOf(Rest, TopoMinArea)
                                Pieces.Add(OOCTopoCalc.ShellVertizes(P, TopoTol))
                            Next
                        Case cOOCTheme.OOCThemeType.Line
                            If Math.Abs(Rest.Length - G.Length) <= TopoTol Then Continue For
                            For Each L As NetTopologySuite.Geometries.LineString In OOCTopoCalc.LinesOf(Rest, TopoTol)
                                Pieces.Add(PathVertizes(L.Coordinates.Select(Function(C) New Double() {C.X, C.Y}).ToList()))
                            Next
                        Case Else
                            If Not Rest.IsEmpty Then Continue For
                    End Select
                    If Pieces.Count = 0 Then
                        TopoRemove(Obj, True, Changes, Touched)
                        Continue For
                    End If
                    Touched.Add(Obj)
                    TopoSetVertizes(Obj, Pieces(0), Changes)
                    For i As Integer = 1 To Pieces.Count - 1
                        Touched.Add(TopoAddPiece(Obj, Pieces(i), Nothing, Changes))
                    Next
                Next
            Next
            TopoFinish(New OOCKernelMessage, Touched, Changes)
        End Sub

        ''' <summary>
        ''' Makes polygons of the target theme from the objects of the temporary theme whose
        ''' attributes match one of AttributesArr (all when it holds none): their outlines (lines
        ''' or polygons) are noded and every face they enclose becomes a new object with the
        ''' attributes Attributes. The temporary objects stay.
        ''' </summary>
        Private Sub TopoTmpThemeSplit(ByVal TempThemeID As Integer, ByVal AttributesArr As TORTERIOArray, ByVal TargetThemeID As Integer, ByVal Attributes As Microsoft.VisualBasic.Collection)
            Dim TempTheme As cOOCTheme = ThemeByID(TempThemeID)
            Dim Target As cOOCTheme = ThemeByID(TargetThemeID)
            If TempTheme Is Nothing OrElse Target Is Nothing OrElse Target.Type <> cOOCTheme.OOCThemeType.Polygon Then Return
            Dim Filters As Boolean = AttributesArr IsNot Nothing AndAlso AttributesArr.Cast(Of Object).Any(Function(F) TypeOf F Is Microsoft.VisualBasic.Collection)
            Dim Lines As New List(Of NetTopologySuite.Geometries.Geometry)
            For Each Obj As OOCGeom.OOCGeomBase In TempTheme.GeomObjects
                If Filters AndAlso Not AttributesMatchAny(Obj.Attributes, AttributesArr) Then Continue For
                Lines.Add(OOCTopoCalc.LineOf(Ring(Obj)))
            Next
            Dim Linework As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Lines)
            If Linework Is Nothing Then Return
            Dim Polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
            Polygonizer.Add(Linework)
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            For Each Face As NetTopologySuite.Geometries.Geometry In Polygonizer.GetPolygons()
                If Face.Area <= TopoMinArea Then Continue For
                Dim Obj As OOCGeom.OOCGeomBase = NewGeomObject(Target)
                Obj.ExternalID = -1
                Obj.Vertizes = OOCTopoCalc.ShellVertizes(CType(Face, NetTopologySuite.Geometries.Polygon), TopoTol)
                Obj.Attributes = CopyAttributes(Attributes)
                Obj.IsNew = True
                Obj.IsChanged = True
                ObjAdd(Obj)
                Changes.AddDraw(Obj)
                Touched.Add(Obj)
            Next
            TopoFinish(New OOCKernelMessage, Touched, Changes)
        End Sub

#End Region

#Region "Join and dissolve"

        ''' <summary>
        ''' Joins the polygons into the first one (which keeps its attributes); the others are
        ''' removed. Polygons that do not touch the first (or each other) are not joined: message,
        ''' -1. 0 when joined.
        ''' </summary>
        Private Function TopoPolyConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray) As Integer
            Dim Objs As List(Of OOCGeom.OOCGeomBase) = TopoObjects(ThemeID, ObjColl).Where(Function(O) O.Theme.Type = cOOCTheme.OOCThemeType.Polygon).ToList()
            If Objs.Count < 2 Then Return -1
            Dim Union As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Objs.Select(Function(O) TopoPolygon(O)))
            Dim Parts As List(Of NetTopologySuite.Geometries.Polygon) = OOCTopoCalc.PolygonsOf(Union, TopoMinArea)
            If Parts.Count <> 1 Then
                TopoMessage("Flächen berühren sich nicht, keine Vereinigung (Handles: '" & String.Join("', '", Objs.Select(Function(O) Hex(O.ExternalID))) & "')")
                Return -1
            End If
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase) From {Objs(0)}
            For Each Obj As OOCGeom.OOCGeomBase In Objs.Skip(1)
                TopoRemove(Obj, False, Changes, Touched)
            Next
            TopoSetVertizes(Objs(0), OOCTopoCalc.ShellVertizes(Parts(0), TopoTol), Changes)
            TopoFinish(MsgID, Touched, Changes)
            Return 0
        End Function

        ''' <summary>
        ''' Joins the lines one after the other to the first (which keeps its attributes and
        ''' direction) where their ends meet within the tolerance; the others are removed. -1 when
        ''' one does not meet the line joined so far (nothing is changed), 0 when joined.
        ''' </summary>
        Private Function TopoArcConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Tolerance As Double) As Integer
            Dim Objs As List(Of OOCGeom.OOCGeomBase) = TopoObjects(ThemeID, ExternalIDs)
            If Objs.Count < 2 OrElse Objs.Any(Function(O) O.Theme.Type <> cOOCTheme.OOCThemeType.Line OrElse O.Vertizes.Count < 2) Then Return -1
            Dim Tol As Double = Math.Max(Tolerance, TopoTol)
            Dim Near As Func(Of Object, Object, Boolean) = Function(A, B) Math.Sqrt((CType(A, OOCGeom.OOCGeomBaseXYZR).X - CType(B, OOCGeom.OOCGeomBaseXYZR).X) ^ 2 + (CType(A, OOCGeom.OOCGeomBaseXYZR).Y - CType(B, OOCGeom.OOCGeomBaseXYZR).Y) ^ 2) <= Tol
            Dim Joined As TORTERIOArray = CopyVertizes(Objs(0).Vertizes)
            For Each Obj As OOCGeom.OOCGeomBase In Objs.Skip(1)
                If Near(Joined(0), Joined(Joined.Count - 1)) Then Return -1
                Dim Other As TORTERIOArray = CopyVertizes(Obj.Vertizes)
                If Near(Other(0), Other(Other.Count - 1)) Then Return -1
                If Near(Joined(Joined.Count - 1), Other(Other.Count - 1)) OrElse Near(Joined(0), Other(0)) Then Other = ReversedVertizes(Other)
                If Near(Joined(Joined.Count - 1), Other(0)) Then
                    CType(Joined(Joined.Count - 1), OOCGeom.OOCGeomBaseXYZR).Buldge = CType(Other(0), OOCGeom.OOCGeomBaseXYZR).Buldge
                    Joined.AddRange(Other.GetRange(1, Other.Count - 1))
                ElseIf Near(Joined(0), Other(Other.Count - 1)) Then
                    Other.RemoveAt(Other.Count - 1)
                    Joined.InsertRange(0, Other)
                Else
                    Return -1
                End If
            Next
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase) From {Objs(0)}
            For Each Obj As OOCGeom.OOCGeomBase In Objs.Skip(1)
                TopoRemove(Obj, False, Changes, Touched)
            Next
            TopoSetVertizes(Objs(0), Joined, Changes)
            TopoFinish(MsgID, Touched, Changes)
            Return 0
        End Function

        ''' <summary>
        ''' Dissolves the theme's neighbouring polygons whose attributes are equal (all of them, or
        ''' those of MatchAttNames): each group of neighbours becomes its largest member with the
        ''' group's outline, the others are removed. Polygons matching one of ExcludeObjectsArr
        ''' (attribute collections) stay as they are. All objects of the theme that remain are drawn
        ''' (the caller has erased the theme's display), those of a theme without areas too.
        ''' </summary>
        Private Sub TopoDissolvePolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal MatchAttNames As String(), ByVal AllAttributes As Boolean, ByVal ExcludeObjectsArr As TORTERIOArray)
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing Then Return
            Dim Changes As New OOCKernelChanges
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                Changes.AddDraw(Obj)
            Next
            If Theme.Type <> cOOCTheme.OOCThemeType.Polygon Then
                RaiseChanges(MsgID, Changes)
                Return
            End If
            Dim Names As String() = If(AllAttributes OrElse MatchAttNames Is Nothing OrElse MatchAttNames.Length = 0, Nothing, MatchAttNames)
            Dim Objs As New List(Of OOCGeom.OOCGeomBase)
            Dim Polys As New Dictionary(Of OOCGeom.OOCGeomBase, NetTopologySuite.Geometries.Geometry)
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                If AttributesMatchAny(Obj.Attributes, ExcludeObjectsArr) Then Continue For
                Dim Poly As NetTopologySuite.Geometries.Geometry = TopoPolygon(Obj)
                If Poly Is Nothing Then Continue For
                Objs.Add(Obj)
                Polys(Obj) = Poly
            Next
            Dim Group As New Dictionary(Of OOCGeom.OOCGeomBase, Integer)
            Dim Groups As New List(Of List(Of OOCGeom.OOCGeomBase))
            For Each Obj As OOCGeom.OOCGeomBase In Objs
                If Group.ContainsKey(Obj) Then Continue For
                Dim Key As String = AttributesKey(Obj.Attributes, Names)
                Dim Members As New List(Of OOCGeom.OOCGeomBase) From {Obj}
                Group(Obj) = Groups.Count
                Dim i As Integer = 0
                While i < Members.Count
                    For Each Other As OOCGeom.OOCGeomBase In Objs
                        If Group.ContainsKey(Other) OrElse AttributesKey(Other.Attributes, Names) <> Key Then Continue For
                        If TopoTouches(Polys(Members(i)), Polys(Other)) Then
                            Group(Other) = Groups.Count
                            Members.Add(Other)
                        End If
                    Next
                    i += 1
                End While
                Groups.Add(Members)
            Next
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            For Each Members As List(Of OOCGeom.OOCGeomBase) In Groups
                If Members.Count < 2 Then Continue For
                Dim Parts As List(Of NetTopologySuite.Geometries.Polygon) = OOCTopoCalc.PolygonsOf(OOCTopoCalc.UnionOf(Members.Select(Function(M) Polys(M))), TopoMinArea)
                If Parts.Count = 0 Then Continue For
                Members.Sort(Function(A, B) Polys(B).Area.CompareTo(Polys(A).Area))
                Touched.Add(Members(0))
                For Each Obj As OOCGeom.OOCGeomBase In Members.Skip(1)
                    TopoRemove(Obj, False, Changes, Touched)
                Next
                TopoSetVertizes(Members(0), OOCTopoCalc.ShellVertizes(Parts(0), TopoTol), Changes)
            Next
            TopoFinish(MsgID, Touched, Changes)
        End Sub

#End Region

#Region "Vertices and direction"

        ''' <summary>The direction of the object's vertices reversed (arcs kept); 0 = done, -1 = unknown object or a point.</summary>
        Private Function TopoReverseDirection(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(-1, ExternalID)
            If Obj Is Nothing OrElse Obj.Theme.Type = cOOCTheme.OOCThemeType.Node OrElse Obj.Vertizes.Count < 2 Then Return -1
            Dim Changes As New OOCKernelChanges
            TopoSetVertizes(Obj, ReversedVertizes(Obj.Vertizes), Changes)
            TopoFinish(MsgID, New List(Of OOCGeom.OOCGeomBase) From {Obj}, Changes)
            Return 0
        End Function

        ''' <summary>
        ''' Puts the new vertex into the polygon's outline on its segment nearest to the point, and
        ''' into the same segment of every polygon of the theme that shares it, so shared
        ''' boundaries stay shared. An arc segment is split into two arcs. Returns the number of
        ''' objects changed (-1: unknown object).
        ''' </summary>
        Private Function TopoAddVertexToPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal NewPoint As OOCGeom.OOCGeomBaseXYZR) As Integer
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            If Obj Is Nothing OrElse NewPoint Is Nothing OrElse Obj.Vertizes.Count < 2 Then Return -1
            Dim Seg As Integer = NearestSegment(Obj.Vertizes, NewPoint)
            Dim A As OOCGeom.OOCGeomBaseXYZR = CType(Obj.Vertizes(Seg), OOCGeom.OOCGeomBaseXYZR)
            Dim B As OOCGeom.OOCGeomBaseXYZR = CType(Obj.Vertizes(Seg + 1), OOCGeom.OOCGeomBaseXYZR)
            Dim Changes As New OOCKernelChanges
            Dim Touched As New List(Of OOCGeom.OOCGeomBase)
            For Each Other As OOCGeom.OOCGeomBase In Obj.Theme.GeomObjects
                Dim Vertizes As TORTERIOArray = Other.Vertizes
                For i As Integer = 0 To Vertizes.Count - 2
                    Dim P As OOCGeom.OOCGeomBaseXYZR = CType(Vertizes(i), OOCGeom.OOCGeomBaseXYZR), Q As OOCGeom.OOCGeomBaseXYZR = CType(Vertizes(i + 1), OOCGeom.OOCGeomBaseXYZR)
                    If Not ((SamePoint(P, A) AndAlso SamePoint(Q, B)) OrElse (SamePoint(P, B) AndAlso SamePoint(Q, A))) Then Continue For
                    Dim NewVertizes As TORTERIOArray = CopyVertizes(Vertizes)
                    InsertVertex(NewVertizes, i, NewPoint)
                    TopoSetVertizes(Other, NewVertizes, Changes)
                    Touched.Add(Other)
                    Exit For
                Next
            Next
            TopoFinish(MsgID, Touched, Changes)
            Return Touched.Count
        End Function

        Private Function SamePoint(ByVal P As OOCGeom.OOCGeomBaseXYZR, ByVal Q As OOCGeom.OOCGeomBaseXYZR) As Boolean
            Return Math.Sqrt((P.X - Q.X) ^ 2 + (P.Y - Q.Y) ^ 2) <= TopoTol
        End Function

        ''' <summary>The index of the segment (from vertex i to i + 1) nearest to the point.</summary>
        Private Function NearestSegment(ByVal Vertizes As TORTERIOArray, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR) As Integer
            Dim Best As Integer = 0, BestDist As Double = Double.MaxValue
            For i As Integer = 0 To Vertizes.Count - 2
                Dim Part As New TORTERIOArray
                Part.Add(Vertizes(i))
                Part.Add(Vertizes(i + 1))
                Dim D As Double = OOCGeomCalc.DistanceToPath(Pnt.X, Pnt.Y, TopoPath(Part), False)
                If D < BestDist Then
                    BestDist = D
                    Best = i
                End If
            Next
            Return Best
        End Function

        ''' <summary>Inserts the point after vertex Index; an arc from there is split into two arcs through the point.</summary>
        Private Shared Sub InsertVertex(ByVal Vertizes As TORTERIOArray, ByVal Index As Integer, ByVal Pnt As OOCGeom.OOCGeomBaseXYZR)
            Dim A As OOCGeom.OOCGeomBaseXYZR = CType(Vertizes(Index), OOCGeom.OOCGeomBaseXYZR)
            Dim B As OOCGeom.OOCGeomBaseXYZR = CType(Vertizes(Index + 1), OOCGeom.OOCGeomBaseXYZR)
            Dim NewVertex As New OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, A.Z)
            If A.Buldge <> 0 Then
                ' Centre of the arc, then the sweeps from A to the point and on to B.
                Dim Theta As Double = 4.0 * Math.Atan(A.Buldge)
                Dim Chord As Double = Math.Sqrt((B.X - A.X) ^ 2 + (B.Y - A.Y) ^ 2)
                Dim H As Double = (1.0 - A.Buldge * A.Buldge) / (2.0 * A.Buldge) * Chord / 2.0
                Dim CX As Double = (A.X + B.X) / 2.0 - (B.Y - A.Y) / Chord * H
                Dim CY As Double = (A.Y + B.Y) / 2.0 + (B.X - A.X) / Chord * H
                Dim Sweep As Func(Of Double, Double, Double, Double, Double) =
                    Function(X1, Y1, X2, Y2)
                        Dim S As Double = Math.Atan2(Y2 - CY, X2 - CX) - Math.Atan2(Y1 - CY, X1 - CX)
                        If Theta > 0 AndAlso S < 0 Then S += 2 * Math.PI
                        If Theta < 0 AndAlso S > 0 Then S -= 2 * Math.PI
                        Return S
                    End Function
                Dim S1 As Double = Sweep(A.X, A.Y, Pnt.X, Pnt.Y)
                A.Buldge = Math.Tan(S1 / 4.0)
                NewVertex.Buldge = Math.Tan((Theta - S1) / 4.0)
            End If
            Vertizes.Insert(Index + 1, NewVertex)
        End Sub

#End Region

#Region "Topology checks and reports"

        ''' <summary>
        ''' The gaps of the themes' polygons, as two lists of points paired by index (dangles,
        ''' loops): for each gap the two points of its outline farthest apart, a line across the
        ''' gap. Gaps are the holes of the polygons' union; without WithoutOutlinePoints also the
        ''' narrow notches in its outline (slits between neighbours up to 200 tolerances wide).
        ''' </summary>
        Private Function TopoIslandPoints(ByVal ThemeIDs As TORTERIOArray, ByVal WithoutOutlinePoints As Boolean) As TORTERIOArray
            Dim Dangles As New TORTERIOArray, Loops As New TORTERIOArray
            Dim Result As New TORTERIOArray From {Dangles, Loops}
            Dim Polys As New List(Of NetTopologySuite.Geometries.Geometry)
            If ThemeIDs IsNot Nothing Then
                For Each ID As Object In ThemeIDs
                    Dim Theme As cOOCTheme = ThemeByID(CInt(ID))
                    If Theme Is Nothing OrElse Theme.Type <> cOOCTheme.OOCThemeType.Polygon Then Continue For
                    For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                        Polys.Add(TopoPolygon(Obj))
                    Next
                Next
            End If
            Dim Union As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Polys)
            If Union Is Nothing Then Return Result
            Dim Gaps As New List(Of NetTopologySuite.Geometries.Geometry)
            For Each Part As NetTopologySuite.Geometries.Polygon In OOCTopoCalc.PolygonsOf(Union, 0)
                For Each Hole As NetTopologySuite.Geometries.LinearRing In Part.Holes
                    If OOCTopoCalc.Factory.CreatePolygon(Hole).Area > TopoMinArea Then Gaps.Add(OOCTopoCalc.Factory.CreatePolygon(Hole))
                Next
            Next
            If Not WithoutOutlinePoints Then
                For Each Notch As NetTopologySuite.Geometries.Polygon In OOCTopoCalc.PolygonsOf(OOCTopoCalc.Closing(Union, 100 * TopoTol).Difference(Union), TopoMinArea)
                    If Not Gaps.Any(Function(G) G.Contains(Notch.InteriorPoint)) Then Gaps.Add(Notch)
                Next
            End If
            For Each Gap As NetTopologySuite.Geometries.Geometry In Gaps
                Dim Cs As NetTopologySuite.Geometries.Coordinate() = CType(Gap, NetTopologySuite.Geometries.Polygon).Shell.Coordinates
                Dim P1 As NetTopologySuite.Geometries.Coordinate = Cs(0), P2 As NetTopologySuite.Geometries.Coordinate = Cs(0)
                For Each A As NetTopologySuite.Geometries.Coordinate In Cs
                    For Each B As NetTopologySuite.Geometries.Coordinate In Cs
                        If A.Distance(B) > P1.Distance(P2) Then P1 = A : P2 = B
                    Next
                Next
                Dangles.Add(New OOCGeom.OOCGeomBaseXYZR(P1.X, P1.Y, 0))
                Loops.Add(New OOCGeom.OOCGeomBaseXYZR(P2.X, P2.Y, 0))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Bundles of the theme's polygons lying on each other (overlapping areas, an island with
        ''' the polygon it lies in excepted): each bundle a list of the polygons overlapping one
        ''' another, item 0 first in the theme.
        ''' </summary>
        Private Function TopoDoublePolys(ByVal ThemeID As Integer) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing OrElse Theme.Type <> cOOCTheme.OOCThemeType.Polygon Then Return Result
            Dim Objs As List(Of OOCGeom.OOCGeomBase) = Theme.GeomObjects.Cast(Of OOCGeom.OOCGeomBase).ToList()
            Dim Polys As List(Of NetTopologySuite.Geometries.Geometry) = Objs.Select(Function(O) TopoPolygon(O)).ToList()
            Dim Bundle(Objs.Count - 1) As Integer
            For i As Integer = 0 To Objs.Count - 1
                Bundle(i) = i
            Next
            Dim Root As Func(Of Integer, Integer) = Function(k)
                                                        While Bundle(k) <> k
                                                            k = Bundle(k)
                                                        End While
                                                        Return k
                                                    End Function
            Dim Doubles As New HashSet(Of Integer)
            For i As Integer = 0 To Objs.Count - 1
                For j As Integer = i + 1 To Objs.Count - 1
                    If Polys(i) Is Nothing OrElse Polys(j) Is Nothing OrElse Not Polys(i).EnvelopeInternal.Intersects(Polys(j).EnvelopeInternal) Then Continue For
                    If IsAncestor(Objs(i), Objs(j)) OrElse IsAncestor(Objs(j), Objs(i)) Then Continue For
                    If Polys(i).Intersection(Polys(j)).Area <= Math.Max(TopoMinArea, TopoTol * Math.Min(Polys(i).Length, Polys(j).Length)) Then Continue For
                    Bundle(Root(j)) = Root(i)
                    Doubles.Add(i) : Doubles.Add(j)
                Next
            Next
            Dim ByRoot As New Dictionary(Of Integer, TORTERIOArray)
            For i As Integer = 0 To Objs.Count - 1
                If Not Doubles.Contains(i) Then Continue For
                Dim R As Integer = Root(i)
                If Not ByRoot.ContainsKey(R) Then
                    ByRoot(R) = New TORTERIOArray
                    Result.Add(ByRoot(R))
                End If
                ByRoot(R).Add(Objs(i))
            Next
            Return Result
        End Function

        ''' <summary>True when Outer is the parent of Inner or of one of Inner's parents.</summary>
        Private Shared Function IsAncestor(ByVal Outer As OOCGeom.OOCGeomBase, ByVal Inner As OOCGeom.OOCGeomBase) As Boolean
            Dim P As OOCGeom.OOCGeomBase = Inner.ParentObject
            While P IsNot Nothing
                If P Is Outer Then Return True
                P = P.ParentObject
            End While
            Return False
        End Function

        ''' <summary>
        ''' The sum of the net areas of the theme's objects of the object type OOCObjectID whose
        ''' attributes pass the filter: a JavaScript condition over the attributes in which a single
        ''' "=" compares (for example "(Art='Wiese') &amp;&amp; (Stufe=2)"); an empty filter passes all.
        ''' </summary>
        Private Function TopoAreaBalance(ByVal ThemeID As Integer, ByVal OOCObjectID As Integer, ByVal Filter As String) As Double
            Dim Theme As cOOCTheme = ThemeByID(ThemeID)
            If Theme Is Nothing Then Return 0.0
            Dim Condition As String = System.Text.RegularExpressions.Regex.Replace(If(Filter, "").Trim, "(?<![=!<>])=(?!=)", "==")
            Dim Sum As Double = 0.0
            Dim IDKey As String = New TORTERIOAttribute("OOCObjectID", Nothing).Key
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                If Not Obj.Attributes.Contains(IDKey) OrElse CStr(If(CType(Obj.Attributes(IDKey), TORTERIOAttribute).Value, "")).Trim <> OOCObjectID.ToString Then Continue For
                If Condition.Length > 0 AndAlso OOCFormulaEvalJS(Condition, Obj.Attributes, Nothing, 0) <> "True" Then Continue For
                Sum += Obj.AreaNetto
            Next
            Return Sum
        End Function

#End Region

#Region "Outlines for the display representations"

        ''' <summary>
        ''' The outline of the polygon dissolved with its neighbours (transitively) for which
        ''' Belongs is true: item 0 the outer outline (closed vertices; its TempStr the hex
        ''' external IDs of the dissolved objects, ";"-separated), then (IncludeIslands) the
        ''' islands' outlines; OnlyIslands: the islands' outlines only. Islands are the dissolved
        ''' polygons' islands that are not dissolved with them; with ExactChildCheck an island for
        ''' which Belongs is true is dissolved into the area (its own islands stay islands).
        ''' </summary>
        Private Function TopoDissolvedOutline(ByVal Obj As OOCGeom.OOCGeomBase, ByVal Belongs As Func(Of OOCGeom.OOCGeomBase, Boolean), ByVal IncludeIslands As Boolean, ByVal OnlyIslands As Boolean, ByVal ExactChildCheck As Boolean) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Own As NetTopologySuite.Geometries.Geometry = TopoPolygon(Obj)
            If Own Is Nothing Then Return Result
            Dim Polys As New Dictionary(Of OOCGeom.OOCGeomBase, NetTopologySuite.Geometries.Geometry) From {{Obj, Own}}
            Dim Members As New List(Of OOCGeom.OOCGeomBase) From {Obj}
            Dim i As Integer = 0
            While i < Members.Count
                For Each Other As OOCGeom.OOCGeomBase In Obj.Theme.GeomObjects
                    If Members.Contains(Other) OrElse Not Belongs(Other) Then Continue For
                    Dim OtherPoly As NetTopologySuite.Geometries.Geometry = Nothing
                    If Not Polys.TryGetValue(Other, OtherPoly) Then
                        OtherPoly = TopoPolygon(Other)
                        Polys(Other) = OtherPoly
                    End If
                    If TopoTouches(Polys(Members(i)), OtherPoly) Then Members.Add(Other)
                Next
                i += 1
            End While
            Dim Holes As New List(Of NetTopologySuite.Geometries.Geometry)
            Dim Area As New List(Of NetTopologySuite.Geometries.Geometry)(Members.Select(Function(M) Polys(M)))
            Dim Dissolved As New List(Of OOCGeom.OOCGeomBase)(Members)
            i = 0
            While i < Dissolved.Count
                For Each Child As OOCGeom.OOCGeomBase In Dissolved(i).ChildObjects
                    If Dissolved.Contains(Child) Then Continue For
                    If ExactChildCheck AndAlso Belongs(Child) Then
                        Dissolved.Add(Child)
                    Else
                        Holes.Add(TopoPolygon(Child))
                    End If
                Next
                i += 1
            End While
            Dim Shape As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Area)
            Dim HoleUnion As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Holes)
            If HoleUnion IsNot Nothing Then Shape = Shape.Difference(HoleUnion)
            Dim Parts As List(Of NetTopologySuite.Geometries.Polygon) = OOCTopoCalc.PolygonsOf(Shape, TopoMinArea)
            If Parts.Count = 0 Then Return Result
            Dim Inner As NetTopologySuite.Geometries.Point = Own.InteriorPoint
            Dim Part As NetTopologySuite.Geometries.Polygon = If(Parts.FirstOrDefault(Function(P) P.Covers(Inner)), Parts(0))
            If Not OnlyIslands Then
                Dim Outline As TORTERIOArray = OOCTopoCalc.ShellVertizes(Part, TopoTol)
                Outline.TempStr = String.Join(";", Dissolved.Select(Function(M) Hex(M.ExternalID)))
                Result.Add(Outline)
            End If
            If IncludeIslands OrElse OnlyIslands Then
                For Each Hole As NetTopologySuite.Geometries.LinearRing In Part.Holes
                    Result.Add(OOCTopoCalc.VertizesOf(Hole.Coordinates, TopoTol))
                Next
            End If
            Return Result
        End Function

        ''' <summary>
        ''' The outlines (closed vertex lists) of the polygon's islands dissolved: all of them
        ''' together (AllChildsDissolved), else touching islands whose attributes are equal, or
        ''' (Attributes given) that both match Attributes.
        ''' </summary>
        Private Function TopoChildDissolvedOutline(ByVal Poly As OOCGeom.OOCGeomBase, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal AllChildsDissolved As Boolean) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If Poly Is Nothing Then Return Result
            Dim Children As List(Of OOCGeom.OOCGeomBase) = Poly.ChildObjects.Cast(Of OOCGeom.OOCGeomBase).ToList()
            Dim Polys As Dictionary(Of OOCGeom.OOCGeomBase, NetTopologySuite.Geometries.Geometry) = Children.ToDictionary(Function(C) C, Function(C) TopoPolygon(C))
            Dim Groups As New List(Of List(Of OOCGeom.OOCGeomBase))
            If AllChildsDissolved Then
                Groups.Add(Children)
            Else
                Dim Same As Func(Of OOCGeom.OOCGeomBase, OOCGeom.OOCGeomBase, Boolean) =
                    Function(A, B) If(Attributes Is Nothing, AttributesKey(A.Attributes, Nothing) = AttributesKey(B.Attributes, Nothing), AttributesMatch(A.Attributes, Attributes) AndAlso AttributesMatch(B.Attributes, Attributes))
                Dim Done As New HashSet(Of OOCGeom.OOCGeomBase)
                For Each Child As OOCGeom.OOCGeomBase In Children
                    If Done.Contains(Child) Then Continue For
                    Dim Members As New List(Of OOCGeom.OOCGeomBase) From {Child}
                    Done.Add(Child)
                    Dim i As Integer = 0
                    While i < Members.Count
                        For Each Other As OOCGeom.OOCGeomBase In Children
                            If Done.Contains(Other) OrElse Not Same(Members(i), Other) OrElse Not TopoTouches(Polys(Members(i)), Polys(Other)) Then Continue For
                            Done.Add(Other)
                            Members.Add(Other)
                        Next
                        i += 1
                    End While
                    Groups.Add(Members)
                Next
            End If
            For Each Members As List(Of OOCGeom.OOCGeomBase) In Groups
                For Each Part As NetTopologySuite.Geometries.Polygon In OOCTopoCalc.PolygonsOf(OOCTopoCalc.UnionOf(Members.Select(Function(M) Polys(M))), TopoMinArea)
                    Result.Add(OOCTopoCalc.ShellVertizes(Part, TopoTol))
                Next
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The positions (OOCGeomBaseXYZR, the direction of the line as rotation) along the
        ''' vertices at the distances by DivideType (see OOCTopoCalc.DividePositions).
        ''' </summary>
        Private Function TopoDividePositions(ByVal Vertizes As TORTERIOArray, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If Vertizes Is Nothing OrElse Distances Is Nothing Then Return Result
            Dim Dists As List(Of Double) = Distances.Cast(Of Object).Select(Function(D) CDbl(D)).ToList()
            For Each P As Double() In OOCTopoCalc.DividePositions(TopoPath(Vertizes), Dists, DivideType)
                Result.Add(New OOCGeom.OOCGeomBaseXYZR(P(0), P(1), 0, P(2)))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The centre line (open vertices) of the outline from its point nearest to StartPnt to the
        ''' one nearest to EndPnt; EndPnt at StartPnt: to the point half the outline further on.
        ''' </summary>
        Private Function TopoCenterLine(ByVal PolyVertizes As TORTERIOArray, ByVal StartPnt As OOCGeom.OOCGeomBaseXYZR, ByVal EndPnt As OOCGeom.OOCGeomBaseXYZR) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If PolyVertizes Is Nothing OrElse StartPnt Is Nothing Then Return Result
            ' The same start and end point: the end lies half the outline further on.
            Dim EndAt As Double() = Nothing
            If EndPnt IsNot Nothing AndAlso Math.Sqrt((EndPnt.X - StartPnt.X) ^ 2 + (EndPnt.Y - StartPnt.Y) ^ 2) > TopoTol Then EndAt = {EndPnt.X, EndPnt.Y}
            For Each P As Double() In OOCTopoCalc.CenterLine(TopoPath(PolyVertizes), {StartPnt.X, StartPnt.Y}, EndAt, TopoTol)
                Result.Add(New OOCGeom.OOCGeomBaseXYZR(P(0), P(1), 0))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The polygon cut into strips of the widths Dists(0), Dists(1), … along its centre line:
        ''' the longest line of the centre-line theme inside the polygon (clipped to it). Each
        ''' strip a closed vertex list, in order along the centre line; empty without a centre line.
        ''' </summary>
        Private Function TopoSegmentedPoly(ByVal ThemeID_CenterLine As Integer, ByVal ThemeID_Polygon As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID_Polygon, ExternalID)
            If Obj Is Nothing OrElse Dists Is Nothing OrElse Dists.Count = 0 Then Return Result
            Dim Poly As NetTopologySuite.Geometries.Geometry = TopoPolygon(Obj)
            If Poly Is Nothing Then Return Result
            Dim Center As NetTopologySuite.Geometries.LineString = Nothing
            For Each Line As OOCGeom.OOCGeomBase In GetArcsInPolygon(CType(Obj, OOCGeom.OOCGeomPoly), ThemeID_CenterLine, False)
                Dim L As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.LineOf(Ring(Line))
                If L Is Nothing Then Continue For
                For Each Part As NetTopologySuite.Geometries.LineString In OOCTopoCalc.LinesOf(L.Intersection(Poly), TopoTol)
                    If Center Is Nothing OrElse Part.Length > Center.Length Then Center = Part
                Next
            Next
            If Center Is Nothing Then Return Result
            Dim D1 As Double = CDbl(Dists(0))
            Dim D2 As Double = If(Dists.Count > 1, CDbl(Dists(1)), D1)
            For Each Strip As NetTopologySuite.Geometries.Polygon In OOCTopoCalc.CenterLineStrips(Poly, Center, D1, D2, TopoMinArea)
                Result.Add(OOCTopoCalc.ShellVertizes(Strip, TopoTol))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The polygon cut into parallel strips under the angle (radians) with the widths Dists,
        ''' one after the other: per strip a list of its parts (closed vertex lists), the TempStr
        ''' of its first part the index of its width in Dists.
        ''' </summary>
        Private Function TopoAngleSegmentedPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray, ByVal Angle As Double) As TORTERIOArray
            Dim Result As New TORTERIOArray
            Dim Obj As OOCGeom.OOCGeomBase = FindObject(ThemeID, ExternalID)
            If Obj Is Nothing OrElse Dists Is Nothing Then Return Result
            Dim Poly As NetTopologySuite.Geometries.Geometry = TopoPolygon(Obj)
            If Poly Is Nothing Then Return Result
            Dim Widths As List(Of Double) = Dists.Cast(Of Object).Select(Function(D) CDbl(D)).ToList()
            For Each Strip As KeyValuePair(Of Integer, List(Of NetTopologySuite.Geometries.Polygon)) In OOCTopoCalc.AngleStrips(Poly, Widths, Angle, TopoMinArea)
                Dim Parts As New TORTERIOArray
                For Each Part As NetTopologySuite.Geometries.Polygon In Strip.Value
                    Parts.Add(OOCTopoCalc.ShellVertizes(Part, TopoTol))
                Next
                CType(Parts(0), TORTERIOArray).TempStr = Strip.Key.ToString
                Result.Add(Parts)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The outline's points (segmented), with a point more wherever the neighbour changes;
        ''' each point's TempStr the (decimal) external ID of the theme's object whose outline runs
        ''' along the stretch starting there ("" for none), leaving out the objects of
        ''' InSideExternalIDs (";"-separated).
        ''' </summary>
        Private Function TopoNeighboursAlong(ByVal Theme As cOOCTheme, ByVal Vertizes As TORTERIOArray, ByVal InSideExternalIDs As String) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If Theme Is Nothing OrElse Vertizes Is Nothing Then Return Result
            Dim Path As List(Of Double()) = TopoPath(Vertizes)
            If Path.Count = 0 Then Return Result
            Dim Tol As Double = TopoTol
            Dim Inside As HashSet(Of Long) = IDList(InSideExternalIDs)
            Dim B As Double() = OOCGeomCalc.Bounds(Path)
            Dim Others As New List(Of KeyValuePair(Of OOCGeom.OOCGeomBase, List(Of Double())))
            For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                If Inside.Contains(Obj.ExternalID) Then Continue For
                Dim OtherPath As List(Of Double()) = Ring(Obj)
                Dim OB As Double() = OOCGeomCalc.Bounds(OtherPath)
                If OB(0) > B(2) + Tol OrElse OB(2) < B(0) - Tol OrElse OB(1) > B(3) + Tol OrElse OB(3) < B(1) - Tol Then Continue For
                Others.Add(New KeyValuePair(Of OOCGeom.OOCGeomBase, List(Of Double()))(Obj, OtherPath))
            Next
            Dim Closed As Boolean = Theme.Type = cOOCTheme.OOCThemeType.Polygon
            ' The neighbour along the stretch from (X1, Y1) to (X2, Y2): its outline runs along the whole stretch.
            Dim Neighbour As Func(Of Double, Double, Double, Double, String) =
                Function(X1, Y1, X2, Y2)
                    For Each Other As KeyValuePair(Of OOCGeom.OOCGeomBase, List(Of Double())) In Others
                        If {0.25, 0.5, 0.75}.All(Function(F) OOCGeomCalc.DistanceToPath(X1 + F * (X2 - X1), Y1 + F * (Y2 - Y1), Other.Value, Closed) <= Tol) Then Return Other.Key.ExternalID.ToString
                    Next
                    Return ""
                End Function
            For i As Integer = 0 To Path.Count - 2
                Dim AX As Double = Path(i)(0), AY As Double = Path(i)(1)
                Dim DX As Double = Path(i + 1)(0) - AX, DY As Double = Path(i + 1)(1) - AY
                Dim L2 As Double = DX * DX + DY * DY
                Dim Ts As New SortedSet(Of Double) From {0.0, 1.0}
                If L2 > 0 Then
                    ' The stretch is parted where another outline's vertex lies on it or another outline crosses it.
                    For Each Other As KeyValuePair(Of OOCGeom.OOCGeomBase, List(Of Double())) In Others
                        Dim OP As List(Of Double()) = Other.Value
                        For j As Integer = 0 To OP.Count - 1
                            Dim P As Double() = OP(j)
                            Dim T As Double = ((P(0) - AX) * DX + (P(1) - AY) * DY) / L2
                            If T > 0 AndAlso T < 1 AndAlso Math.Sqrt((P(0) - AX - T * DX) ^ 2 + (P(1) - AY - T * DY) ^ 2) <= Tol Then Ts.Add(T)
                            If j = OP.Count - 1 Then Continue For
                            Dim EX As Double = OP(j + 1)(0) - P(0), EY As Double = OP(j + 1)(1) - P(1)
                            Dim Den As Double = DX * EY - DY * EX
                            If Math.Abs(Den) < 0.000000000001 Then Continue For
                            Dim TA As Double = ((P(0) - AX) * EY - (P(1) - AY) * EX) / Den
                            Dim TB As Double = ((P(0) - AX) * DY - (P(1) - AY) * DX) / Den
                            If TA > 0 AndAlso TA < 1 AndAlso TB >= 0 AndAlso TB <= 1 Then Ts.Add(TA)
                        Next
                    Next
                End If
                Dim At As List(Of Double) = Ts.ToList()
                Dim Last As String = Nothing
                For k As Integer = 0 To At.Count - 2
                    If (At(k + 1) - At(k)) * Math.Sqrt(L2) <= Tol AndAlso k > 0 Then Continue For
                    Dim Marker As String = Neighbour(AX + At(k) * DX, AY + At(k) * DY, AX + At(k + 1) * DX, AY + At(k + 1) * DY)
                    If k > 0 AndAlso Marker = Last Then Continue For
                    Result.Add(New OOCGeom.OOCGeomBaseXYZR(AX + At(k) * DX, AY + At(k) * DY, 0) With {.TempStr = Marker})
                    Last = Marker
                Next
            Next
            Result.Add(New OOCGeom.OOCGeomBaseXYZR(Path(Path.Count - 1)(0), Path(Path.Count - 1)(1), 0) With {.TempStr = ""})
            Return Result
        End Function

        ''' <summary>
        ''' The path of the vertices without its stretches that run within Dist of an object (of
        ''' any theme, not one of ExternalID_StrList, ";"-separated decimal IDs) whose attributes
        ''' match one of AttributesArr; Dist is the largest of IntArr, at least the tolerance. The
        ''' pieces left, in order along the path (open vertex lists; the whole path when nothing
        ''' is left out).
        ''' </summary>
        Private Function TopoSplitPolyByNeighbour(ByVal Vertizes As TORTERIOArray, ByVal IntArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal ExternalID_StrList As String) As TORTERIOArray
            Dim Result As New TORTERIOArray
            If Vertizes Is Nothing Then Return Result
            Dim Path As List(Of Double()) = TopoPath(Vertizes)
            Dim Line As NetTopologySuite.Geometries.LineString = OOCTopoCalc.LineOf(Path)
            If Line Is Nothing Then Return Result
            Dim Dist As Double = TopoTol
            If IntArr IsNot Nothing Then
                For Each D As Object In IntArr
                    Dist = Math.Max(Dist, CDbl(D))
                Next
            End If
            Dim Inside As HashSet(Of Long) = IDList(ExternalID_StrList)
            Dim Near As New List(Of NetTopologySuite.Geometries.Geometry)
            Dim Search As NetTopologySuite.Geometries.Envelope = Line.EnvelopeInternal.Copy()
            Search.ExpandBy(Dist)
            For Each Theme As cOOCTheme In pThemes
                For Each Obj As OOCGeom.OOCGeomBase In Theme.GeomObjects
                    If Inside.Contains(Obj.ExternalID) OrElse Not AttributesMatchAny(Obj.Attributes, AttributesArr) Then Continue For
                    Dim G As NetTopologySuite.Geometries.Geometry = TopoGeometry(Obj)
                    If G Is Nothing OrElse Not Search.Intersects(G.EnvelopeInternal) Then Continue For
                    Near.Add(If(TypeOf G Is NetTopologySuite.Geometries.Polygon, G.Boundary, G).Buffer(Dist))
                Next
            Next
            Dim Cover As NetTopologySuite.Geometries.Geometry = OOCTopoCalc.UnionOf(Near)
            If Cover Is Nothing Then
                Result.Add(PathVertizes(Path))
                Return Result
            End If
            Dim Station As Double() = OOCTopoCalc.Stations(Path)
            Dim Pieces As New List(Of KeyValuePair(Of Double, List(Of Double())))
            Dim Rest As NetTopologySuite.Geometries.Geometry = Line.Difference(Cover)
            For i As Integer = 0 To Rest.NumGeometries - 1
                Dim Part As NetTopologySuite.Geometries.Geometry = Rest.GetGeometryN(i)
                If Part.Length <= TopoTol Then Continue For
                Dim Pts As List(Of Double()) = Part.Coordinates.Select(Function(C) New Double() {C.X, C.Y}).ToList()
                Dim From As Double = OOCTopoCalc.ProjectOnPath(Path, Station, Pts(0)(0), Pts(0)(1))
                Dim Till As Double = OOCTopoCalc.ProjectOnPath(Path, Station, Pts(Pts.Count - 1)(0), Pts(Pts.Count - 1)(1))
                If Till < From Then Pts.Reverse() : From = Till
                Pieces.Add(New KeyValuePair(Of Double, List(Of Double()))(From, Pts))
            Next
            Pieces.Sort(Function(A, C) A.Key.CompareTo(C.Key))
            ' On a closed path the pieces at its end and at its start are one.
            Dim Length As Double = Station(Path.Count - 1)
            If Pieces.Count > 1 AndAlso Line.IsClosed AndAlso Pieces(0).Key <= TopoTol Then
                Dim LastPts As List(Of Double()) = Pieces(Pieces.Count - 1).Value
                If OOCTopoCalc.ProjectOnPath(Path, Station, LastPts(LastPts.Count - 1)(0), LastPts(LastPts.Count - 1)(1)) >= Length - TopoTol OrElse Math.Abs(LastPts(LastPts.Count - 1)(0) - Path(0)(0)) + Math.Abs(LastPts(LastPts.Count - 1)(1) - Path(0)(1)) <= TopoTol Then
                    Dim Joined As New List(Of Double())(LastPts)
                    Joined.AddRange(Pieces(0).Value.Skip(1))
                    Pieces(0) = New KeyValuePair(Of Double, List(Of Double()))(Pieces(Pieces.Count - 1).Key, Joined)
                    Pieces.RemoveAt(Pieces.Count - 1)
                End If
            End If
            For Each Piece As KeyValuePair(Of Double, List(Of Double())) In Pieces
                Result.Add(PathVertizes(Piece.Value))
            Next
            Return Result
        End Function

#End Region

    End Class

End Namespace

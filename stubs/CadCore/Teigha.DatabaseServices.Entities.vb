' Stand-in for the CAD host's other entities the plug-in uses: Hatch (pattern, boundary loops, area),
' Region (polygon work by NetTopologySuite), PolyFaceMesh with its vertices and faces, RasterImage with its
' definition (RasterImageDef) and the paper space Viewport.
Namespace Teigha.DatabaseServices

    Public Class Hatch
        Inherits Entity

        Private _patternName As String = ""
        Private _patternScale As Double = 1.0
        Private _patternAngle As Double
        Private _associative As Boolean
        Private _hatchStyle As HatchStyle = HatchStyle.Normal
        Private _hatchObjectType As HatchObjectType = HatchObjectType.HatchObject
        ' the boundary loops, each as copies of the curves it was made of
        Private _loops As New List(Of List(Of Entity))

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _loops = _loops.Select(Function(l) l.Select(Function(e) DirectCast(e.Clone(), Entity)).ToList()).ToList()
        End Sub

        Public ReadOnly Property PatternName As String
            Get
                Return _patternName
            End Get
        End Property

        ''' <summary>Sets the pattern by name (the pattern type is not kept).</summary>
        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            AssertWriteEnabled()
            _patternName = If(patName, "")
        End Sub

        Public Property PatternScale As Double
            Get
                Return _patternScale
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _patternScale = value
            End Set
        End Property

        Public Property PatternAngle As Double
            Get
                Return _patternAngle
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _patternAngle = value
            End Set
        End Property

        Public Property Associative As Boolean
            Get
                Return _associative
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _associative = value
            End Set
        End Property

        Public Property HatchStyle As HatchStyle
            Get
                Return _hatchStyle
            End Get
            Set(value As HatchStyle)
                AssertWriteEnabled()
                _hatchStyle = value
            End Set
        End Property

        Public Property HatchObjectType As HatchObjectType
            Get
                Return _hatchObjectType
            End Get
            Set(value As HatchObjectType)
                AssertWriteEnabled()
                _hatchObjectType = value
            End Set
        End Property

        ''' <summary>Adds a boundary loop made of the given curves (objects of the database).</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            ' The loop type argument is ignored; the host records it with the loop, while this
            ' stub works out nesting later from the geometry alone (see Area). Each boundary curve
            ' is kept as a clone, so later edits to the boundary objects never reach the hatch,
            ' even with Associative set. In the host, an associative hatch follows changes to its
            ' boundary objects.
            AssertWriteEnabled()
            If dbObjIds Is Nothing OrElse dbObjIds.Count = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "empty loop")
            Dim l As New List(Of Entity)
            For Each id As ObjectId In dbObjIds
                If id.IsNull OrElse Not id.IsValid OrElse id.IsErased Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "boundary object")
                Dim ent = TryCast(id.Target, Entity)
                If ent Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "boundary object")
                l.Add(DirectCast(ent.Clone(), Entity))
            Next
            _loops.Add(l)
        End Sub

        ''' <summary>The boundary loops (copies of their curves), for the drawing file.</summary>
        Friend ReadOnly Property Loops As List(Of List(Of Entity))
            Get
                Return _loops
            End Get
        End Property

        Friend Property PatternNameInternal As String
            Get
                Return _patternName
            End Get
            Set(value As String)
                _patternName = value
            End Set
        End Property

        ''' <summary>Computes the pattern from the loops. The stand-in draws no pattern; what it checks is
        ''' what the host needs for it: at least one loop, and every loop closed.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
            ' The underEstimateNumLines argument is ignored here, since no pattern lines are
            ' generated.
            If _loops.Count = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "hatch without boundary")
            For Each l In _loops
                Dim closed As Boolean
                LoopSegments(l, closed)
                If Not closed Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "hatch boundary not closed")
            Next
        End Sub

        ''' <summary>The XY pieces and ring of each loop, with how deep it lies inside the other loops.</summary>
        Private Function LoopRings() As List(Of Tuple(Of List(Of WSeg), List(Of Teigha.Geometry.Point2d)))
            Dim r As New List(Of Tuple(Of List(Of WSeg), List(Of Teigha.Geometry.Point2d)))
            For Each l In _loops
                Dim closed As Boolean
                Dim segs = LoopSegments(l, closed)
                If segs.Count > 0 Then r.Add(Tuple.Create(segs, RingXY(segs)))
            Next
            Return r
        End Function

        ''' <summary>The hatched area: the outer loops less the islands inside them, as the style says
        ''' (Normal: every other nesting level is hatched; Outer: only the outermost level less the first
        ''' islands; Ignore: the outermost loops whole).</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim rings = LoopRings()
                Dim sum = 0.0
                For i = 0 To rings.Count - 1
                    Dim p = rings(i).Item2(0)
                    Dim depth = 0
                    For j = 0 To rings.Count - 1
                        If j <> i AndAlso InsideXY({rings(j).Item2}, p.X, p.Y) Then depth += 1
                    Next
                    Dim a = PiecesArea(rings(i).Item1)
                    Select Case _hatchStyle
                        Case HatchStyle.Ignore
                            If depth = 0 Then sum += a
                        Case HatchStyle.Outer
                            If depth = 0 Then sum += a
                            If depth = 1 Then sum -= a
                        Case Else
                            sum += If(depth Mod 2 = 0, a, -a)
                    End Select
                Next
                Return sum
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of WSeg)
            Return LoopRings().SelectMany(Function(t) t.Item1).ToList()
        End Function

        ''' <summary>The line families (angle in degrees, distance of the lines) of the host's built-in
        ''' predefined patterns that the stand-in knows (metric sizes).</summary>
        Private Shared ReadOnly s_patterns As New Dictionary(Of String, Double()())(StringComparer.OrdinalIgnoreCase) From {
            {"ANSI31", {New Double() {45, 3.175}}},
            {"ANSI37", {New Double() {45, 3.175}, New Double() {135, 3.175}}},
            {"LINE", {New Double() {0, 3.175}}},
            {"NET", {New Double() {0, 3.175}, New Double() {90, 3.175}}}}

        ''' <summary>What the hatch is made of: for SOLID its boundary loops, for a pattern the pattern's
        ''' lines inside the boundary (each family at the pattern angle, its distance times the pattern
        ''' scale). A pattern the stand-in doesn't know can't be exploded.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            If String.Equals(_patternName, "SOLID", StringComparison.OrdinalIgnoreCase) Then
                For Each l In _loops
                    For Each e In l
                        Dim c = DirectCast(e.Clone(), Entity)
                        c.CopyPropertiesFrom(Me)
                        entitySet.Add(c)
                    Next
                Next
                Return
            End If
            Dim families As Double()() = Nothing
            If Not s_patterns.TryGetValue(_patternName, families) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, "pattern " & _patternName)
            Dim rings = LoopRings()
            If rings.Count = 0 Then Return
            Dim z = rings(0).Item1(0).P0.Z
            Dim count = 0
            For Each fam In families
                Dim a = fam(0) * Math.PI / 180 + _patternAngle
                Dim dx = Math.Cos(a), dy = Math.Sin(a)
                Dim nx = -dy, ny = dx
                Dim gap = fam(1) * _patternScale
                If gap <= 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "pattern scale")
                Dim pts = rings.SelectMany(Function(r) r.Item2).ToList()
                Dim pmin = pts.Min(Function(p) p.X * nx + p.Y * ny), pmax = pts.Max(Function(p) p.X * nx + p.Y * ny)
                For k = CLng(Math.Ceiling(pmin / gap)) To CLng(Math.Floor(pmax / gap))
                    Dim off = k * gap
                    ' where the line crosses the ring edges, along its direction
                    Dim ts As New List(Of Double)
                    For Each r In rings
                        Dim ring = r.Item2
                        For i = 0 To ring.Count - 1
                            Dim p = ring(i), q = ring((i + 1) Mod ring.Count)
                            Dim sp = p.X * nx + p.Y * ny - off, sq = q.X * nx + q.Y * ny - off
                            If (sp > 0) = (sq > 0) Then Continue For
                            Dim f = sp / (sp - sq)
                            Dim x = p.X + (q.X - p.X) * f, y = p.Y + (q.Y - p.Y) * f
                            ts.Add(x * dx + y * dy)
                        Next
                    Next
                    ts.Sort()
                    For i = 0 To ts.Count - 2 Step 2
                        count += 1
                        If count > 100000 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "too many pattern lines")
                        Dim ln As New Line(New Teigha.Geometry.Point3d(off * nx + ts(i) * dx, off * ny + ts(i) * dy, z),
                                           New Teigha.Geometry.Point3d(off * nx + ts(i + 1) * dx, off * ny + ts(i + 1) * dy, z))
                        ln.CopyPropertiesFrom(Me)
                        entitySet.Add(ln)
                    Next
                Next
            Next
        End Sub

        Friend Overrides Function Areas() As List(Of List(Of Teigha.Geometry.Point2d))
            Return LoopRings().Select(Function(t) t.Item2).ToList()
        End Function

        ''' <summary>The box around the boundary loops.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(_loops.SelectMany(Function(l) l).Select(Function(e) e.GeometricExtents))
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            ' Only the cloned boundary curves are transformed, and PatternAngle and PatternScale
            ' stay as they were. In the host, rotating or scaling a hatch also turns and scales
            ' its pattern.
            AssertWriteEnabled()
            For Each l In _loops
                For Each e In l
                    e.TransformBy(transform)
                Next
            Next
        End Sub
    End Class

    ''' <summary>A flat area bounded by closed loops, parallel to the XY plane. The stand-in keeps it as a
    ''' polygon (NetTopologySuite; arcs divided into short chords) at an elevation.</summary>
    Public Class Region
        Inherits Entity

        Friend _shape As NetTopologySuite.Geometries.Geometry = NetTopologySuite.Geometries.Polygon.Empty
        Friend _elevation As Double

        Public Sub New()
        End Sub

        ''' <summary>Regions from the closed loops that the curves form: each closed curve, and each chain of
        ''' open curves that meet end to end and come back to their start, gives one region.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            If curveSegments Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            Dim result As New DBObjectCollection()
            Dim open As New List(Of Entity)
            For Each o As DBObject In curveSegments
                Dim c = TryCast(o, Curve)
                If c Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no curve")
                If c.ClosedCore OrElse (c.StartPoint.DistanceTo(c.EndPoint) = 0 AndAlso c.Segments().Count > 0) Then
                    result.Add(FromLoop(New List(Of Entity) From {c}, c))
                Else
                    open.Add(c)
                End If
            Next
            Do While open.Count > 0
                ' the longest chain that starts with the first curve left
                Dim chainCurves As New List(Of Entity) From {open(0)}
                open.RemoveAt(0)
                Dim closed As Boolean
                Dim grew = True
                Do While grew
                    grew = False
                    LoopSegments(chainCurves, closed)
                    If closed Then Exit Do
                    For k = 0 To open.Count - 1
                        Dim trial = chainCurves.Concat({open(k)}).ToList()
                        Dim c2 As Boolean
                        If LoopSegments(trial, c2).Count = trial.Sum(Function(e) DirectCast(e, Curve).Segments().Count) Then
                            chainCurves = trial
                            open.RemoveAt(k)
                            grew = True
                            Exit For
                        End If
                    Next
                Loop
                If Not closed Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "the curves do not form a closed loop")
                result.Add(FromLoop(chainCurves, DirectCast(chainCurves(0), Curve)))
            Loop
            Return result
        End Function

        Private Shared Function FromLoop(curves As List(Of Entity), template As Entity) As Region
            Dim closed As Boolean
            Dim segs = LoopSegments(curves, closed)
            Dim ring = RingXY(segs)
            Dim r As New Region()
            r.CopyPropertiesFrom(template)
            r._elevation = segs(0).P0.Z
            r._shape = PolygonOf(ring)
            Return r
        End Function

        Friend Shared ReadOnly Factory As New NetTopologySuite.Geometries.GeometryFactory()

        Friend Shared Function PolygonOf(ring As List(Of Teigha.Geometry.Point2d)) As NetTopologySuite.Geometries.Geometry
            Dim coords = ring.Select(Function(p) New NetTopologySuite.Geometries.Coordinate(p.X, p.Y)).ToList()
            coords.Add(coords(0))
            Dim poly = Factory.CreatePolygon(coords.ToArray())
            If Not poly.IsValid Then Return poly.Buffer(0)
            Return poly
        End Function

        ''' <summary>The enclosed area (holes taken out).</summary>
        Public ReadOnly Property Area As Double
            Get
                Return _shape.Area
            End Get
        End Property

        ''' <summary>Unites, intersects or subtracts the other region into this one; the other is left empty.</summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            AssertWriteEnabled()
            If otherRegion Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            Select Case operation
                Case BooleanOperationType.BoolUnite
                    _shape = _shape.Union(otherRegion._shape)
                Case BooleanOperationType.BoolIntersect
                    _shape = _shape.Intersection(otherRegion._shape)
                Case BooleanOperationType.BoolSubtract
                    _shape = _shape.Difference(otherRegion._shape)
            End Select
            DBObject.RunInternal(Sub() otherRegion.AssertWriteEnabled())
            otherRegion._shape = NetTopologySuite.Geometries.Polygon.Empty
        End Sub

        ''' <summary>The rings of the region (outer and holes) as XY point lists.</summary>
        Friend Function Rings() As List(Of List(Of Teigha.Geometry.Point2d))
            Dim r As New List(Of List(Of Teigha.Geometry.Point2d))
            For i = 0 To _shape.NumGeometries - 1
                Dim poly = TryCast(_shape.GetGeometryN(i), NetTopologySuite.Geometries.Polygon)
                If poly Is Nothing OrElse poly.IsEmpty Then Continue For
                For Each ring In {poly.ExteriorRing}.Concat(poly.InteriorRings)
                    Dim pts = ring.Coordinates.Select(Function(c) New Teigha.Geometry.Point2d(c.X, c.Y)).ToList()
                    pts.RemoveAt(pts.Count - 1)
                    r.Add(pts)
                Next
            Next
            Return r
        End Function

        Friend Overrides Function Outline() As List(Of WSeg)
            Dim r As New List(Of WSeg)
            For Each ring In Rings()
                For i = 0 To ring.Count - 1
                    Dim a = ring(i), b = ring((i + 1) Mod ring.Count)
                    r.Add(WSeg.Straight(New Teigha.Geometry.Point3d(a.X, a.Y, _elevation), New Teigha.Geometry.Point3d(b.X, b.Y, _elevation), i, i + 1))
                Next
            Next
            Return r
        End Function

        Friend Overrides Function Areas() As List(Of List(Of Teigha.Geometry.Point2d))
            Return Rings()
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If _shape.IsEmpty Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidExtents)
                Dim env = _shape.EnvelopeInternal
                Return New Extents3d(New Teigha.Geometry.Point3d(env.MinX, env.MinY, _elevation), New Teigha.Geometry.Point3d(env.MaxX, env.MaxY, _elevation))
            End Get
        End Property

        ''' <summary>Moves, turns or scales the region; it must stay parallel to the XY plane.</summary>
        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim n = Teigha.Geometry.Vector3d.XAxis.TransformBy(transform).Cross(Teigha.Geometry.Vector3d.YAxis.TransformBy(transform))
            ' The host's regions may lie in any plane, so a tilting transform is accepted there.
            ' This stub models only regions parallel to XY and throws NotApplicable instead.
            If Math.Abs(n.X) > 0.000000001 * n.Length OrElse Math.Abs(n.Y) > 0.000000001 * n.Length Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, "region tilted out of the XY plane")
            Dim elev = _elevation
            Dim shape = _shape.Copy()
            shape.Apply(New CoordinateTransform(transform, elev))
            shape.GeometryChanged()
            _shape = shape
            _elevation = New Teigha.Geometry.Point3d(0, 0, elev).TransformBy(transform).Z
        End Sub

        Private NotInheritable Class CoordinateTransform
            Implements NetTopologySuite.Geometries.ICoordinateSequenceFilter

            Private ReadOnly _m As Teigha.Geometry.Matrix3d
            Private ReadOnly _z As Double

            Friend Sub New(m As Teigha.Geometry.Matrix3d, z As Double)
                _m = m
                _z = z
            End Sub

            Public Sub Filter(seq As NetTopologySuite.Geometries.CoordinateSequence, i As Integer) Implements NetTopologySuite.Geometries.ICoordinateSequenceFilter.Filter
                Dim p = New Teigha.Geometry.Point3d(seq.GetX(i), seq.GetY(i), _z).TransformBy(_m)
                seq.SetX(i, p.X)
                seq.SetY(i, p.Y)
            End Sub

            Public ReadOnly Property Done As Boolean Implements NetTopologySuite.Geometries.ICoordinateSequenceFilter.Done
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property GeometryChanged As Boolean Implements NetTopologySuite.Geometries.ICoordinateSequenceFilter.GeometryChanged
                Get
                    Return True
                End Get
            End Property
        End Class

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _shape = _shape.Copy()
        End Sub
    End Class

    ''' <summary>A mesh of faces over shared vertices; vertices and faces are objects of the database.</summary>
    Public Class PolyFaceMesh
        Inherits Entity
        Implements IEnumerable

        Friend _vertices As New List(Of ObjectId)
        Friend _faces As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _vertices = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_vertices))
            _faces = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_faces))
        End Sub

        Public Function AppendVertex(vertexToAppend As PolyFaceMeshVertex) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            _db.AddObject(vertexToAppend, ObjectId)
            _vertices.Add(vertexToAppend.ObjectId)
            Return vertexToAppend.ObjectId
        End Function

        ''' <summary>Adds a face; its vertex numbers (1-based, negative = invisible edge) must name appended vertices.</summary>
        Public Function AppendFaceRecord(faceRecord As FaceRecord) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            For i = 0 To 3
                Dim v = Math.Abs(CInt(faceRecord.GetVertexAt(i)))
                If v > _vertices.Count Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "vertex " & v.ToString())
            Next
            _db.AddObject(faceRecord, ObjectId)
            _faces.Add(faceRecord.ObjectId)
            Return faceRecord.ObjectId
        End Function

        Private Function VertexPositions() As List(Of Teigha.Geometry.Point3d)
            Return _vertices.Select(Function(id) DirectCast(id.Target, PolyFaceMeshVertex).Position).ToList()
        End Function

        ''' <summary>The visible edges of the faces.</summary>
        Friend Overrides Function Outline() As List(Of WSeg)
            Dim pos = VertexPositions()
            Dim r As New List(Of WSeg)
            For Each fid In _faces
                Dim f = DirectCast(fid.Target, FaceRecord)
                Dim idx = Enumerable.Range(0, 4).Select(Function(k) CInt(f.GetVertexAt(k))).Where(Function(v) v <> 0).ToList()
                For k = 0 To idx.Count - 1
                    If idx(k) < 0 Then Continue For
                    r.Add(WSeg.Straight(pos(Math.Abs(idx(k)) - 1), pos(Math.Abs(idx((k + 1) Mod idx.Count)) - 1), k, k + 1))
                Next
            Next
            Return r
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(VertexPositions())
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            For Each p In VertexPositions()
                stretchPoints.Add(p)
            Next
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            For Each id In _vertices
                Dim v = DirectCast(id.Target, PolyFaceMeshVertex)
                DBObject.RunInternal(Sub() v.TransformBy(transform))
            Next
        End Sub

        ''' <summary>The ids of the mesh's vertices, then of its faces.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _vertices.Concat(_faces).ToList().GetEnumerator()
        End Function

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each id In _vertices.Concat(_faces)
                Dim o = id.Target
                If o IsNot Nothing AndAlso o._db IsNot Nothing AndAlso o._erased <> erasing Then DBObject.RunInternal(Sub() o.Erase(erasing))
            Next
        End Sub
    End Class

    Public Class PolyFaceMeshVertex
        Inherits Entity

        Private _position As Teigha.Geometry.Point3d

        Public Sub New(position As Teigha.Geometry.Point3d)
            _position = position
        End Sub

        Public Property Position As Teigha.Geometry.Point3d
            Get
                Return _position
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _position = value
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            _position = _position.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>One face of a polyface mesh: up to four vertex numbers (0 = unused).</summary>
    Public Class FaceRecord
        Inherits Entity

        Private ReadOnly _v(3) As Short

        Public Sub New(vertexIndex1 As Short, vertexIndex2 As Short, vertexIndex3 As Short, vertexIndex4 As Short)
            _v(0) = vertexIndex1
            _v(1) = vertexIndex2
            _v(2) = vertexIndex3
            _v(3) = vertexIndex4
        End Sub

        Public Function GetVertexAt(faceIndex As Integer) As Short
            If faceIndex < 0 OrElse faceIndex > 3 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidIndex, faceIndex.ToString())
            Return _v(faceIndex)
        End Function
    End Class

    ''' <summary>The definition of a raster image: the image file, shared by its placed references.</summary>
    Public Class RasterImageDef
        Inherits DBObject

        Private _sourceFileName As String = ""

        Public Sub New()
        End Sub

        Public Property SourceFileName As String
            Get
                Return _sourceFileName
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _sourceFileName = value
            End Set
        End Property

        ''' <summary>The drawing's image dictionary ("ACAD_IMAGE_DICT"); Null when it has none yet.</summary>
        Public Shared Function GetImageDictionary(database As Database) As ObjectId
            Return database.NamedDictionaryId("ACAD_IMAGE_DICT", False)
        End Function

        Public Shared Function CreateImageDictionary(database As Database) As ObjectId
            Return database.NamedDictionaryId("ACAD_IMAGE_DICT", True)
        End Function
    End Class

    ''' <summary>A placed raster image; of its placement only the vector along its height is kept.</summary>
    Public Class RasterImage
        Inherits Entity

        Private _v As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.YAxis
        Private _imageDefId As ObjectId

        Public Sub New()
        End Sub

        Public Property ImageDefId As ObjectId
            Get
                Return _imageDefId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                _imageDefId = value
            End Set
        End Property

        ''' <summary>Places the image: the lower left corner, the vector along its bottom edge (its width)
        ''' and the one along its left edge (its height). Of these the stand-in keeps the height vector.</summary>
        Public WriteOnly Property Orientation As Teigha.Geometry.CoordinateSystem3d
            Set(value As Teigha.Geometry.CoordinateSystem3d)
                ' This property is write-only here, while the host lets the orientation be read
                ' back. The origin and the width vector are dropped on assignment.
                AssertWriteEnabled()
                _v = value.Yaxis
            End Set
        End Property

        ''' <summary>The height of the placed image in drawing units.</summary>
        Public ReadOnly Property Height As Double
            Get
                Return _v.Length
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            ' Only the kept height vector is transformed, so no image position is tracked. In the
            ' host, the transform moves the whole placement.
            AssertWriteEnabled()
            _v = _v.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>A paper space viewport: a window (centre, width, height) onto the model (view centre,
    ''' view height), with layers frozen in it.</summary>
    Public Class Viewport
        Inherits Entity

        Private _centerPoint As Teigha.Geometry.Point3d
        Private _width As Double
        Private _height As Double
        Private _viewCenter As Teigha.Geometry.Point2d
        Private _viewHeight As Double = 1.0
        Private _on As Boolean
        Private _frozenLayers As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _frozenLayers = New List(Of ObjectId)(_frozenLayers)
        End Sub

        Public Property CenterPoint As Teigha.Geometry.Point3d
            Get
                Return _centerPoint
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _centerPoint = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _height = value
            End Set
        End Property

        Public Property ViewCenter As Teigha.Geometry.Point2d
            Get
                Return _viewCenter
            End Get
            Set(value As Teigha.Geometry.Point2d)
                AssertWriteEnabled()
                _viewCenter = value
            End Set
        End Property

        Public Property ViewHeight As Double
            Get
                Return _viewHeight
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _viewHeight = value
            End Set
        End Property

        ''' <summary>Paper units per model unit (Height / ViewHeight).</summary>
        Public Property CustomScale As Double
            Get
                Return _height / _viewHeight
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                If value <= 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "scale")
                _viewHeight = _height / value
            End Set
        End Property

        Public Property [On] As Boolean
            Get
                Return _on
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _on = value
            End Set
        End Property

        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            AssertWriteEnabled()
            Do While layerIds.MoveNext()
                Dim id = DirectCast(layerIds.Current, ObjectId)
                If Not _frozenLayers.Contains(id) Then _frozenLayers.Add(id)
            Loop
        End Sub

        Public Sub ThawLayersInViewport(layerIds As IEnumerator)
            AssertWriteEnabled()
            Do While layerIds.MoveNext()
                _frozenLayers.Remove(DirectCast(layerIds.Current, ObjectId))
            Loop
        End Sub

        ''' <summary>Redraws the viewport on the display. The stand-in host has no display, so there is
        ''' nothing to redraw.</summary>
        Public Sub UpdateDisplay()
        End Sub

        ''' <summary>Moves and scales the viewport's window on the sheet; the view height grows with it, so
        ''' the viewport keeps its scale and shows more or less of the model.</summary>
        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim s = UniformScaleInPlane(transform, New Ocs(Teigha.Geometry.Vector3d.ZAxis))
            _centerPoint = _centerPoint.TransformBy(transform)
            _width *= s
            _height *= s
            _viewHeight *= s
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(New Teigha.Geometry.Point3d(_centerPoint.X - _width / 2, _centerPoint.Y - _height / 2, _centerPoint.Z),
                                     New Teigha.Geometry.Point3d(_centerPoint.X + _width / 2, _centerPoint.Y + _height / 2, _centerPoint.Z))
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of WSeg)
            Dim e = GeometricExtents
            Return BoxOutline(New List(Of Teigha.Geometry.Point3d) From {e.MinPoint, New Teigha.Geometry.Point3d(e.MaxPoint.X, e.MinPoint.Y, e.MinPoint.Z),
                                                                         e.MaxPoint, New Teigha.Geometry.Point3d(e.MinPoint.X, e.MaxPoint.Y, e.MinPoint.Z)})
        End Function

        Friend ReadOnly Property FrozenLayers As List(Of ObjectId)
            Get
                Return _frozenLayers
            End Get
        End Property
    End Class

End Namespace

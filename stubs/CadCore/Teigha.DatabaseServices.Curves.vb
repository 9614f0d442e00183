' Stand-in for the CAD host's curves: Curve (start/end, parameters, distances, closest points, offsets,
' area) and the lines, arcs, circles and polylines of a drawing, with their explode and join. The geometry
' is exact; the pieces it works on are in Teigha.DatabaseServices.CurveGeometry.vb.
Namespace Teigha.DatabaseServices

    Public MustInherit Class Curve
        Inherits Entity

        Protected Sub New()
        End Sub

        ''' <summary>The point at parameter 0 (every curve here starts at parameter 0).</summary>
        Public Overridable ReadOnly Property StartPoint As Teigha.Geometry.Point3d
            Get
                Return GetPointAtParameter(0.0)
            End Get
        End Property

        Public Overridable ReadOnly Property EndPoint As Teigha.Geometry.Point3d
            Get
                Return GetPointAtParameter(EndParam)
            End Get
        End Property

        Public MustOverride ReadOnly Property EndParam As Double

        Public ReadOnly Property Closed As Boolean
            Get
                Return ClosedCore
            End Get
        End Property

        Friend Overridable ReadOnly Property ClosedCore As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The enclosed area (an open curve counts as closed by its chord).</summary>
        Public MustOverride ReadOnly Property Area As Double

        Public MustOverride Function GetPointAtParameter(value As Double) As Teigha.Geometry.Point3d

        Public MustOverride Function GetDistanceAtParameter(value As Double) As Double

        ''' <summary>The straight and circular pieces of the curve, in order, with their parameters.</summary>
        Friend MustOverride Function Segments() As List(Of WSeg)

        ''' <summary>Per piece: may it be extended before its start and after its end (the ends of an open
        ''' curve; a line both ways, an arc to its full circle)?</summary>
        Friend Overridable Function ExtendFlags(count As Integer) As List(Of Boolean())
            Dim r As New List(Of Boolean())
            For i = 0 To count - 1
                r.Add({Not ClosedCore AndAlso i = 0, Not ClosedCore AndAlso i = count - 1})
            Next
            Return r
        End Function

        ''' <summary>The point of the curve nearest to the given point; with extend, the curve's open ends
        ''' are taken as extended.</summary>
        Public Function GetClosestPointTo(givenPoint As Teigha.Geometry.Point3d, extend As Boolean) As Teigha.Geometry.Point3d
            Dim segs = Segments()
            If segs.Count = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "empty curve")
            Dim flags = ExtendFlags(segs.Count)
            Dim best = segs(0).P0
            Dim bestD = Double.MaxValue
            For i = 0 To segs.Count - 1
                Dim p = segs(i).PointAt(segs(i).ClosestU(givenPoint, extend AndAlso flags(i)(0), extend AndAlso flags(i)(1)))
                Dim d = p.DistanceTo(givenPoint)
                If d < bestD Then
                    bestD = d
                    best = p
                End If
            Next
            Return best
        End Function

        ''' <summary>The parameter of a point on the curve; throws for a point off it.</summary>
        Public Overridable Function GetParameterAtPoint(point As Teigha.Geometry.Point3d) As Double
            Dim segs = Segments()
            Dim tol = TolAt(Math.Max(Math.Abs(point.X), Math.Max(Math.Abs(point.Y), Math.Abs(point.Z)))) * 100
            Dim bestD = Double.MaxValue, bestT = 0.0
            For Each s In segs
                Dim u = s.ClosestU(point, False, False)
                Dim d = s.PointAt(u).DistanceTo(point)
                If d < bestD - tol Then
                    bestD = d
                    bestT = s.ParamAt(u)
                End If
            Next
            If bestD > tol Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "point not on the curve")
            Return bestT
        End Function

        ''' <summary>The curves offset by the distance: positive to the right of the direction of travel
        ''' (outward for a counter-clockwise closed curve, a larger circle or arc), negative to the left.
        ''' Empty when nothing is left (a circle offset inward past its centre).</summary>
        Public Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            Dim r As New DBObjectCollection()
            For Each c In OffsetCore(offsetDist)
                c.CopyPropertiesFrom(Me)
                r.Add(c)
            Next
            Return r
        End Function

        Friend MustOverride Function OffsetCore(dist As Double) As List(Of Curve)

        Friend Overrides Function Outline() As List(Of WSeg)
            Return Segments()
        End Function

        Friend Sub CheckParameter(value As Double)
            Dim tol = 0.000000001 * Math.Max(1.0, Math.Abs(EndParam))
            If value < -tol OrElse value > EndParam + tol Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "parameter " & value.ToString(Globalization.CultureInfo.InvariantCulture) & " not on the curve")
        End Sub
    End Class

    ''' <summary>A path of straight and arc segments in a plane (the geometry of polylines): vertices in
    ''' plane coordinates, a bulge per vertex (tan of a quarter of the arc angle, positive = counter-clockwise).</summary>
    Friend NotInheritable Class BulgePath
        Friend ReadOnly Pts As List(Of Teigha.Geometry.Point2d)
        Friend ReadOnly Bulges As List(Of Double)
        Friend ReadOnly IsClosed As Boolean
        Friend ReadOnly Elevation As Double
        Friend ReadOnly Plane As Ocs

        Friend Sub New(pts As List(Of Teigha.Geometry.Point2d), bulges As List(Of Double), closed As Boolean, elevation As Double, normal As Teigha.Geometry.Vector3d)
            Me.Pts = pts
            Me.Bulges = bulges
            IsClosed = closed
            Me.Elevation = elevation
            Plane = New Ocs(normal)
        End Sub

        Friend ReadOnly Property SegmentCount As Integer
            Get
                If Pts.Count = 0 Then Return 0
                Return If(IsClosed, Pts.Count, Pts.Count - 1)
            End Get
        End Property

        Friend Function World(p As Teigha.Geometry.Point2d) As Teigha.Geometry.Point3d
            Return Plane.ToWorld(p.X, p.Y, Elevation)
        End Function

        ''' <summary>The segments as pieces in world coordinates; segment i runs from parameter i to i + 1.</summary>
        Friend Function Pieces() As List(Of WSeg)
            Dim ps = PathPieces(Pts, Bulges, IsClosed)
            Dim r As New List(Of WSeg)
            For i = 0 To ps.Count - 1
                r.Add(ToWSeg(ps(i), Plane, Elevation, i, i + 1))
            Next
            Return r
        End Function

        ''' <summary>The vertices in world coordinates.</summary>
        Friend Function WorldVertices() As List(Of Teigha.Geometry.Point3d)
            Return Pts.Select(Function(p) World(p)).ToList()
        End Function

        Private Sub Segment(i As Integer, ByRef a As Teigha.Geometry.Point2d, ByRef b As Teigha.Geometry.Point2d, ByRef bulge As Double)
            a = Pts(i)
            b = Pts((i + 1) Mod Pts.Count)
            bulge = Bulges(i)
        End Sub

        ''' <summary>Arc data of a bulged segment: centre, radius, start angle, signed sweep.</summary>
        Private Shared Sub ArcOf(a As Teigha.Geometry.Point2d, b As Teigha.Geometry.Point2d, bulge As Double,
                                 ByRef cx As Double, ByRef cy As Double, ByRef r As Double, ByRef a0 As Double, ByRef sweep As Double)
            Dim dx = b.X - a.X, dy = b.Y - a.Y
            Dim c = Math.Sqrt(dx * dx + dy * dy)
            sweep = 4.0 * Math.Atan(bulge)
            Dim k = (1.0 - bulge * bulge) / (4.0 * bulge)
            cx = (a.X + b.X) / 2 - dy * k
            cy = (a.Y + b.Y) / 2 + dx * k
            r = c * (1 + bulge * bulge) / (4.0 * Math.Abs(bulge))
            a0 = Math.Atan2(a.Y - cy, a.X - cx)
        End Sub

        Private Shared Function SegmentLength(a As Teigha.Geometry.Point2d, b As Teigha.Geometry.Point2d, bulge As Double) As Double
            Dim c = a.GetDistanceTo(b)
            If bulge = 0 OrElse c = 0 Then Return c
            Dim cx, cy, r, a0, sweep As Double
            ArcOf(a, b, bulge, cx, cy, r, a0, sweep)
            Return r * Math.Abs(sweep)
        End Function

        Private Shared Function SegmentPoint(a As Teigha.Geometry.Point2d, b As Teigha.Geometry.Point2d, bulge As Double, t As Double) As Teigha.Geometry.Point2d
            If bulge = 0 OrElse a.GetDistanceTo(b) = 0 Then Return New Teigha.Geometry.Point2d(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t)
            Dim cx, cy, r, a0, sweep As Double
            ArcOf(a, b, bulge, cx, cy, r, a0, sweep)
            Dim ang = a0 + sweep * t
            Return New Teigha.Geometry.Point2d(cx + r * Math.Cos(ang), cy + r * Math.Sin(ang))
        End Function

        Friend ReadOnly Property EndParam As Double
            Get
                Return SegmentCount
            End Get
        End Property

        Private Sub Locate(param As Double, ByRef i As Integer, ByRef t As Double)
            Dim n = SegmentCount
            If n = 0 Then
                i = -1
                t = 0
                Return
            End If
            i = CInt(Math.Floor(param))
            If i >= n Then i = n - 1
            If i < 0 Then i = 0
            t = param - i
        End Sub

        Friend Function PointAt(param As Double) As Teigha.Geometry.Point3d
            Dim i As Integer, t As Double
            Locate(param, i, t)
            If i < 0 Then
                If Pts.Count = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no vertices")
                Return World(Pts(0))
            End If
            Dim a, b As Teigha.Geometry.Point2d, bulge As Double
            Segment(i, a, b, bulge)
            Return World(SegmentPoint(a, b, bulge, t))
        End Function

        Friend Function DistanceAt(param As Double) As Double
            Dim i As Integer, t As Double
            Locate(param, i, t)
            If i < 0 Then Return 0
            Dim d = 0.0
            Dim a, b As Teigha.Geometry.Point2d, bulge As Double
            For k = 0 To i - 1
                Segment(k, a, b, bulge)
                d += SegmentLength(a, b, bulge)
            Next
            Segment(i, a, b, bulge)
            Return d + SegmentLength(a, b, bulge) * t
        End Function

        ''' <summary>The parameter of a point that lies on the path; throws for a point off it.</summary>
        Friend Function ParamAt(point As Teigha.Geometry.Point3d) As Double
            Dim q = Plane.ToPlane(point)
            Dim scale = 1.0
            For Each p In Pts
                scale = Math.Max(scale, Math.Max(Math.Abs(p.X), Math.Abs(p.Y)))
            Next
            Dim tol = Math.Max(0.00000001, scale * 0.000000000001)
            If Math.Abs(q.Z - Elevation) > tol Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "point not on the curve")
            Dim p2 = New Teigha.Geometry.Point2d(q.X, q.Y)
            Dim a, b As Teigha.Geometry.Point2d, bulge As Double
            For i = 0 To SegmentCount - 1
                Segment(i, a, b, bulge)
                Dim c = a.GetDistanceTo(b)
                If p2.GetDistanceTo(a) <= tol Then Return i
                If c = 0 Then Continue For
                If bulge = 0 Then
                    Dim ux = (b.X - a.X) / c, uy = (b.Y - a.Y) / c
                    Dim s = (p2.X - a.X) * ux + (p2.Y - a.Y) * uy
                    Dim off = Math.Abs(-(p2.X - a.X) * uy + (p2.Y - a.Y) * ux)
                    If off <= tol AndAlso s >= -tol AndAlso s <= c + tol Then Return i + Math.Min(1.0, Math.Max(0.0, s / c))
                Else
                    Dim cx, cy, r, a0, sweep As Double
                    ArcOf(a, b, bulge, cx, cy, r, a0, sweep)
                    If Math.Abs(Math.Sqrt((p2.X - cx) ^ 2 + (p2.Y - cy) ^ 2) - r) > tol Then Continue For
                    Dim ang = Math.Atan2(p2.Y - cy, p2.X - cx) - a0
                    If sweep > 0 Then
                        Do While ang < 0 : ang += 2 * Math.PI : Loop
                        Do While ang > 2 * Math.PI : ang -= 2 * Math.PI : Loop
                    Else
                        Do While ang > 0 : ang -= 2 * Math.PI : Loop
                        Do While ang < -2 * Math.PI : ang += 2 * Math.PI : Loop
                    End If
                    Dim t = ang / sweep
                    If t >= -tol / r AndAlso t <= 1 + tol / r Then Return i + Math.Min(1.0, Math.Max(0.0, t))
                End If
            Next
            If SegmentCount > 0 AndAlso p2.GetDistanceTo(Pts((SegmentCount) Mod Pts.Count)) <= tol Then Return SegmentCount
            Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "point not on the curve")
        End Function

        ''' <summary>The enclosed area (closing chord for an open path), always positive.</summary>
        Friend ReadOnly Property Area As Double
            Get
                Dim n = Pts.Count
                If n < 2 Then Return 0
                Dim sum = 0.0
                For i = 0 To n - 1
                    Dim a = Pts(i), b = Pts((i + 1) Mod n)
                    sum += a.X * b.Y - b.X * a.Y
                Next
                sum /= 2
                For i = 0 To SegmentCount - 1
                    Dim a, b As Teigha.Geometry.Point2d, bulge As Double
                    Segment(i, a, b, bulge)
                    If bulge = 0 OrElse a.GetDistanceTo(b) = 0 Then Continue For
                    Dim cx, cy, r, a0, sweep As Double
                    ArcOf(a, b, bulge, cx, cy, r, a0, sweep)
                    Dim th = Math.Abs(sweep)
                    sum += Math.Sign(bulge) * r * r / 2 * (th - Math.Sin(th))
                Next
                Return Math.Abs(sum)
            End Get
        End Property

        ''' <summary>The box around the path (arcs included exactly).</summary>
        Friend Function Extents() As Extents3d
            Dim pts3 = WorldVertices()
            For i = 0 To SegmentCount - 1
                Dim a, b As Teigha.Geometry.Point2d, bulge As Double
                Segment(i, a, b, bulge)
                If bulge = 0 OrElse a.GetDistanceTo(b) = 0 Then Continue For
                Dim cx, cy, r, a0, sweep As Double
                ArcOf(a, b, bulge, cx, cy, r, a0, sweep)
                ' extreme points of the arc along the world axes
                For Each axis In {Teigha.Geometry.Vector3d.XAxis, Teigha.Geometry.Vector3d.YAxis, Teigha.Geometry.Vector3d.ZAxis}
                    Dim ux = Plane.XAxis.Dot(axis), uy = Plane.YAxis.Dot(axis)
                    If ux = 0 AndAlso uy = 0 Then Continue For
                    Dim phi = Math.Atan2(uy, ux)
                    For Each ang In {phi, phi + Math.PI}
                        If AngleOnArc(ang, a0, sweep) Then pts3.Add(World(New Teigha.Geometry.Point2d(cx + r * Math.Cos(ang), cy + r * Math.Sin(ang))))
                    Next
                Next
            Next
            Return Extents3d.Around(pts3)
        End Function

        Friend Shared Function AngleOnArc(ang As Double, a0 As Double, sweep As Double) As Boolean
            Dim d = ang - a0
            If sweep > 0 Then
                d = d - 2 * Math.PI * Math.Floor(d / (2 * Math.PI))
                Return d <= sweep
            Else
                d = -d
                d = d - 2 * Math.PI * Math.Floor(d / (2 * Math.PI))
                Return d <= -sweep
            End If
        End Function
    End Class

    ''' <summary>A lightweight polyline: 2D vertices with bulges and widths in a plane.</summary>
    Public Class Polyline
        Inherits Curve

        Friend Structure Vertex
            Friend Pt As Teigha.Geometry.Point2d
            Friend Bulge As Double
            Friend StartWidth As Double
            Friend EndWidth As Double
        End Structure

        Friend _vertices As New List(Of Vertex)
        Private _closed As Boolean
        Private _elevation As Double
        Private _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis
        Private _plinegen As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The vertex count is ignored here. In the host library it only reserves room for that
        ''' many vertices, so there too the polyline starts with none.
        ''' </summary>
        Public Sub New(vertices As Integer)
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _vertices = New List(Of Vertex)(_vertices)
        End Sub

        Friend Function Path() As BulgePath
            Return New BulgePath(_vertices.Select(Function(v) v.Pt).ToList(), _vertices.Select(Function(v) v.Bulge).ToList(), _closed, _elevation, _normal)
        End Function

        Friend Sub SetGeometry(pts As List(Of Teigha.Geometry.Point2d), bulges As List(Of Double), closed As Boolean, elevation As Double, normal As Teigha.Geometry.Vector3d)
            _vertices = pts.Select(Function(p, i) New Vertex With {.Pt = p, .Bulge = bulges(i)}).ToList()
            _closed = closed
            _elevation = elevation
            _normal = normal
        End Sub

        Private Sub CheckIndex(index As Integer)
            If index < 0 OrElse index >= _vertices.Count Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidIndex, index.ToString())
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _vertices.Count
            End Get
        End Property

        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _closed = value
            End Set
        End Property

        Public Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _elevation = value
            End Set
        End Property

        Public Property Normal As Teigha.Geometry.Vector3d
            Get
                Return _normal
            End Get
            Set(value As Teigha.Geometry.Vector3d)
                AssertWriteEnabled()
                _normal = value.Normalized()
            End Set
        End Property

        Public Property Plinegen As Boolean
            Get
                Return _plinegen
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _plinegen = value
            End Set
        End Property

        ''' <summary>The common width of all segments (throws when the widths differ).</summary>
        Public Property ConstantWidth As Double
            Get
                If _vertices.Count = 0 Then Return 0
                Dim w = _vertices(0).StartWidth
                For Each v In _vertices
                    If v.StartWidth <> w OrElse v.EndWidth <> w Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable)
                Next
                Return w
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                For i = 0 To _vertices.Count - 1
                    Dim v = _vertices(i)
                    v.StartWidth = value
                    v.EndWidth = value
                    _vertices(i) = v
                Next
            End Set
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Teigha.Geometry.Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            AssertWriteEnabled()
            If index < 0 OrElse index > _vertices.Count Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidIndex, index.ToString())
            _vertices.Insert(index, New Vertex With {.Pt = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Sub RemoveVertexAt(index As Integer)
            AssertWriteEnabled()
            CheckIndex(index)
            _vertices.RemoveAt(index)
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Teigha.Geometry.Point2d
            CheckIndex(index)
            Return _vertices(index).Pt
        End Function

        Public Function GetPoint3dAt(index As Integer) As Teigha.Geometry.Point3d
            CheckIndex(index)
            Return New Ocs(_normal).ToWorld(_vertices(index).Pt.X, _vertices(index).Pt.Y, _elevation)
        End Function

        Public Sub SetPointAt(index As Integer, pt As Teigha.Geometry.Point2d)
            AssertWriteEnabled()
            CheckIndex(index)
            Dim v = _vertices(index)
            v.Pt = pt
            _vertices(index) = v
        End Sub

        Public Function GetBulgeAt(index As Integer) As Double
            CheckIndex(index)
            Return _vertices(index).Bulge
        End Function

        Friend Overrides ReadOnly Property ClosedCore As Boolean
            Get
                Return _closed
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Path().EndParam
            End Get
        End Property

        Public Overrides ReadOnly Property Area As Double
            Get
                Return Path().Area
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Teigha.Geometry.Point3d
            CheckParameter(value)
            Return Path().PointAt(value)
        End Function

        Public Overrides Function GetParameterAtPoint(point As Teigha.Geometry.Point3d) As Double
            Return Path().ParamAt(point)
        End Function

        Friend Overrides Function Segments() As List(Of WSeg)
            Return Path().Pieces()
        End Function

        Friend Overrides Function OffsetCore(dist As Double) As List(Of Curve)
            Dim bp = Path()
            Dim pieces = OffsetPieces(PathPieces(bp.Pts, bp.Bulges, _closed), _closed, dist)
            Dim r As New List(Of Curve)
            If pieces.Count = 0 Then Return r
            Dim pts As New List(Of Teigha.Geometry.Point2d), bulges As New List(Of Double)
            PiecesToVertices(pieces, _closed, pts, bulges)
            Dim pl As New Polyline() With {._closed = _closed, ._elevation = _elevation, ._normal = _normal}
            For i = 0 To pts.Count - 1
                pl._vertices.Add(New Vertex With {.Pt = pts(i), .Bulge = bulges(i)})
            Next
            r.Add(pl)
            Return r
        End Function

        ''' <summary>The lines and arcs of the segments.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each c In ExplodeSegments(Segments())
                c.CopyPropertiesFrom(Me)
                entitySet.Add(c)
            Next
        End Sub

        Friend Overrides Sub JoinCore(others As Entity())
            Dim plane = New Ocs(_normal)
            Dim bp = Path()
            Dim pieces = PathPieces(bp.Pts, bp.Bulges, _closed)
            Dim closed = _closed
            JoinPieces(pieces, closed, others.Select(Function(e) PiecesInPlane(DirectCast(e, Curve), plane)).ToList())
            Dim pts As New List(Of Teigha.Geometry.Point2d), bulges As New List(Of Double)
            PiecesToVertices(pieces, closed, pts, bulges)
            _vertices = pts.Select(Function(p, i) New Vertex With {.Pt = p, .Bulge = bulges(i)}).ToList()
            _closed = closed
        End Sub

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return Path().DistanceAt(value)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Path().Extents()
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            For Each p In Path().WorldVertices()
                stretchPoints.Add(p)
            Next
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim oldOcs As New Ocs(_normal)
            Dim hasArcs = _vertices.Any(Function(v) v.Bulge <> 0)
            Dim s As Double
            If hasArcs OrElse _vertices.Any(Function(v) v.StartWidth <> 0 OrElse v.EndWidth <> 0) Then
                s = UniformScaleInPlane(transform, oldOcs)
            Else
                s = 1.0
            End If
            Dim newNormal = oldOcs.XAxis.TransformBy(transform).Cross(oldOcs.YAxis.TransformBy(transform))
            If newNormal.Length = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.CannotScaleNonUniformly)
            newNormal = newNormal.Normalized()
            Dim mirror = IsMirroring(transform)
            If mirror Then newNormal = -newNormal
            Dim newOcs As New Ocs(newNormal)
            Dim newVerts As New List(Of Vertex)
            Dim elev = 0.0
            For i = 0 To _vertices.Count - 1
                Dim v = _vertices(i)
                Dim w = oldOcs.ToWorld(v.Pt.X, v.Pt.Y, _elevation).TransformBy(transform)
                Dim q = newOcs.ToPlane(w)
                elev = q.Z
                v.Pt = New Teigha.Geometry.Point2d(q.X, q.Y)
                If mirror Then v.Bulge = -v.Bulge
                v.StartWidth *= s
                v.EndWidth *= s
                newVerts.Add(v)
            Next
            If _vertices.Count = 0 Then elev = newOcs.ToPlane(oldOcs.ToWorld(0, 0, _elevation).TransformBy(transform)).Z
            _vertices = newVerts
            _normal = newNormal
            _elevation = elev
        End Sub
    End Class

    Public Class Line
        Inherits Curve

        Private _start As Teigha.Geometry.Point3d
        Private _end As Teigha.Geometry.Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Teigha.Geometry.Point3d, pointer2 As Teigha.Geometry.Point3d)
            _start = pointer1
            _end = pointer2
        End Sub

        Public Shadows Property StartPoint As Teigha.Geometry.Point3d
            Get
                Return _start
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _start = value
            End Set
        End Property

        Public Shadows Property EndPoint As Teigha.Geometry.Point3d
            Get
                Return _end
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _end = value
            End Set
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _start.DistanceTo(_end)
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Length
            End Get
        End Property

        Public Overrides ReadOnly Property Area As Double
            Get
                Return 0.0
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Teigha.Geometry.Point3d
            CheckParameter(value)
            Dim l = Length
            If l = 0 Then Return _start
            Return _start + (_end - _start).MultiplyBy(value / l)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return value
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around({_start, _end})
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            stretchPoints.Add(_start)
            stretchPoints.Add(_end)
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            _start = _start.TransformBy(transform)
            _end = _end.TransformBy(transform)
        End Sub

        Friend Overrides Function Segments() As List(Of WSeg)
            Return New List(Of WSeg) From {WSeg.Straight(_start, _end, 0, Length)}
        End Function

        ''' <summary>A line moved to the right of its direction (seen from above the XY plane).</summary>
        Friend Overrides Function OffsetCore(dist As Double) As List(Of Curve)
            Dim d = (_end - _start)
            Dim side = d.Cross(Teigha.Geometry.Vector3d.ZAxis).Normalized()
            If side.Length = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "line without direction in the XY plane")
            Dim m = side.MultiplyBy(dist)
            Return New List(Of Curve) From {New Line(_start + m, _end + m)}
        End Function
    End Class

    ''' <summary>A circular arc, counter-clockwise about its normal from the start angle to the end angle
    ''' (angles in the plane of the normal, radians). Parameters are the angles.</summary>
    Public Class Arc
        Inherits Curve

        Friend _center As Teigha.Geometry.Point3d
        Friend _radius As Double
        Friend _startAngle As Double
        Friend _endAngle As Double
        Friend _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis

        Public Sub New()
        End Sub

        Public Sub New(center As Teigha.Geometry.Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, Teigha.Geometry.Vector3d.ZAxis, radius, startAngle, endAngle)
        End Sub

        Public Sub New(center As Teigha.Geometry.Point3d, normal As Teigha.Geometry.Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            _center = center
            _normal = normal.Normalized()
            _radius = radius
            _startAngle = NormAngle(startAngle)
            _endAngle = NormAngle(endAngle)
        End Sub

        Friend Shared Function NormAngle(a As Double) As Double
            a -= 2 * Math.PI * Math.Floor(a / (2 * Math.PI))
            Return a
        End Function

        ''' <summary>
        ''' This is read-only in this stub, while the host library's Arc lets it be set. The same
        ''' holds for Radius, StartAngle, EndAngle and Normal below, which the library's Arc also
        ''' exposes with setters.
        ''' </summary>
        Public ReadOnly Property Center As Teigha.Geometry.Point3d
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return _radius
            End Get
        End Property

        Public ReadOnly Property StartAngle As Double
            Get
                Return _startAngle
            End Get
        End Property

        Public ReadOnly Property EndAngle As Double
            Get
                Return _endAngle
            End Get
        End Property

        Public ReadOnly Property Normal As Teigha.Geometry.Vector3d
            Get
                Return _normal
            End Get
        End Property

        ''' <summary>The angle the arc sweeps (0 .. 2π).</summary>
        Friend ReadOnly Property Sweep As Double
            Get
                Dim s = _endAngle - _startAngle
                If s <= 0 Then s += 2 * Math.PI
                Return s
            End Get
        End Property

        Private Function Piece() As WSeg
            Dim o As New Ocs(_normal)
            Dim c = o.ToPlane(_center)
            Return WSeg.Circular(o, c.Z, c.X, c.Y, _radius, _startAngle, Sweep, _startAngle, _startAngle + Sweep)
        End Function

        Friend Overrides Function Segments() As List(Of WSeg)
            Return New List(Of WSeg) From {Piece()}
        End Function

        Public Overrides ReadOnly Property StartPoint As Teigha.Geometry.Point3d
            Get
                Return Piece().PointAt(0)
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint As Teigha.Geometry.Point3d
            Get
                Return Piece().PointAt(1)
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return _startAngle + Sweep
            End Get
        End Property

        ''' <summary>The area between the arc and its chord.</summary>
        Public Overrides ReadOnly Property Area As Double
            Get
                Return _radius * _radius / 2 * (Sweep - Math.Sin(Sweep))
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Teigha.Geometry.Point3d
            CheckAngle(value)
            Return Piece().PointAt((value - _startAngle) / Sweep)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckAngle(value)
            Return _radius * (value - _startAngle)
        End Function

        Private Sub CheckAngle(value As Double)
            Dim tol = 0.000000001
            If value < _startAngle - tol OrElse value > _startAngle + Sweep + tol Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "parameter not on the arc")
        End Sub

        Friend Overrides Function ExtendFlags(count As Integer) As List(Of Boolean())
            Return New List(Of Boolean()) From {New Boolean() {True, True}}
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim s = Piece()
                Return New BulgePath(New List(Of Teigha.Geometry.Point2d) From {ToPlane2d(s.P0), ToPlane2d(s.P1)},
                                     New List(Of Double) From {Math.Tan(Sweep / 4), 0}, False, s.Elev, _normal).Extents()
            End Get
        End Property

        Private Function ToPlane2d(p As Teigha.Geometry.Point3d) As Teigha.Geometry.Point2d
            Dim q = New Ocs(_normal).ToPlane(p)
            Return New Teigha.Geometry.Point2d(q.X, q.Y)
        End Function

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            Dim s = Piece()
            stretchPoints.Add(s.P0)
            stretchPoints.Add(s.PointAt(0.5))
            stretchPoints.Add(s.P1)
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim s = Piece()
            Dim k = UniformScaleInPlane(transform, New Ocs(_normal))
            Dim p0 = s.P0.TransformBy(transform), p1 = s.P1.TransformBy(transform)
            Dim n = s.Plane.XAxis.TransformBy(transform).Cross(s.Plane.YAxis.TransformBy(transform)).Normalized()
            If IsMirroring(transform) Then
                ' a mirrored arc turns the other way: it runs from the old end to the old start
                n = -n
                Dim t = p0 : p0 = p1 : p1 = t
            End If
            _center = _center.TransformBy(transform)
            _radius *= k
            _normal = n
            Dim o As New Ocs(n)
            Dim c = o.ToPlane(_center), a = o.ToPlane(p0), b = o.ToPlane(p1)
            _startAngle = NormAngle(Math.Atan2(a.Y - c.Y, a.X - c.X))
            _endAngle = NormAngle(Math.Atan2(b.Y - c.Y, b.X - c.X))
        End Sub

        Friend Overrides Function OffsetCore(dist As Double) As List(Of Curve)
            Dim r As New List(Of Curve)
            If _radius + dist <= 0 Then Return r
            r.Add(New Arc(_center, _normal, _radius + dist, _startAngle, _endAngle))
            Return r
        End Function
    End Class

    Public Class Circle
        Inherits Curve

        Private _center As Teigha.Geometry.Point3d
        Private _radius As Double
        Private _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis

        Public Sub New(center As Teigha.Geometry.Point3d, normal As Teigha.Geometry.Vector3d, radius As Double)
            _center = center
            _normal = normal.Normalized()
            _radius = radius
        End Sub

        Friend Overrides ReadOnly Property ClosedCore As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return 2 * Math.PI
            End Get
        End Property

        Public Overrides ReadOnly Property Area As Double
            Get
                Return Math.PI * _radius * _radius
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Teigha.Geometry.Point3d
            CheckParameter(value)
            Dim o As New Ocs(_normal)
            Return _center + o.VectorToWorld(_radius * Math.Cos(value), _radius * Math.Sin(value))
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return _radius * value
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim o As New Ocs(_normal)
                Dim pts As New List(Of Teigha.Geometry.Point3d)
                For Each axis In {Teigha.Geometry.Vector3d.XAxis, Teigha.Geometry.Vector3d.YAxis, Teigha.Geometry.Vector3d.ZAxis}
                    Dim ux = o.XAxis.Dot(axis), uy = o.YAxis.Dot(axis)
                    Dim l = Math.Sqrt(ux * ux + uy * uy)
                    If l = 0 Then
                        pts.Add(_center)
                    Else
                        pts.Add(_center + o.VectorToWorld(_radius * ux / l, _radius * uy / l))
                        pts.Add(_center - o.VectorToWorld(_radius * ux / l, _radius * uy / l))
                    End If
                Next
                Return Extents3d.Around(pts)
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            stretchPoints.Add(_center)
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim o As New Ocs(_normal)
            Dim s = UniformScaleInPlane(transform, o)
            _center = _center.TransformBy(transform)
            _radius *= s
            Dim n = _normal.TransformBy(transform)
            If n.Length > 0 Then _normal = n.Normalized()
        End Sub

        ''' <summary>
        ''' This is read-only here, unlike the host library's Circle, where Center and Radius can
        ''' also be set.
        ''' </summary>
        Public ReadOnly Property Center As Teigha.Geometry.Point3d
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return _radius
            End Get
        End Property

        Friend ReadOnly Property NormalInternal As Teigha.Geometry.Vector3d
            Get
                Return _normal
            End Get
        End Property

        Friend Overrides Function Segments() As List(Of WSeg)
            Dim o As New Ocs(_normal)
            Dim c = o.ToPlane(_center)
            Return New List(Of WSeg) From {WSeg.Circular(o, c.Z, c.X, c.Y, _radius, 0, 2 * Math.PI, 0, 2 * Math.PI)}
        End Function

        Friend Overrides Function OffsetCore(dist As Double) As List(Of Curve)
            Dim r As New List(Of Curve)
            If _radius + dist <= 0 Then Return r
            r.Add(New Circle(_center, _normal, _radius + dist))
            Return r
        End Function
    End Class

    ''' <summary>A 2D polyline whose vertices are kept with it (simple polylines: straight and arc segments).</summary>
    Public Class Polyline2d
        Inherits Curve

        Private _points As New List(Of Teigha.Geometry.Point2d)
        Private _bulges As New List(Of Double)
        Private _type As Poly2dType = Poly2dType.SimplePoly
        Private _closed As Boolean
        Private _elevation As Double
        Private _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis

        Public Sub New()
        End Sub

        ''' <summary>Vertices from the points (their X and Y; the elevation is given), one bulge per vertex
        ''' (the segment widths are not kept).</summary>
        Public Sub New(type As Poly2dType, vertices As Teigha.Geometry.Point3dCollection, elevation As Double, closed As Boolean,
                       startWidth As Double, endWidth As Double, bulges As Teigha.Geometry.DoubleCollection)
            _type = type
            _elevation = elevation
            _closed = closed
            For i = 0 To vertices.Count - 1
                _points.Add(New Teigha.Geometry.Point2d(vertices(i).X, vertices(i).Y))
                _bulges.Add(If(bulges IsNot Nothing AndAlso i < bulges.Count, bulges(i), 0.0))
            Next
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _points = New List(Of Teigha.Geometry.Point2d)(_points)
            _bulges = New List(Of Double)(_bulges)
        End Sub

        Friend ReadOnly Property VertexCount As Integer
            Get
                Return _points.Count
            End Get
        End Property

        ''' <summary>The vertex in world coordinates.</summary>
        Friend Function VertexPosition(index As Integer) As Teigha.Geometry.Point3d
            If index < 0 OrElse index >= _points.Count Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidIndex, index.ToString())
            Return New Ocs(_normal).ToWorld(_points(index).X, _points(index).Y, _elevation)
        End Function

        Friend Function VertexBulge(index As Integer) As Double
            If index < 0 OrElse index >= _points.Count Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidIndex, index.ToString())
            Return _bulges(index)
        End Function

        Private Function Path() As BulgePath
            ' the stand-in computes no fit or spline curves (drawing files bring their generated vertices as a simple polyline)
            If _type <> Poly2dType.SimplePoly Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, "curve-fit and spline polylines")
            Return New BulgePath(_points, _bulges, _closed, _elevation, _normal)
        End Function

        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _closed = value
            End Set
        End Property

        Friend Overrides ReadOnly Property ClosedCore As Boolean
            Get
                Return _closed
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Path().EndParam
            End Get
        End Property

        Public Overrides ReadOnly Property Area As Double
            Get
                Return Path().Area
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Teigha.Geometry.Point3d
            CheckParameter(value)
            Return Path().PointAt(value)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return Path().DistanceAt(value)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Path().Extents()
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            For Each p In Path().WorldVertices()
                stretchPoints.Add(p)
            Next
        End Sub

        Friend Overrides Function Segments() As List(Of WSeg)
            Return Path().Pieces()
        End Function

        Friend ReadOnly Property Elevation As Double
            Get
                Return _elevation
            End Get
        End Property

        Friend ReadOnly Property NormalInternal As Teigha.Geometry.Vector3d
            Get
                Return _normal
            End Get
        End Property

        Friend Sub SetGeometry(pts As List(Of Teigha.Geometry.Point2d), bulges As List(Of Double), closed As Boolean, elevation As Double, normal As Teigha.Geometry.Vector3d)
            _points = pts
            _bulges = bulges
            _closed = closed
            _elevation = elevation
            _normal = normal
        End Sub

        ''' <summary>The same geometry as a lightweight polyline, whose rules (transform, offset, join) this one follows.</summary>
        Private Function AsPolyline() As Polyline
            Dim pl As New Polyline()
            pl.SetGeometry(_points, _bulges, _closed, _elevation, _normal)
            Return pl
        End Function

        Private Sub SetGeometry(pl As Polyline)
            SetGeometry(pl._vertices.Select(Function(v) v.Pt).ToList(), pl._vertices.Select(Function(v) v.Bulge).ToList(), pl.Closed, pl.Elevation, pl.Normal)
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim pl = AsPolyline()
            pl.TransformBy(transform)
            SetGeometry(pl)
        End Sub

        Friend Overrides Function OffsetCore(dist As Double) As List(Of Curve)
            Dim r As New List(Of Curve)
            For Each pl As Polyline In AsPolyline().OffsetCore(dist)
                Dim p As New Polyline2d()
                p.SetGeometry(pl)
                r.Add(p)
            Next
            Return r
        End Function

        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each c In ExplodeSegments(Segments())
                c.CopyPropertiesFrom(Me)
                entitySet.Add(c)
            Next
        End Sub

        Friend Overrides Sub JoinCore(others As Entity())
            Dim pl = AsPolyline()
            pl.JoinCore(others)
            SetGeometry(pl)
        End Sub
    End Class

End Namespace

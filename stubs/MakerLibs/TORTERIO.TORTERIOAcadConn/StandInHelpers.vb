' Helpers shared by the stand-ins of the maker's host libraries (no part of the maker's API): the points
' of a curve, a polyline through points, and the conversion of curves to NetTopologySuite geometry.
Namespace TORTERIO.TORTERIOAcadConn

    Friend Module StandInHelpers

        ''' <summary>Arc segments are followed in this many steps.</summary>
        Friend Const ArcSteps As Integer = 16

        ''' <summary>
        ''' The points along the curve from its start to its end (a closed curve ends at its start point):
        ''' the vertices of polylines and lines, with arcs followed in ArcSteps steps; other curves
        ''' (circles, arcs, splines) in 64 steps.
        ''' </summary>
        Friend Function CurvePoints(C As Teigha.DatabaseServices.Curve) As List(Of Teigha.Geometry.Point3d)
            Dim pts As New List(Of Teigha.Geometry.Point3d)
            Dim endParam As Double = C.EndParam
            If TypeOf C Is Teigha.DatabaseServices.Line Then
                pts.Add(C.StartPoint)
                pts.Add(C.EndPoint)
            ElseIf TypeOf C Is Teigha.DatabaseServices.Polyline OrElse TypeOf C Is Teigha.DatabaseServices.Polyline2d Then
                ' parameter i is vertex i; a segment whose middle lies off its chord is an arc
                Dim n As Integer = CInt(Math.Ceiling(endParam - 0.000000001))
                For i As Integer = 0 To n - 1
                    Dim p0 = C.GetPointAtParameter(i)
                    Dim p1 = C.GetPointAtParameter(Math.Min(i + 1.0, endParam))
                    Dim pm = C.GetPointAtParameter(Math.Min(i + 0.5, endParam))
                    pts.Add(p0)
                    If DistanceToSegment2d(pm, p0, p1) > 0.000000001 * Math.Max(1.0, p0.DistanceTo(p1)) Then
                        For k As Integer = 1 To ArcSteps - 1
                            pts.Add(C.GetPointAtParameter(Math.Min(i + k / CDbl(ArcSteps), endParam)))
                        Next
                    End If
                Next
                pts.Add(C.GetPointAtParameter(endParam))
            Else
                For k As Integer = 0 To 64
                    pts.Add(C.GetPointAtParameter(endParam * k / 64.0))
                Next
            End If
            ' drop repeated points
            Dim result As New List(Of Teigha.Geometry.Point3d)
            For Each p In pts
                If result.Count = 0 OrElse result(result.Count - 1).DistanceTo(p) > 0 Then result.Add(p)
            Next
            Return result
        End Function

        ''' <summary>The distance in X and Y from P to the segment A-B.</summary>
        Friend Function DistanceToSegment2d(P As Teigha.Geometry.Point3d, A As Teigha.Geometry.Point3d, B As Teigha.Geometry.Point3d) As Double
            Dim dx = B.X - A.X, dy = B.Y - A.Y
            Dim len2 = dx * dx + dy * dy
            Dim t = 0.0
            If len2 > 0 Then t = Math.Max(0.0, Math.Min(1.0, ((P.X - A.X) * dx + (P.Y - A.Y) * dy) / len2))
            Return Math.Sqrt((P.X - A.X - t * dx) ^ 2 + (P.Y - A.Y - t * dy) ^ 2)
        End Function

        ''' <summary>The closed polyline through the points (in X and Y, at elevation Z of the first).</summary>
        Friend Function PolylineFromPoints(Pts As IList(Of Teigha.Geometry.Point3d), Closed As Boolean) As Teigha.DatabaseServices.Polyline
            Dim pl As New Teigha.DatabaseServices.Polyline()
            Dim n = Pts.Count
            ' a closed ring repeats its first point at the end; the polyline closes itself
            If Closed AndAlso n > 1 AndAlso Pts(0).DistanceTo(Pts(n - 1)) = 0 Then n -= 1
            For i As Integer = 0 To n - 1
                pl.AddVertexAt(i, New Teigha.Geometry.Point2d(Pts(i).X, Pts(i).Y), 0, 0, 0)
            Next
            If n > 0 Then pl.Elevation = Pts(0).Z
            pl.Closed = Closed
            Return pl
        End Function

        ' ---------------- NetTopologySuite ----------------

        Friend ReadOnly GeometryFactory As New NetTopologySuite.Geometries.GeometryFactory()

        ''' <summary>The curve as a line string in X and Y (Nothing for fewer than two distinct points).</summary>
        Friend Function ToLineString(C As Teigha.DatabaseServices.Curve) As NetTopologySuite.Geometries.LineString
            Dim pts = CurvePoints(C)
            If pts.Count < 2 Then Return Nothing
            Return GeometryFactory.CreateLineString(pts.Select(Function(p) New NetTopologySuite.Geometries.Coordinate(p.X, p.Y)).ToArray())
        End Function

    End Module

End Namespace

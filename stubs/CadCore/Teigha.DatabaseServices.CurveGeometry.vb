' Stand-in for the geometry engine behind the CAD host's curves and entities: curves as pieces (straight
' segments and circular arcs), closest points, intersections (in the XY projection), offsets, joins, and the
' outlines that picking and window selection test against. Friend helpers of this assembly, not host API.
Namespace Teigha.DatabaseServices

    ''' <summary>One straight or circular piece of a curve. A line piece runs from P0 to P1 in space; an arc
    ''' lies in a plane (OCS at an elevation) with centre (Cx, Cy), radius R, start angle A0 and signed sweep
    ''' Sw in plane coordinates. T0 and T1 are the curve's parameters at the piece's start and end.</summary>
    Friend NotInheritable Class WSeg
        Friend IsArc As Boolean
        Friend P0 As Teigha.Geometry.Point3d
        Friend P1 As Teigha.Geometry.Point3d
        Friend Plane As Ocs
        Friend Elev As Double
        Friend Cx, Cy, R, A0, Sw As Double
        Friend T0, T1 As Double

        Friend Shared Function Straight(p0 As Teigha.Geometry.Point3d, p1 As Teigha.Geometry.Point3d, t0 As Double, t1 As Double) As WSeg
            Return New WSeg With {.P0 = p0, .P1 = p1, .T0 = t0, .T1 = t1}
        End Function

        Friend Shared Function Circular(plane As Ocs, elev As Double, cx As Double, cy As Double, r As Double, a0 As Double, sw As Double, t0 As Double, t1 As Double) As WSeg
            Dim s As New WSeg With {.IsArc = True, .Plane = plane, .Elev = elev, .Cx = cx, .Cy = cy, .R = r, .A0 = a0, .Sw = sw, .T0 = t0, .T1 = t1}
            s.P0 = s.PointAt(0)
            s.P1 = s.PointAt(1)
            Return s
        End Function

        ''' <summary>The point at the fraction u of the piece (u outside 0 .. 1 extends it).</summary>
        Friend Function PointAt(u As Double) As Teigha.Geometry.Point3d
            If Not IsArc Then Return P0 + (P1 - P0).MultiplyBy(u)
            Dim a = A0 + Sw * u
            Return Plane.ToWorld(Cx + R * Math.Cos(a), Cy + R * Math.Sin(a), Elev)
        End Function

        ''' <summary>The same piece run the other way.</summary>
        Friend Function Reversed() As WSeg
            Dim r = DirectCast(MemberwiseClone(), WSeg)
            r.P0 = P1
            r.P1 = P0
            r.T0 = T1
            r.T1 = T0
            If IsArc Then
                r.A0 = A0 + Sw
                r.Sw = -Sw
            End If
            Return r
        End Function

        Friend Function ParamAt(u As Double) As Double
            Return T0 + (T1 - T0) * u
        End Function

        Friend ReadOnly Property Length As Double
            Get
                If IsArc Then Return R * Math.Abs(Sw)
                Return P0.DistanceTo(P1)
            End Get
        End Property

        ''' <summary>The fraction u of the point of the piece nearest to p; with extend the piece continues
        ''' beyond its start (before) and end (after): a line as a ray, an arc as its full circle.</summary>
        Friend Function ClosestU(p As Teigha.Geometry.Point3d, before As Boolean, after As Boolean) As Double
            If Not IsArc Then
                Dim d = P1 - P0
                Dim l2 = d.Dot(d)
                If l2 = 0 Then Return 0
                Dim u = (p - P0).Dot(d) / l2
                If u < 0 AndAlso Not before Then u = 0
                If u > 1 AndAlso Not after Then u = 1
                Return u
            End If
            Dim q = Plane.ToPlane(p)
            Dim dx = q.X - Cx, dy = q.Y - Cy
            If dx = 0 AndAlso dy = 0 Then Return 0
            Dim ang = Math.Atan2(dy, dx)
            Dim uu = AngleFraction(ang)
            If uu <= 1 Then Return uu
            If before OrElse after Then Return uu
            ' off the arc: the nearer end
            If PointAt(0).DistanceTo(p) <= PointAt(1).DistanceTo(p) Then Return 0
            Return 1
        End Function

        ''' <summary>The fraction (0 .. 2π/|Sw|) at which the arc, turning in its direction, reaches the angle.</summary>
        Friend Function AngleFraction(ang As Double) As Double
            Dim d = If(Sw >= 0, ang - A0, A0 - ang)
            d -= 2 * Math.PI * Math.Floor(d / (2 * Math.PI))
            Dim sweep = Math.Abs(Sw)
            If d > sweep + 0.000000001 AndAlso 2 * Math.PI - d < 0.000000001 Then d = 0
            Return d / sweep
        End Function

        ' ---- the piece in the XY projection ----

        ''' <summary>True when the arc's plane is the XY plane (turned up or down), so that it stays a circle in XY.</summary>
        Friend ReadOnly Property FlatInXY As Boolean
            Get
                Return Not IsArc OrElse Math.Abs(Math.Abs(Plane.ZAxis.Z) - 1) < 0.000000001
            End Get
        End Property

        ''' <summary>Centre, start angle and signed sweep of the arc as seen from above (XY).</summary>
        Friend Sub CircleXY(ByRef x As Double, ByRef y As Double, ByRef a0 As Double, ByRef sw As Double)
            If Not FlatInXY Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, "arc not parallel to the XY plane")
            Dim c = Plane.ToWorld(Cx, Cy, Elev)
            x = c.X
            y = c.Y
            Dim s = PointAt(0)
            a0 = Math.Atan2(s.Y - y, s.X - x)
            sw = If(Plane.ZAxis.Z > 0, Me.Sw, -Me.Sw)
        End Sub

        ''' <summary>The fraction u of a point given in XY that lies on the line or circle of the piece.</summary>
        Friend Function FractionOfXY(x As Double, y As Double) As Double
            If Not IsArc Then
                Dim dx = P1.X - P0.X, dy = P1.Y - P0.Y
                Dim l2 = dx * dx + dy * dy
                If l2 = 0 Then Return 0
                Return ((x - P0.X) * dx + (y - P0.Y) * dy) / l2
            End If
            Dim cx, cy, a0, sw As Double
            CircleXY(cx, cy, a0, sw)
            Dim w As New WSeg With {.IsArc = True, .A0 = a0, .Sw = sw}
            Return w.AngleFraction(Math.Atan2(y - cy, x - cx))
        End Function
    End Class

    ''' <summary>Geometry on pieces: distances, intersections in XY, offsets and joins in a plane.</summary>
    Friend Module CurveMath

        Friend Const Tol As Double = 0.0000000001

        ''' <summary>A tolerance for comparing points near the given coordinates.</summary>
        Friend Function TolAt(scale As Double) As Double
            Return Math.Max(0.00000001, Math.Abs(scale) * 0.000000000001)
        End Function

        ''' <summary>The shortest distance from p to the pieces in XY (heights ignored).</summary>
        Friend Function DistanceXY(segs As IEnumerable(Of WSeg), p As Teigha.Geometry.Point3d) As Double
            Dim best = Double.MaxValue
            Dim flat = New Teigha.Geometry.Point3d(p.X, p.Y, 0)
            For Each s In segs
                Dim d As Double
                If s.IsArc AndAlso s.FlatInXY Then
                    Dim cx, cy, a0, sw As Double
                    s.CircleXY(cx, cy, a0, sw)
                    Dim ang = Math.Atan2(p.Y - cy, p.X - cx)
                    Dim w As New WSeg With {.IsArc = True, .A0 = a0, .Sw = sw}
                    If w.AngleFraction(ang) <= 1 Then
                        d = Math.Abs(Math.Sqrt((p.X - cx) ^ 2 + (p.Y - cy) ^ 2) - s.R)
                    Else
                        d = Math.Min(Hyp(p.X - s.P0.X, p.Y - s.P0.Y), Hyp(p.X - s.P1.X, p.Y - s.P1.Y))
                    End If
                Else
                    Dim a = New Teigha.Geometry.Point3d(s.P0.X, s.P0.Y, 0), b = New Teigha.Geometry.Point3d(s.P1.X, s.P1.Y, 0)
                    Dim l = WSeg.Straight(a, b, 0, 1)
                    d = l.PointAt(l.ClosestU(flat, False, False)).DistanceTo(flat)
                End If
                If d < best Then best = d
            Next
            Return best
        End Function

        Friend Function Hyp(dx As Double, dy As Double) As Double
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        ''' <summary>True when the point lies inside the closed outlines (even-odd rule, XY).</summary>
        Friend Function InsideXY(loops As IEnumerable(Of List(Of Teigha.Geometry.Point2d)), x As Double, y As Double) As Boolean
            Dim inside = False
            For Each ring In loops
                Dim n = ring.Count
                For i = 0 To n - 1
                    Dim a = ring(i), b = ring((i + 1) Mod n)
                    If (a.Y > y) <> (b.Y > y) Then
                        Dim xc = a.X + (y - a.Y) * (b.X - a.X) / (b.Y - a.Y)
                        If x < xc Then inside = Not inside
                    End If
                Next
            Next
            Return inside
        End Function

        ''' <summary>The XY outline of pieces as a ring of points (arcs divided into short chords).</summary>
        Friend Function RingXY(segs As IEnumerable(Of WSeg)) As List(Of Teigha.Geometry.Point2d)
            Dim ring As New List(Of Teigha.Geometry.Point2d)
            For Each s In segs
                Dim n = If(s.IsArc, Math.Max(4, CInt(Math.Ceiling(Math.Abs(s.Sw) / (Math.PI / 64)))), 1)
                For k = 0 To n - 1
                    Dim p = s.PointAt(k / n)
                    ring.Add(New Teigha.Geometry.Point2d(p.X, p.Y))
                Next
            Next
            Return ring
        End Function

        ''' <summary>The points where the pieces of a and b meet in XY; each point lies on a (its height too).
        ''' extendA/extendB: the pieces of that side may be extended (see Extendable).</summary>
        Friend Function IntersectXY(a As List(Of WSeg), b As List(Of WSeg), extendA As List(Of Boolean()), extendB As List(Of Boolean())) As List(Of Teigha.Geometry.Point3d)
            Dim result As New List(Of Teigha.Geometry.Point3d)
            For i = 0 To a.Count - 1
                For j = 0 To b.Count - 1
                    Dim ea = If(extendA Is Nothing, {False, False}, extendA(i))
                    Dim eb = If(extendB Is Nothing, {False, False}, extendB(j))
                    For Each xy In MeetXY(a(i), b(j))
                        Dim ua = a(i).FractionOfXY(xy.X, xy.Y), ub = b(j).FractionOfXY(xy.X, xy.Y)
                        If Not OnPiece(a(i), ua, ea) OrElse Not OnPiece(b(j), ub, eb) Then Continue For
                        Dim p = a(i).PointAt(ua)
                        p = New Teigha.Geometry.Point3d(xy.X, xy.Y, p.Z)
                        If Not result.Any(Function(q) Hyp(q.X - p.X, q.Y - p.Y) <= TolAt(Math.Max(Math.Abs(p.X), Math.Abs(p.Y)))) Then result.Add(p)
                    Next
                Next
            Next
            Return result
        End Function

        Private Function OnPiece(s As WSeg, u As Double, ext As Boolean()) As Boolean
            Dim t = 0.000000001
            If s.IsArc Then
                If ext(0) OrElse ext(1) Then Return True
                Return u <= 1 + t / Math.Max(Math.Abs(s.Sw), t) OrElse u * Math.Abs(s.Sw) >= 2 * Math.PI - t
            End If
            If u < -t AndAlso Not ext(0) Then Return False
            If u > 1 + t AndAlso Not ext(1) Then Return False
            Return True
        End Function

        ''' <summary>The points where the line or circle of s meets that of t in XY.</summary>
        Friend Function MeetXY(s As WSeg, t As WSeg) As List(Of Teigha.Geometry.Point2d)
            If Not s.IsArc AndAlso Not t.IsArc Then Return LineLine(s.P0.X, s.P0.Y, s.P1.X, s.P1.Y, t.P0.X, t.P0.Y, t.P1.X, t.P1.Y)
            If s.IsArc AndAlso t.IsArc Then
                Dim x1, y1, a1, w1, x2, y2, a2, w2 As Double
                s.CircleXY(x1, y1, a1, w1)
                t.CircleXY(x2, y2, a2, w2)
                Return CircleCircle(x1, y1, s.R, x2, y2, t.R)
            End If
            Dim ln = If(s.IsArc, t, s), arc = If(s.IsArc, s, t)
            Dim cx, cy, a0, sw As Double
            arc.CircleXY(cx, cy, a0, sw)
            Return LineCircle(ln.P0.X, ln.P0.Y, ln.P1.X, ln.P1.Y, cx, cy, arc.R)
        End Function

        ''' <summary>Where two lines (through a-b and c-d) meet; for overlapping collinear pieces, the ends of the overlap.</summary>
        Friend Function LineLine(ax As Double, ay As Double, bx As Double, by As Double, cx As Double, cy As Double, dx As Double, dy As Double) As List(Of Teigha.Geometry.Point2d)
            Dim r As New List(Of Teigha.Geometry.Point2d)
            Dim ux = bx - ax, uy = by - ay, vx = dx - cx, vy = dy - cy
            Dim den = ux * vy - uy * vx
            Dim lu = Hyp(ux, uy), lv = Hyp(vx, vy)
            If lu = 0 OrElse lv = 0 Then Return r
            If Math.Abs(den) <= 0.000000000001 * lu * lv Then
                ' parallel: collinear pieces meet along their overlap
                Dim off = Math.Abs((cx - ax) * uy - (cy - ay) * ux) / lu
                If off > TolAt(Math.Max(Math.Abs(ax), Math.Abs(ay))) Then Return r
                Dim t0 = ((cx - ax) * ux + (cy - ay) * uy) / (lu * lu)
                Dim t1 = ((dx - ax) * ux + (dy - ay) * uy) / (lu * lu)
                Dim lo = Math.Max(0, Math.Min(t0, t1)), hi = Math.Min(1, Math.Max(t0, t1))
                If lo > hi + 0.000000001 Then Return r
                r.Add(New Teigha.Geometry.Point2d(ax + ux * lo, ay + uy * lo))
                If hi - lo > 0.000000001 Then r.Add(New Teigha.Geometry.Point2d(ax + ux * hi, ay + uy * hi))
                Return r
            End If
            Dim t = ((cx - ax) * vy - (cy - ay) * vx) / den
            r.Add(New Teigha.Geometry.Point2d(ax + ux * t, ay + uy * t))
            Return r
        End Function

        Friend Function LineCircle(ax As Double, ay As Double, bx As Double, by As Double, cx As Double, cy As Double, rad As Double) As List(Of Teigha.Geometry.Point2d)
            Dim r As New List(Of Teigha.Geometry.Point2d)
            Dim ux = bx - ax, uy = by - ay
            Dim l = Hyp(ux, uy)
            If l = 0 Then Return r
            ux /= l : uy /= l
            Dim s = (cx - ax) * ux + (cy - ay) * uy
            Dim fx = ax + ux * s, fy = ay + uy * s
            Dim d = Hyp(cx - fx, cy - fy)
            Dim tol = TolAt(Math.Max(rad, Math.Max(Math.Abs(cx), Math.Abs(cy))))
            If d > rad + tol Then Return r
            If Math.Abs(d - rad) <= tol Then
                r.Add(New Teigha.Geometry.Point2d(fx, fy))
                Return r
            End If
            Dim h = Math.Sqrt(rad * rad - d * d)
            r.Add(New Teigha.Geometry.Point2d(fx - ux * h, fy - uy * h))
            r.Add(New Teigha.Geometry.Point2d(fx + ux * h, fy + uy * h))
            Return r
        End Function

        Friend Function CircleCircle(x1 As Double, y1 As Double, r1 As Double, x2 As Double, y2 As Double, r2 As Double) As List(Of Teigha.Geometry.Point2d)
            Dim r As New List(Of Teigha.Geometry.Point2d)
            Dim d = Hyp(x2 - x1, y2 - y1)
            Dim tol = TolAt(Math.Max(Math.Max(r1, r2), Math.Max(Math.Abs(x1), Math.Abs(y1))))
            If d <= tol OrElse d > r1 + r2 + tol OrElse d < Math.Abs(r1 - r2) - tol Then Return r
            Dim a = (r1 * r1 - r2 * r2 + d * d) / (2 * d)
            Dim h2 = r1 * r1 - a * a
            Dim h = If(h2 > 0, Math.Sqrt(h2), 0)
            Dim mx = x1 + a * (x2 - x1) / d, my = y1 + a * (y2 - y1) / d
            If h <= tol Then
                r.Add(New Teigha.Geometry.Point2d(mx, my))
                Return r
            End If
            r.Add(New Teigha.Geometry.Point2d(mx + h * (y2 - y1) / d, my - h * (x2 - x1) / d))
            r.Add(New Teigha.Geometry.Point2d(mx - h * (y2 - y1) / d, my + h * (x2 - x1) / d))
            Return r
        End Function

        ' ---------------- pieces of a path in its plane (offsets, joins) ----------------

        ''' <summary>A piece of a path in plane coordinates: a line from S to E, or an arc from S to E about C
        ''' (Ccw: counter-clockwise).</summary>
        Friend NotInheritable Class PSeg
            Friend IsArc As Boolean
            Friend S As Teigha.Geometry.Point2d
            Friend E As Teigha.Geometry.Point2d
            Friend C As Teigha.Geometry.Point2d
            Friend R As Double
            Friend Ccw As Boolean

            Friend Function Copy() As PSeg
                Return DirectCast(MemberwiseClone(), PSeg)
            End Function

            ''' <summary>The sweep from S to E in the arc's direction (0 .. 2π).</summary>
            Friend Function Sweep() As Double
                Dim a0 = Math.Atan2(S.Y - C.Y, S.X - C.X), a1 = Math.Atan2(E.Y - C.Y, E.X - C.X)
                Dim d = If(Ccw, a1 - a0, a0 - a1)
                d -= 2 * Math.PI * Math.Floor(d / (2 * Math.PI))
                Return d
            End Function

            ''' <summary>The bulge of the piece at S.</summary>
            Friend Function Bulge() As Double
                If Not IsArc Then Return 0
                Dim b = Math.Tan(Sweep() / 4)
                Return If(Ccw, b, -b)
            End Function

            Friend Shared Function FromBulge(a As Teigha.Geometry.Point2d, b As Teigha.Geometry.Point2d, bulge As Double) As PSeg
                If bulge = 0 OrElse a.GetDistanceTo(b) = 0 Then Return New PSeg With {.S = a, .E = b}
                Dim dx = b.X - a.X, dy = b.Y - a.Y
                Dim c = Hyp(dx, dy)
                Dim k = (1.0 - bulge * bulge) / (4.0 * bulge)
                Dim cx = (a.X + b.X) / 2 - dy * k, cy = (a.Y + b.Y) / 2 + dx * k
                Return New PSeg With {.IsArc = True, .S = a, .E = b, .C = New Teigha.Geometry.Point2d(cx, cy),
                                      .R = c * (1 + bulge * bulge) / (4.0 * Math.Abs(bulge)), .Ccw = bulge > 0}
            End Function

            Friend Function Reversed() As PSeg
                Dim r = Copy()
                r.S = E
                r.E = S
                r.Ccw = Not Ccw
                Return r
            End Function

            ''' <summary>The direction of travel at S (unit).</summary>
            Friend Function DirAtStart() As Teigha.Geometry.Vector3d
                If Not IsArc Then Return New Teigha.Geometry.Vector3d(E.X - S.X, E.Y - S.Y, 0).Normalized()
                Dim rx = S.X - C.X, ry = S.Y - C.Y
                Return If(Ccw, New Teigha.Geometry.Vector3d(-ry, rx, 0), New Teigha.Geometry.Vector3d(ry, -rx, 0)).Normalized()
            End Function
        End Class

        ''' <summary>The pieces of a vertex list with bulges (closed: the last vertex joins the first).</summary>
        Friend Function PathPieces(pts As IList(Of Teigha.Geometry.Point2d), bulges As IList(Of Double), closed As Boolean) As List(Of PSeg)
            Dim r As New List(Of PSeg)
            Dim n = pts.Count
            Dim m = If(closed, n, n - 1)
            For i = 0 To m - 1
                r.Add(PSeg.FromBulge(pts(i), pts((i + 1) Mod n), bulges(i)))
            Next
            Return r
        End Function

        ''' <summary>The offset of a path of pieces by dist to the right of its direction of travel (negative:
        ''' to the left): each piece moved, neighbours trimmed or extended to meet (an arc about the vertex where
        ''' they can't meet), pieces that turn over dropped. Nothing when nothing is left.</summary>
        Friend Function OffsetPieces(pieces As List(Of PSeg), closed As Boolean, dist As Double) As List(Of PSeg)
            Dim orig As New List(Of PSeg)
            Dim moved As New List(Of PSeg)
            For Each p In pieces
                If p.S.GetDistanceTo(p.E) = 0 Then Continue For
                Dim q = p.Copy()
                If p.IsArc Then
                    ' right of a counter-clockwise arc is outside
                    Dim nr = If(p.Ccw, p.R + dist, p.R - dist)
                    If nr <= 0 Then Continue For
                    q.R = nr
                    q.S = Along(p.C, p.S, nr)
                    q.E = Along(p.C, p.E, nr)
                Else
                    Dim d = p.DirAtStart()
                    Dim rx = d.Y * dist, ry = -d.X * dist
                    q.S = New Teigha.Geometry.Point2d(p.S.X + rx, p.S.Y + ry)
                    q.E = New Teigha.Geometry.Point2d(p.E.X + rx, p.E.Y + ry)
                End If
                orig.Add(p)
                moved.Add(q)
            Next
            For round = 0 To orig.Count + 1
                If moved.Count = 0 Then Return moved
                Dim trimmed = JoinMoved(orig, moved, closed, dist)
                Dim bad = -1
                For i = 0 To trimmed.Count - 1
                    If trimmed(i).Source < 0 Then Continue For
                    If TurnedOver(orig(trimmed(i).Source), trimmed(i).Piece) Then bad = trimmed(i).Source : Exit For
                Next
                If bad < 0 Then
                    Dim result = trimmed.Select(Function(t) t.Piece).ToList()
                    If closed AndAlso result.Count < 2 Then Return New List(Of PSeg)
                    Return result
                End If
                orig.RemoveAt(bad)
                moved.RemoveAt(bad)
            Next
            Return New List(Of PSeg)
        End Function

        Private Structure Trimmed
            Friend Piece As PSeg
            Friend Source As Integer
        End Structure

        Private Function Along(c As Teigha.Geometry.Point2d, p As Teigha.Geometry.Point2d, r As Double) As Teigha.Geometry.Point2d
            Dim l = c.GetDistanceTo(p)
            Return New Teigha.Geometry.Point2d(c.X + (p.X - c.X) * r / l, c.Y + (p.Y - c.Y) * r / l)
        End Function

        ''' <summary>The moved pieces with each pair of neighbours made to meet.</summary>
        Private Function JoinMoved(orig As List(Of PSeg), moved As List(Of PSeg), closed As Boolean, dist As Double) As List(Of Trimmed)
            Dim n = moved.Count
            Dim segs = moved.Select(Function(m) m.Copy()).ToList()
            Dim fillets As New Dictionary(Of Integer, PSeg)
            Dim last = If(closed, n - 1, n - 2)
            For i = 0 To last
                Dim a = segs(i), b = segs((i + 1) Mod n)
                If a.E.GetDistanceTo(b.S) <= TolAt(Math.Max(Math.Abs(a.E.X), Math.Abs(a.E.Y))) Then
                    b.S = a.E
                    Continue For
                End If
                ' the corner the two pieces turned around
                Dim v = orig(i).E
                Dim cands = MeetPlane(a, b)
                If cands.Count > 0 Then
                    Dim x = cands.OrderBy(Function(c) c.GetDistanceTo(v)).First()
                    a.E = x
                    b.S = x
                Else
                    fillets(i) = New PSeg With {.IsArc = True, .S = a.E, .E = b.S, .C = v, .R = Math.Abs(dist),
                                                .Ccw = CrossZ(orig(i).E, a.E, b.S) > 0}
                End If
            Next
            Dim r As New List(Of Trimmed)
            For i = 0 To n - 1
                r.Add(New Trimmed With {.Piece = segs(i), .Source = i})
                If fillets.ContainsKey(i) Then r.Add(New Trimmed With {.Piece = fillets(i), .Source = -1})
            Next
            Return r
        End Function

        Private Function CrossZ(o As Teigha.Geometry.Point2d, a As Teigha.Geometry.Point2d, b As Teigha.Geometry.Point2d) As Double
            Return (a.X - o.X) * (b.Y - o.Y) - (a.Y - o.Y) * (b.X - o.X)
        End Function

        ''' <summary>Where the line or circle of a meets that of b (plane coordinates).</summary>
        Private Function MeetPlane(a As PSeg, b As PSeg) As List(Of Teigha.Geometry.Point2d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                Dim r = LineLine(a.S.X, a.S.Y, a.E.X, a.E.Y, b.S.X, b.S.Y, b.E.X, b.E.Y)
                If r.Count > 1 Then Return New List(Of Teigha.Geometry.Point2d)
                Return r
            End If
            If a.IsArc AndAlso b.IsArc Then Return CircleCircle(a.C.X, a.C.Y, a.R, b.C.X, b.C.Y, b.R)
            Dim ln = If(a.IsArc, b, a), arc = If(a.IsArc, a, b)
            Return LineCircle(ln.S.X, ln.S.Y, ln.E.X, ln.E.Y, arc.C.X, arc.C.Y, arc.R)
        End Function

        ''' <summary>True when trimming turned the piece around (a line now runs backwards, an arc's ends crossed).</summary>
        Private Function TurnedOver(o As PSeg, t As PSeg) As Boolean
            If Not o.IsArc Then
                Dim dx = t.E.X - t.S.X, dy = t.E.Y - t.S.Y
                Return dx * (o.E.X - o.S.X) + dy * (o.E.Y - o.S.Y) <= 0
            End If
            Dim sw0 = o.Sweep(), sw1 = t.Sweep()
            Return sw1 > sw0 + (2 * Math.PI - sw0) / 2 OrElse t.S.GetDistanceTo(t.E) <= Tol
        End Function

        ''' <summary>Joins curves (as pieces, in this path's plane) onto the path's ends: a curve that starts or
        ''' ends where the path starts or ends is added there (turned as needed); one that meets both ends closes
        ''' the path. Throws when a curve meets neither end.</summary>
        Friend Sub JoinPieces(path As List(Of PSeg), ByRef closed As Boolean, others As List(Of List(Of PSeg)))
            Dim rest = others.ToList()
            Do While rest.Count > 0
                If closed Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "the curve is closed")
                Dim found = False
                For k = 0 To rest.Count - 1
                    Dim o = rest(k)
                    If o.Count = 0 Then rest.RemoveAt(k) : found = True : Exit For
                    Dim ps = path(0).S, pe = path(path.Count - 1).E
                    Dim os = o(0).S, oe = o(o.Count - 1).E
                    Dim tol = TolAt(Math.Max(Math.Abs(ps.X), Math.Abs(ps.Y))) * 1000
                    If oe.GetDistanceTo(ps) <= tol Then
                        path.InsertRange(0, o)
                    ElseIf os.GetDistanceTo(pe) <= tol Then
                        path.AddRange(o)
                    ElseIf os.GetDistanceTo(ps) <= tol Then
                        path.InsertRange(0, Enumerable.Reverse(o).Select(Function(p) p.Reversed()))
                    ElseIf oe.GetDistanceTo(pe) <= tol Then
                        path.AddRange(Enumerable.Reverse(o).Select(Function(p) p.Reversed()))
                    Else
                        Continue For
                    End If
                    rest.RemoveAt(k)
                    found = True
                    If path.Count > 1 AndAlso path(0).S.GetDistanceTo(path(path.Count - 1).E) <= tol Then closed = True
                    Exit For
                Next
                If Not found Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "the curves do not meet the ends")
            Loop
        End Sub

        ''' <summary>The vertices and bulges of a path of pieces (closed: no repeated last vertex).</summary>
        Friend Sub PiecesToVertices(path As List(Of PSeg), closed As Boolean, pts As List(Of Teigha.Geometry.Point2d), bulges As List(Of Double))
            For Each p In path
                pts.Add(p.S)
                bulges.Add(p.Bulge())
            Next
            If Not closed AndAlso path.Count > 0 Then
                pts.Add(path(path.Count - 1).E)
                bulges.Add(0)
            End If
        End Sub

        ''' <summary>The pieces of a boundary loop made of curves, chained end to end (each curve turned as
        ''' needed). closed tells whether the chain comes back to its start.</summary>
        Friend Function LoopSegments(curves As IEnumerable(Of Entity), ByRef closed As Boolean) As List(Of WSeg)
            Dim rest = curves.Select(Function(c) DirectCast(c, Curve).Segments()).Where(Function(l) l.Count > 0).ToList()
            Dim chain As New List(Of WSeg)
            closed = False
            If rest.Count = 0 Then Return chain
            chain.AddRange(rest(0))
            rest.RemoveAt(0)
            Dim near = Function(a As Teigha.Geometry.Point3d, b As Teigha.Geometry.Point3d) Hyp(a.X - b.X, a.Y - b.Y) <= TolAt(Math.Max(Math.Abs(a.X), Math.Abs(a.Y))) * 1000
            Do While rest.Count > 0
                Dim e = chain(chain.Count - 1).P1, b = chain(0).P0
                Dim k = rest.FindIndex(Function(l) near(l(0).P0, e) OrElse near(l(l.Count - 1).P1, e))
                If k >= 0 Then
                    Dim l2 = rest(k)
                    rest.RemoveAt(k)
                    If near(l2(0).P0, e) Then
                        chain.AddRange(l2)
                    Else
                        chain.AddRange(Enumerable.Reverse(l2).Select(Function(x) x.Reversed()))
                    End If
                    Continue Do
                End If
                k = rest.FindIndex(Function(l) near(l(l.Count - 1).P1, b) OrElse near(l(0).P0, b))
                If k < 0 Then Exit Do
                Dim l3 = rest(k)
                rest.RemoveAt(k)
                If near(l3(l3.Count - 1).P1, b) Then
                    chain.InsertRange(0, l3)
                Else
                    chain.InsertRange(0, Enumerable.Reverse(l3).Select(Function(x) x.Reversed()))
                End If
            Loop
            closed = rest.Count = 0 AndAlso near(chain(0).P0, chain(chain.Count - 1).P1)
            Return chain
        End Function

        ''' <summary>The exact area enclosed by closed pieces (arcs by their segments), always positive.</summary>
        Friend Function PiecesArea(segs As List(Of WSeg)) As Double
            Dim sum = 0.0
            For Each s In segs
                sum += s.P0.X * s.P1.Y - s.P1.X * s.P0.Y
            Next
            sum /= 2
            For Each s In segs
                If Not s.IsArc OrElse Not s.FlatInXY Then Continue For
                Dim cx, cy, a0, sw As Double
                s.CircleXY(cx, cy, a0, sw)
                Dim th = Math.Abs(sw)
                sum += Math.Sign(sw) * s.R * s.R / 2 * (th - Math.Sin(th))
            Next
            Return Math.Abs(sum)
        End Function

        ''' <summary>A piece of a path in world coordinates, with the parameters t0 .. t1.</summary>
        Friend Function ToWSeg(p As PSeg, plane As Ocs, elev As Double, t0 As Double, t1 As Double) As WSeg
            If Not p.IsArc Then Return WSeg.Straight(plane.ToWorld(p.S.X, p.S.Y, elev), plane.ToWorld(p.E.X, p.E.Y, elev), t0, t1)
            Dim a0 = Math.Atan2(p.S.Y - p.C.Y, p.S.X - p.C.X)
            Dim sw = p.Sweep()
            Return WSeg.Circular(plane, elev, p.C.X, p.C.Y, p.R, a0, If(p.Ccw, sw, -sw), t0, t1)
        End Function

        ''' <summary>Lines and arcs made of pieces (an arc turns counter-clockwise about the piece's plane
        ''' normal, so a clockwise piece gives an arc from its end to its start).</summary>
        Friend Function ExplodeSegments(segs As List(Of WSeg)) As List(Of Curve)
            Dim r As New List(Of Curve)
            For Each s In segs
                If Not s.IsArc Then
                    r.Add(New Line(s.P0, s.P1))
                Else
                    Dim c = s.Plane.ToWorld(s.Cx, s.Cy, s.Elev)
                    Dim a0 = s.A0, a1 = s.A0 + s.Sw
                    If s.Sw < 0 Then
                        Dim t = a0 : a0 = a1 : a1 = t
                    End If
                    If Math.Abs(s.Sw) >= 2 * Math.PI - 0.000000001 Then
                        r.Add(New Circle(c, s.Plane.ZAxis, s.R))
                    Else
                        r.Add(New Arc(c, s.Plane.ZAxis, s.R, a0, a1))
                    End If
                End If
            Next
            Return r
        End Function

        ''' <summary>The pieces of a curve in the plane of another (lines and planar curves; heights dropped).</summary>
        Friend Function PiecesInPlane(c As Curve, plane As Ocs) As List(Of PSeg)
            Dim r As New List(Of PSeg)
            For Each s In c.Segments()
                Dim a = plane.ToPlane(s.P0), b = plane.ToPlane(s.P1)
                Dim p As New PSeg With {.S = New Teigha.Geometry.Point2d(a.X, a.Y), .E = New Teigha.Geometry.Point2d(b.X, b.Y)}
                If s.IsArc Then
                    Dim ctr = plane.ToPlane(s.Plane.ToWorld(s.Cx, s.Cy, s.Elev))
                    p.IsArc = True
                    p.C = New Teigha.Geometry.Point2d(ctr.X, ctr.Y)
                    p.R = s.R
                    p.Ccw = (s.Sw > 0) = (s.Plane.ZAxis.Dot(plane.ZAxis) > 0)
                End If
                r.Add(p)
            Next
            Return r
        End Function
    End Module

End Namespace

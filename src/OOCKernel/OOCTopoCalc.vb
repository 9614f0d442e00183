Namespace OOCKernel

    ''' <summary>
    ''' The kernel's topology geometry with NetTopologySuite: point lists (segmented outlines and
    ''' paths, {x, y} each) as polygons and lines and back as vertex lists, polygons cut along a
    ''' line, unions, the parts of a geometry, positions along a path, a polygon's centre line and
    ''' its strips (along a centre line or under an angle).
    ''' </summary>
    Friend Module OOCTopoCalc

        Friend ReadOnly Factory As New NetTopologySuite.Geometries.GeometryFactory()

        ''' <summary>The points as coordinates without repeated neighbours; Close appends the first point again.</summary>
        Friend Function CoordsOf(ByVal Path As IEnumerable(Of Double()), ByVal Close As Boolean) As NetTopologySuite.Geometries.Coordinate()
            Dim Result As New List(Of NetTopologySuite.Geometries.Coordinate)
            For Each P As Double() In Path
                Dim C As New NetTopologySuite.Geometries.Coordinate(P(0), P(1))
                If Result.Count = 0 OrElse Not Result(Result.Count - 1).Equals2D(C) Then Result.Add(C)
            Next
            If Close AndAlso Result.Count > 0 AndAlso Not Result(0).Equals2D(Result(Result.Count - 1)) Then Result.Add(Result(0).Copy())
            Return Result.ToArray()
        End Function

        ''' <summary>The polygon enclosed by the outline points (closed here); Nothing without area. A self-crossing outline is mended.</summary>
        Friend Function PolygonOf(ByVal Ring As List(Of Double())) As NetTopologySuite.Geometries.Geometry
            Dim Cs As NetTopologySuite.Geometries.Coordinate() = CoordsOf(Ring, True)
            If Cs.Length < 4 Then Return Nothing
            Dim G As NetTopologySuite.Geometries.Geometry = Factory.CreatePolygon(Cs)
            If Not G.IsValid Then G = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(G)
            If G.IsEmpty OrElse G.Area <= 0 Then Return Nothing
            Return G
        End Function

        ''' <summary>The line through the points; Nothing for fewer than two points.</summary>
        Friend Function LineOf(ByVal Path As List(Of Double())) As NetTopologySuite.Geometries.LineString
            Dim Cs As NetTopologySuite.Geometries.Coordinate() = CoordsOf(Path, False)
            If Cs.Length < 2 Then Return Nothing
            Return Factory.CreateLineString(Cs)
        End Function

        ''' <summary>The polygons of the geometry with more area than MinArea, largest first.</summary>
        Friend Function PolygonsOf(ByVal G As NetTopologySuite.Geometries.Geometry, ByVal MinArea As Double) As List(Of NetTopologySuite.Geometries.Polygon)
            Dim Result As New List(Of NetTopologySuite.Geometries.Polygon)
            If G Is Nothing Then Return Result
            For i As Integer = 0 To G.NumGeometries - 1
                Dim Part As NetTopologySuite.Geometries.Geometry = G.GetGeometryN(i)
                If TypeOf Part Is NetTopologySuite.Geometries.Polygon Then
                    If Part.Area > MinArea Then Result.Add(CType(Part, NetTopologySuite.Geometries.Polygon))
                ElseIf TypeOf Part Is NetTopologySuite.Geometries.GeometryCollection Then
                    Result.AddRange(PolygonsOf(Part, MinArea))
                End If
            Next
            Result.Sort(Function(A, B) B.Area.CompareTo(A.Area))
            Return Result
        End Function

        ''' <summary>The lines of the geometry longer than MinLength, merged where they meet end to end.</summary>
        Friend Function LinesOf(ByVal G As NetTopologySuite.Geometries.Geometry, ByVal MinLength As Double) As List(Of NetTopologySuite.Geometries.LineString)
            Dim Result As New List(Of NetTopologySuite.Geometries.LineString)
            If G Is Nothing OrElse G.IsEmpty Then Return Result
            Dim Merger As New NetTopologySuite.Operation.Linemerge.LineMerger()
            Merger.Add(G)
            For Each Part As NetTopologySuite.Geometries.Geometry In Merger.GetMergedLineStrings()
                If Part.Length > MinLength Then Result.Add(CType(Part, NetTopologySuite.Geometries.LineString))
            Next
            Return Result
        End Function

        ''' <summary>The union of the geometries (Nothing for none).</summary>
        Friend Function UnionOf(ByVal Geoms As IEnumerable(Of NetTopologySuite.Geometries.Geometry)) As NetTopologySuite.Geometries.Geometry
            Dim List As New List(Of NetTopologySuite.Geometries.Geometry)(Geoms.Where(Function(G) G IsNot Nothing))
            If List.Count = 0 Then Return Nothing
            Return NetTopologySuite.Operation.Union.UnaryUnionOp.Union(List)
        End Function

        ''' <summary>
        ''' The coordinates as kernel vertices (no bulges); points lying on the straight line
        ''' between their neighbours (within Tol) are left out.
        ''' </summary>
        Friend Function VertizesOf(ByVal Cs As NetTopologySuite.Geometries.Coordinate(), ByVal Tol As Double) As TORTERIOArray
            Dim Pts As New List(Of NetTopologySuite.Geometries.Coordinate)
            For Each C As NetTopologySuite.Geometries.Coordinate In Cs
                If Pts.Count = 0 OrElse Pts(Pts.Count - 1).Distance(C) > Tol Then Pts.Add(C)
            Next
            Dim Closed As Boolean = Pts.Count > 3 AndAlso Pts(0).Distance(Cs(Cs.Length - 1)) <= Tol
            If Closed Then Pts(Pts.Count - 1) = Pts(0)
            Dim Changed As Boolean = True
            While Changed AndAlso Pts.Count > If(Closed, 4, 2)
                Changed = False
                For i As Integer = If(Closed, 0, 1) To Pts.Count - 2
                    Dim Prev As NetTopologySuite.Geometries.Coordinate = If(i = 0, Pts(Pts.Count - 2), Pts(i - 1))
                    If NetTopologySuite.Algorithm.DistanceComputer.PointToSegment(Pts(i), Prev, Pts(i + 1)) <= Tol Then
                        Pts.RemoveAt(i)
                        If i = 0 Then Pts(Pts.Count - 1) = Pts(0)
                        Changed = True
                        Exit For
                    End If
                Next
            End While
            Dim Result As New TORTERIOArray
            For Each C As NetTopologySuite.Geometries.Coordinate In Pts
                Result.Add(New OOCGeom.OOCGeomBaseXYZR(C.X, C.Y, 0))
            Next
            Return Result
        End Function

        ''' <summary>The outline of the polygon (its shell) as closed kernel vertices.</summary>
        Friend Function ShellVertizes(ByVal Poly As NetTopologySuite.Geometries.Polygon, ByVal Tol As Double) As TORTERIOArray
            Return VertizesOf(Poly.Shell.Coordinates, Tol)
        End Function

        ''' <summary>
        ''' The faces into which the linework of Cutter cuts the polygon (each by its shell, more
        ''' area than MinArea, largest first). One face: the cutter does not cut the polygon.
        ''' </summary>
        Friend Function SplitPolygon(ByVal Poly As NetTopologySuite.Geometries.Geometry, ByVal Cutter As NetTopologySuite.Geometries.Geometry, ByVal MinArea As Double) As List(Of NetTopologySuite.Geometries.Polygon)
            Dim Noded As NetTopologySuite.Geometries.Geometry = Poly.Boundary.Union(Cutter)
            Dim Polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
            Polygonizer.Add(Noded)
            Dim Faces As New List(Of NetTopologySuite.Geometries.Polygon)
            For Each Face As NetTopologySuite.Geometries.Geometry In Polygonizer.GetPolygons()
                If Face.Area > MinArea AndAlso Poly.Contains(Face.InteriorPoint) Then Faces.Add(CType(Face, NetTopologySuite.Geometries.Polygon))
            Next
            Faces.Sort(Function(A, B) B.Shell.Area.CompareTo(A.Shell.Area))
            Return Faces
        End Function

        ''' <summary>The geometry closed by D: gaps narrower than 2·D filled (mitred corners).</summary>
        Friend Function Closing(ByVal G As NetTopologySuite.Geometries.Geometry, ByVal D As Double) As NetTopologySuite.Geometries.Geometry
            Dim Params As New NetTopologySuite.Operation.Buffer.BufferParameters With {.JoinStyle = NetTopologySuite.Operation.Buffer.JoinStyle.Mitre, .MitreLimit = 10}
            Return G.Buffer(D, Params).Buffer(-D, Params)
        End Function

#Region "Paths"

        ''' <summary>The running lengths of the path's points (item 0: 0, last item: the length).</summary>
        Friend Function Stations(ByVal Path As List(Of Double())) As Double()
            Dim Result(Path.Count - 1) As Double
            For i As Integer = 1 To Path.Count - 1
                Result(i) = Result(i - 1) + Math.Sqrt((Path(i)(0) - Path(i - 1)(0)) ^ 2 + (Path(i)(1) - Path(i - 1)(1)) ^ 2)
            Next
            Return Result
        End Function

        ''' <summary>{x, y, direction (radians)} at the length Dist along the path (clamped to it).</summary>
        Friend Function PointAlong(ByVal Path As List(Of Double()), ByVal Station As Double(), ByVal Dist As Double) As Double()
            If Path.Count = 1 Then Return {Path(0)(0), Path(0)(1), 0.0}
            Dim Last As Integer = Path.Count - 1
            Dist = Math.Max(0.0, Math.Min(Station(Last), Dist))
            For i As Integer = 0 To Last - 1
                Dim L As Double = Station(i + 1) - Station(i)
                If L <= 0 Then Continue For
                If Dist <= Station(i + 1) OrElse i = Last - 1 Then
                    Dim T As Double = (Dist - Station(i)) / L
                    Dim DX As Double = Path(i + 1)(0) - Path(i)(0), DY As Double = Path(i + 1)(1) - Path(i)(1)
                    Return {Path(i)(0) + T * DX, Path(i)(1) + T * DY, Math.Atan2(DY, DX)}
                End If
            Next
            Return {Path(Last)(0), Path(Last)(1), 0.0}
        End Function

        ''' <summary>The length along the path of the path's point nearest to (X, Y).</summary>
        Friend Function ProjectOnPath(ByVal Path As List(Of Double()), ByVal Station As Double(), ByVal X As Double, ByVal Y As Double) As Double
            Dim Best As Double = 0.0, BestDist As Double = Double.MaxValue
            For i As Integer = 0 To Path.Count - 2
                Dim DX As Double = Path(i + 1)(0) - Path(i)(0), DY As Double = Path(i + 1)(1) - Path(i)(1)
                Dim L2 As Double = DX * DX + DY * DY
                Dim T As Double = 0.0
                If L2 > 0 Then T = Math.Max(0.0, Math.Min(1.0, ((X - Path(i)(0)) * DX + (Y - Path(i)(1)) * DY) / L2))
                Dim D As Double = (X - Path(i)(0) - T * DX) ^ 2 + (Y - Path(i)(1) - T * DY) ^ 2
                If D < BestDist Then
                    BestDist = D
                    Best = Station(i) + T * (Station(i + 1) - Station(i))
                End If
            Next
            Return Best
        End Function

        ''' <summary>The part of the path between the lengths From and Till (From below Till).</summary>
        Friend Function SubPath(ByVal Path As List(Of Double()), ByVal Station As Double(), ByVal From As Double, ByVal Till As Double) As List(Of Double())
            Dim Result As New List(Of Double())
            Dim A As Double() = PointAlong(Path, Station, From)
            Result.Add({A(0), A(1)})
            For i As Integer = 0 To Path.Count - 1
                If Station(i) > From AndAlso Station(i) < Till Then Result.Add({Path(i)(0), Path(i)(1)})
            Next
            Dim B As Double() = PointAlong(Path, Station, Till)
            Result.Add({B(0), B(1)})
            Return Result
        End Function

        ''' <summary>
        ''' The positions {x, y, direction} along the path at the distances Dists by DivideType:
        ''' 1 = every Dists(0) from the start; 2 = Dists(0), then Dists(2) times Dists(1), and again.
        ''' Plus 10 (count based): the pattern stretched so that it fits the path's length a whole
        ''' number of times, end included. Plus 110: per straight stretch of the path, positions in
        ''' the middle of its equal parts of about Dists(0). On a closed path the end (the start
        ''' again) is left out. Nothing for distances of 0 or less.
        ''' </summary>
        Friend Function DividePositions(ByVal Path As List(Of Double()), ByVal Dists As List(Of Double), ByVal DivideType As Integer) As List(Of Double())
            Dim Result As New List(Of Double())
            If Path.Count < 2 OrElse Dists.Count = 0 OrElse Dists(0) <= 0 Then Return Result
            Dim Station As Double() = Stations(Path)
            Dim Length As Double = Station(Path.Count - 1)
            Dim Tol As Double = Math.Max(Length * 0.000000001, 0.0000001)
            Dim Closed As Boolean = Path.Count > 2 AndAlso Math.Abs(Path(0)(0) - Path(Path.Count - 1)(0)) <= Tol AndAlso Math.Abs(Path(0)(1) - Path(Path.Count - 1)(1)) <= Tol
            If DivideType >= 100 Then
                For i As Integer = 0 To Path.Count - 2
                    Dim L As Double = Station(i + 1) - Station(i)
                    If L <= Tol Then Continue For
                    Dim N As Integer = Math.Max(1, CInt(Math.Round(L / Dists(0))))
                    For k As Integer = 0 To N - 1
                        Result.Add(PointAlong(Path, Station, Station(i) + (k + 0.5) * L / N))
                    Next
                Next
                Return Result
            End If
            Dim Gaps As New List(Of Double) From {Dists(0)}
            If DivideType Mod 10 = 2 AndAlso Dists.Count > 2 AndAlso Dists(1) > 0 Then
                For k As Integer = 1 To CInt(Math.Max(0, Math.Round(Dists(2))))
                    Gaps.Add(Dists(1))
                Next
            End If
            If DivideType >= 10 Then
                Dim Pattern As Double = Gaps.Sum()
                Dim Times As Integer = Math.Max(1, CInt(Math.Round(Length / Pattern)))
                Dim Factor As Double = Length / (Times * Pattern)
                For k As Integer = 0 To Gaps.Count - 1
                    Gaps(k) *= Factor
                Next
            End If
            Dim Pos As Double = 0.0
            Dim GapIndex As Integer = 0
            While Pos <= Length + Tol AndAlso Result.Count < 100000
                If Not (Closed AndAlso Pos >= Length - Tol AndAlso Result.Count > 0) Then Result.Add(PointAlong(Path, Station, Pos))
                Pos += Gaps(GapIndex)
                GapIndex = (GapIndex + 1) Mod Gaps.Count
            End While
            Return Result
        End Function

#End Region

#Region "Centre line and strips"

        ''' <summary>
        ''' The centre line of the outline Ring from the outline point nearest to StartPnt to the one
        ''' nearest to EndPnt (EndPnt Nothing: the point half the outline further on): the middle
        ''' between the outline's two sides from start to end, taken at equal parts of each side's
        ''' length, with points on a straight line (within Tol) left out.
        ''' </summary>
        Friend Function CenterLine(ByVal Ring As List(Of Double()), ByVal StartPnt As Double(), ByVal EndPnt As Double(), ByVal Tol As Double) As List(Of Double())
            Dim Cs As NetTopologySuite.Geometries.Coordinate() = CoordsOf(Ring, True)
            Dim Result As New List(Of Double())
            If Cs.Length < 4 Then Return Result
            Dim Pts As List(Of Double()) = Cs.Select(Function(C) New Double() {C.X, C.Y}).ToList()
            Dim Station As Double() = Stations(Pts)
            Dim Perimeter As Double = Station(Pts.Count - 1)
            If Perimeter <= 0 Then Return Result
            Dim S As Double = ProjectOnPath(Pts, Station, StartPnt(0), StartPnt(1))
            Dim E As Double
            If EndPnt Is Nothing Then
                E = S + Perimeter / 2.0
            Else
                E = ProjectOnPath(Pts, Station, EndPnt(0), EndPnt(1))
                If E <= S Then E += Perimeter
            End If
            ' The ring twice around, so that both sides are parts of one path.
            Dim Twice As New List(Of Double())(Pts)
            Twice.AddRange(Pts.Skip(1))
            Dim TwiceStation As Double() = Stations(Twice)
            Dim SideA As List(Of Double()) = SubPath(Twice, TwiceStation, S, E)
            Dim SideB As List(Of Double()) = SubPath(Twice, TwiceStation, E, S + Perimeter)
            SideB.Reverse()
            Dim StationA As Double() = Stations(SideA), StationB As Double() = Stations(SideB)
            Dim LengthA As Double = StationA(SideA.Count - 1), LengthB As Double = StationB(SideB.Count - 1)
            If LengthA <= 0 OrElse LengthB <= 0 Then Return Result
            Dim Fractions As New SortedSet(Of Double)
            For k As Integer = 0 To 200
                Fractions.Add(k / 200.0)
            Next
            For Each St As Double In StationA
                Fractions.Add(St / LengthA)
            Next
            For Each St As Double In StationB
                Fractions.Add(St / LengthB)
            Next
            Dim Mids As New List(Of NetTopologySuite.Geometries.Coordinate)
            For Each F As Double In Fractions
                Dim PA As Double() = PointAlong(SideA, StationA, F * LengthA)
                Dim PB As Double() = PointAlong(SideB, StationB, F * LengthB)
                Mids.Add(New NetTopologySuite.Geometries.Coordinate((PA(0) + PB(0)) / 2.0, (PA(1) + PB(1)) / 2.0))
            Next
            Dim Line As NetTopologySuite.Geometries.Geometry = NetTopologySuite.Simplify.DouglasPeuckerSimplifier.Simplify(Factory.CreateLineString(Mids.ToArray()), Tol)
            For Each C As NetTopologySuite.Geometries.Coordinate In Line.Coordinates
                Result.Add({C.X, C.Y})
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The polygon cut across the centre line into strips of the widths D1, D2, D1, … along it
        ''' (each cut square to the centre line at its station), in order along the centre line:
        ''' the parts of the polygon nearest to each stretch of the centre line, one polygon each.
        ''' </summary>
        Friend Function CenterLineStrips(ByVal Poly As NetTopologySuite.Geometries.Geometry, ByVal Center As NetTopologySuite.Geometries.LineString, ByVal D1 As Double, ByVal D2 As Double, ByVal MinArea As Double) As List(Of NetTopologySuite.Geometries.Polygon)
            Dim Result As New List(Of NetTopologySuite.Geometries.Polygon)
            If D1 <= 0 OrElse D2 <= 0 OrElse Center Is Nothing Then Return Result
            Dim Path As List(Of Double()) = Center.Coordinates.Select(Function(C) New Double() {C.X, C.Y}).ToList()
            Dim Station As Double() = Stations(Path)
            Dim Length As Double = Station(Path.Count - 1)
            Dim Env As NetTopologySuite.Geometries.Envelope = Poly.EnvelopeInternal
            Dim Reach As Double = Math.Sqrt(Env.Width ^ 2 + Env.Height ^ 2) + 1.0
            Dim Cuts As New List(Of Double) From {0.0}
            Dim Pos As Double = 0.0
            Dim Index As Integer = 0
            While Cuts.Count < 10000
                Pos += If(Index Mod 2 = 0, D1, D2)
                Index += 1
                If Pos >= Length Then Exit While
                Cuts.Add(Pos)
            End While
            Dim Cutter As New List(Of NetTopologySuite.Geometries.Geometry)
            For k As Integer = 1 To Cuts.Count - 1
                Dim P As Double() = PointAlong(Path, Station, Cuts(k))
                Dim NX As Double = -Math.Sin(P(2)), NY As Double = Math.Cos(P(2))
                Dim Across As NetTopologySuite.Geometries.Geometry = Factory.CreateLineString({New NetTopologySuite.Geometries.Coordinate(P(0) - NX * Reach, P(1) - NY * Reach), New NetTopologySuite.Geometries.Coordinate(P(0) + NX * Reach, P(1) + NY * Reach)}).Intersection(Poly)
                ' Only the piece of the cut through the station itself.
                Dim Here As NetTopologySuite.Geometries.Point = Factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(P(0), P(1)))
                Dim Nearest As NetTopologySuite.Geometries.Geometry = Nothing
                For i As Integer = 0 To Across.NumGeometries - 1
                    If Nearest Is Nothing OrElse Across.GetGeometryN(i).Distance(Here) < Nearest.Distance(Here) Then Nearest = Across.GetGeometryN(i)
                Next
                If Nearest IsNot Nothing AndAlso Nearest.Length > 0 Then Cutter.Add(Nearest)
            Next
            Dim Faces As List(Of NetTopologySuite.Geometries.Polygon) = If(Cutter.Count > 0, SplitPolygon(Poly, UnionOf(Cutter), MinArea), PolygonsOf(Poly, MinArea))
            Dim Groups As New SortedDictionary(Of Integer, List(Of NetTopologySuite.Geometries.Geometry))
            For Each Face As NetTopologySuite.Geometries.Polygon In Faces
                Dim Inner As NetTopologySuite.Geometries.Coordinate = Face.InteriorPoint.Coordinate
                Dim At As Double = ProjectOnPath(Path, Station, Inner.X, Inner.Y)
                Dim Strip As Integer = 0
                While Strip < Cuts.Count - 1 AndAlso At > Cuts(Strip + 1)
                    Strip += 1
                End While
                If Not Groups.ContainsKey(Strip) Then Groups(Strip) = New List(Of NetTopologySuite.Geometries.Geometry)
                Groups(Strip).Add(Face)
            Next
            For Each Group As List(Of NetTopologySuite.Geometries.Geometry) In Groups.Values
                Dim Parts As List(Of NetTopologySuite.Geometries.Polygon) = PolygonsOf(UnionOf(Group), MinArea)
                If Parts.Count > 0 Then Result.Add(Parts(0))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The polygon cut into parallel strips in the direction Angle (radians) with the widths
        ''' Widths one after the other (and again), from the polygon's side: per strip the index of
        ''' its width and its parts (polygons).
        ''' </summary>
        Friend Function AngleStrips(ByVal Poly As NetTopologySuite.Geometries.Geometry, ByVal Widths As List(Of Double), ByVal Angle As Double, ByVal MinArea As Double) As List(Of KeyValuePair(Of Integer, List(Of NetTopologySuite.Geometries.Polygon)))
            Dim Result As New List(Of KeyValuePair(Of Integer, List(Of NetTopologySuite.Geometries.Polygon)))
            If Widths.Count = 0 OrElse Widths.Any(Function(W) W <= 0) Then Return Result
            Dim UX As Double = Math.Cos(Angle), UY As Double = Math.Sin(Angle)
            Dim NX As Double = -UY, NY As Double = UX
            Dim Env As NetTopologySuite.Geometries.Envelope = Poly.EnvelopeInternal
            Dim CX As Double = Env.Centre.X, CY As Double = Env.Centre.Y
            Dim Reach As Double = Math.Sqrt(Env.Width ^ 2 + Env.Height ^ 2) + 1.0
            Dim MinN As Double = Double.MaxValue, MaxN As Double = Double.MinValue
            For Each C As NetTopologySuite.Geometries.Coordinate In Poly.Coordinates
                Dim N As Double = (C.X - CX) * NX + (C.Y - CY) * NY
                MinN = Math.Min(MinN, N) : MaxN = Math.Max(MaxN, N)
            Next
            Dim Pos As Double = MinN
            Dim Index As Integer = 0
            While Pos < MaxN AndAlso Result.Count < 10000
                Dim W As Double = Widths(Index Mod Widths.Count)
                Dim Band As NetTopologySuite.Geometries.Geometry = Factory.CreatePolygon({
                    New NetTopologySuite.Geometries.Coordinate(CX - UX * Reach + NX * Pos, CY - UY * Reach + NY * Pos),
                    New NetTopologySuite.Geometries.Coordinate(CX + UX * Reach + NX * Pos, CY + UY * Reach + NY * Pos),
                    New NetTopologySuite.Geometries.Coordinate(CX + UX * Reach + NX * (Pos + W), CY + UY * Reach + NY * (Pos + W)),
                    New NetTopologySuite.Geometries.Coordinate(CX - UX * Reach + NX * (Pos + W), CY - UY * Reach + NY * (Pos + W)),
                    New NetTopologySuite.Geometries.Coordinate(CX - UX * Reach + NX * Pos, CY - UY * Reach + NY * Pos)})
                Dim Parts As List(Of NetTopologySuite.Geometries.Polygon) = PolygonsOf(Poly.Intersection(Band), MinArea)
                If Parts.Count > 0 Then Result.Add(New KeyValuePair(Of Integer, List(Of NetTopologySuite.Geometries.Polygon))(Index Mod Widths.Count, Parts))
                Pos += W
                Index += 1
            End While
            Return Result
        End Function

#End Region

    End Module

End Namespace

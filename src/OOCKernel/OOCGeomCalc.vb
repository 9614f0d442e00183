Namespace OOCKernel

    ''' <summary>
    ''' The kernel's plane geometry on vertex lists (OOCGeomBaseXYZR with bulges): areas and
    ''' lengths with arcs, arcs segmented into chords, point in outline, distances, interior points.
    ''' </summary>
    Friend Module OOCGeomCalc

        ''' <summary>The segmentation used when a kernel does not give its own.</summary>
        Friend Const DefaultMaxBulgeDist As Double = 0.01
        Friend Const DefaultMinCircleSegments As Integer = 16

        Private Function Pnt(ByVal Item As Object) As OOCGeom.OOCGeomBaseXYZR
            Return CType(Item, OOCGeom.OOCGeomBaseXYZR)
        End Function

        ''' <summary>
        ''' The signed area enclosed by the vertices (closed from the last to the first point),
        ''' arcs included: positive counter-clockwise. A positive bulge turns left, so its arc lies
        ''' right of the chord and adds its circle segment.
        ''' </summary>
        Friend Function SignedArea(ByVal Vertizes As TORTERIOArray) As Double
            If Vertizes Is Nothing OrElse Vertizes.Count < 2 Then Return 0.0
            Dim Area As Double = 0.0
            For i As Integer = 0 To Vertizes.Count - 1
                Dim P1 As OOCGeom.OOCGeomBaseXYZR = Pnt(Vertizes(i))
                Dim P2 As OOCGeom.OOCGeomBaseXYZR = Pnt(Vertizes((i + 1) Mod Vertizes.Count))
                Area += (P1.X * P2.Y - P2.X * P1.Y) / 2.0
                If P1.Buldge <> 0.0 AndAlso i < Vertizes.Count - 1 Then
                    Dim Chord As Double = Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)
                    Dim Theta As Double = 4.0 * Math.Atan(Math.Abs(P1.Buldge))
                    If Chord > 0 Then
                        Dim R As Double = Chord / (2.0 * Math.Sin(Theta / 2.0))
                        Area += Math.Sign(P1.Buldge) * R * R / 2.0 * (Theta - Math.Sin(Theta))
                    End If
                End If
            Next
            Return Area
        End Function

        ''' <summary>The length along the vertices, arcs included.</summary>
        Friend Function Length2D(ByVal Vertizes As TORTERIOArray) As Double
            If Vertizes Is Nothing Then Return 0.0
            Dim Length As Double = 0.0
            For i As Integer = 0 To Vertizes.Count - 2
                Dim P1 As OOCGeom.OOCGeomBaseXYZR = Pnt(Vertizes(i))
                Dim P2 As OOCGeom.OOCGeomBaseXYZR = Pnt(Vertizes(i + 1))
                Dim Chord As Double = Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)
                If P1.Buldge = 0.0 OrElse Chord = 0.0 Then
                    Length += Chord
                Else
                    Dim Theta As Double = 4.0 * Math.Atan(Math.Abs(P1.Buldge))
                    Length += Theta * Chord / (2.0 * Math.Sin(Theta / 2.0))
                End If
            Next
            Return Length
        End Function

        ''' <summary>
        ''' The points of the vertices with every arc replaced by chords: no chord lies further
        ''' than MaxBulgeDist from its arc, and a full circle gets at least MinCircleSegments chords.
        ''' </summary>
        Friend Function Segmented(ByVal Vertizes As TORTERIOArray, ByVal MaxBulgeDist As Double, ByVal MinCircleSegments As Integer) As List(Of Double())
            Dim Result As New List(Of Double())
            If Vertizes Is Nothing Then Return Result
            If MaxBulgeDist <= 0 Then MaxBulgeDist = DefaultMaxBulgeDist
            If MinCircleSegments < 4 Then MinCircleSegments = DefaultMinCircleSegments
            For i As Integer = 0 To Vertizes.Count - 1
                Dim P1 As OOCGeom.OOCGeomBaseXYZR = Pnt(Vertizes(i))
                Result.Add({P1.X, P1.Y})
                If P1.Buldge = 0.0 OrElse i = Vertizes.Count - 1 Then Continue For
                Dim P2 As OOCGeom.OOCGeomBaseXYZR = Pnt(Vertizes(i + 1))
                Dim Chord As Double = Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)
                If Chord = 0.0 Then Continue For
                Dim Theta As Double = 4.0 * Math.Atan(P1.Buldge)
                Dim R As Double = Chord / (2.0 * Math.Sin(Math.Abs(Theta) / 2.0))
                ' The centre lies left of the chord for a positive bulge, at (1 - b²) / 2b half chords.
                Dim H As Double = (1.0 - P1.Buldge * P1.Buldge) / (2.0 * P1.Buldge) * Chord / 2.0
                Dim CX As Double = (P1.X + P2.X) / 2.0 - (P2.Y - P1.Y) / Chord * H
                Dim CY As Double = (P1.Y + P2.Y) / 2.0 + (P2.X - P1.X) / Chord * H
                Dim N As Integer = CInt(Math.Ceiling(Math.Abs(Theta) / (2.0 * Math.PI) * MinCircleSegments))
                If MaxBulgeDist < R Then
                    N = Math.Max(N, CInt(Math.Ceiling(Math.Abs(Theta) / (2.0 * Math.Acos(1.0 - MaxBulgeDist / R)))))
                End If
                Dim A1 As Double = Math.Atan2(P1.Y - CY, P1.X - CX)
                For k As Integer = 1 To N - 1
                    Dim A As Double = A1 + Theta * k / N
                    Result.Add({CX + R * Math.Cos(A), CY + R * Math.Sin(A)})
                Next
            Next
            Return Result
        End Function

        ''' <summary>True when (X, Y) lies inside the closed ring (even-odd rule).</summary>
        Friend Function PointInRing(ByVal X As Double, ByVal Y As Double, ByVal Ring As List(Of Double())) As Boolean
            Dim Inside As Boolean = False
            Dim j As Integer = Ring.Count - 1
            For i As Integer = 0 To Ring.Count - 1
                Dim Xi As Double = Ring(i)(0), Yi As Double = Ring(i)(1)
                Dim Xj As Double = Ring(j)(0), Yj As Double = Ring(j)(1)
                If (Yi > Y) <> (Yj > Y) AndAlso X < (Xj - Xi) * (Y - Yi) / (Yj - Yi) + Xi Then Inside = Not Inside
                j = i
            Next
            Return Inside
        End Function

        ''' <summary>The shortest distance from (X, Y) to the path of points (closed: back to the first).</summary>
        Friend Function DistanceToPath(ByVal X As Double, ByVal Y As Double, ByVal Path As List(Of Double()), ByVal Closed As Boolean) As Double
            If Path.Count = 0 Then Return Double.MaxValue
            If Path.Count = 1 Then Return Math.Sqrt((X - Path(0)(0)) ^ 2 + (Y - Path(0)(1)) ^ 2)
            Dim Dist As Double = Double.MaxValue
            Dim Last As Integer = If(Closed, Path.Count - 1, Path.Count - 2)
            For i As Integer = 0 To Last
                Dim A As Double() = Path(i), B As Double() = Path((i + 1) Mod Path.Count)
                Dim DX As Double = B(0) - A(0), DY As Double = B(1) - A(1)
                Dim L2 As Double = DX * DX + DY * DY
                Dim T As Double = 0.0
                If L2 > 0 Then T = Math.Max(0.0, Math.Min(1.0, ((X - A(0)) * DX + (Y - A(1)) * DY) / L2))
                Dist = Math.Min(Dist, Math.Sqrt((X - A(0) - T * DX) ^ 2 + (Y - A(1) - T * DY) ^ 2))
            Next
            Return Dist
        End Function

        ''' <summary>{minX, minY, maxX, maxY} of the points.</summary>
        Friend Function Bounds(ByVal Path As List(Of Double())) As Double()
            Dim B As Double() = {Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue}
            For Each P As Double() In Path
                B(0) = Math.Min(B(0), P(0)) : B(1) = Math.Min(B(1), P(1))
                B(2) = Math.Max(B(2), P(0)) : B(3) = Math.Max(B(3), P(1))
            Next
            Return B
        End Function

        ''' <summary>
        ''' A point well inside the ring: the middle of the widest stretch inside it on one of a
        ''' few horizontal lines across it; Nothing for a ring without area.
        ''' </summary>
        Friend Function InteriorPoint(ByVal Ring As List(Of Double())) As Double()
            If Ring.Count < 3 Then Return Nothing
            Dim B As Double() = Bounds(Ring)
            Dim Best As Double() = Nothing
            Dim BestWidth As Double = 0.0
            For k As Integer = 1 To 7
                Dim Y As Double = B(1) + (B(3) - B(1)) * (k / 8.0 + 0.0001)
                Dim Xs As New List(Of Double)
                Dim j As Integer = Ring.Count - 1
                For i As Integer = 0 To Ring.Count - 1
                    If (Ring(i)(1) > Y) <> (Ring(j)(1) > Y) Then
                        Xs.Add((Ring(j)(0) - Ring(i)(0)) * (Y - Ring(i)(1)) / (Ring(j)(1) - Ring(i)(1)) + Ring(i)(0))
                    End If
                    j = i
                Next
                Xs.Sort()
                For i As Integer = 0 To Xs.Count - 2 Step 2
                    If Xs(i + 1) - Xs(i) > BestWidth Then
                        BestWidth = Xs(i + 1) - Xs(i)
                        Best = {(Xs(i) + Xs(i + 1)) / 2.0, Y}
                    End If
                Next
            Next
            Return Best
        End Function

        ''' <summary>
        ''' The point halfway along the path and the direction (radians) of the stretch it lies on.
        ''' </summary>
        Friend Function MidPoint(ByVal Path As List(Of Double())) As Double()
            If Path.Count = 0 Then Return Nothing
            If Path.Count = 1 Then Return {Path(0)(0), Path(0)(1), 0.0}
            Dim Total As Double = 0.0
            For i As Integer = 0 To Path.Count - 2
                Total += Math.Sqrt((Path(i + 1)(0) - Path(i)(0)) ^ 2 + (Path(i + 1)(1) - Path(i)(1)) ^ 2)
            Next
            Dim Rest As Double = Total / 2.0
            For i As Integer = 0 To Path.Count - 2
                Dim DX As Double = Path(i + 1)(0) - Path(i)(0), DY As Double = Path(i + 1)(1) - Path(i)(1)
                Dim L As Double = Math.Sqrt(DX * DX + DY * DY)
                If L > 0 AndAlso (Rest <= L OrElse i = Path.Count - 2) Then
                    Dim T As Double = Math.Min(1.0, Rest / L)
                    Return {Path(i)(0) + T * DX, Path(i)(1) + T * DY, Math.Atan2(DY, DX)}
                End If
                Rest -= L
            Next
            Return {Path(0)(0), Path(0)(1), 0.0}
        End Function

    End Module

End Namespace

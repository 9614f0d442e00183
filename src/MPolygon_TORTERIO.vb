''' <summary>
''' An area given by its outer boundary and its islands, for inside tests.
''' </summary>
Public Class MPolygon_TORTERIO

    Private pOuter As Teigha.DatabaseServices.Curve
    Private pIslands As Teigha.DatabaseServices.DBObjectCollection

    Public Sub New(ByVal Outer As Teigha.DatabaseServices.Curve, ByVal Islands As Teigha.DatabaseServices.DBObjectCollection)
        pOuter = Outer
        pIslands = Islands
    End Sub

    ''' <summary>
    ''' True when the point lies inside the outer boundary and outside every island, looking at X
    ''' and Y only; Tolerance widens the boundary.
    ''' </summary>
    Public Function isInside2D(ByVal Pnt As Teigha.Geometry.Point3d, ByVal Tolerance As Double) As Boolean
        If pOuter Is Nothing Then Return False
        ' A point within Tolerance of a boundary counts as lying in the area, on the outer boundary
        ' as on an island's.
        Dim outerRing As List(Of Teigha.Geometry.Point3d) = getRing(pOuter)
        If Not (isInRing(outerRing, Pnt) OrElse distToRing(outerRing, Pnt) <= Tolerance) Then Return False
        If pIslands IsNot Nothing Then
            For Each island As Object In pIslands
                Dim islandCurve As Teigha.DatabaseServices.Curve = TryCast(island, Teigha.DatabaseServices.Curve)
                If islandCurve Is Nothing Then Continue For
                Dim islandRing As List(Of Teigha.Geometry.Point3d) = getRing(islandCurve)
                If isInRing(islandRing, Pnt) AndAlso distToRing(islandRing, Pnt) > Tolerance Then Return False
            Next
        End If
        Return True
    End Function

    ''' <summary>The boundary as a closed ring of points; arcs are followed in 16 steps each.</summary>
    Private Shared Function getRing(ByVal C As Teigha.DatabaseServices.Curve) As List(Of Teigha.Geometry.Point3d)
        Dim ring As New List(Of Teigha.Geometry.Point3d)
        Dim endParam As Double = C.EndParam
        Dim unitSteps As Boolean = TypeOf C Is Teigha.DatabaseServices.Polyline OrElse TypeOf C Is Teigha.DatabaseServices.Polyline2d
        If unitSteps Then
            ' Parameter i is vertex i; a segment whose middle is off its chord is an arc.
            For i As Integer = 0 To CInt(Math.Ceiling(endParam)) - 1
                Dim p0 As Teigha.Geometry.Point3d = C.GetPointAtParameter(i)
                Dim p1 As Teigha.Geometry.Point3d = C.GetPointAtParameter(Math.Min(i + 1.0, endParam))
                Dim pm As Teigha.Geometry.Point3d = C.GetPointAtParameter(Math.Min(i + 0.5, endParam))
                ring.Add(p0)
                If distToSegment(pm, p0, p1) > 0.000000001 * Math.Max(1.0, p0.DistanceTo(p1)) Then
                    For k As Integer = 1 To 15
                        ring.Add(C.GetPointAtParameter(Math.Min(i + k / 16.0, endParam)))
                    Next
                End If
            Next
            ring.Add(C.GetPointAtParameter(endParam))
        Else
            For k As Integer = 0 To 64
                ring.Add(C.GetPointAtParameter(endParam * k / 64.0))
            Next
        End If
        Return ring
    End Function

    ''' <summary>Even-odd test of the point against the ring (closed by its first point).</summary>
    Private Shared Function isInRing(ByVal Ring As List(Of Teigha.Geometry.Point3d), ByVal P As Teigha.Geometry.Point3d) As Boolean
        Dim inside As Boolean = False
        Dim n As Integer = Ring.Count
        For i As Integer = 0 To n - 1
            Dim a As Teigha.Geometry.Point3d = Ring(i)
            Dim b As Teigha.Geometry.Point3d = Ring((i + 1) Mod n)
            If (a.Y > P.Y) <> (b.Y > P.Y) Then
                Dim x As Double = a.X + (P.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y)
                If P.X < x Then inside = Not inside
            End If
        Next
        Return inside
    End Function

    Private Shared Function distToRing(ByVal Ring As List(Of Teigha.Geometry.Point3d), ByVal P As Teigha.Geometry.Point3d) As Double
        Dim d As Double = Double.MaxValue
        For i As Integer = 0 To Ring.Count - 1
            d = Math.Min(d, distToSegment(P, Ring(i), Ring((i + 1) Mod Ring.Count)))
        Next
        Return d
    End Function

    ''' <summary>The distance in X and Y from P to the segment A-B.</summary>
    Private Shared Function distToSegment(ByVal P As Teigha.Geometry.Point3d, ByVal A As Teigha.Geometry.Point3d, ByVal B As Teigha.Geometry.Point3d) As Double
        Dim dx As Double = B.X - A.X, dy As Double = B.Y - A.Y
        Dim len2 As Double = dx * dx + dy * dy
        Dim t As Double = 0.0
        If len2 > 0 Then t = Math.Max(0.0, Math.Min(1.0, ((P.X - A.X) * dx + (P.Y - A.Y) * dy) / len2))
        Return Math.Sqrt((P.X - A.X - t * dx) ^ 2 + (P.Y - A.Y - t * dy) ^ 2)
    End Function

End Class

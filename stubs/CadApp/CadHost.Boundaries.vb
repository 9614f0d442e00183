' Stand-in for the CAD host's boundary engine, the one behind its BPOLY/BOUNDARY command and
' Editor.TraceBoundary: the curves of a boundary set are noded where they cross or meet and cut into
' faces (NetTopologySuite); the boundary around a point is the face that holds it: its outer ring, and
' with island detection its inner rings (the islands) too, each as a new closed polyline. Public, though
' no host API, so that the stand-in of the maker's boundary library works on the same engine.
Namespace CadHost

    Public NotInheritable Class BoundarySet

        Private Shared ReadOnly s_factory As New NetTopologySuite.Geometries.GeometryFactory()

        Private ReadOnly _faces As New List(Of NetTopologySuite.Geometries.Polygon)

        ''' <summary>The faces that the curves enclose (arcs divided into short chords).</summary>
        Public Sub New(curves As IEnumerable(Of Teigha.DatabaseServices.Curve))
            Dim lines As New List(Of NetTopologySuite.Geometries.Geometry)
            For Each c In curves
                For Each s In c.Segments()
                    Dim n = If(s.IsArc, Math.Max(4, CInt(Math.Ceiling(Math.Abs(s.Sw) / (Math.PI / 64)))), 1)
                    Dim coords = Enumerable.Range(0, n + 1).Select(Function(k) s.PointAt(k / n)).Select(Function(p) New NetTopologySuite.Geometries.Coordinate(p.X, p.Y)).ToArray()
                    If coords.Any(Function(p) Not p.Equals2D(coords(0))) Then lines.Add(s_factory.CreateLineString(coords))
                Next
            Next
            If lines.Count = 0 Then Return
            Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
            polygonizer.Add(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(lines))
            _faces.AddRange(polygonizer.GetPolygons().OfType(Of NetTopologySuite.Geometries.Polygon)())
        End Sub

        ''' <summary>The boundary around the point (world X and Y; the polylines lie at its Z): the outer
        ''' ring of the smallest face that holds it, then, with detectIslands, the rings of the islands in
        ''' that face. Empty when no face holds the point. The polylines are not in a database.</summary>
        Public Function Trace(seedPoint As Teigha.Geometry.Point3d, detectIslands As Boolean) As Teigha.DatabaseServices.DBObjectCollection
            Dim result As New Teigha.DatabaseServices.DBObjectCollection()
            Dim pnt = s_factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(seedPoint.X, seedPoint.Y))
            Dim face = _faces.Where(Function(f) f.Contains(pnt)).OrderBy(Function(f) f.Area).FirstOrDefault()
            If face Is Nothing Then Return result
            Dim rings As New List(Of NetTopologySuite.Geometries.LineString) From {face.ExteriorRing}
            If detectIslands Then rings.AddRange(face.InteriorRings)
            For Each ring In rings
                Dim pl As New Teigha.DatabaseServices.Polyline()
                Dim cs = ring.Coordinates
                ' a ring repeats its first point at the end; the polyline closes itself
                For i = 0 To cs.Length - 2
                    pl.AddVertexAt(i, New Teigha.Geometry.Point2d(cs(i).X, cs(i).Y), 0, 0, 0)
                Next
                pl.Elevation = seedPoint.Z
                pl.Closed = True
                result.Add(pl)
            Next
            Return result
        End Function
    End Class

End Namespace

' Stand-in for the maker's terrain library (TORTERIO.HMap.HMapDGM): terrain models (DGM/TIN) in the
' drawing, heights at points and along curves, copies of a terrain cut by boundaries.
' A terrain model here is a polyface mesh in model space whose XData of the application HMAPDGM holds
' its name (and, for a cut copy, the name of its border); its faces are the triangles (a four-sided
' face counts as two). Heights are interpolated in the plane of the triangle under the point.

Namespace TORTERIO.HMap

    Public NotInheritable Class HMapDGM

        ''' <summary>The XData application that names a terrain model.</summary>
        Public Const DgmAppName As String = "HMAPDGM"

        Private Sub New()
        End Sub

        ''' <summary>The first terrain model in the model space; ObjectId.Null when there is none.</summary>
        Public Shared Function getDgmFirstInModelspace(TrAct As Db.Transaction, AcadDoc As Bricscad.ApplicationServices.Document) As Db.ObjectId
            For Each id As Db.ObjectId In ModelSpace(TrAct, AcadDoc.Database)
                If DgmName(TrAct.GetObject(id, Db.OpenMode.ForRead)) IsNot Nothing Then Return id
            Next
            Return Db.ObjectId.Null
        End Function

        ''' <summary>The terrain model of that name; an invalid id when there is none.</summary>
        Public Shared Function getDgmByName(TrAct As Db.Transaction, Db As Db.Database, DgmName As String) As Db.ObjectId
            For Each id As Teigha.DatabaseServices.ObjectId In ModelSpace(TrAct, Db)
                If String.Equals(HMapDGM.DgmName(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead)), DgmName, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return Teigha.DatabaseServices.ObjectId.Null
        End Function

        ''' <summary>The terrain point (with its height) at X, Y; the origin when the terrain does not reach there.</summary>
        Public Shared Function getDGMPointFromXY(TrAct As Db.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, DgmId As Db.ObjectId, X As Double, Y As Double) As Geo.Point3d
            Dim z As Double
            If HeightAt(Triangles(TrAct, DgmId), X, Y, z) Then Return New Geo.Point3d(X, Y, z)
            Return Geo.Point3d.Origin
        End Function

        ''' <summary>
        ''' Copies the terrain and cuts it by the outlines less the islands, raised by RaiseValue: one
        ''' terrain model named DestDgmName with the border name, or with ExplodeToFaces one mesh per
        ''' face. The copies are added to the model space (a polyface mesh takes its vertices only
        ''' there). With ExtentsCheck, outlines beside the terrain give an empty collection at once.
        ''' </summary>
        Public Shared Function DGMCopyAndSplit(TrAct As Db.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, SourceDgm As Object, DestDgmName As String, ByRef DestDgmOutlines As Db.DBObjectCollection, ByRef DestDgmIslands As Db.DBObjectCollection, BorderName As String, ExplodeToFaces As Boolean, AddToModelSpace As Boolean, RaiseValue As Double, ExtentsCheck As Boolean) As Db.DBObjectCollection
            Dim result As New Db.DBObjectCollection
            Dim source = DirectCast(SourceDgm, Db.PolyFaceMesh)
            Dim tris = Triangles(TrAct, source.ObjectId)
            Dim gf As New GeometryFactory()
            Dim area As Geometry = gf.CreatePolygon()
            For Each c As Db.Curve In DestDgmOutlines
                area = area.Union(gf.CreatePolygon(Ring(c)))
            Next
            If DestDgmIslands IsNot Nothing Then
                For Each c As Db.Curve In DestDgmIslands
                    area = area.Difference(gf.CreatePolygon(Ring(c)))
                Next
            End If
            If ExtentsCheck Then
                Dim terrainEnv As New Envelope()
                For Each t In tris
                    For Each p In t
                        terrainEnv.ExpandToInclude(p.X, p.Y)
                    Next
                Next
                If Not terrainEnv.Intersects(area.EnvelopeInternal) Then Return result
            End If

            Dim pieces As New List(Of Geo.Point3d())
            For Each t In tris
                Dim cut = gf.CreatePolygon({New Coordinate(t(0).X, t(0).Y), New Coordinate(t(1).X, t(1).Y), New Coordinate(t(2).X, t(2).Y), New Coordinate(t(0).X, t(0).Y)}).Intersection(area)
                If cut.IsEmpty OrElse cut.Area <= 0 Then Continue For
                Dim triangulated = NetTopologySuite.Triangulate.Polygon.ConstrainedDelaunayTriangulator.Triangulate(cut)
                For i = 0 To triangulated.NumGeometries - 1
                    Dim tc = triangulated.GetGeometryN(i).Coordinates
                    pieces.Add({OnPlane(t, tc(0), RaiseValue), OnPlane(t, tc(1), RaiseValue), OnPlane(t, tc(2), RaiseValue)})
                Next
            Next
            If pieces.Count = 0 Then Return result

            Dim ms = ModelSpace(TrAct, AcadDoc.Database)
            ms.UpgradeOpen()
            If ExplodeToFaces Then
                For Each piece In pieces
                    result.Add(AppendMesh(TrAct, ms, {piece}, Nothing, Nothing))
                Next
            Else
                result.Add(AppendMesh(TrAct, ms, pieces, DestDgmName, BorderName))
            End If
            Return result
        End Function

        ''' <summary>
        ''' The terrain points along the curve: where it crosses the edges of the triangles and, with
        ''' WithVertices, its own vertices, each with the height of the terrain, in the order of the
        ''' curve; points off the terrain are left out, points closer than Tolerance taken once.
        ''' </summary>
        Public Shared Function getDGMPointsFromCurve(TrAct As Db.Transaction, DgmId As Db.ObjectId, CurveEnt As Db.Curve, Tolerance As Double, WithVertices As Boolean) As Geo.Point3dCollection
            Dim tris = Triangles(TrAct, DgmId)
            Dim path = Chords(CurveEnt, Tolerance)
            Dim found As New List(Of KeyValuePair(Of Double, Geo.Point2d))
            Dim dist As Double = 0
            For i = 0 To path.Count - 2
                Dim a = path(i), b = path(i + 1)
                Dim len = a.GetDistanceTo(b)
                If WithVertices AndAlso path.IsVertex(i) Then found.Add(New KeyValuePair(Of Double, Geo.Point2d)(dist, a))
                For Each t In tris
                    For k = 0 To 2
                        Dim s As Double
                        If Crossing(a, b, New Geo.Point2d(t(k).X, t(k).Y), New Geo.Point2d(t((k + 1) Mod 3).X, t((k + 1) Mod 3).Y), s) Then
                            found.Add(New KeyValuePair(Of Double, Geo.Point2d)(dist + s * len, New Geo.Point2d(a.X + s * (b.X - a.X), a.Y + s * (b.Y - a.Y))))
                        End If
                    Next
                Next
                dist += len
            Next
            If WithVertices AndAlso path.Count > 0 Then found.Add(New KeyValuePair(Of Double, Geo.Point2d)(dist, path(path.Count - 1)))

            Dim result As New Geo.Point3dCollection
            Dim last As Double = Double.NegativeInfinity
            For Each f In found.OrderBy(Function(x) x.Key)
                Dim z As Double
                If f.Key - last > Tolerance AndAlso HeightAt(tris, f.Value.X, f.Value.Y, z) Then
                    result.Add(New Geo.Point3d(f.Value.X, f.Value.Y, z))
                    last = f.Key
                End If
            Next
            Return result
        End Function

        ' --- the terrain model ---

        ''' <summary>The name of the terrain model, Nothing when the object is none.</summary>
        Private Shared Function DgmName(obj As Db.DBObject) As String
            If Not TypeOf obj Is Db.PolyFaceMesh OrElse obj.XData Is Nothing Then Return Nothing
            Dim values = obj.XData.AsArray()
            For i = 0 To values.Length - 2
                If values(i).TypeCode = 1001 AndAlso CStr(values(i).Value) = DgmAppName AndAlso values(i + 1).TypeCode = 1000 Then Return CStr(values(i + 1).Value)
            Next
            Return Nothing
        End Function

        Private Shared Function ModelSpace(TrAct As Db.Transaction, Database As Db.Database) As Db.BlockTableRecord
            Dim bt = DirectCast(TrAct.GetObject(Database.BlockTableId, Db.OpenMode.ForRead), Db.BlockTable)
            Return DirectCast(TrAct.GetObject(bt(Db.BlockTableRecord.ModelSpace), Db.OpenMode.ForRead), Db.BlockTableRecord)
        End Function

        ''' <summary>The triangles of the terrain model (a four-sided face split along its first diagonal).</summary>
        Private Shared Function Triangles(TrAct As Db.Transaction, DgmId As Db.ObjectId) As List(Of Geo.Point3d())
            Dim mesh = DirectCast(TrAct.GetObject(DgmId, Db.OpenMode.ForRead), Db.PolyFaceMesh)
            Dim vertices As New List(Of Geo.Point3d)
            Dim tris As New List(Of Geo.Point3d())
            For Each id As Db.ObjectId In mesh
                Dim o = TrAct.GetObject(id, Db.OpenMode.ForRead)
                If TypeOf o Is Db.PolyFaceMeshVertex Then
                    vertices.Add(DirectCast(o, Db.PolyFaceMeshVertex).Position)
                ElseIf TypeOf o Is Db.FaceRecord Then
                    Dim f = DirectCast(o, Db.FaceRecord)
                    Dim v = Enumerable.Range(0, 4).Select(Function(k) Math.Abs(CInt(f.GetVertexAt(k)))).Where(Function(n) n > 0).Select(Function(n) vertices(n - 1)).ToArray()
                    If v.Length >= 3 Then tris.Add({v(0), v(1), v(2)})
                    If v.Length = 4 Then tris.Add({v(0), v(2), v(3)})
                End If
            Next
            Return tris
        End Function

        ''' <summary>The height at X, Y in the first triangle that holds the point.</summary>
        Private Shared Function HeightAt(tris As List(Of Geo.Point3d()), X As Double, Y As Double, ByRef Z As Double) As Boolean
            For Each t In tris
                Dim w = Barycentric(t, X, Y)
                If w IsNot Nothing AndAlso w.All(Function(c) c >= -0.000000001) Then
                    Z = w(0) * t(0).Z + w(1) * t(1).Z + w(2) * t(2).Z
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function Barycentric(t As Geo.Point3d(), X As Double, Y As Double) As Double()
            Dim d = (t(1).Y - t(2).Y) * (t(0).X - t(2).X) + (t(2).X - t(1).X) * (t(0).Y - t(2).Y)
            If Math.Abs(d) < 0.000000000001 Then Return Nothing
            Dim a = ((t(1).Y - t(2).Y) * (X - t(2).X) + (t(2).X - t(1).X) * (Y - t(2).Y)) / d
            Dim b = ((t(2).Y - t(0).Y) * (X - t(2).X) + (t(0).X - t(2).X) * (Y - t(2).Y)) / d
            Return {a, b, 1 - a - b}
        End Function

        ''' <summary>The point X, Y of c in the plane of the triangle, raised.</summary>
        Private Shared Function OnPlane(t As Geo.Point3d(), c As Coordinate, Raise As Double) As Geo.Point3d
            Dim w = Barycentric(t, c.X, c.Y)
            Return New Geo.Point3d(c.X, c.Y, w(0) * t(0).Z + w(1) * t(1).Z + w(2) * t(2).Z + Raise)
        End Function

        ''' <summary>A terrain model (or a plain mesh when Name is Nothing) of the triangles, in model space.</summary>
        Private Shared Function AppendMesh(TrAct As Db.Transaction, Ms As Db.BlockTableRecord, Tris As IEnumerable(Of Geo.Point3d()), Name As String, BorderName As String) As Db.PolyFaceMesh
            Dim mesh As New Db.PolyFaceMesh()
            Ms.AppendEntity(mesh)
            TrAct.AddNewlyCreatedDBObject(mesh, True)
            Dim index As New Dictionary(Of Geo.Point3d, Short)
            Dim faces As New List(Of Short())
            For Each t In Tris
                Dim f(2) As Short
                For k = 0 To 2
                    If Not index.TryGetValue(t(k), f(k)) Then
                        Dim v As New Db.PolyFaceMeshVertex(t(k))
                        mesh.AppendVertex(v)
                        TrAct.AddNewlyCreatedDBObject(v, True)
                        f(k) = CShort(index.Count + 1)
                        index.Add(t(k), f(k))
                    End If
                Next
                faces.Add(f)
            Next
            For Each f In faces
                Dim fr As New Db.FaceRecord(f(0), f(1), f(2), 0)
                mesh.AppendFaceRecord(fr)
                TrAct.AddNewlyCreatedDBObject(fr, True)
            Next
            If Name IsNot Nothing Then
                Dim regApps = DirectCast(TrAct.GetObject(Ms.Database.RegAppTableId, Db.OpenMode.ForRead), Db.RegAppTable)
                If Not regApps.Has(DgmAppName) Then
                    regApps.UpgradeOpen()
                    Dim app As New Db.RegAppTableRecord() With {.Name = DgmAppName}
                    regApps.Add(app)
                    TrAct.AddNewlyCreatedDBObject(app, True)
                End If
                mesh.XData = New Db.ResultBuffer(New Db.TypedValue(1001, DgmAppName), New Db.TypedValue(1000, Name), New Db.TypedValue(1000, If(BorderName, "")))
            End If
            Return mesh
        End Function

        ' --- curves in the plane ---

        ''' <summary>The points of a curve, its arcs cut into chords no farther than Tolerance from the arc; IsVertex(i) tells a vertex of the curve.</summary>
        Private Class ChordPath
            Inherits List(Of Geo.Point2d)
            Public ReadOnly IsVertex As New List(Of Boolean)
            Public Sub AddPoint(p As Geo.Point2d, vertex As Boolean)
                Add(p)
                IsVertex.Add(vertex)
            End Sub
        End Class

        Private Shared Function Chords(c As Db.Curve, Tolerance As Double) As ChordPath
            Dim path As New ChordPath()
            If TypeOf c Is Db.Line Then
                path.AddPoint(New Geo.Point2d(c.StartPoint.X, c.StartPoint.Y), True)
                path.AddPoint(New Geo.Point2d(c.EndPoint.X, c.EndPoint.Y), True)
                Return path
            End If
            If Not TypeOf c Is Db.Polyline Then Throw New ArgumentException("Kurventyp '" & c.GetType().Name & "' wird vom Geländemodell nicht unterstützt")
            Dim pl = DirectCast(c, Db.Polyline)
            Dim n = pl.NumberOfVertices
            Dim segments = If(pl.Closed, n, n - 1)
            For i = 0 To segments - 1
                Dim a = pl.GetPoint2dAt(i), b = pl.GetPoint2dAt((i + 1) Mod n)
                path.AddPoint(a, True)
                Dim bulge = pl.GetBulgeAt(i)
                If bulge <> 0 Then
                    Dim angle = 4 * Math.Atan(Math.Abs(bulge))
                    Dim radius = a.GetDistanceTo(b) / (2 * Math.Sin(angle / 2))
                    Dim stepAngle = If(Tolerance > 0 AndAlso Tolerance < radius, 2 * Math.Acos(1 - Tolerance / radius), angle)
                    Dim parts = Math.Min(180, Math.Max(1, CInt(Math.Ceiling(angle / stepAngle))))
                    Dim chordLen = a.GetDistanceTo(b), dx = b.X - a.X, dy = b.Y - a.Y
                    Dim d = chordLen * (1 - bulge * bulge) / (4 * bulge)
                    Dim cx = (a.X + b.X) / 2 - dy / chordLen * d, cy = (a.Y + b.Y) / 2 + dx / chordLen * d
                    Dim start = Math.Atan2(a.Y - cy, a.X - cx), sweep = 4 * Math.Atan(bulge)
                    For k = 1 To parts - 1
                        path.AddPoint(New Geo.Point2d(cx + radius * Math.Cos(start + sweep * k / parts), cy + radius * Math.Sin(start + sweep * k / parts)), False)
                    Next
                End If
            Next
            path.AddPoint(pl.GetPoint2dAt(If(pl.Closed, 0, n - 1)), True)
            Return path
        End Function

        ''' <summary>The closed ring of a closed curve.</summary>
        Private Shared Function Ring(c As Db.Curve) As Coordinate()
            Dim pts = Chords(c, 0.01).Select(Function(p) New Coordinate(p.X, p.Y)).ToList()
            If Not pts(0).Equals2D(pts(pts.Count - 1)) Then pts.Add(pts(0).Copy())
            Return pts.ToArray()
        End Function

        ''' <summary>Whether segment a-b crosses segment p-q; S is the share of a-b up to the crossing.</summary>
        Private Shared Function Crossing(a As Geo.Point2d, b As Geo.Point2d, p As Geo.Point2d, q As Geo.Point2d, ByRef S As Double) As Boolean
            Dim rx = b.X - a.X, ry = b.Y - a.Y, sx = q.X - p.X, sy = q.Y - p.Y
            Dim d = rx * sy - ry * sx
            If Math.Abs(d) < 0.000000000001 Then Return False
            S = ((p.X - a.X) * sy - (p.Y - a.Y) * sx) / d
            Dim u = ((p.X - a.X) * ry - (p.Y - a.Y) * rx) / d
            Return S >= 0 AndAlso S <= 1 AndAlso u >= 0 AndAlso u <= 1
        End Function

    End Class

End Namespace

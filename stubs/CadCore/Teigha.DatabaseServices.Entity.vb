' Stand-in for the CAD host's Entity (the base of everything drawn: layer, colour, linetype, line weight,
' visibility, material, hyperlinks, extents, transform) and Extents3d (an axis-aligned box), with the small plane
' (OCS) helpers the entities share.
Namespace Teigha.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject

        Private _layer As String = "0"
        Private _color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
        Private _linetype As String = "ByLayer"
        Private _linetypeScale As Double = 1.0
        Private _lineWeight As LineWeight = LineWeight.ByLayer
        Private _visible As Boolean = True
        Private _transparency As Teigha.Colors.Transparency
        Private _materialId As ObjectId
        Friend _hyperlinks As New HyperLinkCollection()

        Protected Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _hyperlinks = _hyperlinks.Copy()
        End Sub

        ''' <summary>The database the entity's names are looked up in: its own, else the working database.</summary>
        Friend ReadOnly Property LookupDatabase As Database
            Get
                If _db IsNot Nothing Then Return _db
                Return HostApplicationServices.WorkingDatabase
            End Get
        End Property

        ''' <summary>The layer name; the layer must exist in the entity's (or the working) database.</summary>
        Public Property Layer As String
            Get
                Dim db = LookupDatabase
                If db IsNot Nothing Then
                    Dim r = db.FindLayer(_layer)
                    If r IsNot Nothing Then Return r.Name
                End If
                Return _layer
            End Get
            Set(value As String)
                AssertWriteEnabled()
                Dim db = LookupDatabase
                If db IsNot Nothing AndAlso db.FindLayer(value) Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.KeyNotFound, value)
                _layer = value
            End Set
        End Property

        ''' <summary>The DXF name of the entity's class (as ObjectId.ObjectClass.DxfName).</summary>
        Friend Function ObjectClassDxfName() As String
            Return ClassOf(Me.GetType()).DxfName
        End Function

        ''' <summary>The layer name as stored (no look-up).</summary>
        Friend Property LayerNameInternal As String
            Get
                Return _layer
            End Get
            Set(value As String)
                _layer = value
            End Set
        End Property

        Public Property LayerId As ObjectId
            Get
                Dim db = LookupDatabase
                If db Is Nothing Then Return Teigha.DatabaseServices.ObjectId.Null
                Dim r = db.FindLayer(_layer)
                If r Is Nothing Then Return Teigha.DatabaseServices.ObjectId.Null
                Return r.ObjectId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                If value.IsNull OrElse Not TypeOf value.Target Is LayerTableRecord Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no layer")
                _layer = DirectCast(value.Target, LayerTableRecord).Name
            End Set
        End Property

        Public Property Color As Teigha.Colors.Color
            Get
                Return _color
            End Get
            Set(value As Teigha.Colors.Color)
                AssertWriteEnabled()
                _color = value
            End Set
        End Property

        ''' <summary>The colour index (256 = by layer, 0 = by block).</summary>
        Public Property ColorIndex As Integer
            Get
                Return _color.ColorIndex
            End Get
            Set(value As Integer)
                AssertWriteEnabled()
                ' an index colour of 256 or 0 comes back as by layer or by block
                _color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        ''' <summary>The linetype name; the linetype must be loaded in the entity's (or the working) database.</summary>
        Public Property Linetype As String
            Get
                Return _linetype
            End Get
            Set(value As String)
                AssertWriteEnabled()
                Dim db = LookupDatabase
                If db IsNot Nothing AndAlso Not db.LinetypeTableId.IsNull AndAlso Not DirectCast(db.LinetypeTableId.Target, LinetypeTable).Has(value) Then
                    Throw DbError.Make(Teigha.Runtime.ErrorStatus.KeyNotFound, "linetype " & value)
                End If
                _linetype = value
            End Set
        End Property

        Friend Property LinetypeInternal As String
            Get
                Return _linetype
            End Get
            Set(value As String)
                _linetype = value
            End Set
        End Property

        Public Property Transparency As Teigha.Colors.Transparency
            Get
                Return _transparency
            End Get
            Set(value As Teigha.Colors.Transparency)
                AssertWriteEnabled()
                _transparency = value
            End Set
        End Property

        ''' <summary>The entity's material (Null: by layer).</summary>
        Public Property MaterialId As ObjectId
            Get
                Return _materialId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                If Not value.IsNull AndAlso Not TypeOf value.Target Is Material Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no material")
                _materialId = value
            End Set
        End Property

        Public Property LinetypeScale As Double
            Get
                Return _linetypeScale
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _linetypeScale = value
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return _lineWeight
            End Get
            Set(value As LineWeight)
                AssertWriteEnabled()
                _lineWeight = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _visible = value
            End Set
        End Property

        ''' <summary>The block the entity belongs to.</summary>
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                Return _hyperlinks
            End Get
        End Property

        ''' <summary>Sets the current layer of the (working) database and the "by layer" properties.</summary>
        Public Overridable Sub SetDatabaseDefaults()
            AssertWriteEnabled()
            Dim db = LookupDatabase
            If db IsNot Nothing AndAlso Not db.Clayer.IsNull Then _layer = DirectCast(db.Clayer.Target, LayerTableRecord).Name
            _color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
            _linetype = "ByLayer"
            _linetypeScale = 1.0
            _lineWeight = LineWeight.ByLayer
        End Sub

        ''' <summary>Asks the display to draw the entity now. The stand-in host has no display, so there
        ''' is nothing to draw.</summary>
        Public Sub Draw()
        End Sub

        ''' <summary>The box around the entity. An entity without geometry of its own has no extents.</summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidExtents)
            End Get
        End Property

        ''' <summary>Moves, turns, scales or mirrors the entity. The base is for entities without geometry of
        ''' their own (a face record of a mesh): nothing to move.</summary>
        Public Overridable Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
        End Sub

        ''' <summary>Adds the entity's grip points; the base has none.</summary>
        Public Overridable Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
        End Sub

        ''' <summary>Adds the simpler entities the entity is made of (not in a database); the host can't
        ''' explode every kind of entity.</summary>
        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, "explode " & Me.GetType().Name)
        End Sub

        ''' <summary>Joins the curves onto this one where their ends meet (polylines).</summary>
        Public Sub JoinEntities(otherEntities As Entity())
            AssertWriteEnabled()
            If otherEntities Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            For Each e In otherEntities
                If Not TypeOf e Is Curve Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "only curves can be joined")
            Next
            JoinCore(otherEntities)
        End Sub

        Friend Overridable Sub JoinCore(others As Entity())
            Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, "join onto " & Me.GetType().Name)
        End Sub

        ''' <summary>Adds the points where this entity meets the other one to points. The stand-in meets
        ''' them in the XY projection; each point lies on this entity (its height too). Extend: the open ends
        ''' of lines, arcs and polylines continue.</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Teigha.Geometry.Point3dCollection,
                                 thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            If entityPointer Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            Dim a = Outline(), b = entityPointer.Outline()
            Dim ea = If(intersectType = Intersect.ExtendThis OrElse intersectType = Intersect.ExtendBoth, ExtendFlagsOf(Me, a.Count), Nothing)
            Dim eb = If(intersectType = Intersect.ExtendArgument OrElse intersectType = Intersect.ExtendBoth, ExtendFlagsOf(entityPointer, b.Count), Nothing)
            For Each p In IntersectXY(a, b, ea, eb)
                points.Add(p)
            Next
        End Sub

        Private Shared Function ExtendFlagsOf(e As Entity, count As Integer) As List(Of Boolean())
            Dim c = TryCast(e, Curve)
            If c Is Nothing Then Return Nothing
            Return c.ExtendFlags(count)
        End Function

        ' ---------------- what picking and selecting test against (host side) ----------------

        ''' <summary>The lines and arcs that outline the entity (a text by its box, a block reference by its contents).</summary>
        Friend Overridable Function Outline() As List(Of WSeg)
            Return New List(Of WSeg)
        End Function

        ''' <summary>Closed XY outlines whose inside belongs to the entity (even-odd: inner ones are holes).</summary>
        Friend Overridable Function Areas() As List(Of List(Of Teigha.Geometry.Point2d))
            Return New List(Of List(Of Teigha.Geometry.Point2d))
        End Function

        ''' <summary>Single points of the entity (a point entity's position).</summary>
        Friend Overridable Function PickPoints() As List(Of Teigha.Geometry.Point3d)
            Return New List(Of Teigha.Geometry.Point3d)
        End Function

        ''' <summary>The distance in XY from p to the entity (0 inside its areas).</summary>
        Friend Function PickDistanceXY(p As Teigha.Geometry.Point3d) As Double
            Dim best = Double.MaxValue
            Dim segs = Outline()
            If segs.Count > 0 Then best = DistanceXY(segs, p)
            For Each q In PickPoints()
                best = Math.Min(best, Hyp(q.X - p.X, q.Y - p.Y))
            Next
            Dim ar = Areas()
            If ar.Count > 0 AndAlso InsideXY(ar, p.X, p.Y) Then best = 0
            Return best
        End Function

        ''' <summary>True when the entity lies wholly inside the XY box.</summary>
        Friend Function InsideWindowXY(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Boolean
            Dim e As Extents3d
            Try
                e = GeometricExtents
            Catch ex As Teigha.Runtime.Exception
                Return False
            End Try
            Return e.MinPoint.X >= x0 AndAlso e.MaxPoint.X <= x1 AndAlso e.MinPoint.Y >= y0 AndAlso e.MaxPoint.Y <= y1
        End Function

        ''' <summary>True when some part of the entity lies inside the XY box.</summary>
        Friend Function CrossesWindowXY(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Boolean
            If InsideWindowXY(x0, y0, x1, y1) Then Return True
            Dim inBox = Function(p As Teigha.Geometry.Point3d) p.X >= x0 AndAlso p.X <= x1 AndAlso p.Y >= y0 AndAlso p.Y <= y1
            If PickPoints().Any(inBox) Then Return True
            Dim box As New List(Of WSeg) From {
                WSeg.Straight(New Teigha.Geometry.Point3d(x0, y0, 0), New Teigha.Geometry.Point3d(x1, y0, 0), 0, 1),
                WSeg.Straight(New Teigha.Geometry.Point3d(x1, y0, 0), New Teigha.Geometry.Point3d(x1, y1, 0), 0, 1),
                WSeg.Straight(New Teigha.Geometry.Point3d(x1, y1, 0), New Teigha.Geometry.Point3d(x0, y1, 0), 0, 1),
                WSeg.Straight(New Teigha.Geometry.Point3d(x0, y1, 0), New Teigha.Geometry.Point3d(x0, y0, 0), 0, 1)}
            For Each s In Outline()
                If inBox(s.P0) OrElse inBox(s.P1) Then Return True
                If IntersectXY(New List(Of WSeg) From {s}, box, Nothing, Nothing).Count > 0 Then Return True
            Next
            Dim ar = Areas()
            Return ar.Count > 0 AndAlso InsideXY(ar, x0, y0)
        End Function

        ''' <summary>Takes over the layer, colour, linetype, linetype scale, line weight and visibility
        ''' (for the entities that offsets and explode make).</summary>
        Friend Sub CopyPropertiesFrom(e As Entity)
            _layer = e._layer
            _color = e._color
            _linetype = e._linetype
            _linetypeScale = e._linetypeScale
            _lineWeight = e._lineWeight
            _visible = e._visible
            _transparency = e._transparency
        End Sub

        ''' <summary>Shows the entity highlighted. The stand-in host has no display, so there is nothing to show.</summary>
        Public Sub Highlight()
        End Sub

        Public Sub Unhighlight()
        End Sub
    End Class

    ''' <summary>An axis-aligned box given by its corners.</summary>
    Public Structure Extents3d
        Private _min As Teigha.Geometry.Point3d
        Private _max As Teigha.Geometry.Point3d

        Public Sub New(min As Teigha.Geometry.Point3d, max As Teigha.Geometry.Point3d)
            _min = min
            _max = max
        End Sub

        Public ReadOnly Property MinPoint As Teigha.Geometry.Point3d
            Get
                Return _min
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Teigha.Geometry.Point3d
            Get
                Return _max
            End Get
        End Property

        Public Sub [Set](min As Teigha.Geometry.Point3d, max As Teigha.Geometry.Point3d)
            _min = min
            _max = max
        End Sub

        ''' <summary>Widens the box so that it holds the point.</summary>
        Public Sub AddPoint(point As Teigha.Geometry.Point3d)
            _min = New Teigha.Geometry.Point3d(Math.Min(_min.X, point.X), Math.Min(_min.Y, point.Y), Math.Min(_min.Z, point.Z))
            _max = New Teigha.Geometry.Point3d(Math.Max(_max.X, point.X), Math.Max(_max.Y, point.Y), Math.Max(_max.Z, point.Z))
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & _min.ToString() & "," & _max.ToString() & ")"
        End Function

        ''' <summary>The box around the points (at least one).</summary>
        Friend Shared Function Around(points As IEnumerable(Of Teigha.Geometry.Point3d)) As Extents3d
            Dim first = True
            Dim e As New Extents3d()
            For Each p In points
                If first Then
                    e = New Extents3d(p, p)
                    first = False
                Else
                    e.AddPoint(p)
                End If
            Next
            If first Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidExtents)
            Return e
        End Function

        ''' <summary>The box around the boxes (at least one).</summary>
        Friend Shared Function Around(boxes As IEnumerable(Of Extents3d)) As Extents3d
            Return Around(boxes.SelectMany(Function(b) {b.MinPoint, b.MaxPoint}))
        End Function
    End Structure

    ''' <summary>The object coordinate system of a planar entity (the host's arbitrary axis rule).</summary>
    Friend Structure Ocs
        Friend ReadOnly XAxis As Teigha.Geometry.Vector3d
        Friend ReadOnly YAxis As Teigha.Geometry.Vector3d
        Friend ReadOnly ZAxis As Teigha.Geometry.Vector3d

        Friend Sub New(normal As Teigha.Geometry.Vector3d)
            Dim n = normal.Normalized()
            If Math.Abs(n.X) < 1.0 / 64 AndAlso Math.Abs(n.Y) < 1.0 / 64 Then
                XAxis = Teigha.Geometry.Vector3d.YAxis.Cross(n).Normalized()
            Else
                XAxis = Teigha.Geometry.Vector3d.ZAxis.Cross(n).Normalized()
            End If
            YAxis = n.Cross(XAxis).Normalized()
            ZAxis = n
        End Sub

        ''' <summary>World point of the plane coordinates (x, y) at the elevation.</summary>
        Friend Function ToWorld(x As Double, y As Double, elevation As Double) As Teigha.Geometry.Point3d
            Return New Teigha.Geometry.Point3d(
                XAxis.X * x + YAxis.X * y + ZAxis.X * elevation,
                XAxis.Y * x + YAxis.Y * y + ZAxis.Y * elevation,
                XAxis.Z * x + YAxis.Z * y + ZAxis.Z * elevation)
        End Function

        ''' <summary>Plane coordinates (x, y, elevation) of a world point.</summary>
        Friend Function ToPlane(p As Teigha.Geometry.Point3d) As Teigha.Geometry.Point3d
            Dim v = p.AsVector()
            Return New Teigha.Geometry.Point3d(v.Dot(XAxis), v.Dot(YAxis), v.Dot(ZAxis))
        End Function

        Friend Function VectorToWorld(x As Double, y As Double) As Teigha.Geometry.Vector3d
            Return New Teigha.Geometry.Vector3d(XAxis.X * x + YAxis.X * y, XAxis.Y * x + YAxis.Y * y, XAxis.Z * x + YAxis.Z * y)
        End Function
    End Structure

    ''' <summary>Checks of a transform on planar geometry.</summary>
    Friend Module TransformCheck
        ''' <summary>The scale factor of a transform that keeps shapes within the plane (a similarity
        ''' there); throws when arcs would become ellipses.</summary>
        Friend Function UniformScaleInPlane(m As Teigha.Geometry.Matrix3d, ocs As Ocs) As Double
            Dim ex = ocs.XAxis.TransformBy(m)
            Dim ey = ocs.YAxis.TransformBy(m)
            Dim lx = ex.Length, ly = ey.Length
            If lx = 0 OrElse Math.Abs(lx - ly) > 0.000000001 * Math.Max(lx, ly) OrElse Math.Abs(ex.Dot(ey)) > 0.000000001 * lx * ly Then
                Throw DbError.Make(Teigha.Runtime.ErrorStatus.CannotScaleNonUniformly)
            End If
            Return lx
        End Function

        ''' <summary>True when the transform mirrors (negative determinant).</summary>
        Friend Function IsMirroring(m As Teigha.Geometry.Matrix3d) As Boolean
            Dim a = Teigha.Geometry.Vector3d.XAxis.TransformBy(m)
            Dim b = Teigha.Geometry.Vector3d.YAxis.TransformBy(m)
            Dim c = Teigha.Geometry.Vector3d.ZAxis.TransformBy(m)
            Return a.Cross(b).Dot(c) < 0
        End Function
    End Module

End Namespace

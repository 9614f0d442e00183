' Stand-in for the CAD host's block references (insertions of a block definition with position,
' rotation, scale and attributes), their attribute collection, dynamic block properties and hyperlinks.
Namespace Teigha.DatabaseServices

    ''' <summary>
    ''' BlockReference keeps its position, rotation, scale, normal and block id as plain fields.
    ''' BlockTransform builds the definition-to-drawing matrix from them, and Parts clones the
    ''' definition's entities and transforms them with that matrix. GeometricExtents, Outline,
    ''' Areas, PickPoints and Explode all work on those copies, and all but Explode add the
    ''' reference's own attributes. AttributeCollection is a live view over the reference's
    ''' attribute id list that skips erased ids. TransformBy and Erase pass on to those attributes.
    ''' </summary>
    Public Class BlockReference
        Inherits Entity

        Private _position As Teigha.Geometry.Point3d
        Private _rotation As Double
        Private _scale As New Teigha.Geometry.Scale3d(1.0)
        Private _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis
        Private _blockId As ObjectId
        Friend _attributes As New List(Of ObjectId)
        Private _dynamicProperties As New DynamicBlockReferencePropertyCollection()

        Public Sub New(position As Teigha.Geometry.Point3d, blockTableRecord As ObjectId)
            _position = position
            _blockId = blockTableRecord
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _attributes = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_attributes))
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

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _rotation = value
            End Set
        End Property

        Public Property ScaleFactors As Teigha.Geometry.Scale3d
            Get
                Return _scale
            End Get
            Set(value As Teigha.Geometry.Scale3d)
                AssertWriteEnabled()
                _scale = value
            End Set
        End Property

        Friend Property NormalInternal As Teigha.Geometry.Vector3d
            Get
                Return _normal
            End Get
            Set(value As Teigha.Geometry.Vector3d)
                _normal = value
            End Set
        End Property

        Friend Property BlockIdInternal As ObjectId
            Get
                Return _blockId
            End Get
            Set(value As ObjectId)
                _blockId = value
            End Set
        End Property

        ''' <summary>The block definition that is inserted.</summary>
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return _blockId
            End Get
        End Property

        ''' <summary>The transform from block definition to drawing: scale, then rotation in the plane, then
        ''' move to the position.</summary>
        Public ReadOnly Property BlockTransform As Teigha.Geometry.Matrix3d
            Get
                Dim o As New Ocs(_normal)
                Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
                Dim xr = o.VectorToWorld(c, s)
                Dim yr = o.VectorToWorld(-s, c)
                Return Teigha.Geometry.Matrix3d.FromAxes(_position, xr, yr, o.ZAxis).Multiply(Teigha.Geometry.Matrix3d.Scaling(_scale, Teigha.Geometry.Point3d.Origin))
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>The dynamic block definition the reference shows (the inserted block for a plain block).</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                ' Unlike the host, where a reference shown through an anonymous representation of
                ' a dynamic block gives the original dynamic definition here, this stub always
                ' returns the inserted block, the same id as BlockTableRecord.
                Return _blockId
            End Get
        End Property

        ''' <summary>True when the inserted block is a dynamic block.</summary>
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                If _blockId.IsNull Then Return False
                Return DirectCast(_blockId.Target, BlockTableRecord).IsDynamicBlock
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Return _dynamicProperties
            End Get
        End Property

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each id In _attributes
                Dim a = id.Target
                If a IsNot Nothing AndAlso a._db IsNot Nothing AndAlso a._erased <> erasing Then DBObject.RunInternal(Sub() a.Erase(erasing))
            Next
        End Sub

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            stretchPoints.Add(_position)
        End Sub

        ''' <summary>Moves, turns, scales or mirrors the insertion (and its attributes with it).</summary>
        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim o As New Ocs(_normal)
            Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
            Dim ax = o.VectorToWorld(c, s).TransformBy(transform)
            Dim ay = o.VectorToWorld(-s, c).TransformBy(transform)
            Dim az = o.ZAxis.TransformBy(transform)
            Dim kx = ax.Length, ky = ay.Length, kz = az.Length
            If kx = 0 OrElse ky = 0 OrElse Math.Abs(ax.Dot(ay)) > 0.000000001 * kx * ky Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.CannotScaleNonUniformly)
            Dim mirror = IsMirroring(transform)
            Dim xdir = If(mirror, -ax, ax).Normalized()
            Dim n = xdir.Cross(ay.Normalized()).Normalized()
            Dim newOcs As New Ocs(n)
            _position = _position.TransformBy(transform)
            _normal = n
            _rotation = Math.Atan2(xdir.Dot(newOcs.YAxis), xdir.Dot(newOcs.XAxis))
            If _rotation < 0 Then _rotation += 2 * Math.PI
            _scale = New Teigha.Geometry.Scale3d(If(mirror, -1, 1) * _scale.X * kx, _scale.Y * ky, _scale.Z * kz)
            For Each id In _attributes
                Dim a = TryCast(id.Target, Entity)
                If a IsNot Nothing AndAlso a._db IsNot Nothing Then DBObject.RunInternal(Sub() a.TransformBy(transform))
            Next
        End Sub

        ''' <summary>The box around the block's entities as inserted, and the attributes.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim boxes As New List(Of Extents3d)
                For Each part In Parts(False)
                    Try
                        boxes.Add(part.GeometricExtents)
                    Catch ex As Teigha.Runtime.Exception When ex.ErrorStatus = Teigha.Runtime.ErrorStatus.InvalidExtents
                    End Try
                Next
                Return Extents3d.Around(boxes)
            End Get
        End Property

        ''' <summary>The block's entities as inserted here (copies, not in a database) and the attributes;
        ''' withDefinitions: the attribute definitions too (as Explode gives them).</summary>
        Friend Function Parts(withDefinitions As Boolean) As List(Of Entity)
            Dim r As New List(Of Entity)
            Dim m = BlockTransform
            If Not _blockId.IsNull Then
                For Each id As ObjectId In DirectCast(_blockId.Target, BlockTableRecord)
                    Dim ent = TryCast(id.Target, Entity)
                    If ent Is Nothing OrElse (TypeOf ent Is AttributeDefinition AndAlso Not withDefinitions) Then Continue For
                    Dim copy = DirectCast(ent.Clone(), Entity)
                    copy.TransformBy(m)
                    r.Add(copy)
                Next
            End If
            If Not withDefinitions Then
                For Each id In _attributes
                    Dim a = TryCast(id.Target, Entity)
                    If a Is Nothing OrElse a._erased Then Continue For
                    r.Add(a)
                Next
            End If
            Return r
        End Function

        Friend Overrides Function Outline() As List(Of WSeg)
            Return Parts(False).SelectMany(Function(e) e.Outline()).ToList()
        End Function

        Friend Overrides Function Areas() As List(Of List(Of Teigha.Geometry.Point2d))
            Return Parts(False).SelectMany(Function(e) e.Areas()).ToList()
        End Function

        Friend Overrides Function PickPoints() As List(Of Teigha.Geometry.Point3d)
            Return Parts(False).SelectMany(Function(e) e.PickPoints()).ToList()
        End Function

        ''' <summary>The block's entities as inserted (attribute definitions among them, as the host gives
        ''' them; the attributes of the reference are not part of it). Entities on layer "0" take the
        ''' reference's layer.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each part In Parts(True)
                If part.LayerNameInternal = "0" Then part.LayerNameInternal = LayerNameInternal
                entitySet.Add(part)
            Next
        End Sub
    End Class

    ''' <summary>The attributes of one block reference (ids of AttributeReference objects).</summary>
    Public NotInheritable Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly _owner As BlockReference

        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub

        Private Function Live() As List(Of ObjectId)
            Return _owner._attributes.Where(Function(id) Not id.IsErased).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Live().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Live()(index)
            End Get
        End Property

        ''' <summary>Adds the attribute to the database as an attribute of the block reference.</summary>
        Public Function AppendAttribute(attributeToAppend As AttributeReference) As ObjectId
            If _owner._db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            _owner.AssertWriteEnabled()
            _owner._db.AddObject(attributeToAppend, _owner.ObjectId)
            _owner._attributes.Add(attributeToAppend.ObjectId)
            Return attributeToAppend.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Live().GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class DynamicBlockReferenceProperty
        Private ReadOnly _name As String
        Private ReadOnly _readOnly As Boolean
        Private ReadOnly _allowed As Object()
        Private _value As Object

        Friend Sub New(name As String, value As Object, isReadOnly As Boolean, allowedValues As Object())
            _name = name
            _value = value
            _readOnly = isReadOnly
            _allowed = allowedValues
        End Sub

        Public ReadOnly Property PropertyName As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
        End Property

        ''' <summary>The value; a read-only property or a value outside the allowed ones is refused.</summary>
        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(v As Object)
                If _readOnly Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotApplicable, _name)
                If _allowed IsNot Nothing AndAlso _allowed.Length > 0 AndAlso Not _allowed.Any(Function(a) Object.Equals(a, v)) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, _name)
                _value = v
            End Set
        End Property
    End Class

    Public NotInheritable Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable

        Friend ReadOnly _items As New List(Of DynamicBlockReferenceProperty)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class HyperLink
        Public Sub New()
        End Sub

        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property SubLocation As String = ""
    End Class

    Public NotInheritable Class HyperLinkCollection
        Implements IEnumerable

        Private ReadOnly _items As New List(Of HyperLink)

        Friend Sub New()
        End Sub

        Friend Function Copy() As HyperLinkCollection
            Dim c As New HyperLinkCollection()
            c._items.AddRange(_items)
            Return c
        End Function

        Public Sub Add(value As HyperLink)
            _items.Add(value)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace

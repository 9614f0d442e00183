' Stand-in for the CAD host's other entities the plug-in uses: Hatch (pattern and boundary loops),
' Region, PolyFaceMesh with its vertices and faces, RasterImage and the paper space Viewport.
Namespace Teigha.DatabaseServices

    Public Class Hatch
        Inherits Entity

        Private _patternName As String = ""
        Private _patternScale As Double = 1.0
        Private _patternAngle As Double
        Private _associative As Boolean
        Private _hatchStyle As HatchStyle = HatchStyle.Normal
        Private _hatchObjectType As HatchObjectType = HatchObjectType.HatchObject
        ' the boundary loops, each as copies of the curves it was made of
        Private _loops As New List(Of List(Of Entity))

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _loops = _loops.Select(Function(l) l.Select(Function(e) DirectCast(e.Clone(), Entity)).ToList()).ToList()
        End Sub

        Public ReadOnly Property PatternName As String
            Get
                Return _patternName
            End Get
        End Property

        ''' <summary>Sets the pattern by name (the pattern type is not kept).</summary>
        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            AssertWriteEnabled()
            _patternName = If(patName, "")
        End Sub

        Public Property PatternScale As Double
            Get
                Return _patternScale
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _patternScale = value
            End Set
        End Property

        Public Property PatternAngle As Double
            Get
                Return _patternAngle
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _patternAngle = value
            End Set
        End Property

        Public Property Associative As Boolean
            Get
                Return _associative
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _associative = value
            End Set
        End Property

        Public Property HatchStyle As HatchStyle
            Get
                Return _hatchStyle
            End Get
            Set(value As HatchStyle)
                AssertWriteEnabled()
                _hatchStyle = value
            End Set
        End Property

        Public Property HatchObjectType As HatchObjectType
            Get
                Return _hatchObjectType
            End Get
            Set(value As HatchObjectType)
                AssertWriteEnabled()
                _hatchObjectType = value
            End Set
        End Property

        ''' <summary>Adds a boundary loop made of the given curves (objects of the database).</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            AssertWriteEnabled()
            If dbObjIds Is Nothing OrElse dbObjIds.Count = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "empty loop")
            Dim l As New List(Of Entity)
            For Each id As ObjectId In dbObjIds
                If id.IsNull OrElse Not id.IsValid OrElse id.IsErased Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "boundary object")
                Dim ent = TryCast(id.Target, Entity)
                If ent Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "boundary object")
                l.Add(DirectCast(ent.Clone(), Entity))
            Next
            _loops.Add(l)
        End Sub

        ''' <summary>Computes the pattern lines from the loops.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property Area As Double
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>The box around the boundary loops.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(_loops.SelectMany(Function(l) l).Select(Function(e) e.GeometricExtents))
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            For Each l In _loops
                For Each e In l
                    e.TransformBy(transform)
                Next
            Next
        End Sub
    End Class

    Public Class Region
        Inherits Entity

        Public Sub New()
        End Sub

        ''' <summary>Regions from the closed loops that the curves form.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Throw New NotImplementedException()
        End Function

        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>A mesh of faces over shared vertices; vertices and faces are objects of the database.</summary>
    Public Class PolyFaceMesh
        Inherits Entity
        Implements IEnumerable

        Friend _vertices As New List(Of ObjectId)
        Friend _faces As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _vertices = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_vertices))
            _faces = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_faces))
        End Sub

        Public Function AppendVertex(vertexToAppend As PolyFaceMeshVertex) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            _db.AddObject(vertexToAppend, ObjectId)
            _vertices.Add(vertexToAppend.ObjectId)
            Return vertexToAppend.ObjectId
        End Function

        ''' <summary>Adds a face; its vertex numbers (1-based, negative = invisible edge) must name appended vertices.</summary>
        Public Function AppendFaceRecord(faceRecord As FaceRecord) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            For i = 0 To 3
                Dim v = Math.Abs(CInt(faceRecord.GetVertexAt(i)))
                If v > _vertices.Count Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "vertex " & v.ToString())
            Next
            _db.AddObject(faceRecord, ObjectId)
            _faces.Add(faceRecord.ObjectId)
            Return faceRecord.ObjectId
        End Function

        ''' <summary>The ids of its vertices, then of its faces.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _vertices.Concat(_faces).ToList().GetEnumerator()
        End Function

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each id In _vertices.Concat(_faces)
                Dim o = id.Target
                If o IsNot Nothing AndAlso o._db IsNot Nothing AndAlso o._erased <> erasing Then DBObject.RunInternal(Sub() o.Erase(erasing))
            Next
        End Sub
    End Class

    Public Class PolyFaceMeshVertex
        Inherits Entity

        Private _position As Teigha.Geometry.Point3d

        Public Sub New(position As Teigha.Geometry.Point3d)
            _position = position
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
    End Class

    ''' <summary>One face of a polyface mesh: up to four vertex numbers (0 = unused).</summary>
    Public Class FaceRecord
        Inherits Entity

        Private ReadOnly _v(3) As Short

        Public Sub New(vertexIndex1 As Short, vertexIndex2 As Short, vertexIndex3 As Short, vertexIndex4 As Short)
            _v(0) = vertexIndex1
            _v(1) = vertexIndex2
            _v(2) = vertexIndex3
            _v(3) = vertexIndex4
        End Sub

        Public Function GetVertexAt(faceIndex As Integer) As Short
            If faceIndex < 0 OrElse faceIndex > 3 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidIndex, faceIndex.ToString())
            Return _v(faceIndex)
        End Function
    End Class

    ''' <summary>A placed raster image; of its placement only the vector along its height is kept.</summary>
    Public Class RasterImage
        Inherits Entity

        Private _v As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.YAxis

        Public Sub New()
        End Sub

        ''' <summary>The height of the placed image in drawing units.</summary>
        Public ReadOnly Property Height As Double
            Get
                Return _v.Length
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            _v = _v.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>A paper space viewport: a window (centre, width, height) onto the model (view centre,
    ''' view height), with layers frozen in it.</summary>
    Public Class Viewport
        Inherits Entity

        Private _centerPoint As Teigha.Geometry.Point3d
        Private _width As Double
        Private _height As Double
        Private _viewCenter As Teigha.Geometry.Point2d
        Private _viewHeight As Double = 1.0
        Private _on As Boolean
        Private _frozenLayers As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _frozenLayers = New List(Of ObjectId)(_frozenLayers)
        End Sub

        Public Property CenterPoint As Teigha.Geometry.Point3d
            Get
                Return _centerPoint
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _centerPoint = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _height = value
            End Set
        End Property

        Public Property ViewCenter As Teigha.Geometry.Point2d
            Get
                Return _viewCenter
            End Get
            Set(value As Teigha.Geometry.Point2d)
                AssertWriteEnabled()
                _viewCenter = value
            End Set
        End Property

        Public Property ViewHeight As Double
            Get
                Return _viewHeight
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _viewHeight = value
            End Set
        End Property

        ''' <summary>Paper units per model unit (Height / ViewHeight).</summary>
        Public Property CustomScale As Double
            Get
                Return _height / _viewHeight
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                If value <= 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "scale")
                _viewHeight = _height / value
            End Set
        End Property

        Public Property [On] As Boolean
            Get
                Return _on
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _on = value
            End Set
        End Property

        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            AssertWriteEnabled()
            Do While layerIds.MoveNext()
                Dim id = DirectCast(layerIds.Current, ObjectId)
                If Not _frozenLayers.Contains(id) Then _frozenLayers.Add(id)
            Loop
        End Sub

        Public Sub ThawLayersInViewport(layerIds As IEnumerator)
            AssertWriteEnabled()
            Do While layerIds.MoveNext()
                _frozenLayers.Remove(DirectCast(layerIds.Current, ObjectId))
            Loop
        End Sub

        ''' <summary>Redraws the viewport on the display. The stand-in host has no display, so there is
        ''' nothing to redraw.</summary>
        Public Sub UpdateDisplay()
        End Sub

        ''' <summary>Moves and scales the viewport's window on the sheet; the view height grows with it, so
        ''' the viewport keeps its scale and shows more or less of the model.</summary>
        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim s = UniformScaleInPlane(transform, New Ocs(Teigha.Geometry.Vector3d.ZAxis))
            _centerPoint = _centerPoint.TransformBy(transform)
            _width *= s
            _height *= s
            _viewHeight *= s
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(New Teigha.Geometry.Point3d(_centerPoint.X - _width / 2, _centerPoint.Y - _height / 2, _centerPoint.Z),
                                     New Teigha.Geometry.Point3d(_centerPoint.X + _width / 2, _centerPoint.Y + _height / 2, _centerPoint.Z))
            End Get
        End Property
    End Class

End Namespace

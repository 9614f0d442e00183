' Stand-in for the CAD host's COM interface of the drawing's layers and entities (type library
' BricscadDb): each COM object is a plain in-memory view of a database object of the host stand-in.
Namespace BricscadDb

    ''' <summary>The layers of a drawing, looked up by name in its layer table.</summary>
    Public Class AcadLayers
        Private ReadOnly _database As Teigha.DatabaseServices.Database

        Friend Sub New(database As Teigha.DatabaseServices.Database)
            _database = database
        End Sub

        ''' <summary>The layer of that name (any case); a missing layer is an error.</summary>
        Public Function Item(name As String) As AcadLayer
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("Der Layername fehlt.", NameOf(name))
            Using tr = _database.TransactionManager.StartTransaction()
                Dim table = CType(tr.GetObject(_database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTable)
                If Not table.Has(name) Then Throw New ArgumentException("Den Layer '" & name & "' gibt es nicht.", NameOf(name))
                Dim record = CType(tr.GetObject(table(name), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTableRecord)
                Return New AcadLayer(record.Name)
            End Using
        End Function
    End Class

    Public Interface IAcadEntity
        ReadOnly Property Layer As String
        Sub GetBoundingBox(ByRef minPoint As Object, ByRef maxPoint As Object)
        Sub SetXData(xDataType As Object, xDataValue As Object)
    End Interface

    ''' <summary>An entity of the drawing.</summary>
    Public Class AcadEntity
        Implements IAcadEntity

        Private ReadOnly _entity As Teigha.DatabaseServices.Entity

        Friend Sub New(entity As Teigha.DatabaseServices.Entity)
            _entity = entity
        End Sub

        ''' <summary>The database entity behind this COM object.</summary>
        Protected ReadOnly Property Entity As Teigha.DatabaseServices.Entity
            Get
                Return _entity
            End Get
        End Property

        ''' <summary>
        ''' The COM object of a database object (the host's DBObject.AcadObject): a 2D polyline gives an
        ''' IAcadPolyline, a circle an AcadCircle, any other entity an AcadEntity; other objects have none here.
        ''' </summary>
        Public Shared Function FromDBObject(obj As Teigha.DatabaseServices.DBObject) As Object
            If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
            If TypeOf obj Is Teigha.DatabaseServices.Polyline2d Then Return New AcadPolyline(DirectCast(obj, Teigha.DatabaseServices.Polyline2d))
            If TypeOf obj Is Teigha.DatabaseServices.Circle Then Return New AcadCircle(DirectCast(obj, Teigha.DatabaseServices.Circle))
            If TypeOf obj Is Teigha.DatabaseServices.Entity Then Return New AcadEntity(DirectCast(obj, Teigha.DatabaseServices.Entity))
            ' the stand-in has COM objects for entities only
            Throw New ArgumentException("Kein COM-Objekt für " & obj.GetType().Name & ".", NameOf(obj))
        End Function

        Public ReadOnly Property Layer As String Implements IAcadEntity.Layer
            Get
                Return _entity.Layer
            End Get
        End Property

        ''' <summary>The corners of the entity's extents, each as an array (x, y, z).</summary>
        Public Sub GetBoundingBox(ByRef minPoint As Object, ByRef maxPoint As Object) Implements IAcadEntity.GetBoundingBox
            Dim ext = _entity.GeometricExtents
            minPoint = ext.MinPoint.ToArray()
            maxPoint = ext.MaxPoint.ToArray()
        End Sub

        ''' <summary>
        ''' Sets extended data: parallel arrays of group codes (Short) and values. As in the host, only the
        ''' groups of the applications named in the arrays are replaced, and an application named with no
        ''' data after it loses its data.
        ''' </summary>
        Public Sub SetXData(xDataType As Object, xDataValue As Object) Implements IAcadEntity.SetXData
            Dim codes = CType(xDataType, Short())
            Dim values = CType(xDataValue, Object())
            If codes Is Nothing OrElse values Is Nothing OrElse codes.Length <> values.Length Then
                Throw New ArgumentException("Gruppencodes und Werte müssen gleich viele sein.")
            End If
            Dim buffer As New Teigha.DatabaseServices.ResultBuffer()
            For i = 0 To codes.Length - 1
                buffer.Add(New Teigha.DatabaseServices.TypedValue(codes(i), values(i)))
            Next
            _entity.XData = buffer
        End Sub
    End Class

    Public Class AcadCircle
        Inherits AcadEntity

        Friend Sub New(circle As Teigha.DatabaseServices.Circle)
            MyBase.New(circle)
        End Sub
    End Class

    Public Interface IAcadPolyline
        Inherits IAcadEntity
        ''' <summary>The vertices as one flat array x0, y0, z0, x1, y1, z1, ...</summary>
        ReadOnly Property Coordinates As Object
        Function GetBulge(index As Integer) As Double
        ReadOnly Property Closed As Boolean
    End Interface

    ''' <summary>A 2D polyline (the host's Polyline2d).</summary>
    Public Class AcadPolyline
        Inherits AcadEntity
        Implements IAcadPolyline

        Friend Sub New(polyline As Teigha.DatabaseServices.Polyline2d)
            MyBase.New(polyline)
        End Sub

        ' The vertices and bulges come from Polyline2d's Friend members (CadCore grants CadApp its internals).
        Private ReadOnly Property Polyline As Teigha.DatabaseServices.Polyline2d
            Get
                Return DirectCast(Entity, Teigha.DatabaseServices.Polyline2d)
            End Get
        End Property

        Public ReadOnly Property Coordinates As Object Implements IAcadPolyline.Coordinates
            Get
                Dim pl = Polyline
                Dim n = pl.VertexCount
                Dim coords(3 * n - 1) As Double
                For i = 0 To n - 1
                    Dim p = pl.VertexPosition(i)
                    coords(3 * i) = p.X
                    coords(3 * i + 1) = p.Y
                    coords(3 * i + 2) = p.Z
                Next
                Return coords
            End Get
        End Property

        ''' <summary>The bulge of the segment that starts at the vertex index.</summary>
        Public Function GetBulge(index As Integer) As Double Implements IAcadPolyline.GetBulge
            Return Polyline.VertexBulge(index)
        End Function

        Public ReadOnly Property Closed As Boolean Implements IAcadPolyline.Closed
            Get
                Return Polyline.Closed
            End Get
        End Property
    End Class

End Namespace

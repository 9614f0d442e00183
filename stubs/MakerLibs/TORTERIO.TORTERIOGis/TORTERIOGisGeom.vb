' Stand-in for the maker's GIS geometry library (TORTERIO.TORTERIOGisGeom): the geometry records of a
' TORTERIOGisDataset (points, polylines, polygons with islands) and their drawing into the CAD host.
Namespace TORTERIO.TORTERIOGisGeom

    ''' <summary>The base of the geometry records.</summary>
    Public MustInherit Class GisGeomBase

        ''' <summary>
        ''' Draws the geometry into the space once for each set of display properties: points (with
        ''' PointUse) and lines on LayerName; areas as their outline (FillOutlineUse) and islands
        ''' (FillIslandlineUse) on LayerName and as a solid fill (FillHatchUse, FillMPolygonUse) on
        ''' FillLayerName. The host has no MPolygon entity, so that fill is a hatch as well. Layers that
        ''' are missing are created. The record's row and the last flag have no effect here.
        ''' </summary>
        Public Sub drawGeom(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, DispProps As TORTERIOGisDisplay.GisDisplayProperties, Row As DataRow, b5 As Boolean)
            For Each item As TORTERIOGisDisplay.GisDisplayPropertyItem In DispProps.DisplayPropertyItems
                drawItem(TrAct, Space, item)
            Next
        End Sub

        Friend MustOverride Sub drawItem(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, Item As TORTERIOGisDisplay.GisDisplayPropertyItem)

        ''' <summary>Puts the entity on the layer (created when missing); an empty name keeps its layer.</summary>
        Friend Shared Sub setLayer(TrAct As Teigha.DatabaseServices.Transaction, Ent As Teigha.DatabaseServices.Entity, LayerName As String)
            If String.IsNullOrEmpty(LayerName) Then Return
            Ent.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, Ent.Database, LayerName)
        End Sub

    End Class

    ''' <summary>A point with a rotation.</summary>
    Public Class GisPoint
        Inherits GisGeomBase

        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub

        ''' <summary>A point at Center with the rotation (radians) and the offset of its annotation {dx, dy}
        ''' (nothing reads the offset yet, so it is not kept).</summary>
        Public Sub New(Center As Teigha.Geometry.Point3d, RotRad As Double, MoveVector As Double())
            Me.New(Center.X, Center.Y, Center.Z)
            Me.RotRad = RotRad
        End Sub

        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        ''' <summary>The rotation in radians.</summary>
        Public Property RotRad As Double

        ''' <summary>Draws the point as a DBPoint into the space (appended).</summary>
        Public Function getAsDBPoint(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord) As Teigha.DatabaseServices.Entity
            Dim pnt As New Teigha.DatabaseServices.DBPoint(New Teigha.Geometry.Point3d(X, Y, Z))
            Space.AppendEntity(pnt)
            TrAct.AddNewlyCreatedDBObject(pnt, True)
            Return pnt
        End Function

        Friend Overrides Sub drawItem(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, Item As TORTERIOGisDisplay.GisDisplayPropertyItem)
            If Not Item.PointUse Then Return
            setLayer(TrAct, getAsDBPoint(TrAct, Space), Item.LayerName)
        End Sub

    End Class

    ''' <summary>One ring or line part: a vertex list.</summary>
    Public Class GisPolylineItem

        ''' <summary>The part with the vertices of the curve (arcs followed in short steps); a closed
        ''' curve gives a ring, whose last vertex is its first.</summary>
        Public Sub New(C As Teigha.DatabaseServices.Curve)
            Vertices.AddRange(TORTERIO.TORTERIOAcadConn.StandInHelpers.CurvePoints(C))
        End Sub

        ''' <summary>The vertices in order; a ring ends at its first vertex.</summary>
        Public ReadOnly Property Vertices As New List(Of Teigha.Geometry.Point3d)

        ''' <summary>Draws the part as a 2D polyline into the space (appended); a ring gives a closed polyline.</summary>
        Public Function getAsPolyline2D(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord) As Teigha.DatabaseServices.Polyline
            Dim isRing As Boolean = Vertices.Count > 2 AndAlso Vertices(0).DistanceTo(Vertices(Vertices.Count - 1)) = 0
            Dim pl As Teigha.DatabaseServices.Polyline = TORTERIO.TORTERIOAcadConn.StandInHelpers.PolylineFromPoints(Vertices, isRing)
            Space.AppendEntity(pl)
            TrAct.AddNewlyCreatedDBObject(pl, True)
            Return pl
        End Function

    End Class

    ''' <summary>A line of one or more parts.</summary>
    Public Class GisPolyline
        Inherits GisGeomBase

        ''' <summary>The line with the vertices of the curve (one part).</summary>
        Public Sub New(C As Teigha.DatabaseServices.Curve)
            PolylineItems.Add(New GisPolylineItem(C))
        End Sub

        Public ReadOnly Property PolylineItems As New List(Of GisPolylineItem)

        Friend Overrides Sub drawItem(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, Item As TORTERIOGisDisplay.GisDisplayPropertyItem)
            For Each part As GisPolylineItem In PolylineItems
                setLayer(TrAct, part.getAsPolyline2D(TrAct, Space), Item.LayerName)
            Next
        End Sub

    End Class

    ''' <summary>An area: outer rings and islands.</summary>
    Public Class GisPolygon
        Inherits GisGeomBase

        ''' <summary>The area with the outer ring and the islands (Nothing: none).</summary>
        Public Sub New(Outline As GisPolylineItem, Islands As List(Of GisPolylineItem))
            PolygonOutLines.Add(Outline)
            If Islands IsNot Nothing Then PolygonIslands.AddRange(Islands)
        End Sub

        Public ReadOnly Property PolygonOutLines As New List(Of GisPolylineItem)
        Public ReadOnly Property PolygonIslands As New List(Of GisPolylineItem)

        Friend Overrides Sub drawItem(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, Item As TORTERIOGisDisplay.GisDisplayPropertyItem)
            Dim outlines As New List(Of Teigha.DatabaseServices.Polyline)
            Dim islands As New List(Of Teigha.DatabaseServices.Polyline)
            For Each ring As GisPolylineItem In PolygonOutLines
                outlines.Add(ring.getAsPolyline2D(TrAct, Space))
            Next
            For Each ring As GisPolylineItem In PolygonIslands
                islands.Add(ring.getAsPolyline2D(TrAct, Space))
            Next
            Dim fills As Integer = If(Item.FillHatchUse, 1, 0) + If(Item.FillMPolygonUse, 1, 0)
            For f As Integer = 1 To fills
                Dim fill As New Teigha.DatabaseServices.Hatch()
                Space.AppendEntity(fill)
                TrAct.AddNewlyCreatedDBObject(fill, True)
                fill.SetHatchPattern(Teigha.DatabaseServices.HatchPatternType.PreDefined, "SOLID")
                fill.Associative = False
                For Each pl As Teigha.DatabaseServices.Polyline In outlines
                    fill.AppendLoop(Teigha.DatabaseServices.HatchLoopTypes.External, New Teigha.DatabaseServices.ObjectIdCollection({pl.ObjectId}))
                Next
                For Each pl As Teigha.DatabaseServices.Polyline In islands
                    fill.AppendLoop(Teigha.DatabaseServices.HatchLoopTypes.Default, New Teigha.DatabaseServices.ObjectIdCollection({pl.ObjectId}))
                Next
                setLayer(TrAct, fill, If(String.IsNullOrEmpty(Item.FillLayerName), Item.LayerName, Item.FillLayerName))
            Next
            ' the boundaries stay only where they are asked for
            For Each pl As Teigha.DatabaseServices.Polyline In outlines
                If Item.FillOutlineUse Then setLayer(TrAct, pl, Item.LayerName) Else pl.Erase()
            Next
            For Each pl As Teigha.DatabaseServices.Polyline In islands
                If Item.FillIslandlineUse Then setLayer(TrAct, pl, Item.LayerName) Else pl.Erase()
            Next
        End Sub

    End Class

End Namespace

Namespace TORTERIO.TORTERIOGisDisplay

    ''' <summary>How a GIS geometry is drawn: one or more sets of layer and fill settings.</summary>
    Public Class GisDisplayProperties

        Public ReadOnly Property DisplayPropertyItems As New List(Of GisDisplayPropertyItem)

    End Class

    ''' <summary>One set of display settings.</summary>
    Public Class GisDisplayPropertyItem
        Public Property LayerName As String = ""
        Public Property FillLayerName As String = ""
        Public Property FillHatchUse As Boolean
        Public Property FillMPolygonUse As Boolean
        Public Property FillOutlineUse As Boolean
        Public Property FillIslandlineUse As Boolean
        Public Property PointUse As Boolean
    End Class

    Public NotInheritable Class TORTERIOGisConn

        Private Sub New()
        End Sub

        ''' <summary>Display properties with one set of settings, all empty/off, for the caller to fill.</summary>
        Public Shared Function getGenericDispProps() As GisDisplayProperties
            Dim props As New GisDisplayProperties()
            props.DisplayPropertyItems.Add(New GisDisplayPropertyItem())
            Return props
        End Function

    End Class

End Namespace

Namespace TORTERIO

    ''' <summary>Global settings of the GIS libraries.</summary>
    Public NotInheritable Class TORTERIOGisGlobals

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The global GIS tolerance: coordinates closer than this (in drawing units) count as the same
        ''' point. It is the library's fixed default of one thousandth of a unit; the stand-in offers no
        ''' setting that changes it.
        ''' </summary>
        Public Shared Function Tolerance() As Double
            Return 0.001
        End Function

    End Class

End Namespace

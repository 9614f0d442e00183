' Stand-in for the maker's GIS geometry library (TORTERIO.TORTERIOGisGeom): the geometry records of a
' TORTERIOGisDataset (points, polylines, polygons with islands) and their drawing into the CAD host.
Namespace TORTERIO.TORTERIOGisGeom

    ''' <summary>The base of the geometry records.</summary>
    Public MustInherit Class GisGeomBase

        ''' <summary>Draws the geometry into the space with the display properties (layers, fills, points).</summary>
        Public Sub drawGeom(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, DispProps As TORTERIOGisDisplay.GisDisplayProperties, Row As DataRow, b5 As Boolean)
            Throw New NotImplementedException()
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
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>One ring or line part: a vertex list.</summary>
    Public Class GisPolylineItem

        ''' <summary>The part with the vertices of the curve.</summary>
        Public Sub New(C As Teigha.DatabaseServices.Curve)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Draws the part as a 2D polyline into the space (appended).</summary>
        Public Function getAsPolyline2D(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord) As Teigha.DatabaseServices.Polyline
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>A line of one or more parts.</summary>
    Public Class GisPolyline
        Inherits GisGeomBase

        ''' <summary>The line with the vertices of the curve.</summary>
        Public Sub New(C As Teigha.DatabaseServices.Curve)
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property PolylineItems As New List(Of GisPolylineItem)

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

        ''' <summary>The global GIS tolerance.</summary>
        Public Shared Function Tolerance() As Double
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

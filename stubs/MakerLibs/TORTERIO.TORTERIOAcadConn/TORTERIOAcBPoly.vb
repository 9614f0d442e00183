' Stand-in for the maker's boundary library (TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly): finds the closed
' outline around a picked point from the line work in the current view. The line work is noded and
' cut into faces by the host's boundary engine (CadHost.BoundarySet, the one behind BPOLY); the outline
' is the outer ring of the face around the point (islands inside it are not looked for).
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcBPoly

        Private Sub New()
        End Sub

        ''' <summary>The prepared boundary segments of a base selection: the faces they enclose.</summary>
        Public Class BPolyData

            Friend Boundaries As CadHost.BoundarySet

            ''' <summary>True when the segments are prepared for findOutline.</summary>
            Public ReadOnly Property isReady As Boolean
                Get
                    Return Boundaries IsNot Nothing
                End Get
            End Property

            ''' <summary>Releases the prepared data.</summary>
            Public Sub myFinalize()
                Boundaries = Nothing
            End Sub

        End Class

        ''' <summary>
        ''' The corners of the current view (lower left, lower right, upper right, upper left): the
        ''' world points under the corners of the drawing window (the host's SCREENSIZE). ErrText is
        ''' logged when they cannot be found.
        ''' </summary>
        Public Shared Function getActiveViewPortCorners(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, ErrText As String) As Teigha.Geometry.Point3dCollection
            Try
                Dim screen = DirectCast(Bricscad.ApplicationServices.Application.GetSystemVariable("SCREENSIZE"), Teigha.Geometry.Point2d)
                Dim w As Integer = CInt(screen.X), h As Integer = CInt(screen.Y)
                Dim corners As New Teigha.Geometry.Point3dCollection()
                For Each px In {New System.Drawing.Point(0, h), New System.Drawing.Point(w, h), New System.Drawing.Point(w, 0), New System.Drawing.Point(0, 0)}
                    corners.Add(AcadDoc.Editor.PointToWorld(px))
                Next
                Return corners
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2(ErrText, ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The ids of the boundary candidates inside the corners: the model space's curves whose DXF
        ''' name matches TypeFilter and whose layer matches LayerFilter (the host's wildcards, any case)
        ''' and whose extents reach into the box of the corners.
        ''' </summary>
        Public Shared Function getBaseSelection(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, Corners As Teigha.Geometry.Point3dCollection, Optional TypeFilter As String = "*Line*", Optional LayerFilter As String = "*") As Teigha.DatabaseServices.ObjectIdCollection
            Dim ids As New Teigha.DatabaseServices.ObjectIdCollection()
            If Corners Is Nothing OrElse Corners.Count = 0 Then Return ids
            Dim minX = Corners.Min(Function(p) p.X), minY = Corners.Min(Function(p) p.Y)
            Dim maxX = Corners.Max(Function(p) p.X), maxY = Corners.Max(Function(p) p.Y)
            For Each id As Teigha.DatabaseServices.ObjectId In TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database)
                If Not CadHost.Wildcards.Match(id.ObjectClass.DxfName, TypeFilter) Then Continue For
                Dim c = TryCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Curve)
                If c Is Nothing OrElse Not CadHost.Wildcards.Match(c.Layer, LayerFilter) Then Continue For
                Dim e = c.GeometricExtents
                If e.MaxPoint.X >= minX AndAlso e.MinPoint.X <= maxX AndAlso e.MaxPoint.Y >= minY AndAlso e.MinPoint.Y <= maxY Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>Prepares the boundary segments of the selected curves: noded where they cross, cut into faces.</summary>
        Public Shared Function prepareBaseSelection(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, Ids As Teigha.DatabaseServices.ObjectIdCollection) As BPolyData
            Dim curves As New List(Of Teigha.DatabaseServices.Curve)
            For Each id As Teigha.DatabaseServices.ObjectId In Ids
                Dim c = TryCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Curve)
                If c IsNot Nothing Then curves.Add(c)
            Next
            Dim data As New BPolyData()
            If curves.Count = 0 Then Return data
            data.Boundaries = New CadHost.BoundarySet(curves)
            Return data
        End Function

        ''' <summary>
        ''' Asks for the point inside the area (typed in the current UCS; the world point is returned).
        ''' On a cancel or an invalid point ErrText is logged and the point has no coordinates (NaN), for
        ''' which findOutline finds no outline.
        ''' </summary>
        Public Shared Function getInnerPoint(AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, ErrText As String) As Teigha.Geometry.Point3d
            Dim pnt As Teigha.Geometry.Point3d
            If TORTERIOAcTools.getPoint(AcadDoc.Editor, Prompt, pnt) Then Return TORTERIOAcTools.getWcsPoint(AcadDoc, pnt)
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2(ErrText, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Return New Teigha.Geometry.Point3d(Double.NaN, Double.NaN, Double.NaN)
        End Function

        ''' <summary>
        ''' The closed outline around the point: the outer ring of the face that holds it, as a new
        ''' closed polyline at the point's elevation (not appended); Nothing when no face holds it.
        ''' </summary>
        Public Shared Function findOutline(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, InnerPnt As Teigha.Geometry.Point3d, Data As BPolyData) As Teigha.DatabaseServices.Curve
            If Data Is Nothing OrElse Not Data.isReady OrElse Double.IsNaN(InnerPnt.X) OrElse Double.IsNaN(InnerPnt.Y) Then Return Nothing
            Dim z As Double = If(Double.IsNaN(InnerPnt.Z), 0.0, InnerPnt.Z)
            Dim outline = Data.Boundaries.Trace(New Teigha.Geometry.Point3d(InnerPnt.X, InnerPnt.Y, z), False)
            If outline.Count = 0 Then Return Nothing
            Return CType(outline(0), Teigha.DatabaseServices.Curve)
        End Function

    End Class

End Namespace

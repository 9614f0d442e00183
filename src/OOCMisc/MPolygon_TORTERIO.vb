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
        Throw New NotImplementedException()
    End Function

End Class

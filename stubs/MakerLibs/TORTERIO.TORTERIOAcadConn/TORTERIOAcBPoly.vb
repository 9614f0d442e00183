' Stand-in for the maker's boundary library (TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly): finds the closed
' outline around a picked point from the line work in the current view.
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcBPoly

        Private Sub New()
        End Sub

        ''' <summary>The prepared boundary segments of a base selection.</summary>
        Public Class BPolyData

            ''' <summary>True when the segments are prepared for findOutline.</summary>
            Public ReadOnly Property isReady As Boolean
                Get
                    Throw New NotImplementedException()
                End Get
            End Property

            ''' <summary>Releases the prepared data.</summary>
            Public Sub myFinalize()
                Throw New NotImplementedException()
            End Sub

        End Class

        ''' <summary>The corners of the current view; ErrText is logged when they cannot be found.</summary>
        Public Shared Function getActiveViewPortCorners(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, ErrText As String) As Teigha.Geometry.Point3dCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>The ids of the boundary candidates (types and layers by wildcard) inside the corners.</summary>
        Public Shared Function getBaseSelection(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, Corners As Teigha.Geometry.Point3dCollection, Optional TypeFilter As String = "*Line*", Optional LayerFilter As String = "*") As Teigha.DatabaseServices.ObjectIdCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Prepares the boundary segments of the selected objects.</summary>
        Public Shared Function prepareBaseSelection(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, Ids As Teigha.DatabaseServices.ObjectIdCollection) As BPolyData
            Throw New NotImplementedException()
        End Function

        ''' <summary>Asks for the point inside the area; ErrText is logged on a cancel or an invalid point.</summary>
        Public Shared Function getInnerPoint(AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, ErrText As String) As Teigha.Geometry.Point3d
            Throw New NotImplementedException()
        End Function

        ''' <summary>The closed outline around the point as a new curve (not appended), or Nothing.</summary>
        Public Shared Function findOutline(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction, InnerPnt As Teigha.Geometry.Point3d, Data As BPolyData) As Teigha.DatabaseServices.Curve
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

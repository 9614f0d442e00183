' Stand-in for the maker's polyline library (TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine): offsets and
' widths of polylines.
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcPLine

        Private Sub New()
        End Sub

        ''' <summary>Corrects the segment widths of the polyline by the factor (for display representations meant for plotting).</summary>
        Public Shared Sub PLineWidthCorr(Pl As Teigha.DatabaseServices.Polyline, Value As Double)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>+1 or -1: the sign an offset distance needs so that the offset of the closed polyline goes outward.</summary>
        Public Shared Function PolyOffset_getOffSetToOuterSign(AcadDoc As Bricscad.ApplicationServices.Document, Pl As Teigha.DatabaseServices.Polyline, TestDist As Double) As Double
            Throw New NotImplementedException()
        End Function

        ''' <summary>The offset curves of the polyline at the distance (not appended to the drawing).</summary>
        Public Shared Function PolyOffset(AcadDoc As Bricscad.ApplicationServices.Document, C As Teigha.DatabaseServices.Curve, Offset As Double, b4 As Boolean) As Teigha.DatabaseServices.DBObjectCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>The offset curves of the curve at the distance (not appended to the drawing).</summary>
        Public Shared Function offsetCurve(AcadDoc As Bricscad.ApplicationServices.Document, C As Teigha.DatabaseServices.Curve, Offset As Double, Optional b4 As Boolean = False, Optional i5 As Integer = 0, Optional d6 As Double = -1.0) As Teigha.DatabaseServices.DBObjectCollection
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

' Stand-in for the maker's polyline library (TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine): offsets and
' widths of polylines. The offsets are the host's (Curve.GetOffsetCurves, which follows the host's
' OFFSETGAPTYPE); the library decides the side.
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcPLine

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Corrects the segment widths of the polyline by the factor (for display representations meant
        ''' for plotting). The polyline has one constant width, as its caller has just set it.
        ''' </summary>
        Public Shared Sub PLineWidthCorr(Pl As Teigha.DatabaseServices.Polyline, Value As Double)
            Pl.ConstantWidth = Pl.ConstantWidth * Value
        End Sub

        ''' <summary>
        ''' +1 or -1: the sign an offset distance needs so that the offset of the closed polyline goes
        ''' outward. A test offset by TestDist tells: it goes outward when it encloses more area. It
        ''' depends on the polyline's direction, so a reversed polyline gets the other sign.
        ''' </summary>
        Public Shared Function PolyOffset_getOffSetToOuterSign(AcadDoc As Bricscad.ApplicationServices.Document, Pl As Teigha.DatabaseServices.Polyline, TestDist As Double) As Double
            Dim area As Double = Pl.Area
            Dim testArea As Double
            If OffsetArea(Pl, TestDist, testArea) Then Return If(testArea > area, 1.0, -1.0)
            ' no result to that side (an inward offset can vanish): the other side tells the same
            If OffsetArea(Pl, -TestDist, testArea) Then Return If(testArea > area, -1.0, 1.0)
            Throw New InvalidOperationException("Die Polylinie lässt sich nicht versetzen.")
        End Function

        ''' <summary>The largest area of the offset curves at the distance; False when there are none.</summary>
        Private Shared Function OffsetArea(Pl As Teigha.DatabaseServices.Polyline, Dist As Double, ByRef Area As Double) As Boolean
            Dim offsets As Teigha.DatabaseServices.DBObjectCollection = Pl.GetOffsetCurves(Dist)
            Dim found As Boolean = False
            Area = 0
            For Each o As Teigha.DatabaseServices.DBObject In offsets
                Dim c = TryCast(o, Teigha.DatabaseServices.Curve)
                If c IsNot Nothing Then
                    If Not found OrElse c.Area > Area Then Area = c.Area
                    found = True
                End If
                o.Dispose()
            Next
            Return found
        End Function

        ''' <summary>
        ''' The offset curves of the polyline at the distance (not appended to the drawing); a positive
        ''' distance goes to the side the host offsets to. The flag's meaning is not known; it has no
        ''' effect here.
        ''' </summary>
        Public Shared Function PolyOffset(AcadDoc As Bricscad.ApplicationServices.Document, C As Teigha.DatabaseServices.Curve, Offset As Double, b4 As Boolean) As Teigha.DatabaseServices.DBObjectCollection
            Return C.GetOffsetCurves(Offset)
        End Function

        ''' <summary>
        ''' The offset curves of the curve at the distance (not appended to the drawing). The meaning of
        ''' the last three arguments is not known; they have no effect here.
        ''' </summary>
        Public Shared Function offsetCurve(AcadDoc As Bricscad.ApplicationServices.Document, C As Teigha.DatabaseServices.Curve, Offset As Double, Optional b4 As Boolean = False, Optional i5 As Integer = 0, Optional d6 As Double = -1.0) As Teigha.DatabaseServices.DBObjectCollection
            Return C.GetOffsetCurves(Offset)
        End Function

    End Class

End Namespace

' Stand-in for the maker's terrain library (TORTERIO.HMap.HMapDGM): terrain models (DGM/TIN) in the
' drawing, heights at points and along curves, copies of a terrain cut by boundaries.
Namespace TORTERIO.HMap

    Public NotInheritable Class HMapDGM

        Private Sub New()
        End Sub

        ''' <summary>The first terrain model in the model space; ObjectId.Null when there is none.</summary>
        Public Shared Function getDgmFirstInModelspace(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>The terrain model of that name; an invalid id when there is none.</summary>
        Public Shared Function getDgmByName(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, DgmName As String) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>The terrain point (with its height) at X, Y.</summary>
        Public Shared Function getDGMPointFromXY(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, DgmId As Teigha.DatabaseServices.ObjectId, X As Double, Y As Double) As Teigha.Geometry.Point3d
            Throw New NotImplementedException()
        End Function

        ''' <summary>Copies the terrain and cuts it by the outlines and islands; the new objects.</summary>
        Public Shared Function DGMCopyAndSplit(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, SourceDgm As Object, DestDgmName As String, ByRef DestDgmOutlines As Teigha.DatabaseServices.DBObjectCollection, ByRef DestDgmIslands As Teigha.DatabaseServices.DBObjectCollection, BorderName As String, ExplodeToFaces As Boolean, AddToModelSpace As Boolean, RaiseValue As Double, ExtentsCheck As Boolean) As Teigha.DatabaseServices.DBObjectCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>The terrain points along the curve.</summary>
        Public Shared Function getDGMPointsFromCurve(TrAct As Teigha.DatabaseServices.Transaction, DgmId As Teigha.DatabaseServices.ObjectId, CurveEnt As Teigha.DatabaseServices.Curve, Tolerance As Double, b5 As Boolean) As Teigha.Geometry.Point3dCollection
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

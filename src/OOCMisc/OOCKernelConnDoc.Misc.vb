Namespace OOCAcad
    Partial Public Class OOCKernelConnDoc

        ''' <summary>
        ''' The vertices of a polyline (X, Y, Z and bulge) as a kernel vertex array, within the
        ''' drawing's tolerance.
        ''' </summary>
        Friend Function getOOCPointsFromLinework(ByVal Linework As Teigha.DatabaseServices.DBObject) As OOCKernel.TORTERIOArray
            Return OOCDrawFunc.getPointsFromEntity(TryCast(Linework, Teigha.DatabaseServices.Entity), Tolerance)
        End Function

    End Class
End Namespace

' Stand-in for the knowledge-server library the plug-in names under the root AlteVio
' (AlteVio.KnowledgeServer.OEFeld): its geometry type numbers.
Namespace AlteVio.KnowledgeServer

    Public Class OEFeld

        ''' <summary>Geometry types as the kernel's theme types number them (3 = area).</summary>
        Public Enum enumGeomTypes
            Polygon = 3
        End Enum

    End Class

End Namespace

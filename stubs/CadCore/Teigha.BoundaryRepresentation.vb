' Stand-in for the CAD host's Teigha.BoundaryRepresentation namespace (boundary representation of solids). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Teigha.BoundaryRepresentation

    Public Module BoundaryRepresentationNamespace
    End Module

End Namespace

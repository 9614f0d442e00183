' Stand-in for the CAD host's Teigha.Bim namespace (building information objects). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Teigha.Bim

    Public Module BimNamespace
    End Module

End Namespace

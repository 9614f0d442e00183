' Stand-in for the CAD host's Bricscad.Internal namespace (internal utilities). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.Internal

    Public Module InternalNamespace
    End Module

End Namespace

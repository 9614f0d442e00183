' Stand-in for the CAD host's Bricscad.Interop namespace (COM interoperation). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.Interop

    Public Module InteropNamespace
    End Module

End Namespace

' Stand-in for the CAD host's Bricscad.Runtime namespace (runtime services of the application). The plug-in imports this
' namespace but calls nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.Runtime

    Public Module RuntimeNamespace
    End Module

End Namespace

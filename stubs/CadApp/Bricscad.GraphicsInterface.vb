' Stand-in for the CAD host's Bricscad.GraphicsInterface namespace (graphics of the application). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.GraphicsInterface

    Public Module GraphicsInterfaceNamespace
    End Module

End Namespace

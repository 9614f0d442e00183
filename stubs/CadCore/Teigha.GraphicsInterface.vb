' Stand-in for the CAD host's Teigha.GraphicsInterface namespace (graphics of entities). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Teigha.GraphicsInterface

    Public Module GraphicsInterfaceNamespace
    End Module

End Namespace

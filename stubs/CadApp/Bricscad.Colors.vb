' Stand-in for the CAD host's Bricscad.Colors namespace (colour dialogs). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.Colors

    Public Module ColorsNamespace
    End Module

End Namespace

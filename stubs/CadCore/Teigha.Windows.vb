' Stand-in for the CAD host's Teigha.Windows namespace (windows of the core). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Teigha.Windows

    Public Module WindowsNamespace
    End Module

End Namespace

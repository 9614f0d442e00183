' Stand-in for the CAD host's Bricscad.DatabaseServices namespace (database services of the application). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.DatabaseServices

    Public Module DatabaseServicesNamespace
    End Module

End Namespace

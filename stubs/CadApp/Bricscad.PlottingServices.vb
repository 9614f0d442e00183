' Stand-in for the CAD host's Bricscad.PlottingServices namespace (plotting of the application). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Bricscad.PlottingServices

    Public Module PlottingServicesNamespace
    End Module

End Namespace

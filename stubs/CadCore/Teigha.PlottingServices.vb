' Stand-in for the CAD host's Teigha.PlottingServices namespace (plotting engine). The plug-in imports this namespace but calls
' nothing in it; this marker only makes the namespace exist, so that the import resolves.
Namespace Teigha.PlottingServices

    Public Module PlottingServicesNamespace
    End Module

End Namespace

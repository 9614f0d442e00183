Namespace OOCConfig

    ''' <summary>Helpers around the configuration data.</summary>
    Public Class OOCConfigTools
    End Class

    Namespace OOCConfig

        ''' <summary>Objects shared by the whole configuration.</summary>
        Public Module GlobeObjects
        End Module

    End Namespace

End Namespace

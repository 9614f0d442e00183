Namespace OOCAcad

''' <summary>
''' The spatial tab of the palette ("OOC-Spatial"): the connection of the configuration to an Oracle
''' Spatial database.
''' </summary>
Public Class UCOracle

    ''' <summary>
    ''' The loaded configuration; AcadProcArchSpecific.setConfigData hands it over at every OOCLoad.
    ''' </summary>
    Public Property OOCConfigData As Global.TORTERIO.OOC.OOCConfig.OOCConfigData

End Class

End Namespace

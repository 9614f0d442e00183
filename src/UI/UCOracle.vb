Namespace OOCAcad

''' <summary>
''' The spatial tab of the palette ("OOC-Spatial"): the connection of the configuration to an Oracle
''' Spatial database.
''' </summary>
Public Class UCOracle

End Class

End Namespace

Namespace OOCTools

    ''' <summary>
    ''' The base geometry of a kernel theme (cOOCTheme.Type): lines (arcs) or areas (polygons).
    ''' </summary>
    Public Enum OOCBaseTypes
        ArcBased = 2
        PolyBased = 3
    End Enum

End Namespace

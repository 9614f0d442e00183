Namespace OOCAcad
    Partial Public Class OOCGeomInfo

        ''' <summary>
        ''' GIS object types as OOCThemeGeomType holds them (1 point, 2 line, 3 area).
        ''' </summary>
        Public Enum OOCGisObjectTypes
            GIS_Line = 2
            GIS_Polygon = 3
        End Enum

    End Class
End Namespace

''' <summary>
''' The value IDs of the configuration's type descriptions.
''' </summary>
Public Class TORTERIOTypeDescVIDBase

    ''' <summary>
    ''' The kinds of theme (OOCTheme.DefThemeTypeVID).
    ''' </summary>
    Public Enum DefThemeType
        Point = 1
        Line = 2
        Polygon = 3
        Externally = 4
    End Enum

    ''' <summary>
    ''' The geometry types of a theme (OOCGeomInfo.OOCThemeGeomType).
    ''' </summary>
    Public Enum DefThemeGeomTyp
        Point = 1
    End Enum

End Class

' Stand-in for the maker's type-descriptor constants (TORTERIO.TORTERIOTypeDescriptor): the value IDs of
' theme types and theme geometry types as the configuration stores them.
Namespace TORTERIO.TORTERIOTypeDescriptor

    ''' <summary>Theme types (OOCTheme.DefThemeTypeVID: 1 point, 2 line, 3 area, 4 external).</summary>
    Public Enum ThemeDefType
        Externally = 4
    End Enum

    ''' <summary>
    ''' Geometry types of a drawn object (OOCGeomInfo.OOCThemeGeomType, which holds the theme type: 1 point,
    ''' 2 line, 3 area, 4 external). Sign is the point symbol (1). No theme type of the configuration
    ''' describes texts yet, so Text has a value of its own (5) that no theme type takes.
    ''' </summary>
    Public Enum GeomObjectType
        Sign = 1
        Text = 5
    End Enum

End Namespace

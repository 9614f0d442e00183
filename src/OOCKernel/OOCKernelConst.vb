Namespace OOCKernel

    ''' <summary>
    ''' Theme base types as text, compared with OOCTheme.DefThemeTypeVID.ToString.
    ''' </summary>
    Public NotInheritable Class OOCKernelConst

        Private Sub New()
        End Sub

        Public Const CONST_ThemeBaseTypePoint As String = "1"
        Public Const CONST_ThemeBaseTypeLine As String = "2"
        Public Const CONST_ThemeBaseTypeArea As String = "3"

    End Class

    ''' <summary>
    ''' Theme geometry types as numbers, compared with OOCGeomInfo.OOCThemeGeomType.
    ''' </summary>
    Public NotInheritable Class OOCConst

        Private Sub New()
        End Sub

        ''' <summary>The polygon (area) theme type.</summary>
        Public Const cOOCThemeGeomPoly As Integer = 3

    End Class

    ''' <summary>
    ''' The storage type of a kernel theme, compared with cOOCTheme.Type.
    ''' </summary>
    Public Enum OOCGeomType
        ''' <summary>Themes whose objects are closed 2D point lists (areas).</summary>
        g2DPoints = 3
    End Enum

    ''' <summary>
    ''' Theme geometry types, compared with OOCGeomInfo.OOCThemeGeomType.
    ''' </summary>
    Public Enum OOCGeomTypes
        GEOM_Polygon = 3
    End Enum

    ''' <summary>
    ''' Theme geometry types, compared with OOCGeomInfo.OOCThemeGeomType.
    ''' </summary>
    Public Enum GeomType
        geomtypePoint = 1
    End Enum

End Namespace

Namespace OOCKernel

    ''' <summary>
    ''' A theme of the kernel: the kernel's copy of a configured GIS theme with its geometry
    ''' objects and annotations.
    ''' </summary>
    Public Class cOOCTheme

        ''' <summary>
        ''' The base geometry type of a theme (values of Type).
        ''' </summary>
        Public Enum OOCThemeType
            Node = 1
            Line = 2
            Polygon = 3
        End Enum

        ''' <summary>The theme ID of the configuration.</summary>
        Public Property ID As Integer

        Public Property Name As String

        Public Property Description As String

        ''' <summary>1 = point (node), 2 = line (arc), 3 = polygon; see OOCThemeType.</summary>
        Public Property Type As Integer

        ''' <summary>True when the theme's geometry is kept topologically by the kernel.</summary>
        Public Property IsGisControlled As Boolean

        ''' <summary>The geometry objects (OOCGeomBase) of the theme.</summary>
        Public Property GeomObjects As New TORTERIOArray

        ''' <summary>The annotations (OOCGeom.OOCGeomAnnotation) of the theme.</summary>
        Public Property AnnotationObjects As New TORTERIOArray

    End Class

End Namespace

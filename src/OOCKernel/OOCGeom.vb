Namespace OOCKernel.OOCGeom

    ''' <summary>
    ''' A geometry object of the kernel, linked to one drawing entity through ExternalID (the
    ''' entity's handle value).
    ''' </summary>
    Public Class OOCGeomBase

        ''' <summary>The handle value of the linked drawing entity.</summary>
        Public Property ExternalID As Long

        ''' <summary>The kernel theme the object belongs to.</summary>
        Public Property Theme As cOOCTheme

        ''' <summary>Set by the kernel for an object the drawing does not show yet.</summary>
        Public Property IsNew As Boolean

        ''' <summary>Set by the kernel for an object whose drawing entity must be updated.</summary>
        Public Property IsChanged As Boolean

        ''' <summary>
        ''' The attributes (TORTERIOAttribute), keyed by TORTERIOAttribute.Key.
        ''' </summary>
        Public Property Attributes As New Microsoft.VisualBasic.Collection

        ''' <summary>The vertices (OOCGeomBaseXYZR) of the object.</summary>
        Public Property Vertizes As New TORTERIOArray

        ''' <summary>The island polygons (OOCGeomPoly) lying inside the object.</summary>
        Public Property ChildObjects As New TORTERIOArray

        ''' <summary>A free mark that callers set and read (for example "isNeighbour").</summary>
        Public Property TempStr As String

        ''' <summary>The area of the object without its islands.</summary>
        Public Overridable ReadOnly Property AreaNetto As Double
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>The 2D length of the object's outline (arcs included).</summary>
        Public Overridable ReadOnly Property Length2D As Double
            Get
                Throw New NotImplementedException()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A vertex or point of the kernel: coordinates, a rotation (radians) and the bulge of the
    ''' segment that starts at it.
    ''' </summary>
    Public Class OOCGeomBaseXYZR

        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, Optional ByVal Rotation As Double = 0.0, Optional ByVal Buldge As Double = 0.0)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
            Me.Rotation = Rotation
            Me.Buldge = Buldge
        End Sub

        Public Property X As Double

        Public Property Y As Double

        Public Property Z As Double

        Public Property Rotation As Double

        Public Property Buldge As Double

        ''' <summary>A free mark that callers set and read (for example a neighbour's external ID).</summary>
        Public Property TempStr As String

        Friend Function Clone() As OOCGeomBaseXYZR
            Dim Copy As New OOCGeomBaseXYZR(X, Y, Z, Rotation, Buldge)
            Copy.TempStr = TempStr
            Return Copy
        End Function

    End Class

    ''' <summary>A polygon (area) object of the kernel.</summary>
    Public Class OOCGeomPoly
        Inherits OOCGeomBase

        ''' <summary>The annotations (OOCGeomAnnotation) that label the polygon.</summary>
        Public Property LabelObjects As New TORTERIOArray

    End Class

    ''' <summary>A line (arc) object of the kernel.</summary>
    Public Class OOCGeomArc
        Inherits OOCGeomBase

    End Class

    ''' <summary>A point (node) object of the kernel; its single vertex carries the rotation.</summary>
    Public Class OOCGeomNode
        Inherits OOCGeomBase

        ''' <summary>The offset of the point symbol from the node.</summary>
        Public Property OffsetX As Double

        Public Property OffsetY As Double

    End Class

    ''' <summary>
    ''' An annotation (label) of the kernel: one vertex with rotation, linked to a label block of
    ''' the drawing through ExternalID.
    ''' </summary>
    Public Class OOCGeomAnnotation
        Inherits OOCGeomBase

        ''' <summary>The offset of the label from its vertex.</summary>
        Public Property OffsetX As Double

        Public Property OffsetY As Double

        Public Property OffsetZ As Double

        ''' <summary>The display scales at which the label is shown.</summary>
        Public Property DisplayScaleFilter As String

        Public Property ScaleFactor As Double

    End Class

End Namespace

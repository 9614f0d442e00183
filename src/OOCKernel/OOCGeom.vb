Namespace OOCKernel.OOCGeom

    ''' <summary>
    ''' A geometry object of the kernel, linked to one drawing entity through ExternalID (the
    ''' entity's handle value; negative while the drawing has no entity for it yet).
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

        ''' <summary>
        ''' The vertices (OOCGeomBaseXYZR) of the object. The bulge of a vertex belongs to the
        ''' segment that starts at it; a closed outline ends with its first point again.
        ''' </summary>
        Public Property Vertizes As New TORTERIOArray

        ''' <summary>The island polygons (OOCGeomPoly) lying directly inside the object.</summary>
        Public Property ChildObjects As New TORTERIOArray

        ''' <summary>
        ''' For an island, the polygon it lies in; for an annotation, the object it labels;
        ''' Nothing when there is none (or while the kernel has not looked for it yet).
        ''' </summary>
        Public Property ParentObject As OOCGeomBase

        ''' <summary>The annotations (OOCGeomAnnotation) that label the object.</summary>
        Public Property LabelObjects As New TORTERIOArray

        ''' <summary>A free mark that callers set and read (for example "isNeighbour").</summary>
        Public Property TempStr As String

        ''' <summary>The area of the object without its islands (0 for points and lines).</summary>
        Public Overridable ReadOnly Property AreaNetto As Double
            Get
                Return 0.0
            End Get
        End Property

        ''' <summary>The 2D length of the object's outline (arcs included).</summary>
        Public Overridable ReadOnly Property Length2D As Double
            Get
                Return OOCGeomCalc.Length2D(Vertizes)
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

        ''' <summary>The area inside the outline less the areas of the islands (ChildObjects).</summary>
        Public Overrides ReadOnly Property AreaNetto As Double
            Get
                Dim Area As Double = Math.Abs(OOCGeomCalc.SignedArea(Vertizes))
                For Each Child As OOCGeomBase In ChildObjects
                    Area -= Math.Abs(OOCGeomCalc.SignedArea(Child.Vertizes))
                Next
                Return Area
            End Get
        End Property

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
    ''' the drawing through ExternalID, and to the object it labels through ParentObject.
    ''' </summary>
    Public Class OOCGeomAnnotation
        Inherits OOCGeomBase

        ''' <summary>The offset of the label from its vertex.</summary>
        Public Property OffsetX As Double

        Public Property OffsetY As Double

        Public Property OffsetZ As Double

        ''' <summary>The display scales at which the label is shown ("notDefined": the default scales).</summary>
        Public Property DisplayScaleFilter As String = "notDefined"

        ''' <summary>The label's scale factor (0 or less: the configured scale).</summary>
        Public Property ScaleFactor As Double = -1

    End Class

End Namespace

Namespace OOCAcad

''' <summary>
''' The options for copying the OOC objects inside the selected area outlines into new drawings: the
''' template drawing and which geometries are clipped at the outline.
''' </summary>
Public Class F_OOCCopyPaste

    Private pDestDoc As Bricscad.ApplicationServices.Document = Nothing

    ''' <summary>The area outlines selected in the drawing.</summary>
    Public Property ObjectsSelected As Teigha.DatabaseServices.ObjectIdCollection

    ''' <summary>The drawing the objects are copied into, when one was chosen.</summary>
    Public ReadOnly Property DestDoc As Bricscad.ApplicationServices.Document
        Get
            Return pDestDoc
        End Get
    End Property

    ''' <summary>The template drawing the new drawings are made from.</summary>
    Public ReadOnly Property TemplateFileName As String
        Get
            Return Me.TXT_TemplateFileName.Text.Trim
        End Get
    End Property

    ''' <summary>Whether areas are clipped at the outline.</summary>
    Public ReadOnly Property ClipPolygons As Boolean
        Get
            Return Me.CHK_ClipPolygons.Checked
        End Get
    End Property

    ''' <summary>Whether lines are clipped at the outline.</summary>
    Public ReadOnly Property ClipArcs As Boolean
        Get
            Return Me.CHK_ClipArcs.Checked
        End Get
    End Property

    ''' <summary>Whether points are clipped at the outline.</summary>
    Public ReadOnly Property ClipPoints As Boolean
        Get
            Return Me.CHK_ClipPoints.Checked
        End Get
    End Property

End Class

End Namespace

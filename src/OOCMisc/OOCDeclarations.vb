''' <summary>
''' Names and values shared by the whole plug-in: the blocks of GIS points and annotations and
''' the folders in which block drawings are searched.
''' </summary>
Public Module OOCDeclarations

    ''' <summary>
    ''' The block that stands for a GIS point.
    ''' </summary>
    Public Const OOCPoint_BlockName As String = "OOCPoint"

    ''' <summary>
    ''' The scale at which the GIS point block is inserted.
    ''' </summary>
    Public ReadOnly OOCPoint_BlockScale As New Teigha.Geometry.Scale3d(1.0)

    ''' <summary>
    ''' The block that carries the annotation (label) of a GIS object.
    ''' </summary>
    Public Const OOCAnnotation_BlockName As String = "OOCAnnotation"

    ''' <summary>
    ''' The scale at which the annotation block is inserted, before the display scale is applied.
    ''' </summary>
    Public ReadOnly OOCAnnotation_BlockScale As New Teigha.Geometry.Scale3d(1.0)

    ''' <summary>
    ''' The folders of the configuration in which block drawings are searched.
    ''' </summary>
    Public ReadOnly Property OOCConfig_BlockPaths As String()
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Adds an attribute to a collection under its key; an attribute whose key is already in the
    ''' collection is left out.
    ''' </summary>
    Public Sub addAttributeToCollection(ByRef AttColl As Microsoft.VisualBasic.Collection, ByVal Att As OOCKernel.TORTERIOAttribute)
        If Not AttColl.Contains(Att.Key) Then AttColl.Add(Att, Att.Key)
    End Sub

End Module

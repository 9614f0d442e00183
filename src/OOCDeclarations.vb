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
    ''' The placeholder of the folder of the maker's applications in the stored names of the settings.
    ''' </summary>
    Public Const OOCConfig_AppsPathPlaceholder As String = "<TORTERIOAcadAppsPath>"

    ''' <summary>
    ''' The folders of the configuration in which block drawings are searched: the folder Blocks beside
    ''' the configuration database, then the database's own folder.
    ''' </summary>
    Public ReadOnly Property OOCConfig_BlockPaths As String()
        Get
            Dim ConfigDBName As String = OOCConfig_ResolvePath(My.Settings.OOCConfigDatabaseName)
            If ConfigDBName.Length = 0 Then Return New String() {}
            Dim ConfigDBPath As String = IO.Path.GetDirectoryName(ConfigDBName)
            Return New String() {IO.Path.Combine(ConfigDBPath, "Blocks"), ConfigDBPath}
        End Get
    End Property

    ''' <summary>
    ''' A file or folder name as the settings store it, with the placeholder of the applications folder
    ''' replaced and written with this system's path separator.
    ''' </summary>
    Public Function OOCConfig_ResolvePath(ByVal StoredName As String) As String
        Return If(StoredName, "").Replace(OOCConfig_AppsPathPlaceholder, If(My.Settings.TORTERIOAcadAppsPath, "")).Replace("\"c, IO.Path.DirectorySeparatorChar).Trim
    End Function

    ''' <summary>
    ''' Adds an attribute to a collection under its key; an attribute whose key is already in the
    ''' collection is left out.
    ''' </summary>
    Public Sub addAttributeToCollection(ByRef AttColl As Microsoft.VisualBasic.Collection, ByVal Att As OOCKernel.TORTERIOAttribute)
        If Not AttColl.Contains(Att.Key) Then AttColl.Add(Att, Att.Key)
    End Sub

End Module

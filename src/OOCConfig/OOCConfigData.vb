Namespace OOCConfig

    ''' <summary>
    ''' The product's configuration: themes, object types with their attributes and draw
    ''' functions, display representations and display scales, read from the configuration
    ''' database and its meta database (value lists). The collections are keyed by the ID
    ''' as a string.
    ''' </summary>
    Partial Public Class OOCConfigData

        ''' <summary>
        ''' Geometry type of a theme as the palette's tools name it (1 point, 2 line, 3 area).
        ''' </summary>
        Public Enum OOCGeomType As Integer
            Punkt = 1
            Linie = 2
            Fläche = 3
        End Enum

        ''' <summary>
        ''' Geometry type of a theme (the values of OOCTheme.DefThemeTypeVID).
        ''' </summary>
        Public Enum OOCThemeGeomTypes As Integer
            Point = 1
            Line = 2
            Polygon = 3
        End Enum

        Private pDBConn_Config As System.Data.Common.DbConnection
        Private pDBConn_Meta As System.Data.Common.DbConnection

        Private ReadOnly pOOCThemeColl As New Microsoft.VisualBasic.Collection
        Private ReadOnly pOOCObjectColl As New Microsoft.VisualBasic.Collection
        Private ReadOnly pOOCDispRepColl As New Microsoft.VisualBasic.Collection
        Private ReadOnly pOOCDispScaleColl As New Microsoft.VisualBasic.Collection

        ''' <summary>
        ''' Loads the whole configuration from the configuration database and the meta database.
        ''' </summary>
        Public Sub New(ByVal DBConn_Config As System.Data.Common.DbConnection, ByVal DBConn_Meta As System.Data.Common.DbConnection)
            pDBConn_Config = DBConn_Config
            pDBConn_Meta = DBConn_Meta
            ' Reading the themes, objects, attributes, display representations, display scales
            ' and draw functions comes with the configuration schema.
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Connection to the configuration database.</summary>
        Public ReadOnly Property DBConn_Config() As System.Data.Common.DbConnection
            Get
                Return pDBConn_Config
            End Get
        End Property

        ''' <summary>Connection to the meta database (value lists).</summary>
        Public ReadOnly Property DBConn_Meta() As System.Data.Common.DbConnection
            Get
                Return pDBConn_Meta
            End Get
        End Property

        ''' <summary>OOCTheme items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCThemeColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCThemeColl
            End Get
        End Property

        ''' <summary>OOCObject items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCObjectColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCObjectColl
            End Get
        End Property

        ''' <summary>OOCDispRep items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCDispRepColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCDispRepColl
            End Get
        End Property

        ''' <summary>OOCDispScale items keyed by ID.ToString.</summary>
        Public ReadOnly Property OOCDispScaleColl() As Microsoft.VisualBasic.Collection
            Get
                Return pOOCDispScaleColl
            End Get
        End Property

        ''' <summary>
        ''' Fills the palette's object tree with the themes and their objects.
        ''' </summary>
        Public Sub OOCObjectsToTree(ByVal Nodes As System.Windows.Forms.TreeNodeCollection,
                                    ByVal Option1 As Boolean, ByVal Option2 As Boolean, ByVal Option3 As Boolean,
                                    ByVal Option4 As Boolean, ByVal Option5 As Boolean)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Releases the configuration: empties the collections and drops the references to the
        ''' connections (they belong to the program-settings tab, which closes them).
        ''' </summary>
        Public Sub myFinalize()
            pOOCThemeColl.Clear()
            pOOCObjectColl.Clear()
            pOOCDispRepColl.Clear()
            pOOCDispScaleColl.Clear()
            pDBConn_Config = Nothing
            pDBConn_Meta = Nothing
        End Sub

    End Class

End Namespace

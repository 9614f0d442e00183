Namespace OOCAcad

''' <summary>
''' The program settings tab of the palette ("OOC-ProgEinstellungen"): the configuration database
''' and its meta database, and the start of the configuration editor.
''' </summary>
Public Class UC_OOCProperties

    ' Placeholder for the folder of the maker's applications in the stored database names.
    Private Const pAppsPathPlaceholder As String = "<TORTERIOAcadAppsPath>"

    ' The palette set the tab is shown in; handed over by setOwnCombos.
    Private pOwnPaletteSet As Bricscad.Windows.PaletteSet = Nothing

    Private pDBConn_Config As System.Data.Common.DbConnection = Nothing
    Private pDBConn_Meta As System.Data.Common.DbConnection = Nothing

    ''' <summary>
    ''' Reads the names of the configuration and meta databases from the settings (the profile has
    ''' already chosen the configuration database by then) and builds their connections.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DBConn_Read()
    End Sub

    ''' <summary>
    ''' The connection to the configuration database (not opened).
    ''' </summary>
    Public ReadOnly Property DBConn_Config As System.Data.Common.DbConnection
        Get
            Return pDBConn_Config
        End Get
    End Property

    ''' <summary>
    ''' The connection to the meta database of the configuration (value lists; not opened).
    ''' </summary>
    Public ReadOnly Property DBConn_Meta As System.Data.Common.DbConnection
        Get
            Return pDBConn_Meta
        End Get
    End Property

    ''' <summary>
    ''' True when both databases can be reached through their connections.
    ''' </summary>
    Public ReadOnly Property DBConn_IsOK As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Hands over the palette set the tab is shown in, for the combo boxes of the tab.
    ''' </summary>
    Public Sub setOwnCombos(ByVal OwnPaletteSet As Bricscad.Windows.PaletteSet)
        pOwnPaletteSet = OwnPaletteSet
    End Sub

    ''' <summary>
    ''' Opens the configuration editor on the configuration database.
    ''' </summary>
    Public Sub OOCConfigStartUI()
        Throw New NotImplementedException()
    End Sub

    Private Sub CMD_OOCConfigStartUI_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OOCConfigStartUI.Click
        OOCConfigStartUI()
    End Sub

    ''' <summary>
    ''' The database names of the settings, with the placeholder of the applications folder
    ''' replaced; shown on the tab and turned into the two connections.
    ''' </summary>
    Private Sub DBConn_Read()
        Dim ConfigDBName As String = If(My.Settings.OOCConfigDatabaseName, "").Replace(pAppsPathPlaceholder, My.Settings.TORTERIOAcadAppsPath).Trim
        Dim MetaDBName As String = If(My.Settings.OOCConfigMetaDatabaseName, "").Replace(pAppsPathPlaceholder, My.Settings.TORTERIOAcadAppsPath).Trim
        Me.TXT_ConfigDatabaseName.Text = ConfigDBName
        Me.TXT_ConfigMetaDatabaseName.Text = MetaDBName
        pDBConn_Config = DBConn_Create(ConfigDBName)
        pDBConn_Meta = DBConn_Create(MetaDBName)
    End Sub

    ''' <summary>
    ''' A connection to the database file DBFileName: OLE DB for an .mdb file in a 32-bit process,
    ''' SQLite otherwise (a 64-bit process uses SQLite in any case, as the choice of the configuration
    ''' by profile does). Without a file name there is no connection (Nothing).
    ''' </summary>
    Private Shared Function DBConn_Create(ByVal DBFileName As String) As System.Data.Common.DbConnection
        If DBFileName.Length = 0 Then Return Nothing
        If DBFileName.ToUpper.EndsWith(".MDB") AndAlso TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.running32BIT(False) Then
            Return New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBFileName)
        End If
        Return New Mono.Data.Sqlite.SqliteConnection("Data Source=" & DBFileName)
    End Function

    Public Sub myFinalize()
        If pDBConn_Config IsNot Nothing Then
            pDBConn_Config.Dispose()
            pDBConn_Config = Nothing
        End If
        If pDBConn_Meta IsNot Nothing Then
            pDBConn_Meta.Dispose()
            pDBConn_Meta = Nothing
        End If
        MyBase.Dispose()
    End Sub

End Class

End Namespace

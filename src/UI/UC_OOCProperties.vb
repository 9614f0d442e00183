Namespace OOCAcad

''' <summary>
''' The program settings tab of the palette ("OOC-ProgEinstellungen"): the configuration database
''' and its meta database, and the start of the configuration editor.
''' </summary>
Public Class UC_OOCProperties


    ' The palette set the tab is shown in; handed over by setOwnCombos.
    Private pOwnPaletteSet As Bricscad.Windows.PaletteSet = Nothing

    Private pDBConn_Config As System.Data.Common.DbConnection = Nothing
    Private pDBConn_Meta As System.Data.Common.DbConnection = Nothing
    ' The database files of the two connections ("" when not set).
    Private pConfigDBName As String = ""
    Private pMetaDBName As String = ""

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
            Return DBConn_Check(pDBConn_Config, pConfigDBName) AndAlso DBConn_Check(pDBConn_Meta, pMetaDBName)
        End Get
    End Property

    ''' <summary>
    ''' True when the database file exists and its connection opens (it is closed again). The file is
    ''' checked first: opening a missing SQLite file would create an empty one.
    ''' </summary>
    Private Shared Function DBConn_Check(ByVal DBConn As System.Data.Common.DbConnection, ByVal DBFileName As String) As Boolean
        If DBConn Is Nothing OrElse Not IO.File.Exists(DBFileName) Then Return False
        Try
            If DBConn.State = ConnectionState.Closed Then
                DBConn.Open()
                DBConn.Close()
            End If
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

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
        ' The editor is the program that the system associates with the database file.
        If Not IO.File.Exists(pConfigDBName) Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Konfigurationsdatenbank '" & pConfigDBName & "' existiert nicht", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            Return
        End If
        Try
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(pConfigDBName) With {.UseShellExecute = True})
        Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Programm zum Bearbeiten der Konfigurationsdatenbank '" & pConfigDBName & "' gefunden", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
        End Try
    End Sub

    Private Sub CMD_OOCConfigStartUI_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OOCConfigStartUI.Click
        Dim MsgID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        OOCConfigStartUI()
        If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > MsgID Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(MsgID, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
    End Sub

    ''' <summary>
    ''' The database names of the settings, with the placeholder of the applications folder
    ''' replaced; shown on the tab and turned into the two connections.
    ''' </summary>
    Private Sub DBConn_Read()
        pConfigDBName = OOCConfig_ResolvePath(My.Settings.OOCConfigDatabaseName)
        pMetaDBName = OOCConfig_ResolvePath(My.Settings.OOCConfigMetaDatabaseName)
        Me.TXT_ConfigDatabaseName.Text = pConfigDBName
        Me.TXT_ConfigMetaDatabaseName.Text = pMetaDBName
        pDBConn_Config = DBConn_Create(pConfigDBName)
        pDBConn_Meta = DBConn_Create(pMetaDBName)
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

' Loads the OoC add-in into the CAD host and defines its command-line commands. On load,
' OOCInitialize.Initialize checks the registration and connects to the host. It then resolves the
' apps folder and the configuration database and builds the palette tabs, the configuration data
' and the kernel connection; each of these later steps runs only while no error message has been
' added since the start, and the method ends by running OOCLoad. All parts share the Shared fields
' of OOC_UiMain: palette, controls, configuration data, kernel connection and the registration and
' load-error flags. myFinalize tears these down step by step, and the commands in OOCCommands read
' them, lock the active document, work in transactions and show the collected messages at the end.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.IFCExport
Imports TORTERIO.RegUpdate.Registration
Imports TORTERIO.OOC.OOCExChange
Imports Bricscad.ApplicationServices
Imports BrxMgd = Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace OOCAcad
''' <summary>
''' Holds the add-in's shared state: the palette set, the controls it hosts, the configuration data
''' and the kernel connection. OOCInitialize creates all of it, and the commands and the read-only
''' properties below read it.
''' </summary>
Public Class OOC_UiMain
    Private Const AutoLoad As Boolean = True
    ''' <summary>
    ''' Tab titles of the palette set. Tabs are added in this order: main menu, drawing settings,
    ''' program settings, the optional spatial tab, then development. The index-based Activate and
    ''' Remove calls in OOCLoad and InitializeValues_ConfigData rely on that order.
    ''' </summary>
    Public Const PalName_OOCMainUI As String = "OOC-Hauptmenü"
    Public Const PalName_OOCDwgProps As String = "OOC-DwgEinstellungen"
    Public Const PalName_OOCAppProps As String = "OOC-ProgEinstellungen"
    Public Const PalName_OOCOracle As String = "OOC-Spatial"
    Public Const PalName_OOCDevEnv As String = "OOC-DevEnv"
    ''' <summary>
    ''' Created once by InitializeValues_UserInterface and disposed only in myFinalize. It is
    ''' Nothing before initialization and after OOCUnLoad, which OOCLoad and OOCConfigUiStart check.
    ''' </summary>
    Private Shared pOOCPalette As Bricscad.Windows.PaletteSet
    Private Shared pOOCMainUI As UC_OOCMainUI
    Private Shared pOOCDrawingProperties As UC_OOCDrawing
    Private Shared pOOCProperties As UC_OOCProperties
    Friend Shared pOOCOracle As UCOracle
    Private Shared pOOCDevEnv As UC_OOCDevEnv
    ''' <summary>
    ''' Built in InitializeValues_KernelConn from the host's document manager. OOCLoad and
    ''' OOCConfigReinit call its InitializeValues, and the KernelConnApp property can replace it.
    ''' </summary>
    Friend Shared WithEvents pKernelConnApp As OOCKernelConnApp
    ''' <summary>
    ''' Loaded from the configuration and meta connections of the program settings control. It is
    ''' replaced only when one of those connection strings changes or a reload is forced.
    ''' </summary>
    Private Shared pOOCConfigData As OOCConfig.OOCConfigData
    ''' <summary>
    ''' Starts True and turns False once the registration check fails. OOCLoad only adds the
    ''' registration error while it is False.
    ''' </summary>
    Private Shared isRegistered As Boolean = True
    ''' <summary>
    ''' Profile name read from the host connection during Initialize.
    ''' InitializeValues_getConfigNameFromProfile picks the configuration database from it.
    ''' </summary>
    Private Shared pAcadProfileName As String = ""
    ''' <summary>
    ''' True until the first OOCLoad finishes, so only that first run shows its collected messages
    ''' itself.
    ''' </summary>
    Private Shared firstLoadActive As Boolean = True
    ''' <summary>
    ''' Set when loading the configuration data added an error. The add-in then stays loaded in a
    ''' reduced state in which OOCLoad keeps only the program settings tab, so the database
    ''' connection can be corrected there.
    ''' </summary>
    Private Shared pConfigDataLoadError As Boolean = False

    ''' <summary>
    ''' Entry point the host calls when it loads and unloads the assembly. It also holds the
    ''' initialization steps that OOCLoad and OOCConfigReinit call again to reload single parts.
    ''' </summary>
    Public Class OOCInitialize
        Implements IExtensionApplication

        ''' <summary>
        ''' Runs once when the host loads the add-in. After the connection, each step is guarded by
        ''' MessagesErrOccured(pMsgID), so the first step that adds an error stops all later ones.
        ''' Only a failing configuration-data load is tolerated, so that OOCLoad can still open the
        ''' program settings tab. The method ends in one of three ways: with the add-in loaded, with
        ''' it torn down by Terminate, or with an exception after a failed registration.
        ''' </summary>
        Public Sub Initialize() Implements IExtensionApplication.Initialize
            'Prepare Messages
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

            'Registration
            Dim AssemblyInfo As IO.FileInfo = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' Four inputs feed the registration check below: application name, registration
            ' number, major version and the assembly file's last write date formatted as yyyyMMdd.
            Dim AppName As String = "OoC"
            Dim RegisterNr As String = "5001"
            Dim MainVers As String = My.Application.Info.Version.Major.ToString
            Dim CompileDate As String = AssemblyInfo.LastWriteTime.ToString("yyyyMMdd")
            ' Fixes both the UI culture and the formatting culture of the current thread to en-US,
            ' so number formatting on this thread uses '.' as decimal separator whatever the
            ' machine settings are.
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US", False)
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", False)
            Dim ProductNameAutoCad As String = HostApplicationServices.Current.Product
            ' The product string handed to the registration check joins the host product name and
            ' the host application version with '$$'.
            Dim ProductNameTORTERIOAcad As String = ProductNameAutoCad & "$$" & BrxMgd.Application.Version.ToString
            ' isRegistered starts True and is re-evaluated only while it is True. Machines whose
            ' name matches the TORTERIO_??_DEVHOST* pattern skip the registration call.
            If isRegistered Then isRegistered = My.Computer.Name.ToUpper Like "TORTERIO_??_DEVHOST*" OrElse TORTERIO.RegUpdate.Registration.Registration.TORTERIO_isregistered(AppName, RegisterNr, MainVers, CompileDate, False, True, ProductNameTORTERIOAcad, False)

            ' Everything below needs a registered copy, and AcConnect has to succeed before the
            ' profile name or any other value of the host connection is read.
            If isRegistered Then
                If TORTERIOAcadConn.TORTERIOAcConn.AcConnect Then
                    pAcadProfileName = TORTERIOAcadConn.TORTERIOAcConn.AcadProfileName
                    Dim AppsPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                    ' Cuts three trailing components off the assembly's full file name. For
                    ' example, X:\Apps\OoC\Acad\bin\OOC.dll becomes X:\Apps\OoC\Acad\bin, then
                    ' X:\Apps\OoC\Acad, then X:\Apps\OoC. The stored setting gets a trailing
                    ' backslash.
                    AppsPath = Left(AppsPath, AppsPath.LastIndexOf("\"))
                    AppsPath = Left(AppsPath, AppsPath.LastIndexOf("\"))
                    AppsPath = Left(AppsPath, AppsPath.LastIndexOf("\"))
                    My.Settings.TORTERIOAcadAppsPath = AppsPath & "\"
                    ' Adds the add-in's AcadSupport folder below the apps path to the host support
                    ' path; this step runs even when messages are pending.
                    InitializeValues_SupportPath(AppsPath)
                    If Not MessagesErrOccured(pMsgID) Then TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Loading OOC-Modules:", True, False, True)
                    ' Must run after TORTERIOAcadAppsPath is stored, because the database setting
                    ' is resolved against that path.
                    If Not MessagesErrOccured(pMsgID) Then InitializeValues_getConfigNameFromProfile()
                    ' The palette and its controls must exist before the configuration data loads,
                    ' because InitializeValues_ConfigData reads the connections from the program
                    ' settings control and fills the tree of the main menu control.
                    If Not MessagesErrOccured(pMsgID) Then InitializeValues_UserInterface()
                    If Not MessagesErrOccured(pMsgID) Then
                        ' A failure here is remembered in pConfigDataLoadError. That flag lets
                        ' OOCLoad run below and keeps Terminate from being called, so the user can
                        ' fix the database in the program settings tab.
                        InitializeValues_ConfigData(False)
                        If MessagesErrOccured(pMsgID) Then pConfigDataLoadError = True
                    End If
                    ' The kernel connection is created only when nothing has failed so far,
                    ' including the configuration load.
                    If Not MessagesErrOccured(pMsgID) Then InitializeValues_KernelConn()
                    ' OOCLoad runs after a clean start and also after a configuration-load error;
                    ' in the second case it reduces the palette to the program settings tab.
                    If Not MessagesErrOccured(pMsgID) OrElse pConfigDataLoadError Then OOCCommands.OOCLoad()
                Else
                    ' A failed host connection is added as a system error, which makes the block
                    ' at the end show the messages and call Terminate.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not initialize OOC (TORTERIOAcConn)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Registrierung der OoC-Lizenz" & vbNewLine & "Bitte kontaktieren Sie den Support (hotline@support.example)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                ' Kept False so the final block releases the connection and throws, and so later
                ' OOCLoad calls report the registration error.
                isRegistered = False
            End If
            ' Shows every message collected since the start. Unless the configuration load was
            ' what failed, the add-in is torn down again through Terminate.
            If MessagesErrOccured(pMsgID) Then
                MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                If Not pConfigDataLoadError Then Terminate()
            End If
            ' After a failed registration the host connection is released through myFinalize, and
            ' the exception propagates out of Initialize to the host.
            If Not isRegistered Then
                'Cancel Connection
                myFinalize()
                Throw New System.Exception("Fehler beim Registrieren von OoC")
            End If

        End Sub

        ''' <summary>
        ''' Called by the host on unload and by Initialize after a failed start; all cleanup is
        ''' delegated to myFinalize.
        ''' </summary>
        Public Sub Terminate() Implements IExtensionApplication.Terminate
            myFinalize()
        End Sub

        ''' <summary>
        ''' Appends &lt;apps path&gt;\TORTERIOOoC\AcadSupport to the host's support path when that
        ''' folder exists and is not listed yet.
        ''' </summary>
        Public Shared Sub InitializeValues_SupportPath(ByVal TORTERIOAcadAppsPath As String)
            ' The folder is <apps path>\TORTERIOOoC\AcadSupport; when it does not exist nothing
            ' changes.
            Dim OOCSupportPath As String = My.Computer.FileSystem.CombinePath(TORTERIOAcadAppsPath, "TORTERIOOoC\AcadSupport")
            If My.Computer.FileSystem.DirectoryExists(OOCSupportPath) Then
                Try
                    ' Any failure while reading or writing the host preferences is swallowed, and
                    ' the support path stays as it was.
                    Dim BricscadApplication As BricscadApp.AcadApplication = BrxMgd.Application.AcadApplication
                    Dim SupportPath As String = BricscadApplication.Preferences.Files.SupportPath
                    ' Both the current support path and the new folder are wrapped in semicolons
                    ' and upper-cased, so only whole entries match, whatever their case. For
                    ' example, 'C:\A;D:\OOC\ACADSUPPORT' already contains ';D:\OOC\ACADSUPPORT;',
                    ' while an entry 'D:\OOC\ACADSUPPORT2' does not count as a match.
                    If Not (";" & SupportPath.ToUpper & ";").Contains(";" & OOCSupportPath.ToUpper & ";") Then
                        Dim SupportPathNew As String = SupportPath & ";" & OOCSupportPath
                        BricscadApplication.Preferences.Files.SupportPath = SupportPathNew
                    End If
                Catch ex As System.Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Chooses the configuration database file from the host profile name and stores it in
        ''' My.Settings.OOCConfigDatabaseName. The profile name, stripped of an optional .mdb or
        ''' .sqlite suffix, has to end with the base name of a database file in the folder of the
        ''' configured database, and the meta database is never picked. Example: profile
        ''' 'PLAN_PROJECTA.sqlite' gives 'PLAN_PROJECTA'; of META.sqlite (the meta database),
        ''' BASE.sqlite and PROJECTA.sqlite, PROJECTA.sqlite is chosen, and BASE.sqlite becomes the
        ''' fallback when it is listed first. All exceptions are swallowed.
        ''' </summary>
        Public Shared Sub InitializeValues_getConfigNameFromProfile()
            '20160718
            '20140410
            Try
                Dim DefaultDatabaseName As String = ""
                Dim IsOK As Boolean = True
                Dim AcadProfileName As String = ""
                Dim ConfigDBName As String = ""
                Dim ConfigDBPath As String = ""
                Dim sqliteOK As Boolean = False
                ' IsOK chains the checks: each later step runs only while every earlier one
                ' passed.
                IsOK = (pAcadProfileName IsNot Nothing AndAlso pAcadProfileName.Trim.Length > 0)
                If IsOK Then AcadProfileName = pAcadProfileName.Trim.ToUpper
                If IsOK AndAlso AcadProfileName.EndsWith(".MDB") Then AcadProfileName = Left(AcadProfileName, AcadProfileName.Length - 4).Trim
                ' A .sqlite suffix on the profile name forces a search for SQLite files even on a
                ' 32-bit host.
                If IsOK AndAlso AcadProfileName.EndsWith(".SQLITE") Then
                    AcadProfileName = Left(AcadProfileName, AcadProfileName.Length - 7).Trim
                    sqliteOK = True
                End If
                If IsOK Then IsOK = AcadProfileName.Length > 0
                ' The configured name may contain the apps-path placeholder, which is replaced by
                ' the stored apps path; this is why TORTERIOAcadAppsPath has to be set before this
                ' method runs.
                If IsOK Then ConfigDBName = My.Settings.OOCConfigDatabaseName.Replace(OOCConfig_AppsPathPlaceholder, My.Settings.TORTERIOAcadAppsPath)
                If IsOK Then IsOK = (ConfigDBName IsNot Nothing AndAlso ConfigDBName.Trim.Length > 0)
                If IsOK Then ConfigDBPath = My.Computer.FileSystem.GetParentPath(ConfigDBName)
                ' The folder of the configured database has to exist. It is the only folder
                ' searched, and only its top level.
                If IsOK Then IsOK = (ConfigDBPath IsNot Nothing AndAlso ConfigDBPath.Trim.Length > 0 AndAlso My.Computer.FileSystem.DirectoryExists(ConfigDBPath.Trim))
                If IsOK Then
                    Dim lstFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
                    ' On a 64-bit host SQLite files are always searched. On a 32-bit host they are
                    ' searched only when the profile named .sqlite; otherwise .mdb files are
                    ' searched.
                    If Not TORTERIOAcConn.running32BIT(False) Then sqliteOK = True
                    If sqliteOK Then
                        lstFiles = My.Computer.FileSystem.GetFiles(ConfigDBPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.sqlite")
                    Else
                        lstFiles = My.Computer.FileSystem.GetFiles(ConfigDBPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.mdb")
                    End If
                    ' Matching only happens when the folder holds more than one file of the
                    ' searched kind; with a single file the configured name is kept.
                    If lstFiles IsNot Nothing AndAlso lstFiles.Count > 1 Then
                        ' Base name of the meta database, upper-cased and without extension, so it
                        ' can be excluded from the candidates below.
                        Dim ConfigMetaDBName As String = My.Computer.FileSystem.GetName(My.Settings.OOCConfigMetaDatabaseName.Replace(OOCConfig_AppsPathPlaceholder, My.Settings.TORTERIOAcadAppsPath)).ToUpper.Replace(".SQLITE", "").Replace(".MDB", "")
                        For Each sFile As String In lstFiles
                            Dim sFileCore As String = My.Computer.FileSystem.GetName(sFile).ToUpper.Replace(".SQLITE", "").Replace(".MDB", "").Trim
                            If Not sFileCore = ConfigMetaDBName Then
                                ' The first non-meta file, in the order GetFiles returns, becomes
                                ' the fallback used when the configured file is missing.
                                If DefaultDatabaseName = "" Then DefaultDatabaseName = sFile
                                ' The profile name only has to end with the file's base name, so
                                ' 'PLAN_PROJECTA' matches PROJECTA.sqlite. The first match in
                                ' listing order wins and ends the search.
                                If AcadProfileName.EndsWith(sFileCore) Then
                                    My.Settings.OOCConfigDatabaseName = sFile
                                    ConfigDBName = sFile
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
                ' When the chosen or configured file does not exist, the user is told, and the
                ' setting falls back to the first non-meta file found above.
                If Not FileIO.FileSystem.FileExists(ConfigDBName) Then
                    MsgBox("Fehler bei Datenbankauswahl, Datei '" & My.Settings.OOCConfigDatabaseName & "' existiert nicht." & vbNewLine & _
                           "Datenbank zurückgesetzt auf" & DefaultDatabaseName)
                    My.Settings.OOCConfigDatabaseName = DefaultDatabaseName
                End If
            Catch ex As System.Exception

            End Try

        End Sub

        ''' <summary>
        ''' Creates the palette controls once and, on the first call, the palette set with its tabs.
        ''' It runs under On Error Resume Next: after each tab is added, Err.Number decides between
        ''' an error message and a progress line on the command line, so one failing tab does not
        ''' stop the method.
        ''' </summary>
        Public Shared Sub InitializeValues_UserInterface()
            On Error Resume Next
            Dim pMsgIDLast As Long = MessagesLastID(MsgTypes.All)
            If pOOCMainUI Is Nothing Then
                pOOCMainUI = New UC_OOCMainUI
            End If
            If pOOCDrawingProperties Is Nothing Then
                pOOCDrawingProperties = New UC_OOCDrawing
            End If
            If pOOCProperties Is Nothing Then
                pOOCProperties = New UC_OOCProperties
            End If
            If pOOCDevEnv Is Nothing Then
                pOOCDevEnv = New UC_OOCDevEnv
            End If
            Dim OracleOK As Boolean = False
            If pOOCOracle Is Nothing Then
                pOOCOracle = New UCOracle
            End If
            ' The spatial control is linked to the drawing properties control, and later gets its
            ' own tab, only when InitializeValues_Oracle reports success. Otherwise an error
            ' message is added and Err is cleared, so the palette is still built, just without
            ' that tab.
            If InitializeValues_Oracle() Then
                pOOCDrawingProperties.UCOracle = pOOCOracle
                OracleOK = True
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Oraclemodule couldn't be initialized correctly. Check Correct Installation of OO4O(Oracle Objects 4 Ole)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                Err.Clear()
            End If
            ' The palette is built only when no runtime error is pending from creating the
            ' controls; such an error is reported in the Else branch instead.
            If Err.Number = 0 Then
                If pOOCPalette Is Nothing Then
                    ' A fixed GUID identifies the palette set to the host. The set is created only
                    ' while the field is Nothing, so repeated calls leave existing tabs alone
                    ' until myFinalize clears it.
                    pOOCPalette = New Bricscad.Windows.PaletteSet("OOCMainUIPal", New System.Guid("27BE74B4-64CF-4779-B7BE-E676E100B581"))
                    pOOCPalette.MinimumSize = New System.Drawing.Size(200, 500)
                    ' Docking is disabled on host main versions below 18.
                    If TORTERIOAcadConn.TORTERIOAcConn.ACADApp_VersionMain < "18" Then
                        pOOCPalette.DockEnabled = Bricscad.Windows.DockSides.None
                    End If

                    'Controls hinzufügen
                    pOOCMainUI.setOwnCombos(pOOCPalette)
                    pOOCProperties.setOwnCombos(pOOCPalette)
                    ' Index 0 is the main menu, 1 drawing settings and 2 program settings,
                    ' followed by the optional spatial tab and the development tab. OOCLoad and
                    ' InitializeValues_ConfigData activate and remove tabs by these positions.
                    pOOCPalette.Add(PalName_OOCMainUI, pOOCMainUI)
                    If Err.Number <> 0 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOC-Hauptmenü) - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOC-Hauptmenü loaded", True)
                    End If
                    pOOCPalette.Add(PalName_OOCDwgProps, pOOCDrawingProperties)
                    If Err.Number <> 0 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOC-DwgEinstellungen) - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOC-DwgEinstellungen loaded", True)
                    End If
                    pOOCPalette.Add(PalName_OOCAppProps, pOOCProperties)
                    If Err.Number <> 0 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOC-ProgEinstellungen) - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOC-ProgEinstellungen loaded", True)
                    End If
                    If OracleOK Then
                        pOOCPalette.Add(PalName_OOCOracle, pOOCOracle)

                        If Err.Number <> 0 Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOC-Spatial) - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOC-Spatial loaded", True)
                        End If
                    End If
                    pOOCPalette.Add(PalName_OOCDevEnv, pOOCDevEnv)
                    If Err.Number <> 0 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOC-DevEnv) - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOC-DevEnv loaded", True)
                    End If
                End If
            Else
                If Err.Number <> 0 Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOCMainPal) - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                End If
            End If
            On Error GoTo 0
        End Sub

        Private Shared Function InitializeValues_Oracle() As Boolean
            Dim retVal As Boolean = True
            Try
                retVal = True

            Catch ex As System.Exception
                retVal = False
            End Try
            Return retVal
        End Function

        ''' <summary>
        ''' Loads the configuration data from the program settings control's two connections
        ''' (configuration and meta database) and fills the main menu's object tree from it. Without
        ''' ReInit it reloads only when no data exists yet or one of the two connection strings
        ''' differs from the loaded ones. As a result, the repeated call in OOCLoad changes nothing
        ''' when the settings are unchanged.
        ''' </summary>
        Public Shared Sub InitializeValues_ConfigData(ByVal ReInit As Boolean)
            On Error Resume Next
            Dim pMsgIDLast As Long = MessagesLastID(MsgTypes.All)
            If pOOCProperties IsNot Nothing AndAlso pOOCProperties.DBConn_IsOK Then
                If ReInit OrElse (pOOCConfigData Is Nothing OrElse Not (pOOCConfigData.DBConn_Config.ConnectionString = pOOCProperties.DBConn_Config.ConnectionString AndAlso pOOCConfigData.DBConn_Meta.ConnectionString = pOOCProperties.DBConn_Meta.ConnectionString)) Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOCConfigData loading", False)
                    If pOOCConfigData IsNot Nothing Then
                        ' The previous data is finalized before the new one is built, and the tree
                        ' is emptied, so no nodes of the old configuration remain when the new
                        ' load fails.
                        pOOCConfigData.myFinalize()
                        pOOCConfigData = Nothing
                    End If
                    pOOCMainUI.TREE_OOCObjectStructure.Nodes.Clear()
                    pOOCConfigData = New OOCConfig.OOCConfigData(pOOCProperties.DBConn_Config, pOOCProperties.DBConn_Meta)
                    ' The tree is only filled when building the data added no error message since
                    ' this method started.
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMsgIDLast) Then pOOCConfigData.OOCObjectsToTree(pOOCMainUI.TREE_OOCObjectStructure.Nodes, False, False, False, False, False)
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(".... finished", True)
                End If
            Else
                ' Reached when the program settings control is missing or reports its connections
                ' as unusable.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("ConfigurationDatabase not set", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
                ' Without a usable connection, the program settings tab (index 2) is brought forward.
                pOOCPalette.Activate(2)
            End If

            On Error GoTo 0
        End Sub

#Region "for Kernel-Connection"
        ''' <summary>
        ''' Creates the kernel connection application for the host's document manager only when none
        ''' exists, then reports the result. Success is judged by whether an error message was added
        ''' during construction.
        ''' </summary>
        Public Shared Sub InitializeValues_KernelConn()
            On Error Resume Next
            Dim pMsgIDLast As Long = MessagesLastID(MsgTypes.All)
            If pKernelConnApp Is Nothing Then pKernelConnApp = New OOCKernelConnApp(BrxMgd.Application.DocumentManager)
            If pKernelConnApp IsNot Nothing AndAlso Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMsgIDLast) Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOCKernelConnection loaded", True)
            Else
                ' Err is passed along so that a runtime error raised by the constructor under On
                ' Error Resume Next appears in the message.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel loading - Error", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            End If
            On Error GoTo 0
        End Sub

#End Region

        ''' <summary>
        ''' Tears down everything Initialize built, under On Error Resume Next so a failing step
        ''' does not block the later ones. The order is: formula evaluator, spatial reference,
        ''' kernel connection, configuration data, palette set, the controls, and finally the host
        ''' connection. Every shared reference ends as Nothing, and OOCLoad does not rebuild them,
        ''' because only Initialize creates the palette and controls.
        ''' </summary>
        Public Shared Sub myFinalize()
            On Error Resume Next

            ExChangeMain.FormulaEvalFinalize()

            ' Only the reference to the spatial control is dropped; no finalize method is called
            ' on it.
            If pOOCOracle IsNot Nothing Then
                pOOCOracle = Nothing
            End If

            If pKernelConnApp IsNot Nothing Then
                pKernelConnApp.myFinalize()
                pKernelConnApp = Nothing
            End If

            If pOOCConfigData IsNot Nothing Then
                pOOCConfigData.myFinalize()
                pOOCConfigData = Nothing
            End If

            ' The palette set is closed and disposed before the controls it hosted are finalized
            ' (those it disposed are only dropped).
            If pOOCPalette IsNot Nothing AndAlso Not pOOCPalette.IsDisposed Then
                pOOCPalette.Close()
                pOOCPalette.Dispose()
                pOOCPalette = Nothing
            End If

            If pOOCDevEnv IsNot Nothing AndAlso Not pOOCDevEnv.IsDisposed Then
                pOOCDevEnv.myFinalize()
            End If
            pOOCDevEnv = Nothing

            If pOOCProperties IsNot Nothing AndAlso Not pOOCProperties.IsDisposed Then
                pOOCProperties.myFinalize()
            End If
            pOOCProperties = Nothing

            If pOOCMainUI IsNot Nothing AndAlso Not pOOCMainUI.IsDisposed Then
                pOOCMainUI.myFinalize()
            End If
            pOOCMainUI = Nothing
            pOOCDrawingProperties = Nothing

            'close connection
            TORTERIOAcadConn.TORTERIOAcConn.AcDisConnect()

            On Error GoTo 0
        End Sub

    End Class

    ''' <summary>
    ''' Shared read access to the controls and data built by OOCInitialize; each returns Nothing
    ''' before initialization and after OOCUnLoad.
    ''' </summary>
    Public Shared ReadOnly Property OOCDrawingProperties As UC_OOCDrawing
        Get
            Return pOOCDrawingProperties
        End Get
    End Property

    Public Shared ReadOnly Property OOCMainUI As UC_OOCMainUI
        Get
            Return pOOCMainUI
        End Get
    End Property

    Public Shared ReadOnly Property OOCDevEnvUI As UC_OOCDevEnv
        Get
            Return pOOCDevEnv
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other properties, this one can also replace the shared kernel connection;
    ''' myFinalize finalizes whichever instance is set when it runs.
    ''' </summary>
    Public Shared Property KernelConnApp() As OOCKernelConnApp
        Get
            Return pKernelConnApp
        End Get
        Set(ByVal value As OOCKernelConnApp)
            pKernelConnApp = value
        End Set
    End Property

    Public Shared ReadOnly Property OOCConfigData() As OOCConfig.OOCConfigData
        Get
            Return pOOCConfigData
        End Get
    End Property

    ''' <summary>
    ''' Command-line commands of the add-in. Most follow one frame. They note the message-log
    ''' position, work in a locked document and a transaction that is committed only on success and
    ''' disposed in Finally, then show the messages added since. Commands that test
    ''' MessagesErrOccured show them only after an error, while those comparing MessagesLastID show
    ''' any new message.
    ''' </summary>
    Public Class OOCCommands

        <CommandMethod("OOCLoad", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.Session)> _
        Public Shared Sub OOCLoad()
            On Error Resume Next

            'Prepare Messages
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            If isRegistered Then
                ' This plot setting is switched off on every load.
                My.Settings.OOCMBPlot_TiffErrCorrectionOn = False
                If pOOCPalette IsNot Nothing Then
                    pOOCPalette.Activate(0)
                    pOOCPalette.Visible = True
                    ' On host main versions below 18, a docked palette is undocked, docking is
                    ' disabled and the window is placed at screen position 100,100.
                    If pOOCPalette.Dock Then
                        If TORTERIOAcadConn.TORTERIOAcConn.ACADApp_VersionMain < "18" Then
                            pOOCPalette.DockEnabled = Bricscad.Windows.DockSides.None
                            pOOCPalette.Dock = Bricscad.Windows.DockSides.None
                            pOOCPalette.Location = New System.Drawing.Point(100, 100)
                        End If
                    End If
                    ' Reduces the palette to the program settings tab. Activate(2) selects program
                    ' settings, and the two Remove(0) calls drop the main menu and drawing
                    ' settings, so program settings moves to index 0. The loop then removes every
                    ' tab after it, leaving one tab, which is activated. On later runs only that
                    ' tab is left, and the Count > 1 check skips the removal.
                    If pConfigDataLoadError Then
                        If pOOCPalette.Count > 1 Then
                            pOOCPalette.Activate(2)
                            pOOCPalette.Remove(0)
                            pOOCPalette.Remove(0)
                            Do While pOOCPalette.Count > 1
                                pOOCPalette.Remove(1)
                            Loop
                        End If
                        pOOCPalette.Activate(0)
                    Else
                        ' In normal mode the split positions of the main menu and drawing settings
                        ' controls are recalculated.
                        pOOCMainUI.SplitPosRecalc(pOOCMainUI.Controls, True)
                        pOOCDrawingProperties.SplitPosRecalc(pOOCDrawingProperties.Controls, True)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("UserInterface not initialized", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                End If
                ' Kernel values and configuration data are refreshed only when the configuration
                ' loaded and nothing failed in this run; InitializeValues_ConfigData reloads only
                ' when the connection strings changed.
                If Not pConfigDataLoadError AndAlso Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMsgID) Then
                    pKernelConnApp.InitializeValues(False)
                    OOCInitialize.InitializeValues_ConfigData(False)
                    ' The architecture-specific configuration is only set when the spatial control
                    ' exists.
                    If pOOCOracle IsNot Nothing Then OOC.OOCAcad.AcadProcArchSpecific.setConfigData()
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Registrierung der OoC-Lizenz" & vbNewLine & "Bitte kontaktieren Sie den Support (hotline@support.example)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End If
            ' Only the first run, normally the one started from Initialize, shows collected
            ' messages itself; later runs leave them in the log.
            If firstLoadActive AndAlso TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMsgID) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            firstLoadActive = False
            On Error GoTo 0
        End Sub

        <CommandMethod("OOCUnLoad")>
        Public Shared Sub OOCUnLoad()
            ' Tears the add-in down through myFinalize. The palette and controls are not rebuilt
            ' by a later OOCLoad.
            OOCInitialize.myFinalize()
        End Sub

        <CommandMethod("OOCUnDock")>
        Public Shared Sub OOCUnDock()
            TORTERIOAcadConn.TORTERIOAcConn.PaletteSetUnDock(pOOCPalette)
        End Sub

        <CommandMethod("OOCCommand", CommandFlags.UsePickSet Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
        Public Shared Sub OOCCommand()
            ' Delegates to OOCDocCommands. The flags allow a pick set, session context and
            ' interruption, and keep the command out of the block editor.
            OOCDocCommands.OOCCommandStartFromCommandLine()
        End Sub

        <CommandMethod("OOCConfigReinit_doNotUse", CommandFlags.Session Or CommandFlags.NoBlockEditor)>
        Public Shared Sub OOCConfigReinit()
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Try
                OOCInitialize.InitializeValues_ConfigData(True)
                pKernelConnApp.InitializeValues(True)
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Einlesen der DatenbankConfig.)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End Try
            If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        <CommandMethod("OOCConfigUiStart", CommandFlags.Session Or CommandFlags.NoBlockEditor)>
        Public Shared Sub OOCConfigUiStart()
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

            ' Opens the configuration UI of the program settings control only while the palette
            ' set exists and is visible; otherwise only pending messages are shown.
            If pOOCPalette IsNot Nothing AndAlso pOOCPalette.Visible Then
                pOOCProperties.OOCConfigStartUI()
            Else

            End If
            If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        <CommandMethod("OOCPlot", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCPlot()
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            ' Delegates to OOCDocCommands.OOCPlot and shows messages only after an error.
            OOCDocCommands.OOCPlot()
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, MsgTypes.All)
        End Sub

        <CommandMethod("C")>
        Public Shared Sub C()
            ' Toggles the selection-type check box of the main menu. Nothing happens before
            ' initialization, and any exception from the control is swallowed.
            Try
                If pOOCMainUI IsNot Nothing Then
                    pOOCMainUI.CHK_DrawEdit_SelectType.Checked = Not pOOCMainUI.CHK_DrawEdit_SelectType.Checked
                End If

            Catch ex As System.Exception

            End Try
        End Sub

        <CommandMethod("TORTERIODwgQuery", CommandFlags.Session)>
        Public Shared Sub TORTERIODwgQuery()
            Dim pMsgID As Long = MessagesLastID(MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            ' Read through the main menu control, so this command needs the user interface to be
            ' initialized.
            Dim saveActive As Boolean = OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            Try
                acadDoc = BrxMgd.Application.DocumentManager.MdiActiveDocument
                Dim acadQuery As New TORTERIOAcadConn.TORTERIODwgQuery
                ' showDialog returns the number of objects queried.
                Dim CntInitialSelected As Integer = acadQuery.showDialog(acadDoc, "", "", True, False, False, False)
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & CntInitialSelected.ToString & " Objekte abgefragt", True)
                acadQuery.myFinalize()
                If CntInitialSelected > 0 Then MsgBox("Bitte Zeichung mit Speichern beenden und neu öffnen, damit die abgefragten Objekt von OoC in den Kern geladen werden können", MsgBoxStyle.OkOnly, "TORTERIODwgQuery - OoC")
                acadQuery = Nothing
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapLoad.HMapCommands.TORTERIODwgQuery", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If Not acadTrans Is Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If Not acadDocLock Is Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If pMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            OOCMainUI.OOCKernelConnDoc.AcadEventsActive = saveActive
        End Sub

#Region "Vertexdurchsuchung auf Tol. bei Verbindungen"
        <CommandMethod("OOCCreateAnnoFromGeoms", CommandFlags.UsePickSet)>
        Public Shared Sub OOCCreateAnnoFromGeoms()
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            OOCDocCommands.OOCCreateAnnoFromGeoms()
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        <CommandMethod("OOCFindEqualVertices", CommandFlags.UsePickSet)>
        Public Shared Sub OOCFindEqualVertices()
            '20140109
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim acadBlockTableRecord As BlockTableRecord = Nothing
            Try
                acadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                acadDocLock = acadDoc.LockDocument
                acadTrans = acadDoc.TransactionManager.StartTransaction
                ' Model space is opened for write because the marker lines are appended to it.
                acadBlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForWrite)

                Dim acadSelSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(acadDoc.Editor, "LwPolyline", "*", True, True, "Polylinien wählen: ")
                If acadSelSet IsNot Nothing AndAlso acadSelSet.GetObjectIds.Length > 0 Then
                    ' The tolerance is read as a distance, typed or picked. Cancelling leaves the
                    ' command without changes, and a value of zero or below adds an error.
                    Dim pPntTol As PromptDoubleResult = acadDoc.Editor.GetDistance("Distanz (deltaX/deltaY): ")
                    If pPntTol.Status = PromptStatus.OK Then
                        Dim pTol As Double = pPntTol.Value
                        If pTol > 0.0 Then
                            Dim pVert As New Point3dCollection
                            TORTERIOAcConn.AcSendMessage(vbNewLine & "get Vertizes from Polylines", True)
                            Dim pCount As Integer = 0
                            For Each Objid As ObjectId In acadSelSet.GetObjectIds
                                If Objid.IsValid AndAlso Not Objid.IsErased Then
                                    pCount += 1
                                    ' Progress is printed every tenth polyline; vbCr returns to
                                    ' the start of the line so the next message overwrites it.
                                    If pCount Mod 10 = 0 Then TORTERIOAcConn.AcSendMessage(pCount.ToString & " polylines got" & " (out of " & acadSelSet.GetObjectIds.GetUpperBound(0).ToString & ")" & vbCr, False)
                                    Dim acadPoly As Curve = TryCast(acadTrans.GetObject(Objid, OpenMode.ForRead), Curve)
                                    Dim StrPnts As New Point3dCollection
                                    ' Stretch points of a lightweight polyline are its vertices. A
                                    ' point already in pVert is not added again, so vertices
                                    ' shared by adjacent polylines are compared only once.
                                    CType(acadPoly, Entity).GetStretchPoints(StrPnts)
                                    If StrPnts IsNot Nothing AndAlso StrPnts.Count > 0 Then
                                        For Each innerPnt As Point3d In StrPnts
                                            If Not pVert.Contains(innerPnt) Then pVert.Add(innerPnt)
                                        Next
                                    End If
                                End If
                            Next
                            TORTERIOAcConn.AcSendMessage(vbNewLine & "compare Vertizes", True)
                            ' Each pair (x, y) with y > x is compared once. The X difference is
                            ' tested first, so the Y difference is computed only for candidates.
                            For x As Integer = 0 To pVert.Count - 2
                                If x Mod 100 = 0 Then TORTERIOAcConn.AcSendMessage(x.ToString & " vertizes compared" & " (out of " & pVert.Count.ToString & ")" & vbCr, False)
                                For y As Integer = x + 1 To pVert.Count - 1
                                    Dim pVert1 As Point3d = pVert.Item(x)
                                    Dim pVert2 As Point3d = pVert.Item(y)
                                    Dim deltSmallX As Double = Math.Abs(pVert1.X - pVert2.X)
                                    If deltSmallX < pTol Then
                                        Dim deltSmallY As Double = Math.Abs(pVert1.Y - pVert2.Y)
                                        If deltSmallY < pTol Then
                                            If deltSmallX > 0.000001 OrElse deltSmallY > 0.000001 Then
                                                Dim pLine As New Line(pVert1, pVert2)
                                                acadBlockTableRecord.AppendEntity(pLine)
                                                acadTrans.AddNewlyCreatedDBObject(pLine, True)
                                                ' After the first line from point x the inner loop
                                                ' stops, so each point gets at most one marker line
                                                ' towards a later point in the list.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                            TORTERIOAcConn.AcSendMessage(vbCr & pVert.Count.ToString & " vertizes compared                           ", True)
                            ' The transaction is committed only after all comparisons; an
                            ' exception discards all marker lines.
                            acadTrans.Commit()
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Distanzwert muss > 0.0 sein", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        End If
                    End If
                End If
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in Vertex-Toleranz prüfen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If Not acadTrans Is Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If Not acadDocLock Is Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

        End Sub

        <CommandMethod("OOCSnapToPoly", CommandFlags.UsePickSet)>
        Public Shared Sub OOCSnapToPoly()
            '20170418
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim acadBlockTableRecord As BlockTableRecord = Nothing
            Try
                acadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                acadDocLock = acadDoc.LockDocument
                acadTrans = acadDoc.TransactionManager.StartTransaction
                acadBlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForWrite)

                Dim acadSelSet_Targets As SelectionSet = Nothing
                Dim acadCurveColl_Targets As New DBObjectCollection

                Dim acadSelSet_SnapTo As SelectionSet = Nothing
                Dim acadCurveColl_SnapTo As New DBObjectCollection
                Dim Dist1 As Double = 0.0
                Dim Dist2 As Double = 0.0
                ' IdentDistTol separates vertices already on a target from those merely close to
                ' it; vertices nearer than this are left alone, and both entered distances must
                ' exceed it.
                Dim IdentDistTol As Double = 0.0000001
                Dim BoolOK As Boolean = True

                If BoolOK Then
                    ' Targets are only read; the polylines to clean are opened for write further
                    ' down.
                    acadSelSet_Targets = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(acadDoc.Editor, "LwPolyline", "*", True, True, "Ziel-Polylinien wählen: ")
                    BoolOK = (acadSelSet_Targets IsNot Nothing AndAlso acadSelSet_Targets.Count > 0)
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                End If
                If BoolOK Then
                    For Each Objid As ObjectId In acadSelSet_Targets.GetObjectIds
                        If Objid.IsValid AndAlso Not Objid.IsErased Then
                            Dim acadPoly As Curve = TryCast(acadTrans.GetObject(Objid, OpenMode.ForRead), Curve)
                            If acadPoly IsNot Nothing Then acadCurveColl_Targets.Add(acadPoly)
                        End If
                    Next
                    BoolOK = acadCurveColl_Targets.Count > 0
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                End If

                If BoolOK Then
                    acadSelSet_SnapTo = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(acadDoc.Editor, "LwPolyline", "*", True, True, "Polylinien zum Bereinigen wählen: ")
                    BoolOK = (acadSelSet_SnapTo IsNot Nothing AndAlso acadSelSet_SnapTo.Count > 0)
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                End If
                If BoolOK Then
                    For Each Objid As ObjectId In acadSelSet_SnapTo.GetObjectIds
                        If Objid.IsValid AndAlso Not Objid.IsErased Then
                            Dim acadPoly As Curve = TryCast(acadTrans.GetObject(Objid, OpenMode.ForWrite), Curve)
                            If acadPoly IsNot Nothing Then acadCurveColl_SnapTo.Add(acadPoly)
                        End If
                    Next
                    BoolOK = acadCurveColl_SnapTo.Count > 0
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                End If

                If BoolOK Then
                    Dim pDistRes1 As PromptDoubleResult = acadDoc.Editor.GetDistance("Distanz (lotrecht zu Zielpoly): ")
                    BoolOK = (pDistRes1.Status = PromptStatus.OK)
                    If BoolOK Then
                        Dist1 = pDistRes1.Value
                        BoolOK = (Dist1 > IdentDistTol)
                    End If
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Abstand muß > 0.0 sein", True)
                End If
                If BoolOK Then
                    Dim pDistRes2 As PromptDoubleResult = acadDoc.Editor.GetDistance("Distanz (zu naechstem Vertex auf Zielpoly): ")
                    BoolOK = (pDistRes2.Status = PromptStatus.OK)
                    If BoolOK Then
                        Dist2 = pDistRes2.Value
                        BoolOK = (Dist2 > IdentDistTol)
                    End If
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Abstand muß > 0.0 sein", True)
                End If

                If BoolOK Then
                    Dim CntPolys As Integer = 0
                    Dim CntPntsSnapped As Integer = 0
                    ' A polyline that is also in the target collection is skipped.
                    For Each acadPoly As Polyline In acadCurveColl_SnapTo
                        If Not acadCurveColl_Targets.Contains(acadPoly) Then
                            Dim PointsFromTargets As New Point3dCollection
                            Dim extTest As Entity = CType(acadPoly, Entity)
                            Dim extSnapTo As Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(extTest)
                            ' The cleaned polyline's extents are grown by the first distance on
                            ' every side. Only targets whose extents overlap this box are examined
                            ' for its vertices.
                            extSnapTo.Set(New Point3d(extSnapTo.MinPoint.X - Dist1, extSnapTo.MinPoint.Y - Dist1, 0), New Point3d(extSnapTo.MaxPoint.X + Dist1, extSnapTo.MaxPoint.Y + Dist1, 0))
                            For idx As Integer = 0 To acadPoly.NumberOfVertices - 1
                                Dim PntSnap As Point3d = acadPoly.GetPoint3dAt(idx)
                                For Each acadPolyTarget As Polyline In acadCurveColl_Targets
                                    Dim extTest2 As Entity = CType(acadPolyTarget, Entity)
                                    Dim extTarget As Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(extTest2)
                                    If extTarget.MaxPoint.X >= extSnapTo.MinPoint.X AndAlso extTarget.MinPoint.X <= extSnapTo.MaxPoint.X AndAlso extTarget.MaxPoint.Y >= extSnapTo.MinPoint.Y AndAlso extTarget.MinPoint.Y <= extSnapTo.MaxPoint.Y Then
                                        ' Closest point on the target itself, not on an extension
                                        ' beyond its ends.
                                        Dim PntClosest As Point3d = CType(acadPolyTarget, Curve).GetClosestPointTo(PntSnap, False)
                                        Dim Dist As Double = PntClosest.DistanceTo(PntSnap)
                                        ' Example with distances 0.5 and 0.2 and a target through
                                        ' (0,0), (5.1,0) and (10,0). A vertex at (5,0.3) is 0.3
                                        ' from the closest point (5,0), so it qualifies; the
                                        ' target vertex (5.1,0) is about 0.316 away, beyond 0.2,
                                        ' so the vertex moves to (5,0). A vertex at (5.05,0.1)
                                        ' would instead go to (5.1,0), which is about 0.112 away.
                                        If Dist <= Dist1 AndAlso Dist > IdentDistTol Then
                                            Dim TgtPnts As New Point3dCollection
                                            CType(acadPolyTarget, Entity).GetStretchPoints(TgtPnts)
                                            Dim Dist3 As Double = Double.MaxValue
                                            Dim PntClosestVert As New Point3d
                                            For Each PntTgt As Point3d In TgtPnts
                                                Dim Dist4 As Double = PntTgt.DistanceTo(PntSnap)
                                                If Dist4 <= Dist2 AndAlso Dist4 < Dist3 Then
                                                    Dist3 = Dist4
                                                    PntClosestVert = PntTgt
                                                End If
                                            Next
                                            If Dist3 <= Dist2 Then
                                                ' SetPointAt takes a 2D point, so only X and Y of
                                                ' the chosen point are used.
                                                acadPoly.SetPointAt(idx, New Point2d(PntClosestVert.X, PntClosestVert.Y))
                                            Else
                                                acadPoly.SetPointAt(idx, New Point2d(PntClosest.X, PntClosest.Y))
                                            End If
                                            ' The marker is placed at the vertex position from
                                            ' before the move.
                                            Dim dbPnt As New DBPoint(PntSnap)
                                            acadBlockTableRecord.AppendEntity(dbPnt)
                                            acadTrans.AddNewlyCreatedDBObject(dbPnt, True)
                                            CntPntsSnapped += 1
                                            ' Only the first qualifying target in collection order
                                            ' is used for each vertex.
                                            Exit For
                                        End If
                                    End If
                                Next
                            Next
                            CntPolys += 1
                            TORTERIOAcConn.AcSendMessage(vbCr & CntPolys.ToString & " Polylinien bereinigt " & "(Vertizes korrigiert: " & CntPntsSnapped.ToString & ")", False)
                        End If
                    Next
                    acadTrans.Commit()
                End If
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in Vertex-Toleranz prüfen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If Not acadTrans Is Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If Not acadDocLock Is Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

        End Sub

        <CommandMethod("OOCSnapToPoly2", CommandFlags.UsePickSet)>
        Public Shared Sub OOCSnapToPoly2()
            '20190108
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim acadBlockTableRecord As BlockTableRecord = Nothing
            Try
                acadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                acadDocLock = acadDoc.LockDocument

                Dim acadSelSet As SelectionSet = Nothing
                Dim acadCurveColl As Collection = Nothing
                Dim DistLine As Double = 0.0
                Dim DistVert As Double = 0.0
                ' IdentDistTol is zero here, so only exactly coinciding points are ignored.
                Dim IdentDistTol As Double = 0.0
                Dim BoolOK As Boolean = True
                If BoolOK Then
                    acadSelSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(acadDoc.Editor, "LwPolyline", "*", True, True, "Polylinien wählen: ")
                    BoolOK = (acadSelSet IsNot Nothing AndAlso acadSelSet.GetObjectIds.Length > 0)
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                End If
                If BoolOK Then
                    Dim pDistResLine As PromptDoubleResult = acadDoc.Editor.GetDistance("Distanz, bei der Hilfslinien gezeichnet werden: ")
                    BoolOK = (pDistResLine.Status = PromptStatus.OK)
                    If BoolOK Then
                        DistLine = pDistResLine.Value
                        BoolOK = (DistLine > IdentDistTol)
                    End If
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Abstand muß > " & IdentDistTol.ToString & " sein", True)
                End If
                If BoolOK Then
                    Dim pDistResVert As PromptDoubleResult = acadDoc.Editor.GetDistance("Distanz, bei der autom. bereinigt wird: ")
                    BoolOK = (pDistResVert.Status = PromptStatus.OK)
                    If BoolOK Then
                        DistVert = pDistResVert.Value
                        BoolOK = (DistVert > IdentDistTol AndAlso DistVert < DistLine)
                    End If
                    If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Abstand muß > " & IdentDistTol.ToString & " und kleiner " & DistLine.ToString & " sein", True)
                End If
                ' LineLayerName doubles as pass selector: the loop runs once with SnapTypeA,
                ' switches to SnapTypeB and exits after that pass.
                Dim LineLayerName As String = "SnapTypeA"
                Do While True
                    Dim CntPolys As Integer = 0
                    Dim CntLines As Integer = 0
                    Dim CntPntsSnapped As Integer = 0
                    acadTrans = acadDoc.TransactionManager.StartTransaction
                    acadBlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForWrite)
                    ' The helper-line layer is created or fetched again in each pass's own
                    ' transaction.
                    Dim ObjectId_LineLayer As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(acadTrans, acadDoc.Database, LineLayerName, 7, -1, 0.0, "", True, True, 0)

                    ' The polyline wrappers are built in each pass from its own transaction, so
                    ' pass B reads polylines that are open and holds the vertices moved in pass A.
                    If BoolOK Then
                        acadCurveColl = New Collection
                        For Each Objid As ObjectId In acadSelSet.GetObjectIds
                            If Objid.IsValid AndAlso Not Objid.IsErased Then
                                Dim acadPoly As Polyline = TryCast(acadTrans.GetObject(Objid, OpenMode.ForRead), Polyline)
                                ' The collection is keyed by the hex handle, the same string
                                ' myPoly stores as Key.
                                If acadPoly IsNot Nothing Then acadCurveColl.Add(New myPoly(acadPoly, DistLine), Hex(acadPoly.Handle.Value))
                            End If
                        Next
                        BoolOK = (acadCurveColl.Count > 0)
                        If Not BoolOK Then TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                    End If

                    If BoolOK Then
                        For Each actMyPoly As myPoly In acadCurveColl
                            ' Pass A uses polylines on layer NG as the fixed reference and
                            ' compares them only with non-NG polylines whose grown extents
                            ' overlap.
                            If CType(actMyPoly.PolyObj, Entity).Layer = "NG" AndAlso LineLayerName = "SnapTypeA" Then
                                For Each compMyPoly As myPoly In acadCurveColl
                                    If Not CType(compMyPoly.PolyObj, Entity).Layer = "NG" AndAlso actMyPoly.compareExtents(compMyPoly, DistLine) Then
                                        Dim pntCollAct As Point3dCollection = actMyPoly.getPoints
                                        Dim pntCollComp As Point3dCollection = compMyPoly.getPoints
                                        For Each PntActLoc As Point3d In pntCollAct
                                            Dim DistPromisingLast As Double = Double.MaxValue
                                            Dim PntPromisingLast As Point3d
                                            For Each PntCompLoc As Point3d In pntCollComp
                                                Dim PntDist As Double = PntActLoc.DistanceTo(PntCompLoc)
                                                If PntDist <= DistLine AndAlso PntDist > IdentDistTol AndAlso PntDist < DistPromisingLast Then
                                                    DistPromisingLast = PntDist
                                                    PntPromisingLast = PntCompLoc
                                                End If
                                            Next
                                            ' Example with distances 1.0 and 0.2: when an NG
                                            ' vertex at (0,0) has its nearest neighbour vertex at
                                            ' (0.1,0), that vertex moves to (0,0). A neighbour
                                            ' vertex at (0.5,0) gets a helper line instead. One
                                            ' exactly 1.0 away gets neither, because this
                                            ' comparison is strict.
                                            If DistPromisingLast < DistLine Then
                                                If DistPromisingLast < DistVert Then
                                                    ' The neighbour is opened for write and the vertex
                                                    ' lying exactly at the found position is moved;
                                                    ' updateValues then recomputes its stored extents
                                                    ' and clears its cached point list.
                                                    Dim acadPoly As Polyline = CType(acadTrans.GetObject(CType(compMyPoly.PolyObj, Entity).ObjectId, OpenMode.ForWrite), Polyline)
                                                    For idx As Integer = 0 To acadPoly.NumberOfVertices - 1
                                                        If acadPoly.GetPoint3dAt(idx).DistanceTo(PntPromisingLast) = 0 Then
                                                            acadPoly.SetPointAt(idx, New Point2d(PntActLoc.X, PntActLoc.Y))
                                                            compMyPoly.updateValues(acadPoly, DistLine)
                                                            CntPntsSnapped += 1
                                                            Exit For
                                                        End If
                                                    Next

                                                Else
                                                    Dim LinNew As New Line(PntActLoc, PntPromisingLast)
                                                    LinNew.LayerId = ObjectId_LineLayer
                                                    acadBlockTableRecord.AppendEntity(LinNew)
                                                    acadTrans.AddNewlyCreatedDBObject(LinNew, True)
                                                    CntLines += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            ElseIf Not CType(actMyPoly.PolyObj, Entity).Layer = "NG" AndAlso LineLayerName = "SnapTypeB" Then
                                For Each compMyPoly As myPoly In acadCurveColl
                                    ' Pass B compares each non-NG polyline with every other non-NG
                                    ' polyline (different Key) whose grown extents overlap. It
                                    ' measures from the vertices to the closest point on the other
                                    ' polyline and draws a line for distances up to the first
                                    ' distance; no vertex moves in this pass.
                                    If Not CType(compMyPoly.PolyObj, Entity).Layer = "NG" AndAlso Not actMyPoly.Key = compMyPoly.Key AndAlso actMyPoly.compareExtents(compMyPoly, DistLine) Then
                                        Dim pntCollAct As Point3dCollection = actMyPoly.getPoints
                                        For Each PntActLoc As Point3d In pntCollAct
                                            Dim pntClosestComp As Point3d = CType(compMyPoly.PolyObj, Curve).GetClosestPointTo(PntActLoc, False)
                                            Dim DistCLosestComp As Double = PntActLoc.DistanceTo(pntClosestComp)
                                            If DistCLosestComp <= DistLine AndAlso DistCLosestComp > IdentDistTol Then
                                                Dim LinNew As New Line(PntActLoc, pntClosestComp)
                                                LinNew.LayerId = ObjectId_LineLayer
                                                acadBlockTableRecord.AppendEntity(LinNew)
                                                acadTrans.AddNewlyCreatedDBObject(LinNew, True)
                                                CntLines += 1
                                            End If
                                        Next
                                    End If
                                Next
                            End If

                            CntPolys += 1
                            If CntPolys Mod 10 = 0 Then
                                ' Progress is printed every tenth polyline; the totals of the pass
                                ' are printed after its commit.
                                TORTERIOAcConn.AcSendMessage(vbCr & LineLayerName & ": " & CntPolys.ToString & " Polylinien geprueft " & "(Linien erzeugt: " & CntLines.ToString & "/Verizes korrigiert: " & CntPntsSnapped.ToString & ")", False)
                            End If
                        Next

                    End If
                    acadTrans.Commit()
                    acadTrans.Dispose()
                    acadTrans = Nothing
                    TORTERIOAcConn.AcSendMessage(vbCr & LineLayerName & ": " & CntPolys.ToString & " Polylinien geprueft " & "(Linien erzeugt: " & CntLines.ToString & "/Verizes korrigiert: " & CntPntsSnapped.ToString & ")", True)
                    If LineLayerName = "SnapTypeA" Then
                        LineLayerName = "SnapTypeB"
                    Else
                        Exit Do
                    End If
                Loop

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in Vertex-Toleranz prüfen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If Not acadTrans Is Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If Not acadDocLock Is Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

        End Sub
        ''' <summary>
        ''' Wraps a polyline with its extents and with those extents grown in X and Y by a
        ''' tolerance. It also holds a lazily built list of the polyline's stretch points and its
        ''' handle in hex as Key.
        ''' </summary>
        Private Class myPoly
            'Ein Polylinie
            Friend PolyObj As Polyline
            Friend ExtMin As Point3d
            Friend ExtMinTol As Point3d
            Friend ExtMax As Point3d
            Friend ExtMaxTol As Point3d
            Private pPntColl As Point3dCollection = Nothing
            Friend Key As String = ""

            Friend Sub New(ByRef PLine As Polyline, ByVal Tolerance As Double)
                PolyObj = PLine
                Dim extTemp As Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(CType(PolyObj, Entity))
                ExtMin = extTemp.MinPoint
                ' Example with tolerance 1: extents (2,3)-(8,9) give the grown box (1,2)-(9,10); Z
                ' is kept unchanged.
                ExtMinTol = New Point3d(ExtMin.X - Tolerance, ExtMin.Y - Tolerance, ExtMin.Z)
                ExtMax = extTemp.MaxPoint
                ExtMaxTol = New Point3d(ExtMax.X + Tolerance, ExtMax.Y + Tolerance, ExtMax.Z)
                Key = Hex(PLine.Handle.Value)
            End Sub
            ''' <summary>
            ''' Called after a vertex moved. It recomputes the extents from the wrapped polyline and
            ''' clears the cached point list so getPoints rebuilds it.
            ''' </summary>
            Friend Sub updateValues(ByRef PLine As Polyline, ByVal Tolerance As Double)
                Dim extTemp As Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(CType(PolyObj, Entity))
                ExtMin = extTemp.MinPoint
                ExtMinTol = New Point3d(ExtMin.X - Tolerance, ExtMin.Y - Tolerance, ExtMin.Z)
                ExtMax = extTemp.MaxPoint
                ExtMaxTol = New Point3d(ExtMax.X + Tolerance, ExtMax.Y + Tolerance, ExtMax.Z)
                pPntColl = Nothing
            End Sub
            ''' <summary>
            ''' True unless the other polyline's grown box lies entirely beyond this polyline's own
            ''' extents in X or in Y; the growth used is the one stored when ComparePoly was built.
            ''' Example: own maximum X is 10 and the other minimum X is 10.5, grown by 1 to 9.5, so
            ''' the two still overlap in X.
            ''' </summary>
            Friend Function compareExtents(ByRef ComparePoly As myPoly, ByVal Tolerance As Double) As Boolean
                compareExtents = False
                If ComparePoly.ExtMinTol.X > ExtMax.X Then
                ElseIf ComparePoly.ExtMaxTol.X < ExtMin.X Then
                ElseIf ComparePoly.ExtMinTol.Y > ExtMax.Y Then
                ElseIf ComparePoly.ExtMaxTol.Y < ExtMin.Y Then
                Else
                    compareExtents = True
                End If
            End Function

            ''' <summary>
            ''' Stretch points are read on first use and reused until updateValues clears them.
            ''' </summary>
            Friend Function getPoints() As Point3dCollection
                If pPntColl Is Nothing Then
                    pPntColl = New Point3dCollection
                    CType(PolyObj, Entity).GetStretchPoints(pPntColl)
                End If
                Return pPntColl
            End Function
        End Class
#End Region

#Region "Zusammengehörende Polylinienvertizes einlesen und sonstige Berechnungen"
        <CommandMethod("OOCBPoly")>
        Public Shared Sub OOCBPoly()
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim polyData As TORTERIOAcBPoly.BPolyData = Nothing

            Try
                acadDoc = BrxMgd.Application.DocumentManager.MdiActiveDocument
                acadDocLock = acadDoc.LockDocument
                acadTrans = acadDoc.TransactionManager.StartTransaction
                ' The view corners limit which entities become boundary candidates.
                Dim myLimits As Point3dCollection = TORTERIOAcadConn.TORTERIOAcBPoly.getActiveViewPortCorners(acadDoc, acadTrans, "Ungültige Koordinatenermittlung der Limits der aktuellen Ansicht")
                Dim acadBlockTableRecord As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForWrite)
                Dim baseSelectionID As ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcBPoly.getBaseSelection(acadDoc, acadTrans, myLimits, "*Line*", "*")
                If baseSelectionID IsNot Nothing AndAlso baseSelectionID.Count > 0 Then
                    polyData = TORTERIOAcadConn.TORTERIOAcBPoly.prepareBaseSelection(acadDoc, acadTrans, baseSelectionID)
                    If polyData IsNot Nothing AndAlso polyData.isReady Then
                        Dim myinnerPoint As Point3d = TORTERIOAcadConn.TORTERIOAcBPoly.getInnerPoint(acadDoc, "Punkt in Fläche zeigen: ", "Ungültiger Punkt oder Punktwahl abgebrochen")
                        Dim myPLine As Curve = TORTERIOAcadConn.TORTERIOAcBPoly.findOutline(acadDoc, acadTrans, myinnerPoint, polyData)
                        If myPLine IsNot Nothing Then
                            acadBlockTableRecord.AppendEntity(myPLine)
                            acadTrans.AddNewlyCreatedDBObject(myPLine, True)
                            acadTrans.Commit()
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Grenzpolylinie nicht erstellbar", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        End If
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Grenzelementdaten", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Grenzelemente wählbar", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                End If

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                ' The prepared boundary data is finalized before the transaction is disposed.
                If polyData IsNot Nothing Then
                    polyData.myFinalize()
                    polyData = Nothing
                End If

                If acadTrans IsNot Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If acadDocLock IsNot Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)


        End Sub
#End Region

        <CommandMethod("OOCFdoColorize", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCFdoColorize()
            '20170404
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            OOCFdoLink_internal.OOCFdoColorize()
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        <CommandMethod("OOCFdoCompare", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCFdoCompare()
            '20181108
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            OOCFdoLink_internal.OOCFdoCompare()
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub


        <CommandMethod("OOCFdoGeomImport", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCFdoGeomImport()
            '20170110
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            OOCFdoLink_internal.OOCFdoGeomImport()
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        <CommandMethod("OOCIFCExport", CommandFlags.UsePickSet Or CommandFlags.NoPaperSpace Or CommandFlags.Session Or CommandFlags.NoBlockEditor)>
        Public Shared Sub OOCIFCExport()
            '20160315
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Try
                acadDocLock = acadDoc.LockDocument
                acadTrans = acadDoc.Database.TransactionManager.StartTransaction
                Dim acadObjIds As New ObjectIdCollection
                Dim acadAttColl As New Dictionary(Of ObjectId, Dictionary(Of String, Object))
                ' Retrieve the specified block's object IDs
                Dim acadBlockTableRecord As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForRead)
                Dim BoolOK As Boolean = True
                ' The display-representation objects are found by the name of their extended data
                ' application.
                Dim acadSelSetOOCObjs As ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(acadDoc.Editor, "ISHXOOC_DispRep")
                If acadSelSetOOCObjs IsNot Nothing AndAlso acadSelSetOOCObjs.Count > 0 Then
                    For Each objId As ObjectId In acadSelSetOOCObjs
                        If objId.IsValid AndAlso Not objId.IsErased AndAlso IFCExport.IFCExport_OOC.DXFNamesToUse.Contains(objId.ObjectClass.Name) Then
                            '' add the model-objekt to export-List
                            ' access OoCInfo for sharing later the OOC-Attributes to block-objectt
                            Dim oocGeomInfo_DispRep As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(OOCKernelConnApp.KernelConnDocActive_shared, objId, acadTrans)
                            ' Attributes are looked up only when the display representation itself
                            ' carries OoC attributes; objects without them are still exported.
                            If oocGeomInfo_DispRep IsNot Nothing AndAlso oocGeomInfo_DispRep.OOCAttributes IsNot Nothing AndAlso oocGeomInfo_DispRep.OOCAttributes.Count > 0 Then
                                '' get the original block-object(Linie,Punkt,Fläche) and than the attributes
                                Dim oocGeomInfo_orig As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(OOCKernelConnApp.KernelConnDocActive_shared, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(objId.Database, oocGeomInfo_DispRep.GisGeomHandle), acadTrans)
                                ' Without its original geometry (the handle no longer resolves), the
                                ' display representation is exported without attributes.
                                If oocGeomInfo_orig IsNot Nothing Then
                                    '' Create to export necessary attributes in a dictionary
                                    Dim IFCAttributesOrig As New Dictionary(Of String, Object)
                                    ' When an attribute name occurs more than once, the first
                                    ' value wins.
                                    For Each oocAtt As TORTERIOAttribute In oocGeomInfo_orig.OOCAttributes
                                        If Not IFCAttributesOrig.ContainsKey(oocAtt.Name) Then IFCAttributesOrig.Add(oocAtt.Name, oocAtt.Value)
                                    Next
                                    ' Three keys hold theme name, theme description and object
                                    ' type of the original geometry; each is added unless an
                                    ' attribute of that name already exists.
                                    If Not IFCAttributesOrig.ContainsKey(key:="OOCIFCThemeName") Then IFCAttributesOrig.Add(key:="OOCIFCThemeName", value:=(CType(oocGeomInfo_orig.OOCTheme, OOCConfig.OOCConfigData.OOCBaseClass)).Name)
                                    If Not IFCAttributesOrig.ContainsKey(key:="OOCIFCThemeDesc") Then IFCAttributesOrig.Add(key:="OOCIFCThemeDesc", value:=(CType(oocGeomInfo_orig.OOCTheme, OOCConfig.OOCConfigData.OOCBaseClass)).Description)
                                    If Not IFCAttributesOrig.ContainsKey(key:="OOCIFCObjType") Then IFCAttributesOrig.Add(key:="OOCIFCObjType", value:=(CType(oocGeomInfo_orig.OOCObject, OOCConfig.OOCConfigData.OOCBaseClass)).Name)

                                    ' The attribute dictionary is keyed by the display
                                    ' representation's ObjectId, not by the original geometry's.
                                    acadAttColl.Add(objId, IFCAttributesOrig)
                                End If
                            End If
                            acadObjIds.Add(objId)
                        End If
                    Next
                End If
                ' add all other objects in modelSpace to the list to export
                Dim FlagIsModelSpace As Boolean = True
                For Each objId As ObjectId In TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForRead)
                    ' The class test reduces to: AcDb3dSolid, BsysCvDbTinSurface,
                    ' AcDbBlockReference or AcDbPolyFaceMesh. Objects added in the first step are
                    ' skipped, so nothing is listed twice.
                    If objId.IsValid AndAlso Not objId.IsErased AndAlso Not acadObjIds.Contains(objId) AndAlso (Not (Not objId.ObjectClass.Name = "AcDb3dSolid" AndAlso Not objId.ObjectClass.Name = "BsysCvDbTinSurface" AndAlso Not objId.ObjectClass.Name = "AcDbBlockReference") OrElse objId.ObjectClass.Name = "AcDbPolyFaceMesh") Then acadObjIds.Add(objId)
                Next
                If acadObjIds IsNot Nothing AndAlso acadObjIds.Count > 0 Then
                    ' Nothing is exported when the list is empty.
                    IFCExport.IFCExport_OOC.IfcExport(acadDoc, acadTrans, acadObjIds, acadAttColl, False, 150)
                End If
                If acadDocLock IsNot Nothing Then acadTrans.Commit()
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei IFCExport", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If acadTrans IsNot Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If acadDocLock IsNot Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        Private Shared Function isOoCDispRepObj(ByRef TrAct As Transaction, ByRef DbObj As DBObject) As Boolean
            isOoCDispRepObj = False
        End Function


        <CommandMethod("OOCShpExportPrimitiv", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCShpExportPrimitiv()
            '20150901
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Try
                pOOCDevEnv.ExportPrimitiv()
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in OOCShpExportPrimitiv", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            End Try
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

#Region "Attribute aus TEXT ergänzen"
        <CommandMethod("OOCAttFromText", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCAttFromText()
            '20150901
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            ' Requires an active kernel connection document; otherwise only an error is added.
            Dim OOCKernelConnDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
            If OOCKernelConnDoc IsNot Nothing Then
                Dim acadDoc As Document = OOCKernelConnDoc.AcadDoc
                Dim acadDocLock As DocumentLock = Nothing
                Dim acadTrans As Transaction = Nothing
                Dim ThemeID As Integer = -1
                Dim arrGeoID As New TORTERIOArray
                Dim arrAttribCollIDs As New TORTERIOArray
                Dim BoolOK As Boolean = True
                Try
                    acadDocLock = acadDoc.LockDocument
                    acadTrans = acadDoc.TransactionManager.StartTransaction
                    Dim ObjId_TextSource As ObjectId = ObjectId.Null
                    If BoolOK Then
                        ObjId_TextSource = TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName_asID(acadTrans, acadDoc, "Text auswählen (um Layer zu zeigen, es werden alle Texte des gleichen Layers herangezogen): ", "*TEXT*")
                        BoolOK = (ObjId_TextSource.IsValid AndAlso Not ObjId_TextSource.IsErased)
                    End If
                    Dim acadSelSet_Texts As SelectionSet = Nothing
                    If BoolOK Then
                        Dim LayerName As String = CType(acadTrans.GetObject(ObjId_TextSource, OpenMode.ForRead), Entity).Layer
                        ' The selection uses the picked entity's DXF name and layer, so only texts
                        ' of exactly that type on that layer are collected.
                        acadSelSet_Texts = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(acadDoc.Editor, ObjId_TextSource.ObjectClass.DxfName, LayerName, True, False, "")
                        BoolOK = (acadSelSet_Texts IsNot Nothing AndAlso acadSelSet_Texts.GetObjectIds.Length > 0)
                    End If
                    If BoolOK Then
                        ' A positive number is required; CInt rounds it, so 12.7 becomes theme 13.
                        Dim pPnt As New PromptDoubleOptions("OOCThemeID fuer Zuweisung: ")
                        pPnt.AllowNegative = False
                        pPnt.AllowNone = False
                        pPnt.AllowZero = False
                        Dim res As PromptDoubleResult = acadDoc.Editor.GetDouble(pPnt)
                        If res IsNot Nothing AndAlso res.Status = PromptStatus.OK AndAlso res.Value > 0 Then
                            ThemeID = CInt(res.Value)
                        Else
                            BoolOK = False
                        End If
                    End If
                    Dim AttName As String = ""
                    If BoolOK Then
                        Dim pPnt As PromptResult = acadDoc.Editor.GetString("OOCAttributBezeichnung: ")
                        If pPnt IsNot Nothing AndAlso pPnt.Status = PromptStatus.OK AndAlso Not pPnt.StringResult.Trim.Length = 0 Then
                            ' Attribute names are trimmed and upper-cased to match keys of the
                            ' form "TORTERIOKey_<NAME>".
                            AttName = pPnt.StringResult.Trim.ToUpper
                        Else
                            BoolOK = False
                        End If
                    End If
                    If BoolOK Then
                        For Each ObjId As ObjectId In acadSelSet_Texts.GetObjectIds
                            Dim Pnt3d As New Point3d
                            Dim acadEnt As Entity = CType(acadTrans.GetObject(ObjId, OpenMode.ForRead), Entity)
                            Dim Text As String = ""
                            Select Case acadEnt.GetType.Name
                                Case GetType(DBText).Name
                                    Pnt3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(CType(acadEnt, DBText))
                                    Text = (CType(acadEnt, DBText)).TextString
                                Case GetType(AttributeReference).Name
                                    Pnt3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(CType(acadEnt, AttributeReference))
                                    Text = (CType(acadEnt, AttributeReference)).TextString
                                Case Else
                                    BoolOK = False
                            End Select
                            If BoolOK Then
                                ' The text's insertion position is passed as an XYZ point; the
                                ' kernel decides which elements lie at it.
                                Dim coll As TORTERIOArray = OOCKernelConnDoc.Kernel_GetElementsByPoint(ThemeID, New OOCGeomBaseXYZR(Pnt3d.X, Pnt3d.Y, Pnt3d.Z))
                                If coll IsNot Nothing AndAlso coll.Count > 0 Then
                                    ' Zero hits skip the text silently. More than one hit is
                                    ' reported as a theme error, and nothing changes for that
                                    ' text.
                                    If coll.Count = 1 Then
                                        Dim geom As OOCGeomBase = CType(coll(0), OOCGeomBase)
                                        Dim attColl As Collection = geom.Attributes
                                        If attColl.Contains("TORTERIOKey_" & AttName) Then
                                            Dim att As TORTERIOAttribute = CType(attColl("TORTERIOKey_" & AttName), TORTERIOAttribute)
                                            ' The kernel attribute object is updated in place, and
                                            ' the geometry ID and its whole attribute collection
                                            ' are collected for the batch notification.
                                            If Not att.Value.ToString = Text Then
                                                att.Value = Text
                                                arrGeoID.Add(geom.ExternalID)
                                                arrAttribCollIDs.Add(attColl)
                                            End If
                                        End If
                                    Else
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOC-Themenfehler, an Position " & Pnt3d.ToString & " mehr als ein Objekt in Thema " & ThemeID.ToString & " vorhanden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' The drawing itself is not modified; the transaction only serves to read the
                    ' texts.
                    acadTrans.Commit()
                    acadTrans.Dispose()
                    acadTrans = Nothing
                Catch ex As System.Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    BoolOK = False
                Finally
                    If Not acadTrans Is Nothing Then
                        acadTrans.Dispose()
                        acadTrans = Nothing
                    End If
                    If Not acadDocLock Is Nothing Then
                        acadDocLock.Dispose()
                        acadDocLock = Nothing
                    End If

                End Try
                ' The kernel is notified only when no step failed or was cancelled.
                If BoolOK Then OOCKernelConnDoc.Kernel_GeomModified_Attributes(ThemeID, arrGeoID, arrAttribCollIDs)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Zeichnung für OOC als aktiv erkannt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            End If
            If MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

        End Sub

        <CommandMethod("OOCAttFromFile", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
        Public Shared Sub OOCAttFromFile()
            '20210204
            '20200615
            'ThemeID,"OOCObjektID","TORTERIOKey_Text";Mittelring;0

            ' "1","125","Absetzschacht"

            'timestamp;osmid;highway;name;surface;width;smoothness

            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim OOCKernelConnDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
            If OOCKernelConnDoc IsNot Nothing Then
                Dim DateiInhalt As String = ""
                Dim pFileDialog As New System.Windows.Forms.OpenFileDialog
                pFileDialog.CheckFileExists = True
                pFileDialog.Multiselect = False
                If pFileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    If FileIO.FileSystem.FileExists(pFileDialog.FileName) Then
                        Try
                            DateiInhalt = My.Computer.FileSystem.ReadAllText(pFileDialog.FileName)
                        Catch ex As System.Exception
                            DateiInhalt = ""
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Datei '" & pFileDialog.FileName & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        End Try
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültige Datei ausgewählt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Dateiauswahl abgebrochen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                End If
                If DateiInhalt.Trim.Length > 0 Then
                    ' Line feeds are removed and the text is split at carriage returns, so both
                    ' CRLF and CR line ends work, while a file with only LF line ends reads as one
                    ' line.
                    Dim DateiInhaltStrAr() As String = Split(DateiInhalt.Replace(ControlChars.Lf, ""), ControlChars.Cr)
                    Dim tmpargs As String() = DateiInhaltStrAr(0).Split(";"c)
                    Dim AttNameID As String = tmpargs(0).Trim
                    ' The header must name the ID attribute and at least one attribute to set, and
                    ' at least one further line must follow.
                    If AttNameID.Trim.Length = 0 Then
                        'Fehler erste Zeile enhält kein ID-Attribut
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Erste Zeile ungültig, enthält keine Bezeichnung für das ID-Attribut", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    ElseIf tmpargs.GetUpperBound(0) < 1 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Erste Zeile ungültig, enthält keine Bezeichnungen für OOC-Attribute", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    ElseIf DateiInhaltStrAr.GetUpperBound(0) < 1 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Textdatei enthält keine Datenzeilen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    Else
                        Dim AttOOCSrcColl As New Collection
                        ' Every line, the header included, is stored under 'TORTERIOKey_' plus its
                        ' upper-cased first field, with the remaining trimmed fields as its value
                        ' list. A repeated first field is reported, and the earlier line is kept.
                        ' Example: '125;Pump;PE' is stored as TORTERIOKey_125 with the values Pump
                        ' and PE.
                        For Each tmpZeile As String In DateiInhaltStrAr
                            Dim AttArr As String() = tmpZeile.Split(";"c)
                            Dim AttValueArr As New ArrayList
                            Dim AttOOCSrcKey As String = "TORTERIOKey_" & AttArr(0).Trim.ToUpper
                            For idx As Integer = 1 To AttArr.GetUpperBound(0)
                                AttValueArr.Add(AttArr(idx).Trim)
                            Next
                            If Not AttOOCSrcColl.Contains(AttOOCSrcKey) Then
                                AttOOCSrcColl.Add(AttValueArr, AttOOCSrcKey)
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Doppelter Key in ASCII-Datei ('" & AttArr(0).Trim & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                            End If
                        Next
                        Dim acadDoc As Document = OOCKernelConnDoc.AcadDoc
                        Dim acadDocLock As DocumentLock = Nothing
                        Dim acadTrans As Transaction = Nothing
                        Dim ThemeID As Integer = -1
                        Dim ObjectIDSel As Integer = -1
                        Dim arrGeoID As New TORTERIOArray
                        Dim arrAttribCollIDs As New TORTERIOArray
                        Dim BoolOK As Boolean = True
                        Try
                            acadDocLock = acadDoc.LockDocument
                            acadTrans = acadDoc.TransactionManager.StartTransaction
                            If BoolOK Then
                                Dim pPnt As New PromptDoubleOptions("OOCThemeID fuer Zuweisung: ")
                                pPnt.AllowNegative = False
                                pPnt.AllowNone = False
                                pPnt.AllowZero = False
                                Dim res As PromptDoubleResult = acadDoc.Editor.GetDouble(pPnt)
                                If res IsNot Nothing AndAlso res.Status = PromptStatus.OK AndAlso res.Value > 0 Then
                                    ThemeID = CInt(res.Value)
                                Else
                                    BoolOK = False
                                End If
                            End If
                            If BoolOK Then
                                ' Zero is rejected. A negative value selects every object of the
                                ' theme; a positive one selects only objects whose OOCObjectID
                                ' attribute equals it after CInt rounding.
                                Dim pPnt As New PromptDoubleOptions("OOCObjectID fuer Zuweisung (-1 für alle OOC-Objekte im angegebenen OOCTheme): ")
                                pPnt.AllowNegative = True
                                pPnt.AllowNone = False
                                pPnt.AllowZero = False
                                Dim res As PromptDoubleResult = acadDoc.Editor.GetDouble(pPnt)
                                If res IsNot Nothing AndAlso res.Status = PromptStatus.OK AndAlso res.Value <> 0 Then
                                    ObjectIDSel = CInt(res.Value)
                                Else
                                    BoolOK = False
                                End If
                            End If

                            If BoolOK Then
                                Dim foundTheme As OOCKernel.cOOCTheme = OOCKernelConnDoc.OOCKernel.Themes.Theme_GetByID(ThemeID)
                                If foundTheme IsNot Nothing Then
                                    Dim arrGeoIDLoc As New TORTERIOArray
                                    Dim arrAttribCollIDsLoc As New TORTERIOArray
                                    For Each GeomObj As OOCGeomBase In foundTheme.GeomObjects
                                        Dim attColl As Collection = GeomObj.Attributes
                                        If ObjectIDSel < 0 OrElse CType(attColl("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value.ToString = ObjectIDSel.ToString Then
                                            If attColl.Contains("TORTERIOKey_" & AttNameID) Then
                                                Dim AttTheme_NameID As String = ((CType(attColl("TORTERIOKey_" & AttNameID), TORTERIOAttribute)).Value).ToString
                                                ' Keys of a Visual Basic Collection compare
                                                ' case-insensitively, so upper-casing does not
                                                ' decide the match; blanks around the object's ID
                                                ' value are trimmed first.
                                                If AttOOCSrcColl.Contains("TORTERIOKey_" & AttTheme_NameID.Trim.ToUpper) Then
                                                    Dim AttTheme_Values As ArrayList = CType(AttOOCSrcColl("TORTERIOKey_" & AttTheme_NameID.Trim.ToUpper), ArrayList)
                                                    ' Example: with the header
                                                    ' 'OOCObjektNr;NAME;MATERIAL' and the line
                                                    ' '125;Pump;PE', an object whose OOCObjektNr is 125
                                                    ' gets NAME Pump and MATERIAL PE.
                                                    Dim AttTheme_Values_modified As Boolean = False
                                                    ' Values are matched by position: header field idx
                                                    ' takes value idx-1 of the row. A row with fewer
                                                    ' values than header names leaves the attributes
                                                    ' of the missing values as they are.
                                                    For idx As Integer = 1 To tmpargs.GetUpperBound(0)
                                                        If attColl.Contains("TORTERIOKey_" & tmpargs(idx).Trim.ToUpper) AndAlso idx <= AttTheme_Values.Count Then
                                                            CType(attColl("TORTERIOKey_" & tmpargs(idx).Trim.ToUpper), TORTERIOAttribute).Value = AttTheme_Values.Item(idx - 1)
                                                            AttTheme_Values_modified = True
                                                        End If
                                                    Next
                                                    ' Only objects with at least one attribute set are
                                                    ' passed on.
                                                    If AttTheme_Values_modified Then
                                                        arrGeoIDLoc.Add(GeomObj.ExternalID)
                                                        arrAttribCollIDsLoc.Add(attColl)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    If BoolOK Then
                                        ' When nothing changed, the kernel is not called and the
                                        ' transaction is not committed.
                                        BoolOK = (arrGeoIDLoc.Count > 0)
                                    End If
                                    If BoolOK Then
                                        ' The kernel is told about the modified attributes before
                                        ' the transaction is committed.
                                        OOCKernelConnDoc.Kernel_GeomModified_Attributes(ThemeID, arrGeoIDLoc, arrAttribCollIDsLoc)
                                        acadTrans.Commit()
                                        acadTrans.Dispose()
                                        acadTrans = Nothing
                                    End If
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCThemeID ist ungültig (" & ThemeID.ToString & ")", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                                End If
                            End If

                        Catch ex As System.Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        Finally
                            If Not acadTrans Is Nothing Then
                                acadTrans.Dispose()
                                acadTrans = Nothing
                            End If
                            If Not acadDocLock Is Nothing Then
                                acadDocLock.Dispose()
                                acadDocLock = Nothing
                            End If

                        End Try
                    End If
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Zeichnung für OOC als aktiv erkannt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            End If
            If MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > pMsgID Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

        End Sub

#End Region

        <CommandMethod("OOCDispRepRegen", CommandFlags.DocExclusiveLock)>
        Public Shared Sub OOCDispRepRegen()
            '20200615
            '20200121
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            OOCDocCommands.DrawingDispRep_Create()
            If MessagesErrOccured(pMsgID) Then MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

#Region "plot per Block"
        <CommandMethod("OOCPlotByBlock", CommandFlags.DocExclusiveLock)>
        Public Shared Sub OOCPlotByBlock()
            '20180126
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim BoolOK As Boolean = True

            Try
                acadDoc = BrxMgd.Application.DocumentManager.MdiActiveDocument

                Dim selSet_Blocks As SelectionSet = Nothing
                Dim attName_SchachtID As String = ""
                Dim objId_Layout As ObjectId = ObjectId.Null

                If BoolOK Then
                    BoolOK = False
                    Dim objId_Block As ObjectId = ObjectId.Null
                    ' The picked entity must be a block reference (DXF name INSERT); otherwise
                    ' BoolOK stays False and all later steps are skipped.
                    Dim sel2 As PromptEntityResult = acadDoc.Editor.GetEntity("Block (für Blockname) auswählen: ")
                    If sel2 IsNot Nothing AndAlso sel2.Status = PromptStatus.OK AndAlso sel2.ObjectId.IsValid Then
                        If sel2.ObjectId.ObjectClass.DxfName = "INSERT" Then
                            objId_Block = sel2.ObjectId
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Selektiertes Element ist kein Block, Funktion abgebrochen)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        End If
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Block selektiert, Funktion abgebrochen)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End If
                    If objId_Block.IsValid Then
                        If acadTrans Is Nothing Then acadTrans = acadDoc.TransactionManager.StartTransaction
                        Dim acadBlockRef As BlockReference = CType(acadTrans.GetObject(objId_Block, OpenMode.ForRead), BlockReference)
                        Dim BlockName_Lageplan As String = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(acadTrans, acadBlockRef, True)
                        ' Only references with the same block name are offered, and that name is
                        ' stored as a setting.
                        selSet_Blocks = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(acadDoc.Editor, BlockName_Lageplan, "*", True, True, "Blöcke wählen, die über Layout geplottet werden sollen: ")
                        If selSet_Blocks IsNot Nothing AndAlso selSet_Blocks.GetObjectIds.Length > 0 Then
                            My.Settings.OOCPlotByBlock_BlockName = BlockName_Lageplan
                            BoolOK = True
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Blöcke für Ausgabe selektiert (Blockname '" & BlockName_Lageplan & "').", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        End If
                    Else
                    End If
                End If
                If BoolOK Then
                    BoolOK = False
                    Dim pPnt As New PromptStringOptions("Attributname für SchachtID angeben: ")
                    pPnt.AllowSpaces = True
                    pPnt.DefaultValue = My.Settings.OOCPlotByBlock_BlockAttributeSchachtID
                    ' A previously entered attribute name is offered as default.
                    pPnt.UseDefaultValue = My.Settings.OOCPlotByBlock_BlockAttributeSchachtID.Trim.Length > 0
                    Dim res As PromptResult = acadDoc.Editor.GetString(pPnt)
                    If res.Status = PromptStatus.OK AndAlso res.StringResult.Trim.Length > 0 Then
                        attName_SchachtID = res.StringResult.Trim
                        My.Settings.OOCPlotByBlock_BlockAttributeSchachtID = attName_SchachtID
                        BoolOK = True
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Attribut für SchachtID angegeben", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End If
                End If
                If BoolOK Then
                    BoolOK = False
                    Dim pPnt As New PromptStringOptions("Layoutname angeben: ")
                    pPnt.AllowSpaces = True
                    pPnt.DefaultValue = My.Settings.OOCPlotByBlock_LayoutName
                    pPnt.UseDefaultValue = My.Settings.OOCPlotByBlock_LayoutName.Trim.Length > 0
                    Dim res As PromptResult = acadDoc.Editor.GetString(pPnt)
                    If res.Status = PromptStatus.OK AndAlso res.StringResult.Trim.Length > 0 Then
                        If acadTrans Is Nothing Then acadTrans = acadDoc.TransactionManager.StartTransaction
                        ' The layout is looked up in the drawing's layout dictionary, ignoring
                        ' case and surrounding blanks.
                        objId_Layout = OOCPlotByBlock_getLayoutByName(acadDoc.Database, acadTrans, res.StringResult)
                        If objId_Layout.IsValid AndAlso Not objId_Layout.IsErased Then
                            My.Settings.OOCPlotByBlock_LayoutName = res.StringResult.Trim
                            BoolOK = True
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Ein Layout mit dem Namen '" & res.StringResult & "' ist nicht in dieser Zeichnung definiert.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        End If
                    Else
                    End If
                End If
                ' The transaction used during the prompts is closed before plotting, because each
                ' plot starts and commits its own transactions on the database.
                If Not acadTrans Is Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If BoolOK Then
                    For Each objId_Planblock As ObjectId In selSet_Blocks.GetObjectIds
                        ' Blocks are plotted in selection order. On the first failure the block's
                        ' handle is reported and the loop stops.
                        BoolOK = OOCPlotByBlock_plotLayout(acadDoc.Database, objId_Layout, objId_Planblock, attName_SchachtID)
                        If Not BoolOK Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layouterstellung aufgetreten, Block-Handle=&h" & Hex(objId_Planblock.Handle.Value) & ".", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                            Exit For
                        End If
                    Next
                End If
                If BoolOK Then My.Settings.Save()
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei PlotByBlock aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If Not acadTrans Is Nothing Then
                    If Not acadTrans.IsDisposed Then acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If Not acadDocLock Is Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If pMsgID < MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        End Sub
        ''' <summary>
        ''' Returns the ObjectId of the first valid, not erased layout whose name equals LayoutName
        ''' after both are trimmed and upper-cased, or ObjectId.Null when none matches.
        ''' </summary>
        Private Shared Function OOCPlotByBlock_getLayoutByName(ByRef AcadDocDb As Database, ByRef TrAct As Transaction, LayoutName As String) As ObjectId
            OOCPlotByBlock_getLayoutByName = ObjectId.Null
            Dim pLayoutName As String = LayoutName.ToUpper.Trim
            Dim LayoutDictionary As DBDictionary = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AcadDocDb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            For Each Layout As DBDictionaryEntry In LayoutDictionary
                If Layout.Key.Trim.ToUpper = pLayoutName Then
                    If Layout.Value.IsValid AndAlso Not Layout.Value.IsErased Then
                        OOCPlotByBlock_getLayoutByName = Layout.Value
                        Exit For
                    End If
                End If
            Next
        End Function

        ''' <summary>
        ''' Plots one block through the template layout into &lt;drawing
        ''' folder&gt;\PDF_DOKU\&lt;drawing name&gt;_&lt;shaft ID&gt;.PDF. It finds the layout's
        ''' floating viewport, reads the shaft ID and the image slots from the block attributes and
        ''' centres the viewport on the block. It then places the JPG photos into the slots, plots,
        ''' and erases the photos again. An existing PDF skips placing and plotting and still counts
        ''' as success; the result variable serves as step flag, reset by each step and set again on
        ''' success.
        ''' </summary>
        Private Shared Function OOCPlotByBlock_plotLayout(ByRef AcadDocDB As Database, ByRef MasterLayoutID As ObjectId, ByRef BlockRefID As ObjectId, ByVal AttName_SchachtID As String) As Boolean
            OOCPlotByBlock_plotLayout = True
            Dim tmpPath As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).DirectoryName
            Dim TrAct As Transaction = Nothing
            Try
                TrAct = AcadDocDB.TransactionManager.StartTransaction
                Dim LayoutVPort As Viewport = Nothing
                Dim PlotLayoutName As String = ""
                Dim PlotSchachtName As String = ""
                Dim PlotPlanTabName As String = ""
                Dim PlotPDFdat As String = ""
                Dim PlotPDFExists As Boolean = False
                Dim PlotBilderAttr(-1) As Object
                Dim PlotBilderImages As ObjectIdCollection = Nothing
                If OOCPlotByBlock_plotLayout Then
                    OOCPlotByBlock_plotLayout = False
                    Dim Obj_Layout As Layout = CType(TrAct.GetObject(MasterLayoutID, OpenMode.ForRead), Layout)
                    ' Only layouts configured for the 'DWG to PDF.pc3' plotter are accepted,
                    ' compared case-insensitively.
                    If Obj_Layout.PlotConfigurationName.ToUpper = "DWG to PDF.pc3".ToUpper Then
                        PlotLayoutName = Obj_Layout.LayoutName
                        Dim Obj_LayoutBTR As BlockTableRecord = CType(TrAct.GetObject(Obj_Layout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                        Dim cntVPort As Boolean = False
                        ' The first VIEWPORT entity in a layout's block is the paper space view
                        ' itself, so the second one found is taken as the floating viewport to
                        ' move; a layout without a second one fails this step.
                        For Each ObjIdVPort As ObjectId In Obj_LayoutBTR
                            If ObjIdVPort.IsValid AndAlso Not ObjIdVPort.IsErased AndAlso ObjIdVPort.ObjectClass.DxfName = "VIEWPORT" Then
                                If Not cntVPort Then
                                    cntVPort = True
                                Else
                                    LayoutVPort = CType(TrAct.GetObject(ObjIdVPort, OpenMode.ForWrite), Viewport)
                                    OOCPlotByBlock_plotLayout = True
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Aktuell wird nur die Plotkonfiguration 'DWG to PDF.PC3' unterstützt, bei anderen Notwendigkeiten bitte Mail an hotline@support.example mit einer kurzen Beschreibung, Danke!", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End If
                End If
                If OOCPlotByBlock_plotLayout Then
                    OOCPlotByBlock_plotLayout = False
                    Dim PlotBlock As BlockReference = CType(TrAct.GetObject(BlockRefID, OpenMode.ForRead), BlockReference)
                    Dim attRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, PlotBlock.AttributeCollection, AttName_SchachtID, OpenMode.ForRead)
                    If attRef IsNot Nothing AndAlso attRef.TextString.Trim.Length > 0 Then
                        PlotSchachtName = attRef.TextString.Trim
                        Dim cntIMG As Integer = 0
                        Do
                            ' Image slots are attribute triples IMGnn_LL, IMGnn_UR and
                            ' IMGnn_FILENAME, with nn counting 01, 02 and so on; collection stops
                            ' at the first incomplete triple. Example: cntIMG 0 looks for
                            ' IMG01_LL, IMG01_UR and IMG01_FILENAME.
                            Dim attRef_IMG_LL As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, PlotBlock.AttributeCollection, "IMG??_LL".Replace("??", Format(cntIMG + 1, "00")), OpenMode.ForRead)
                            Dim attRef_IMG_UR As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, PlotBlock.AttributeCollection, "IMG??_UR".Replace("??", Format(cntIMG + 1, "00")), OpenMode.ForRead)
                            Dim attRef_IMG_Dat As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, PlotBlock.AttributeCollection, "IMG??_FILENAME".Replace("??", Format(cntIMG + 1, "00")), OpenMode.ForRead)
                            If attRef_IMG_LL IsNot Nothing AndAlso attRef_IMG_UR IsNot Nothing AndAlso attRef_IMG_Dat IsNot Nothing Then
                                ' The slot array grows one entry at a time, and each entry holds
                                ' the ObjectIds of the slot's three attributes.
                                ReDim Preserve PlotBilderAttr(cntIMG)
                                Dim tmpArr(2) As ObjectId
                                tmpArr(0) = attRef_IMG_LL.ObjectId
                                tmpArr(1) = attRef_IMG_UR.ObjectId
                                tmpArr(2) = attRef_IMG_Dat.ObjectId
                                PlotBilderAttr(cntIMG) = tmpArr
                            Else
                                Exit Do
                            End If
                            ' only 99 pictures supported
                            cntIMG += 1
                        Loop While cntIMG <= 98
                        Dim pMin As New Point3d
                        Dim pMax As New Point3d
                        TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(TrAct, PlotBlock, False, pMin, pMax, False)
                        ' Example: block extents (100,200)-(140,260) centre the viewport's view on
                        ' (120,230).
                        LayoutVPort.ViewCenter = New Point2d((pMin.X + pMax.X) / 2, (pMin.Y + pMax.Y) / 2)
                        LayoutVPort.UpdateDisplay()
                        ' This commit keeps the moved viewport even when the PDF already exists
                        ' and no plot follows.
                        TrAct.Commit()
                        TrAct.Dispose()
                        TrAct = Nothing
                        OOCPlotByBlock_plotLayout = True
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block verfügt über keine gültige SchachtID-Eintragung (Handle: &h" & Hex(PlotBlock.Handle.Value) & ".", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End If
                End If
                If OOCPlotByBlock_plotLayout Then
                    Dim pDWGName As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).Name
                    If pDWGName.ToUpper.EndsWith(".DWG") Then pDWGName = Left(pDWGName, pDWGName.Length - 4)
                    Dim tmpSubPath As String = My.Computer.FileSystem.CombinePath(tmpPath, "PDF_DOKU")
                    Try
                        If Not My.Computer.FileSystem.DirectoryExists(tmpSubPath) Then
                            My.Computer.FileSystem.CreateDirectory(tmpSubPath)
                        End If
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung des PDF-Ausgabeverzeichnisses '" & tmpSubPath & "' aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        OOCPlotByBlock_plotLayout = False
                    End Try

                    Dim pdfExt As String = ".PDF"
                    ' Example: drawing Plan.dwg and shaft ID S12 give PDF_DOKU\Plan_S12.PDF beside
                    ' the drawing.
                    PlotPDFdat = My.Computer.FileSystem.CombinePath(tmpSubPath, pDWGName & "_" & PlotSchachtName & pdfExt)
                    PlotPDFExists = FileIO.FileSystem.FileExists(PlotPDFdat)
                End If
                If OOCPlotByBlock_plotLayout AndAlso Not PlotPDFExists Then
                    'add Images to Plot
                    Dim PlotPicsPath As String = My.Computer.FileSystem.CombinePath(tmpPath, PlotSchachtName)
                    PlotPicsPath = My.Computer.FileSystem.CombinePath(PlotPicsPath, "JPG_PROTOKOLL")
                    ' Photos come from <drawing folder>\<shaft ID>\JPG_PROTOKOLL, top level only,
                    ' in the order GetFiles returns, one per slot; photos beyond the number of
                    ' slots are ignored.
                    If My.Computer.FileSystem.DirectoryExists(PlotPicsPath) Then
                        Dim collPlotPics As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(PlotPicsPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.JPG")
                        If collPlotPics IsNot Nothing AndAlso collPlotPics.Count > 0 Then
                            Try
                                If TrAct Is Nothing Then TrAct = AcadDocDB.TransactionManager.StartTransaction
                                Dim acadBlrTblRec As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
                                ' Photos are placed in model space on layer 0.
                                Dim LayerId As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, "0", 7, -1, 0.0, "", True, True, 0)
                                Dim idxIMG As Integer = 0
                                For Each PlotPicPath_act As String In collPlotPics
                                    If idxIMG <= PlotBilderAttr.GetUpperBound(0) Then
                                        Dim tmpOOCPlotInfoArr(2) As ObjectId
                                        tmpOOCPlotInfoArr = CType(PlotBilderAttr(idxIMG), ObjectId())
                                        Dim pntIMG_UL As Point3d = CType(TrAct.GetObject(tmpOOCPlotInfoArr(0), OpenMode.ForRead), AttributeReference).Position
                                        Dim pntIMG_LR As Point3d = CType(TrAct.GetObject(tmpOOCPlotInfoArr(1), OpenMode.ForRead), AttributeReference).Position
                                        Dim FilenameAttr As AttributeReference = CType(TrAct.GetObject(tmpOOCPlotInfoArr(2), OpenMode.ForWrite), AttributeReference)
                                        ' The slot's filename attribute receives the photo's file
                                        ' name; this change is committed together with the photos
                                        ' and stays after they are erased.
                                        FilenameAttr.TextString = My.Computer.FileSystem.GetFileInfo(PlotPicPath_act).Name
                                        ' Width and height come from the positions of the slot's
                                        ' two corner attributes. Example: corners (10,50) and
                                        ' (40,30) give width 30, height 20 and the insertion point
                                        ' (25,50). An image inserted 25 units high is then scaled
                                        ' by 20/25 = 0.8 about that point.
                                        Dim ImgWidth As Double = Math.Abs(pntIMG_LR.X - pntIMG_UL.X)
                                        Dim ImgHeight As Double = Math.Abs(pntIMG_LR.Y - pntIMG_UL.Y)
                                        Dim ImgPos As New Point3d(pntIMG_UL.X + ImgWidth / 2, pntIMG_UL.Y, 0)
                                        Dim rimg As RasterImage = TORTERIOAcadConn.TORTERIOAcImage.insertRasterImageRef(TrAct, acadBlrTblRec, LayerId, PlotPicPath_act, ImgPos, ImgWidth, 0)
                                        If rimg.Height > ImgHeight Then
                                            If Not rimg.IsWriteEnabled Then rimg.UpgradeOpen()
                                            rimg.TransformBy(Matrix3d.Scaling(ImgHeight / rimg.Height, ImgPos))
                                        End If
                                        If PlotBilderImages Is Nothing Then PlotBilderImages = New ObjectIdCollection
                                        PlotBilderImages.Add(rimg.ObjectId)
                                        idxIMG += 1
                                    Else
                                        Exit For
                                    End If
                                Next

                                TrAct.Commit()
                            Catch ex As System.Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Plazieren der Schacht-Fotos aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                                OOCPlotByBlock_plotLayout = False
                            Finally
                                If TrAct IsNot Nothing Then
                                    TrAct.Dispose()
                                    TrAct = Nothing
                                End If
                            End Try
                        End If
                    End If
                End If
                If OOCPlotByBlock_plotLayout AndAlso Not PlotPDFExists Then
                    'create PDF
                    Dim acDoc As BricscadApp.IAcadDocument = TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOM
                    ' BACKGROUNDPLOT is set to 0 so the plot runs in the foreground, and the old
                    ' value is restored in Finally. CTAB is switched to the template layout when
                    ' another tab is current, and all viewports are regenerated before the plot.
                    Dim TmpCurrentBackgroundPlot As Integer = CInt(Val(acDoc.GetVariable("BACKGROUNDPLOT")))
                    acDoc.SetVariable("BACKGROUNDPLOT", 0)
                    If Not acDoc.GetVariable("CTAB").ToString.ToUpper = PlotLayoutName.ToUpper Then acDoc.SetVariable("CTAB", PlotLayoutName)
                    acDoc.Regen(BricscadDb.AcRegenType.acAllViewports)
                    Try
                        TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOM.Plot.PlotToFile(PlotPDFdat)
                        ' Success is judged by the PDF file existing after the plot call.
                        If Not FileIO.FileSystem.FileExists(PlotPDFdat) Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Plotdatei fehlt nach Plotdurchgang (" & PlotPDFdat & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                            OOCPlotByBlock_plotLayout = False
                        End If
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plot-auf-Datei aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        OOCPlotByBlock_plotLayout = False
                    Finally
                        acDoc.SetVariable("BACKGROUNDPLOT", TmpCurrentBackgroundPlot)
                    End Try
                End If
                ''' Bilder entfernen
                If PlotBilderImages IsNot Nothing AndAlso PlotBilderImages.Count > 0 Then
                    ' The placed photos are erased in a new transaction, also when plotting
                    ' failed; errors during erasing are ignored.
                    TrAct = AcadDocDB.TransactionManager.StartTransaction

                    Try
                        For Each objID As ObjectId In PlotBilderImages
                            If objID.IsValid AndAlso Not objID.IsErased Then
                                Dim objAct As DBObject = TrAct.GetObject(objID, OpenMode.ForWrite)
                                objAct.Erase()
                            End If
                        Next
                        TrAct.Commit()
                    Catch ex As System.Exception

                    Finally
                        If TrAct IsNot Nothing Then
                            TrAct.Dispose()
                            TrAct = Nothing
                        End If
                    End Try
                End If

            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layouterstellung aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                OOCPlotByBlock_plotLayout = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End Function
#End Region

        <CommandMethod("OOCclearEntInfo", CommandFlags.UsePickSet Or CommandFlags.DocExclusiveLock)>
        Public Shared Sub OOCclearEntInfo()
            '20160717
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim changedObjCount As Integer = 0
            Try
                acadDoc = BrxMgd.Application.DocumentManager.MdiActiveDocument
                Dim pSelOpts As New PromptSelectionOptions
                pSelOpts.MessageForAdding = "Objekte auswählen für OoC-Objektinfo-Entfernung: "
                Dim pSelResult As PromptSelectionResult = acadDoc.Editor.GetSelection(pSelOpts)
                If pSelResult IsNot Nothing AndAlso pSelResult.Status = PromptStatus.OK AndAlso pSelResult.Value.Count > 0 Then
                    acadDocLock = acadDoc.LockDocument
                    acadTrans = acadDoc.Database.TransactionManager.StartTransaction
                    For Each ObjId As ObjectId In pSelResult.Value.GetObjectIds
                        If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                            Dim objAct As DBObject = acadTrans.GetObject(ObjId, OpenMode.ForWrite)
                            If objAct.XData IsNot Nothing Then
                                Dim arrKeys As New List(Of String)
                                For Each xdatavalue As TypedValue In objAct.XData.AsArray
                                    If xdatavalue.TypeCode = 1001 Then
                                        arrKeys.Add(xdatavalue.Value.ToString)
                                    End If
                                Next
                                If arrKeys.Count > 0 Then
                                    For Each akey As String In arrKeys
                                        objAct.XData = New ResultBuffer(New TypedValue(1001, akey))
                                    Next
                                End If
                                changedObjCount += 1
                            End If
                        End If
                    Next
                Else

                End If
                ' With a cancelled selection no transaction exists and the count stays 0, so
                ' Commit is never reached.
                If changedObjCount > 0 Then acadTrans.Commit()
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & "Objekte geändert: " & changedObjCount.ToString & vbNewLine, True)
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei 'OOCclearEntInfo' aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If acadTrans IsNot Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If acadDocLock IsNot Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If pMsgID < MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        End Sub

        <CommandMethod("OOCStmkLtgKnickpunkteExport", CommandFlags.DocExclusiveLock)>
        Public Shared Sub OOCStmkLtgKnickpunkteExport()
            '20180405
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim OOCKernelConnDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
            Dim HaltungFound As Boolean = False
            Dim dataString As String = ""
            If OOCKernelConnDoc IsNot Nothing Then
                ' All themes are scanned. Every geometry of the matching theme is read as
                ' OOCGeomArc and is expected to carry a TORTERIOKey_HaltungNr attribute.
                For Each foundTheme As OOCKernel.cOOCTheme In OOCKernelConnDoc.OOCKernel.Themes
                    If foundTheme.ID = 800000001 Then
                        For Each foundGeomArc As OOCGeomArc In foundTheme.GeomObjects
                            HaltungFound = True
                            'OoCObjekte: FD_EW (EntwschnittAchse)
                            Dim HaltungNr As String = CType(foundGeomArc.Attributes("TORTERIOKey_HaltungNr"), TORTERIOAttribute).Value.ToString
                            For idx As Integer = 1 To foundGeomArc.Vertizes.Count - 2
                                Dim foundVertexXYZR As OOCGeomBaseXYZR = CType(foundGeomArc.Vertizes.Item(idx), OOCGeomBaseXYZR)
                                dataString = dataString & HaltungNr & "," & idx.ToString & "," & foundVertexXYZR.X.ToString("0.000") & "," & foundVertexXYZR.Y.ToString("0.000") & vbNewLine
                            Next
                        Next
                    End If
                Next
                ' The file is written only when at least one arc was found.
                If HaltungFound Then
                    Try
                        Dim acadDocFullFilename As String = TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.Filename
                        Dim acadDocDirName As String = My.Computer.FileSystem.GetFileInfo(acadDocFullFilename).Directory.FullName
                        Dim KnickpunktFileName As String = My.Computer.FileSystem.CombinePath(acadDocDirName, "knickpunkte.txt")
                        If FileIO.FileSystem.FileExists(KnickpunktFileName) Then
                            My.Computer.FileSystem.DeleteFile(KnickpunktFileName)
                        End If
                        My.Computer.FileSystem.WriteAllText(KnickpunktFileName, dataString, False)
                    Catch ex As System.Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen der Datei 'knickpunkte.txt'", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                    End Try
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Haltungen erkannt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Zeichnung für OOC als aktiv erkannt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            End If
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            If pMsgID < MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

        <CommandMethod("AN_Test01")>
        Public Shared Sub AN_Test01()
            Dim acadDoc As Document = BrxMgd.Application.DocumentManager.MdiActiveDocument
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Try
                acadDocLock = acadDoc.LockDocument
                acadTrans = acadDoc.Database.TransactionManager.StartTransaction
                Dim acadBlockTableRecord As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForWrite)
                For Each Obj As ObjectId In acadBlockTableRecord
                    If Obj.IsValid AndAlso Not Obj.IsErased AndAlso Obj.ObjectClass.DxfName.ToUpper = "INSERT" Then
                        Dim acadBlock As BlockReference = CType(acadTrans.GetObject(Obj, OpenMode.ForRead), BlockReference)
                        Dim dbObjColl As DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode2(acadTrans, acadDoc.Database, acadBlock)

                    End If
                Next
                acadTrans.Commit()
            Catch ex As System.Exception
                Debug.Print("Print Err")
            Finally
                If acadTrans IsNot Nothing Then
                    acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If acadDocLock IsNot Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
        End Sub

#Region "OOC-Bilanzblöcke Erstellung"
        <CommandMethod("OOCBilanzBloeckeCreate", CommandFlags.DocExclusiveLock)>
        Public Shared Sub OOCBilanzBloeckeCreate()
            '20160805
            Dim pMsgID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim acadDoc As Document = Nothing
            Dim acadDocLock As DocumentLock = Nothing
            Dim acadTrans As Transaction = Nothing
            Dim BoolOK As Boolean = True
            Try
                ' 1st Layer erzeugen oder holen
                acadDoc = BrxMgd.Application.DocumentManager.MdiActiveDocument
                acadDocLock = acadDoc.LockDocument
                acadTrans = acadDoc.Database.TransactionManager.StartTransaction
                Dim acadBlockTableRecord As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acadTrans, acadDoc.Database, OpenMode.ForWrite)
                Dim objId_Layer As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(acadTrans, acadDoc.Database, "X_RA_FW_BILZ_B_LP$_____$Flaechenbilanz", 7, -1, 0.0, "", True, True, 0)
                Dim scale As New Scale3d(1.5)
                Dim startPnt As New Point3d
                ' Cancelling the start point sets BoolOK False and skips everything else.
                BoolOK = TORTERIOAcadConn.TORTERIOAcTools.getPoint(acadDoc.Editor, "Startpunkt für Bilanzblöcke", startPnt)
                ' Default pattern for the Like comparison with theme names, in which * and ? act
                ' as wildcards.
                Dim filter As String = "*_OOE_FLWI_*"
                If BoolOK Then
                    Dim pPnt As New PromptStringOptions("Filter: ")
                    pPnt.DefaultValue = filter
                    Dim res As PromptResult = acadDoc.Editor.GetString(pPnt)
                    If res IsNot Nothing AndAlso res.Status = PromptStatus.OK Then
                        filter = res.StringResult
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Filter definiert.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                        BoolOK = False
                    End If
                End If
                If BoolOK Then
                    Dim pntPrevious As Point3d = startPnt
                    For Each OOCFlaechenThemeCfg As OOCConfig.OOCConfigData.OOCTheme In OOCConfigData.OOCThemeColl
                        ' Only themes with DefThemeTypeVID 3 whose name matches the filter
                        ' take part. Like compares both sides upper-cased, so case does not
                        ' matter.
                        If OOCFlaechenThemeCfg.DefThemeTypeVID = TORTERIOTypeDescVIDBase.DefThemeType.Polygon AndAlso OOCFlaechenThemeCfg.Name.ToUpper Like filter.ToUpper Then
                            ' Example: start point Y 100 puts the first summary block at 92.5 and
                            ' two object lines at 88.75 and 85.0; the next theme's summary block
                            ' follows at 77.5.
                            pntPrevious = New Point3d(pntPrevious.X, pntPrevious.Y - 7.5, pntPrevious.Z)
                            Dim objId_blockSumme As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(acadTrans, acadBlockTableRecord, "OOCReportSumLine02", pntPrevious, objId_Layer, scale, 0, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                            Dim SumBlockRef As BlockReference = Nothing
                            If objId_blockSumme.IsValid Then
                                SumBlockRef = CType(acadTrans.GetObject(objId_blockSumme, OpenMode.ForRead), BlockReference)
                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SumBlockRef.AttributeCollection, "OOCOBJFILTER", "")
                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SumBlockRef.AttributeCollection, "TEXT", OOCFlaechenThemeCfg.Name)
                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SumBlockRef.AttributeCollection, "SUMME", "")
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Bilanzblock einfügen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                                BoolOK = False
                            End If
                            For Each OOCObjektThemeCfg As OOCConfig.OOCConfigData.OOCObject In OOCConfigData.OOCObjectColl
                                ' Objects whose name contains 'INSEL/ENTWIDMET', in any case, get
                                ' no line block.
                                If OOCObjektThemeCfg.ThemeVID = OOCFlaechenThemeCfg.ID AndAlso Not OOCObjektThemeCfg.Name.ToUpper.Contains("INSEL/ENTWIDMET") Then
                                    pntPrevious = New Point3d(pntPrevious.X, pntPrevious.Y - 3.75, pntPrevious.Z)
                                    Dim objId_block As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(acadTrans, acadBlockTableRecord, "OOCReportSumLine01", pntPrevious, objId_Layer, scale, 0, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                                    If objId_block.IsValid Then
                                        Dim SummeSrcBlockRef As BlockReference = CType(acadTrans.GetObject(objId_block, OpenMode.ForRead), BlockReference)
                                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SummeSrcBlockRef.AttributeCollection, "OOCOBJIDS", CStr(OOCObjektThemeCfg.ID).ToString)
                                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SummeSrcBlockRef.AttributeCollection, "OOCOBJFILTER", "")
                                        ' Names longer than 74 characters are cut to 74 and end
                                        ' with '...'.
                                        If OOCObjektThemeCfg.Name.Length > 74 Then
                                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SummeSrcBlockRef.AttributeCollection, "TEXT", Left(OOCObjektThemeCfg.Name, 74) & "...")
                                        Else
                                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SummeSrcBlockRef.AttributeCollection, "TEXT", OOCObjektThemeCfg.Name)
                                        End If
                                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SummeSrcBlockRef.AttributeCollection, "SUMME", "")
                                        ' Each object's ID is appended to the summary block's
                                        ' OOCOBJIDS with a leading semicolon, so objects 11 and 12
                                        ' add ';11;12' to whatever the attribute already held.
                                        If SumBlockRef IsNot Nothing Then
                                            Dim OOCObjId As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acadTrans, SumBlockRef.AttributeCollection, "OOCOBJIDS")
                                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(acadTrans, SumBlockRef.AttributeCollection, "OOCOBJIDS", OOCObjId & ";" & CStr(OOCObjektThemeCfg.ID).ToString)
                                        End If
                                    Else
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Bilanzblock einfügen", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
                                        BoolOK = False
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
                ' A failed insert only sets BoolOK, so later blocks are still inserted, but
                ' nothing is committed.
                If BoolOK Then acadTrans.Commit()
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei OOCBilanzBloeckeCreate aufgetreten", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err_Sys)
            Finally
                If acadTrans IsNot Nothing Then
                    If Not acadTrans.IsDisposed Then acadTrans.Dispose()
                    acadTrans = Nothing
                End If
                If acadDocLock IsNot Nothing Then
                    acadDocLock.Dispose()
                    acadDocLock = Nothing
                End If
            End Try
            If pMsgID < MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then TORTERIOTools.TORTERIOMessaging.MessagesShow(pMsgID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End Sub

#End Region


        <CommandMethod("OOCVBX_FormulaEval", CommandFlags.DocExclusiveLock)>
        Public Shared Sub OOCVBX_FormulaEval()
            '20201214
            Dim ed As Editor
            Dim acadDoc As Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            ed = acadDoc.Editor

            Dim allProcesses As Process() = System.Diagnostics.Process.GetProcesses
            Dim FormulaEvalProzess As Process = Nothing
            Dim FormulaEvalProzessName As String = "FormulaTestEval"
            For Each processAct As Process In allProcesses
                If processAct.ProcessName.ToUpper = FormulaEvalProzessName.ToUpper Then
                    FormulaEvalProzess = processAct
                    Exit For
                End If
            Next
            If FormulaEvalProzess Is Nothing Then

                Dim AppPath As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "FormulaTestEval.exe")
                Dim procStarted As Process
                Try
                    procStarted = Process.Start(AppPath)
                    If procStarted IsNot Nothing Then FormulaEvalProzess = procStarted
                Catch ex As System.Exception
                    ed.WriteMessage("OOCVBXResult-Fehler starting EXE: '" & ex.Message & "'")
                End Try

            End If


        End Sub

    End Class


End Class
End Namespace

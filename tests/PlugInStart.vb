''' <summary>
''' Starts the plug-in for a test as the host joins it, behind its licence check: the licence
''' stand-in always refuses, so the test creates the host's application and document, registers the
''' plug-in's commands as NETLOAD does, and runs the steps that OOCInitialize.Initialize runs once the
''' check has passed, then OOCLoad. The apps folder is the one Initialize derives from the plug-in's
''' location (three folders up), written with this system's path separator.
''' Message boxes and modal forms are answered by the test: AnswerModal decides (default: close the
''' window with its first button), and ModalTexts records the texts each window showed. Below, the
''' steps several tests take (a configuration of their own, a drop from the palette's tree, a menu item,
''' the kernel's objects).
''' </summary>
Public Module PlugInStart

    ''' <summary>Answers an open modal window (fill it, click a button); Nothing closes it with its first button.</summary>
    Public AnswerModal As Action(Of Form)

    ''' <summary>The title and texts of each modal window answered since the start.</summary>
    Public ReadOnly ModalTexts As New List(Of String)

    Private WithEvents ModalWatch As Timer

    ''' <summary>The host of the last StartPlugIn until StopPlugIn.</summary>
    Private Running As CadHost.Host

    ''' <summary>This test run's own temp folder: test runs of other processes on the machine keep theirs.</summary>
    Private ReadOnly RunFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "TORTERIOOOC.Tests-" & Diagnostics.Process.GetCurrentProcess().Id)

    Private ReadOnly SettingsFolder As String = IO.Path.Combine(RunFolder, "settings")

    ''' <summary>The path of the test's file or folder of that name in this test run's temp folder.</summary>
    Public Function TempPath(name As String) As String
        Return IO.Path.Combine(IO.Directory.CreateDirectory(RunFolder).FullName, name)
    End Function

    ''' <summary>The host with the plug-in started on a new drawing, or on the drawing file named.
    ''' Command-line output goes to host.Output (a StringWriter).</summary>
    Public Function StartPlugIn(Optional drawingFileName As String = Nothing) As CadHost.Host
        ' A host process starts without the plug-in: a start that its test left loaded (it failed
        ' before its StopPlugIn) is stopped first.
        If Running IsNot Nothing AndAlso OOC_UiMain.OOCMainUI IsNot Nothing Then StopPlugIn(Running)
        AnswerModal = Nothing
        ModalTexts.Clear()
        ' A timer ticks in the message loops of the thread that made it: one for this test's thread.
        If ModalWatch IsNot Nothing Then ModalWatch.Dispose()
        ModalWatch = New Timer With {.Interval = 100, .Enabled = True}
        ' The plug-in's settings of this test run are kept apart from the user's (Mono keeps them
        ' under XDG_DATA_HOME), so that each run starts from the settings' defaults.
        If Environment.GetEnvironmentVariable("XDG_DATA_HOME") <> SettingsFolder Then
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", SettingsFolder)
            ' the run's folder goes with the tests' application domain, which xunit unloads when the run ends
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If IO.Directory.Exists(RunFolder) Then IO.Directory.Delete(RunFolder, True)
            ' Mono's file dialogs open in the folder they were last left in (kept in its own config file);
            ' one that is gone since (an earlier run's checkout) makes them hang, so this run's start here.
            Dim mwfConfig = GetType(Form).Assembly.GetType("System.Windows.Forms.MWFConfig")
            If mwfConfig IsNot Nothing Then mwfConfig.GetMethod("SetValue", Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {"FileDialog", "LastFolder", Environment.CurrentDirectory})
        End If
        Dim host = CadHost.Host.Create(drawingFileName)
        Running = host
        host.Output = New IO.StringWriter()
        Dim asm = GetType(OOC_UiMain).Assembly
        host.RegisterPlugInCommands(asm)
        Dim msgID = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim errOccured = Function() TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgID)
        If TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcConnect() Then
            GetType(OOC_UiMain).GetField("pAcadProfileName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadProfileName)
            Dim appsPath = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(asm.Location)))
            Settings.TORTERIOAcadAppsPath = appsPath & IO.Path.DirectorySeparatorChar
            OOC_UiMain.OOCInitialize.InitializeValues_SupportPath(appsPath)
            If Not errOccured() Then OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
            If Not errOccured() Then OOC_UiMain.OOCInitialize.InitializeValues_UserInterface()
            Dim configError = False
            If Not errOccured() Then
                OOC_UiMain.OOCInitialize.InitializeValues_ConfigData(False)
                configError = errOccured()
            End If
            If Not errOccured() Then OOC_UiMain.OOCInitialize.InitializeValues_KernelConn()
            ' As Initialize leaves them for OOCLoad: its first call shows the messages, and after a
            ' configuration error it cuts the palette down to the settings tab.
            GetType(OOC_UiMain).GetField("firstLoadActive", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, True)
            GetType(OOC_UiMain).GetField("pConfigDataLoadError", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, configError)
            If Not errOccured() OrElse configError Then OOC_UiMain.OOCCommands.OOCLoad()
            If errOccured() Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(msgID, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        End If
        Return host
    End Function

    ''' <summary>Unloads the plug-in (its command OOCUnLoad; with no drawing left open for the command,
    ''' the unload that the host's Terminate runs) and ends the host.</summary>
    Public Sub StopPlugIn(host As CadHost.Host)
        Running = Nothing
        If Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument IsNot Nothing Then
            host.RunCommand("OOCUnLoad")
        Else
            OOC_UiMain.OOCInitialize.myFinalize()
        End If
        host.Quit()
    End Sub

    ''' <summary>The plug-in's settings (its My.Settings).</summary>
    Public ReadOnly Property Settings As Object
        Get
            Return GetType(OOC_UiMain).Assembly.GetType("TORTERIO.OOC.My.MySettings", True).GetProperty("Default").GetValue(Nothing)
        End Get
    End Property

    ''' <summary>A copy of the example configuration (with its blocks) in the folder's Config folder, for a
    ''' test's own configuration; its database file.</summary>
    Public Function ExampleConfigCopy(dir As String) As String
        Dim example = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(OOC_UiMain).Assembly.Location), "..", "..", "TORTERIOOoC", "Config")
        Dim config = IO.Path.Combine(dir, "Config", "OOCConfig.sqlite")
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "Config", "Blocks"))
        IO.File.Copy(IO.Path.Combine(example, "OOCConfig.sqlite"), config)
        For Each block In IO.Directory.GetFiles(IO.Path.Combine(example, "Blocks"))
            IO.File.Copy(block, IO.Path.Combine(dir, "Config", "Blocks", IO.Path.GetFileName(block)))
        Next
        Return config
    End Function

    ''' <summary>Clicks the button of the DevEnv tab (shown first: a click reaches only a visible button) while a command runs, so that the host reads the answers of its prompts.</summary>
    Public Function ClickDevEnv(host As CadHost.Host, name As String, ParamArray answers As String()) As String
        Dim devEnv = OOC_UiMain.OOCDevEnvUI
        CType(devEnv.Parent.Parent, TabControl).SelectedTab = CType(devEnv.Parent, TabPage)
        PaletteTestCommands.Button = CType(Controls(devEnv).Single(Function(c) c.Name = name), Button)
        host.RegisterPlugInCommands(GetType(PaletteTestCommands).Assembly)
        Return host.RunCommand("PALETTETESTCLICK", answers)
    End Function

    ''' <summary>Runs the statement on the database file, its values as the parameters @p0, @p1, ….</summary>
    Public Sub SqlExecute(dbFile As String, sql As String, ParamArray values As Object())
        Using conn = CType(Activator.CreateInstance(Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite", True), "Data Source=" & dbFile), Data.Common.DbConnection), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                Dim p = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = values(i)
                cmd.Parameters.Add(p)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Drags the object type's node from the palette's tree onto the drawing at dropPoint with the
    ''' action chosen in the palette, as a person does it; answers the queued drop's prompts.</summary>
    Public Function DropObjectType(host As CadHost.Host, objectID As Integer, action As String, dropPoint As String, ParamArray answers As String()) As String
        Controls(OOC_UiMain.OOCMainUI).OfType(Of ComboBox)().First(Function(c) c.Name = "CBO_ActionType").SelectedItem = action
        Dim tree = Controls(OOC_UiMain.OOCMainUI).OfType(Of TreeView)().First(Function(t) t.Name = "TREE_OOCObjectStructure")
        host.TypeAhead(dropPoint)
        GetType(TreeView).GetMethod("OnItemDrag", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tree, {New ItemDragEventArgs(MouseButtons.Left, OOC_UiMain.OOCConfigData.OOCObjectColl(objectID.ToString).Node)})
        Return host.RunCommand("", answers)
    End Function

    ''' <summary>Clicks the main tab's menu item of the OOCDocCommands Sub and runs the command it queues
    ''' with the answers; answers what the command line printed.</summary>
    Public Function RunMenuItem(host As CadHost.Host, subName As String, ParamArray answers As String()) As String
        Dim menu = Controls(OOC_UiMain.OOCMainUI).OfType(Of MenuStrip)().First()
        menu.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)()).First(Function(i) i.Name = "MNU_" & subName).PerformClick()
        Return host.RunCommand("", answers)
    End Function

    ''' <summary>Turns the layers of the display representations ("DR_…") off, so that picks find the GIS
    ''' objects and texts under them.</summary>
    Public Sub DisplayLayersOff()
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using lock = doc.LockDocument(), tr = doc.Database.TransactionManager.StartTransaction()
            For Each id As Teigha.DatabaseServices.ObjectId In CType(tr.GetObject(doc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTable)
                Dim layer = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTableRecord)
                If layer.Name.StartsWith("DR_") Then layer.IsOff = True
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>The kernel's objects of the theme (the active drawing's kernel).</summary>
    Public Function KernelObjects(themeID As Integer) As List(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
        Return OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel.Themes.Theme_GetByID(themeID).GeomObjects.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)().ToList()
    End Function

    ''' <summary>The value of the kernel object's attribute.</summary>
    Public Function Att(obj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase, name As String) As String
        Return CStr(CType(obj.Attributes("TORTERIOKey_" & name), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value)
    End Function

    Private Sub ModalWatch_Tick(sender As Object, e As EventArgs) Handles ModalWatch.Tick
        Dim modal = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
        If modal Is Nothing Then Return
        ModalTexts.Add(modal.Text & ": " & String.Join(" | ", Texts(modal)))
        If AnswerModal IsNot Nothing Then
            AnswerModal(modal)
        Else
            Dim firstButton = Controls(modal).OfType(Of Button)().OrderBy(Function(b) b.TabIndex).FirstOrDefault()
            If firstButton IsNot Nothing Then firstButton.PerformClick()
            If modal.Visible Then modal.Close()
        End If
    End Sub

    ''' <summary>The control and all controls inside it.</summary>
    Public Function Controls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    Private Function Texts(f As Form) As IEnumerable(Of String)
        ' Mono's message box draws its text itself and keeps it in a field
        Dim msgboxText = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If msgboxText IsNot Nothing Then Return {CStr(msgboxText.GetValue(f))}
        Return Controls(f).Where(Function(c) c.Text <> "" AndAlso (TypeOf c Is Label OrElse TypeOf c Is TextBox)).Select(Function(c) c.Text)
    End Function

End Module

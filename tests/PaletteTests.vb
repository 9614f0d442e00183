''' <summary>
''' The palette (OOC_UiMain's palette set with its tabs), its forms and the commands around it, run
''' as the host joins the plug-in (StartPlugIn).
''' </summary>
Public Class PaletteTests

    ''' <summary>The palette set of OOC_UiMain.</summary>
    Private Shared Function Palette() As Bricscad.Windows.PaletteSet
        ' Reads the private static field pOOCPalette through reflection on every call, so each use
        ' sees its current value. After OOCUnLoad that value is Nothing, which is why
        ' Assert.Null(Palette) can follow the unload.
        Return CType(GetType(OOC_UiMain).GetField("pOOCPalette", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Bricscad.Windows.PaletteSet)
    End Function

    ''' <summary>
    ''' One plug-in start covers the whole life cycle in order. The unload must come last: it
    ''' disposes the form and sets to Nothing the fields that the earlier steps read.
    ''' </summary>
    <Fact>
    Public Sub LoadShowsTheMainTab_CTogglesTheGisSelection_UnDockFloats_UnLoadClosesThePalette()
        ' Without a drawing file name, StartPlugIn opens a new drawing and ends by running
        ' OOCLoad, so the palette is already shown here.
        Dim host = StartPlugIn()
        ' OOCMainUI sits on a TabPage, and that page's parent is the TabControl; hence
        ' Parent.Parent.
        Dim tabs = CType(OOC_UiMain.OOCMainUI.Parent.Parent, TabControl)

        Assert.True(Palette.Visible)
        Assert.Equal(0, tabs.SelectedIndex)
        Assert.Equal("OOC-Hauptmenü", tabs.SelectedTab.Text)
        ' OOCLoad put the splitter of the main tab in the middle and handed the configuration to the spatial tab
        Dim split = PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of SplitContainer)().Single()
        ' Allows one pixel either way for integer rounding. For example, Height 400 and
        ' SplitterWidth 4 give (400 - 4) \ 2 = 198, so 197 to 199 pass.
        Assert.InRange(split.SplitterDistance, (split.Height - split.SplitterWidth) \ 2 - 1, (split.Height - split.SplitterWidth) \ 2 + 1)
        ' Assert.Same checks identity: the spatial tab's UCOracle must hold the very configuration
        ' object of OOC_UiMain, not an equal one.
        Assert.Same(OOC_UiMain.OOCConfigData, tabs.TabPages.Cast(Of TabPage)().Single(Function(t) t.Text = "OOC-Spatial").Controls.OfType(Of UCOracle)().Single().OOCConfigData)

        ' Running "C" twice, true then false, shows that the command flips SelectAsGIS rather than
        ' setting it.
        host.RunCommand("C")
        Assert.True(OOC_UiMain.OOCMainUI.SelectAsGIS)
        host.RunCommand("C")
        Assert.False(OOC_UiMain.OOCMainUI.SelectAsGIS)

        Palette.Dock = CType(&H1000, Bricscad.Windows.DockSides) ' docked on the left (the host's DockSides.Left)
        host.RunCommand("OOCUnDock")
        ' After OOCUnDock the palette has no dock side, that is, it floats.
        Assert.Equal(Bricscad.Windows.DockSides.None, Palette.Dock)

        ' The form is taken before the unload, because afterwards OOCMainUI is Nothing and
        ' FindForm could no longer be reached.
        Dim form = OOC_UiMain.OOCMainUI.FindForm()
        host.RunCommand("OOCUnLoad")
        Assert.Null(Palette)
        Assert.True(form.IsDisposed)
        Assert.Null(OOC_UiMain.OOCMainUI)
        Assert.Null(OOC_UiMain.KernelConnApp)
        ' StopPlugIn still has a drawing open, so it runs OOCUnLoad once more before quitting the
        ' host.
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub LoadWhenTheConfigurationDatabaseIsGone_ShowsTheProgramSettingsTab()
        Dim host = StartPlugIn()
        ' Same navigation as above: from the main control up to the TabControl that holds all
        ' tabs.
        Dim tabs = CType(OOC_UiMain.OOCMainUI.Parent.Parent, TabControl)
        ' The path of the configuration database is read from the settings tab's text box, so the
        ' test moves exactly the file the plug-in loaded.
        Dim file = PlugInStart.Controls(tabs).OfType(Of TextBox)().Single(Function(t) t.Name = "TXT_ConfigDatabaseName").Text
        ' The file is renamed rather than deleted, so that the Finally block can put it back.
        ' Without that, every later test would start without a configuration.
        IO.File.Move(file, file & ".weg")
        Try
            ' OOCLoad is run again, now with the database file missing.
            host.RunCommand("OOCLoad")
            Assert.Equal("OOC-ProgEinstellungen", tabs.SelectedTab.Text)
        Finally
            ' Restored even when an assertion fails, because the file is shared by the whole test
            ' run.
            IO.File.Move(file & ".weg", file)
            StopPlugIn(host)
        End Try
    End Sub

    ''' <summary>Attributes as a GIS object holds them: TORTERIOAttribute keyed by "TORTERIOKey_" and the name.</summary>
    Private Shared Function Atts(ParamArray nameValues As String()) As Microsoft.VisualBasic.Collection
        ' A VB Collection keyed by att.Key mirrors how a GIS object holds its attributes. A
        ' repeated name would make Add throw, since Collection keys must be unique.
        Dim coll As New Microsoft.VisualBasic.Collection
        ' The values are read in pairs of name and value. ("OOCObjectID", "201", "Durchmesser",
        ' "90") gives two attributes, with i = 0 and i = 2.
        For i = 0 To nameValues.Length - 1 Step 2
            Dim att As New TORTERIO.OOC.OOCKernel.TORTERIOAttribute(nameValues(i), nameValues(i + 1))
            coll.Add(att, att.Key)
        Next
        Return coll
    End Function

    <Fact>
    Public Sub AttributeFilter_ComparesNumbersAsNumbers_WieWithWildcards_AndTheObjectType()
        Dim host = StartPlugIn()
        ' Set before ShowDialog, because ShowDialog blocks. The ModalWatch timer of PlugInStart
        ' then calls this action from the dialog's message loop.
        AnswerModal = Sub(f)
                          Dim grid = PlugInStart.Controls(f).OfType(Of DataGridView)().Single()
                          For Each row As DataGridViewRow In grid.Rows
                              ' Column 0 holds the attribute name, column 1 the operator and
                              ' column 2 the value. The filter becomes Durchmesser < 150 and
                              ' Material wie p*.
                              If CStr(row.Cells(0).Value) = "Durchmesser" Then row.Cells(1).Value = "<" : row.Cells(2).Value = "150"
                              If CStr(row.Cells(0).Value) = "Material" Then row.Cells(1).Value = "wie" : row.Cells(2).Value = "p*"
                          Next
                          ' The OK click closes the dialog, which lets ShowDialog return, and sets
                          ' ButtonPressed_OK.
                          PlugInStart.Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                      End Sub
        ' The filter is bound to object type 201 of the loaded configuration, which the
        ' object-type check below relies on.
        Dim filter As New F_OOCAttributesFilter With {.OOCObject = CType(OOC_UiMain.OOCConfigData.OOCObjectColl("201"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)}
        filter.ShowDialog()

        Assert.True(filter.ButtonPressed_OK)
        ' This case proves the numeric comparison. As strings "90" < "150" would be false, because
        ' "9" sorts after "1". "PE" matches "p*" although the case differs.
        Assert.True(filter.compareAsFilter(Atts("OOCObjectID", "201", "Durchmesser", "90", "Material", "PE")))
        ' 200 is not below 150.
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "201", "Durchmesser", "200", "Material", "PE")))
        ' "Stahl" does not match "p*".
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "201", "Durchmesser", "90", "Material", "Stahl")))
        ' An object without Durchmesser fails the filter rather than being let through.
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "201", "Material", "PE")))
        ' The same values under object ID 202 fail, so the filter also checks the object type.
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "202", "Durchmesser", "90", "Material", "PE")))
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        filter.Dispose()
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' A drawing of two squares (0,0)-(10,10) and (20,0)-(30,10), a small one (3,3)-(4,4), a line (0,20)-(30,20) and the texts
    ''' "A1" at (5,5) and "B2" at (25,5) on layer TXT, as a DXF file.
    ''' </summary>
    Private Shared Function DrawingFile() As String
        ' Collects DXF group-code and value pairs as alternating lines.
        Dim ents As New List(Of String)
        Dim poly = Sub(closed As Boolean, pts As Double())
                       ' Group 8 is the layer ("0"), group 90 the vertex count and group 70 the
                       ' closed flag. Eight coordinates give 8 \ 2 = 4 vertices.
                       ents.AddRange({"0", "LWPOLYLINE", "8", "0", "90", (pts.Length \ 2).ToString(), "70", If(closed, "1", "0")})
                       For i = 0 To pts.Length - 1 Step 2
                           ' InvariantCulture keeps "." as the decimal sign, which DXF needs under
                           ' a German culture.
                           ents.AddRange({"10", pts(i).ToString(Globalization.CultureInfo.InvariantCulture), "20", pts(i + 1).ToString(Globalization.CultureInfo.InvariantCulture)})
                       Next
                   End Sub
        poly(True, {0, 0, 10, 0, 10, 10, 0, 10})
        ' The small square lies inside the first one. The island and boundary steps of the menu
        ' test rely on this.
        poly(True, {3, 3, 4, 3, 4, 4, 3, 4})
        poly(True, {20, 0, 30, 0, 30, 10, 20, 10})
        ' Open, so it is a line from (0,20) to (30,20) rather than an area.
        poly(False, {0, 20, 30, 20})
        ' Groups 10, 20 and 30 give the insertion point, 40 the height 1 and 1 the text string.
        ents.AddRange({"0", "TEXT", "8", "TXT", "10", "5", "20", "5", "30", "0", "40", "1", "1", "A1"})
        ents.AddRange({"0", "TEXT", "8", "TXT", "10", "25", "20", "5", "30", "0", "40", "1", "1", "B2"})
        ' The name is fixed, so each call writes over the same file in this run's temp folder.
        Dim fileName = TempPath("PaletteTests.dxf")
        ' Only an ENTITIES section between the SECTION and ENDSEC markers is written. The file
        ' carries no header or tables.
        IO.File.WriteAllLines(fileName, {"0", "SECTION", "2", "ENTITIES"}.Concat(ents).Concat({"0", "ENDSEC", "0", "EOF"}))
        Return fileName
    End Function

    ''' <summary>Assigns the object type (ID) to the drawing entities picked, as a drop from the tree does.</summary>
    Private Shared Sub Assign(host As CadHost.Host, objectID As String, ParamArray picks As String())
        ' OOCDropTarget takes its object type from this shared field, so it must be set before the
        ' command is queued.
        OOCDocCommands.OOCLastDropped_OOCObject = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(objectID), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        ' This only queues the command; the RunCommand below runs it.
        OOCDocCommands.OOCCommandStartFromInternal("OOCDropTarget")
        ' The empty command name runs the queued command, and the picks answer its selection
        ' prompts in order. The trailing "" is the Enter that ends the selection.
        host.RunCommand("", picks.Concat({""}).ToArray())
    End Sub

    ''' <summary>The GIS geometry (XData of the application "ISHXOOC_GISGeom") through the point, else the first entity there.</summary>
    Private Shared Function EntityAt(x As Double, y As Double) As Teigha.DatabaseServices.ObjectId
        Dim ed = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        ' A crossing window of 0.02 by 0.02 around the point catches every entity passing through
        ' it.
        Dim ids = ed.SelectCrossingWindow(New Teigha.Geometry.Point3d(x - 0.01, y - 0.01, 0), New Teigha.Geometry.Point3d(x + 0.01, y + 0.01, 0)).Value.GetObjectIds()
        ' Several entities can lie on one point, because an assignment adds a GIS copy of the
        ' drawn outline. The one whose XData names the GIS geometry application is preferred.
        Dim gis = ids.Where(Function(id) XDataText(id).Contains("ISHXOOC_GISGeom")).ToArray()
        Return If(gis.Length > 0, gis(0), ids(0))
    End Function

    ''' <summary>The XData of the entity as text.</summary>
    Private Shared Function XDataText(id As Teigha.DatabaseServices.ObjectId) As String
        ' The transaction only reads and is never committed, so disposing it changes nothing.
        Using tr = id.Database.TransactionManager.StartTransaction()
            Dim xdata = tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead).XData
            If xdata Is Nothing Then Return ""
            ' Joins all XData values with "|" into one string, which callers search with Contains.
            ' An entity without XData gives "".
            Return String.Join("|", xdata.AsArray().Select(Function(v) CStr(v.Value)))
        End Using
    End Function

    ''' <summary>The value of the attribute of the kernel object of the theme whose entity has the handle of id.</summary>
    Private Shared Function KernelAttribute(themeID As Integer, id As Teigha.DatabaseServices.ObjectId, name As String) As String
        Dim theme = OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel.Themes.Theme_GetByID(themeID)
        For Each geom As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase In theme.GeomObjects
            ' The kernel object is matched by comparing its ExternalID with the entity's handle
            ' value. Its attribute is read under the "TORTERIOKey_" prefix, and Nothing is
            ' returned if no object of the theme matches.
            If geom.ExternalID = id.Handle.Value Then Return CStr(CType(geom.Attributes("TORTERIOKey_" & name), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub PickingAGisObjectShowsItsAttributes_AnEditedValueReachesTheXDataAndTheKernel()
        ' The drawing of DrawingFile is opened in place of a new one.
        Dim host = StartPlugIn(DrawingFile())
        ' (0,5) lies on the left edge of the first square, and only that square passes through it.
        Assign(host, "301", "0,5")
        ' The point given at the prompt picks the entity there. It becomes the selection whose
        ' attributes the palette's property grid shows.
        host.RunCommand("0,5")

        Dim wiese = EntityAt(0, 5)
        Dim grid = PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of PropertyGrid)().Single()
        ' The properties are read through TypeDescriptor, the way the grid reads them, so their
        ' read-only flags and values are exactly what the grid offers.
        Dim props = System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)
        Dim wieseNode = CType(OOC_UiMain.OOCConfigData.OOCObjectColl("301"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject).Node
        ' The picked object's type is marked in red in the tree and becomes its selected node.
        Assert.Equal(Drawing.Color.Red, wieseNode.ForeColor)
        Assert.Same(wieseNode, wieseNode.TreeView.SelectedNode)
        Assert.True(props("OOCObjectID").IsReadOnly)
        Assert.Equal("301", props("OOCObjectID").GetValue(grid.SelectedObject))

        ' Setting the value through its descriptor is an edit in the grid. The assertions then
        ' follow it into the XData and into the kernel.
        props("Bezeichnung").SetValue(grid.SelectedObject, "Festwiese")

        Assert.Contains("Festwiese", XDataText(wiese))
        ' Object type 301 belongs to theme 300, as the 300,Flächennutzung,301,Wiese row of the
        ' point listing also shows.
        Assert.Equal("Festwiese", KernelAttribute(300, wiese, "Bezeichnung"))
        StopPlugIn(host)
    End Sub

    ''' <summary>The entities of model space.</summary>
    Private Shared Function ModelSpaceIds() As List(Of Teigha.DatabaseServices.ObjectId)
        Dim db = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            ' ToList collects the IDs while the transaction is still open.
            Return CType(tr.GetObject(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(db), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord).Cast(Of Teigha.DatabaseServices.ObjectId)().ToList()
        End Using
    End Function

    ''' <summary>Opens the entity for reading (erased ones too).</summary>
    Private Shared Function Ent(id As Teigha.DatabaseServices.ObjectId) As Teigha.DatabaseServices.Entity
        Using tr = id.Database.TransactionManager.StartTransaction()
            ' The third argument, True, also opens erased entities, so callers can inspect
            ' entities that a command has already erased.
            Return CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead, True), Teigha.DatabaseServices.Entity)
        End Using
    End Function

    ''' <summary>Clicks the menu item of the main tab (after selecting the tree node of path, when given)
    ''' and runs the queued OOCCommand with the answers; answers what the command line printed.</summary>
    Private Shared Function Click(host As CadHost.Host, item As String, treePath As String, ParamArray answers As String()) As String
        Dim tree = PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of TreeView)().Single()
        If treePath IsNot Nothing Then
            Dim node As TreeNode = Nothing
            ' Walks the path one level per part, separated by backslashes. Single throws if a
            ' level has no node of that text, or more than one.
            For Each part In treePath.Split("\"c)
                node = If(node Is Nothing, tree.Nodes, node.Nodes).Cast(Of TreeNode)().Single(Function(n) n.Text = part)
            Next
            ' Commands that act on the theme or object type chosen in the tree read this selected
            ' node.
            tree.SelectedNode = node
        End If
        ' Every click is recorded, so the menu test can check that each menu item was clicked.
        Clicked.Add(item)
        Dim strip = PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of MenuStrip)().Single()
        ' Only the first level of each menu's drop-down is searched. The item is found by its name
        ' "MNU_" followed by the Sub's name.
        strip.Items.Cast(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of ToolStripItem)()).Single(Function(i) i.Name = "MNU_" & item).PerformClick()
        ' an Enter at the end of the answers needs a line after it
        Return host.RunCommand("", If(answers.Length > 0 AndAlso answers.Last() = "", answers.Concat({""}).ToArray(), answers))
    End Function

    ''' <summary>
    ''' Shared by all tests of the class, and cleared at the start of the test that checks it.
    ''' </summary>
    Private Shared ReadOnly Clicked As New List(Of String)

    <Fact>
    Public Sub EachMenuItemQueuesItsSub_TheQueuedCommandRunsIt()
        ' Earlier tests may have used Click and filled the shared list.
        Clicked.Clear()
        Dim drawing = DrawingFile()
        Dim host = StartPlugIn(drawing)
        ' The plug-in's settings persist for the whole run, so the old value is restored in the
        ' Finally block.
        Dim storedTempLayer As String = Settings.TempLayer_Name
        Settings.TempLayer_Name = "OOC_TEMP"
        Try
            ' Taken before the assignments, when only the drawn outlines lie at (0,5) and on the
            ' line at (15,20).
            Dim originals = {EntityAt(0, 5), EntityAt(15, 20)}
            Assign(host, "301", "0,5")
            Assign(host, "201", "15,20")
            ' the drawn outlines that the assignment copied, out of the way of the picks
            Using tr = originals(0).Database.TransactionManager.StartTransaction()
                For Each id In originals
                    ' The originals are erased so that later picks and EntityAt find only the GIS
                    ' copies.
                    tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite).Erase()
                Next
                tr.Commit()
            End Using
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ' After the erase, these find the GIS copies.
            Dim wiese = EntityAt(0, 5)
            Dim leitung = EntityAt(15, 20)
            ' (30,5) is on the right edge of the second square, which is never assigned and serves
            ' as plain geometry.
            Dim square2 = EntityAt(30, 5)
            Dim tempLayer As String = Settings.TempLayer_Name
            ' Both lambdas query model space again on each call. That lets a count or a diff be
            ' taken after each command.
            Dim onTempLayer = Function() ModelSpaceIds().Where(Function(id) Ent(id).Layer = tempLayer).ToList()
            ' Lists the entities that did not exist in the earlier snapshot, that is, what the
            ' command in between created.
            Dim added = Function(earlier As List(Of Teigha.DatabaseServices.ObjectId)) ModelSpaceIds().Except(earlier).ToList()

            ' the objects at a point, listed; a double-click on a row selects its entity
            Dim rows As String = ""
            AnswerModal = Sub(f)
                              Dim grid = PlugInStart.Controls(f).OfType(Of DataGridView)().Single()
                              ' Each row of the grid's DataTable becomes comma-joined fields, and
                              ' the rows are joined with ";", so a whole row can be searched for.
                              rows = String.Join(";", CType(grid.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(",", r.ItemArray)))
                              ' OnCellDoubleClick is protected, so it is invoked through
                              ' reflection. This raises the grid's double-click event for the
                              ' first row.
                              grid.GetType().GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New DataGridViewCellEventArgs(0, 0)})
                              ' Closing the form lets the waiting command go on.
                              f.Close()
                          End Sub
            Click(host, "OOCGeomSelAtPoint", Nothing, "5,5")
            ' A row holds the theme ID and name, the object ID and name, and the entity handle in
            ' hex.
            Assert.Contains("300,Flächennutzung,301,Wiese," & Hex(wiese.Handle.Value), rows)
            ' The double-click left exactly the Wiese entity selected.
            Assert.Equal({wiese}, doc.Editor.SelectImplied().Value.GetObjectIds())
            Click(host, "OOCGeomInfoAtPoint", Nothing, "5,5")
            Assert.Contains("Wiese", rows)
            ' The default answer is restored, and the selection is cleared, so the following
            ' commands do not act on Wiese.
            AnswerModal = Nothing
            doc.Editor.SetImpliedSelection(New Teigha.DatabaseServices.ObjectId() {})

            ' helper geometry on the helper layer
            Click(host, "OOCTempLayerSet", Nothing)
            Assert.Equal(tempLayer, TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(doc).ActiveLayer.Name)
            ' "30,5" picks the second square, and "" ends the selection.
            Click(host, "OOCTempLayerMoveObjectsTo", Nothing, "30,5", "")
            Assert.Equal(tempLayer, Ent(square2).Layer)
            Click(host, "OOCTempGeomBufferCreate", Nothing, "30,5", "1")
            ' Counts everything on the helper layer after the buffer of distance 1, including the
            ' square moved there before.
            Assert.Equal(3, onTempLayer().Count)
            Dim before = ModelSpaceIds()
            ' The snapshot is taken just before, so exactly one new entity is expected.
            Click(host, "OOCTempGeomCenterLine", Nothing, "20,5", "20,5")
            Assert.Equal(tempLayer, Ent(added(before).Single()).Layer)
            ' The active layer is set back to "0", so the next check shows that GPoly itself
            ' switches to the helper layer.
            TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(doc).ActiveLayer = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(doc).Layers.Item("0")
            before = ModelSpaceIds()
            Click(host, "OOCTempGeomGPoly", Nothing, "5,5", "")
            Assert.Equal(tempLayer, TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(doc).ActiveLayer.Name)
            ' the outline around the point without the island in it (island detection off)
            Dim boundary = CType(Ent(added(before).Single()), Teigha.DatabaseServices.Polyline)
            Assert.Equal(tempLayer, boundary.Layer)
            ' 10 × 10 = 100 is the full first square. Had the inner 1 × 1 island been cut out, the
            ' area would be 99.
            Assert.Equal(100.0, boundary.Area, 6)
            Assert.Contains("(noch) nicht unterstützt", Click(host, "OOCTempGeomClosedPoly", Nothing))
            before = ModelSpaceIds()
            ' The polyline follows the line from (0,20) to (15,20), and ESC ends it. Its end point
            ' shows where it stopped.
            Click(host, "OOCTempGeomFollowLine", Nothing, "0,20", "15,20", "ESC")
            Assert.Equal(New Teigha.Geometry.Point3d(15, 20, 0), CType(Ent(added(before).Single()), Teigha.DatabaseServices.Polyline).EndPoint)
            Assert.DoesNotContain("Fehler", Click(host, "OOCTempLayerObjectsHighlight", Nothing))
            Click(host, "OOCTempLayerObjectsErase", Nothing)
            ' The erase takes everything on the helper layer, including the second square. Its old
            ' ObjectId now reports IsErased.
            Assert.Empty(onTempLayer())
            Assert.True(square2.IsErased)

            ' editing GIS objects
            Assert.Contains("1 Annotation(s) an Kernel übergeben", Click(host, "OOCAnnotation_Create", Nothing, "5,5", "ESC"))
            ' The line was drawn from (0,20), so after the reverse it starts at (30,20).
            Click(host, "OOCGeomPedit_PlineReverse", Nothing, "25,20")
            Assert.Equal(New Teigha.Geometry.Point3d(30, 20, 0), CType(Ent(leitung), Teigha.DatabaseServices.Polyline).StartPoint)
            ' A snapshot of all XData. The assertion only needs the annotation move to change some
            ' of it.
            Dim xdataBefore = String.Join(";", ModelSpaceIds().Select(Function(id) XDataText(id)))
            Click(host, "AttMove", Nothing, "5,5", "6,6")
            Assert.NotEqual(xdataBefore, String.Join(";", ModelSpaceIds().Select(Function(id) XDataText(id))))
            ' Turns the display layers off so that the next picks reach the GIS geometry under
            ' them.
            DisplayLayersOff()
            ' The line is picked at (25,20), then the new vertex is placed between (12,20) and
            ' (12,21). Its two vertices become 3.
            Click(host, "OOCGeomPedit_VertexAdd", Nothing, "25,20", "12,20", "12,21")
            Assert.Equal(3, CType(Ent(leitung), Teigha.DatabaseServices.Polyline).NumberOfVertices)
            Dim lines = OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel.Themes.Theme_GetByID(200).GeomObjects
            ' The line is broken between (20,20) and (22,20), which should leave two line objects
            ' in theme 200.
            Click(host, "OOCGeomPedit_PlineBreak", Nothing, "25,20", "20,20", "22,20")
            Assert.Equal(2, lines.Count)
            Dim areas = OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel.Themes.Theme_GetByID(300).GeomObjects
            ' (3,3.5) lies on the small square inside the Wiese area, which makes it the island.
            ' Theme 300 then holds two areas.
            Click(host, "OOCGisIsland", Nothing, "5,5", "3,3.5")
            Assert.Equal(2, areas.Count)
            Assert.Contains("Objekte regeneriert", Click(host, "OOCGisEntwidmen", Nothing, "5,5"))

            ' on the theme or object type selected in the tree
            Assert.DoesNotContain("Fehler", Click(host, "OOCGeom_Highlight", "Flächennutzung\Wiese"))
            Assert.Equal(301, OOCDocCommands.OOCGeom_Highlight_OOCObjectID)
            Click(host, "OOCGeom_Grip", "Flächennutzung\Wiese")
            ' The grip command opens the attribute filter. The default answer closes it with its
            ' first button, and the Wiese stays selected.
            Assert.Contains(ModalTexts, Function(t) t.StartsWith("OOC-Attributfilter"))
            Assert.Contains(EntityAt(0, 5), doc.Editor.SelectImplied().Value.GetObjectIds())
            Assert.DoesNotContain("Fehler", Click(host, "OOCGeom_Dissolve", "Flächennutzung"))
            Assert.Equal(300, OOCDocCommands.OOCGeom_Dissolve_ThemeID)
            Assert.DoesNotContain("Fehler", Click(host, "OOCFindIslands", "Flächennutzung"))
            ' The FindIslands command run on theme 300 leaves OOCGeom_FindIslands_ThemeID at -1.
            Assert.Equal(-1, OOCDocCommands.OOCGeom_FindIslands_ThemeID)
            ' The two empty answers are Enters; Click appends the line that a final Enter needs.
            Click(host, "OOCAreaReport_Update", Nothing, "", "")

            ' exchange
            Dim exported = IO.Path.ChangeExtension(drawing, Nothing) & "_" & Hex(EntityAt(0, 5).Handle.Value) & ".dwg"
            IO.File.Delete(exported)
            Click(host, "OOCExchange_DwgExport", Nothing, "0,5", "", "")
            Assert.True(IO.File.Exists(exported))
            Assert.Contains("(noch) nicht implementiert", Click(host, "OOCExchange_ShapeExport", Nothing))
            Click(host, "OOCExchange_ShapeExportToISHSHP", Nothing)
            Assert.Contains(ModalTexts, Function(t) t.StartsWith("OOC-Austausch SHP"))
            Assert.Contains("Fehler bei ShapeExport", Click(host, "OOCExchange_ShapeExportToFDO", Nothing))
            Click(host, "OOCExchange_ShapeImportFromISHSHP", Nothing)
            Assert.Contains(ModalTexts, Function(t) t.StartsWith("OOC-Import SHP"))
            Assert.Contains("FDO in basierend auf BricsCAD (noch) nicht aktiviert", Click(host, "OOCExchange_ShapeImportFromFDO", Nothing))
            ' The same one-level search as Click, over all menus.
            Dim items = PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of MenuStrip)().Single().Items.Cast(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of ToolStripItem)())
            ' DrawOrderRegen: DisplayTests starts it through its menu item
            Assert.Equal(items.Select(Function(i) i.Name.Substring(4)).Where(Function(n) n <> "DrawOrderRegen").OrderBy(Function(n) n), Clicked.OrderBy(Function(n) n))
        Finally
            Settings.TempLayer_Name = storedTempLayer
            StopPlugIn(host)
        End Try
    End Sub

    <Fact>
    Public Sub AttFromText_TakesTheTextsIntoTheAreasUnderThem_AttFromFile_TheFileLinesByTheirID()
        Dim host = StartPlugIn(DrawingFile())
        ' Both squares become Wiese areas, one for each text.
        Assign(host, "301", "0,5")
        Assign(host, "301", "20,5")
        Dim wiese1 = EntityAt(0, 5)
        Dim wiese2 = EntityAt(20, 5)

        DisplayLayersOff()
        ' The pick at (5,5) starts the command, then theme 300 and the attribute Bezeichnung are
        ' given. Each text lands in the area that contains it.
        Dim printed = host.RunCommand("OOCAttFromText", "5,5", "300", "Bezeichnung")
        Assert.Equal("A1", KernelAttribute(300, wiese1, "Bezeichnung"))
        Assert.Equal("B2", KernelAttribute(300, wiese2, "Bezeichnung"))

        Dim file = TempPath("PaletteTests.csv")
        ' B2's line has no value: its area keeps its Flaeche
        IO.File.WriteAllText(file, "Bezeichnung;Flaeche" & vbCrLf & "A1;123" & vbCrLf & "B2" & vbCrLf & "C3;7" & vbCrLf)
        Dim flaecheBefore = KernelAttribute(300, wiese2, "Flaeche")
        ' the file dialog (Mono's): the file name typed, then Open
        AnswerModal = Sub(f)
                          ' In Mono's dialog the second combo box holds the file name.
                          PlugInStart.Controls(f).OfType(Of ComboBox)().ElementAt(1).Text = file
                          PlugInStart.Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "Open").PerformClick()
                      End Sub
        ' The file's lines are matched to areas through their Bezeichnung. A1's line therefore
        ' gives wiese1 a Flaeche of 123.
        printed = host.RunCommand("OOCAttFromFile", "300", "-1")

        Assert.Equal("123", KernelAttribute(300, wiese1, "Flaeche"))
        Assert.Equal(flaecheBefore, KernelAttribute(300, wiese2, "Flaeche"))
        Assert.DoesNotContain("Fehler", printed)
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub DevEnvTab_EachButtonDoesItsJob()
        ' The DXF content is copied under a .dwg name, and that copy is the drawing opened.
        Dim drawing = IO.Path.ChangeExtension(DrawingFile(), ".dwg")
        IO.File.Copy(IO.Path.ChangeExtension(drawing, ".dxf"), drawing, True)
        Dim host = StartPlugIn(drawing)
        Assign(host, "301", "0,5")
        Dim wiese = EntityAt(0, 5)
        DisplayLayersOff()
        ' Bezeichnung is filled from the texts, so the Wiese gets A1.
        host.RunCommand("OOCAttFromText", "5,5", "300", "Bezeichnung")
        Dim kernel = OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel
        Dim devEnv = OOC_UiMain.OOCDevEnvUI
        ' the tab shown (a click reaches only a visible button)
        CType(devEnv.Parent.Parent, TabControl).SelectedTab = CType(devEnv.Parent, TabPage)
        ' Finds any control of the DevEnv tab by its name, at any depth.
        Dim control = Function(name As String) PlugInStart.Controls(devEnv).Single(Function(c) c.Name = name)

        ' The check box is toggled both ways, so the flag is shown to follow it rather than merely
        ' being set.
        CType(control("CHK_Kernel_DebugDrawEnable"), CheckBox).Checked = True
        Assert.True(kernel.DebugDrawEnable)
        CType(control("CHK_Kernel_DebugDrawEnable"), CheckBox).Checked = False
        Assert.False(kernel.DebugDrawEnable)

        ' The shape export is expected under the drawing's path without extension plus
        ' "_Flaechen.SHP". It is deleted first.
        Dim shp = IO.Path.ChangeExtension(drawing, Nothing) & "_Flaechen.SHP"
        IO.File.Delete(shp)
        CType(control("CMD_ExportPrim"), Button).PerformClick()
        Assert.True(IO.File.Exists(shp))

        ' the label of the area erased, so that the window finds it missing
        Dim label = ModelSpaceIds().Single(Function(id) XDataText(id).Contains("ISHXOOC_GISAnno"))
        Dim labelAt = CType(Ent(label), Teigha.DatabaseServices.BlockReference).Position
        ' The label's position is given as a point at the prompt, which picks it for the ERASE
        ' that follows.
        host.RunCommand(labelAt.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & labelAt.Y.ToString(Globalization.CultureInfo.InvariantCulture))
        host.RunCommand("ERASE")
        ' The window from (-1,-1) to (40,40) covers the whole drawing, which reaches no further
        ' than (30,20). The two Enters finish the prompts.
        Assert.Contains("1 Annotations erzeugt", ClickDevEnv(host, "CMD_CreateAnnoWin", "-1,-1", "40,40", "", ""))

        ' copying between themes needs two area themes; the example has one, whose areas are the base
        CType(control("CMD_CopyAttBetweenThemes"), Button).PerformClick()
        ' Base theme 300 with Bezeichnung, target theme 300 with Flaeche.
        Assert.Contains("Keine OOC-Objekte in Zielthema gefunden", host.RunCommand("", "300", "Bezeichnung", "300", "Flaeche"))

        Assert.DoesNotContain("Fehler", ClickDevEnv(host, "CMD_BlockVisibility"))
        ' the multi-storey and legend buttons look for their customer's layers and attributes
        Assert.Contains("keine Mehrgeschoßwidmungen gefunden", ClickDevEnv(host, "CMD_MehrgeschossigObjectsToZ"))
        Assert.Contains("keine Mehrgeschoßwidmungen gefunden", ClickDevEnv(host, "CMD_MehrgeschossigLayoutsCreate"))
        ' The two Enters select nothing, so the command reports that no objects were chosen.
        Assert.Contains("Keine OoC-GIS-Objekte gewählt", ClickDevEnv(host, "CMD_CreateLegendTextBesideAnnotation", "", ""))
        Assert.Contains("Keine OoC-GIS-Objekte gewählt", ClickDevEnv(host, "CMD_CreateIndexList", "", ""))
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' Starts the plug-in with a configuration of its own: the example's and the area themes 400 Nutzung
    ''' (KGNummer; its objects 401 Entwidmet, the theme's default, and 402 Wohnen) and 500 Flwi (KGNummer,
    ''' NutzungsUeberschreibung 'alt'; its object 501 Bauland). Its drawing (name.dxf): the Nutzung areas
    ''' Wohnen (0,0)-(10,10) with KGNummer 1001 and Entwidmet (10,0)-(20,10) with 1003, the Bauland areas
    ''' (1,1)-(9,9), (11,1)-(19,9) and (40,0)-(50,10).
    ''' </summary>
    Private Shared Function StartWithNutzungAndFlwi(name As String) As CadHost.Host
        ' Deleted first, so a folder left from an earlier run of the same name does not get in the
        ' way.
        Dim dir = TempPath(name)
        If IO.Directory.Exists(dir) Then IO.Directory.Delete(dir, True)
        Dim config = ExampleConfigCopy(dir)
        ' Theme 400's default object is 401, while 500 has 0. The ZalsaVex copy relies on that
        ' default.
        SqlExecute(config, "INSERT INTO OOCTheme (ID, Name, DefThemeTypeVID, OOCLayerName, DefaultObjectVID) VALUES (400, @p0, 3, @p1, 401), (500, @p2, 3, @p3, 0)", "Nutzung", "OOC_NUTZUNG", "Flwi", "OOC_FLWI")
        SqlExecute(config, "INSERT INTO OOCObject (ID, ThemeVID, Name) VALUES (401, 400, @p0), (402, 400, @p1), (501, 500, @p2)", "Entwidmet", "Wohnen", "Bauland")
        ' @p0 is used in two rows, so both themes get an attribute named KGNummer.
        SqlExecute(config, "INSERT INTO OOCAttribute (ID, ThemeVID, Name, ValDefault) VALUES (800000020, 400, @p0, ''), (800000021, 500, @p0, ''), (800000022, 500, @p1, @p2)", "KGNummer", "NutzungsUeberschreibung", "alt")
        Dim ents As New List(Of String)
        ' Read as x, y, size triples: (0,0)-(10,10), (10,0)-(20,10), (1,1)-(9,9), (11,1)-(19,9)
        ' and (40,0)-(50,10).
        Dim squares = {0, 0, 10, 10, 0, 10, 1, 1, 8, 11, 1, 8, 40, 0, 10} ' x, y, size
        For i = 0 To squares.Length - 1 Step 3
            Dim x = squares(i), y = squares(i + 1), d = squares(i + 2)
            ents.AddRange({"0", "LWPOLYLINE", "8", "0", "90", "4", "70", "1", "10", CStr(x), "20", CStr(y), "10", CStr(x + d), "20", CStr(y), "10", CStr(x + d), "20", CStr(y + d), "10", CStr(x), "20", CStr(y + d)})
        Next
        ' 1001 at (5,5) lies in the first square and 1003 at (15,5) in the second.
        ents.AddRange({"0", "TEXT", "8", "TXT", "10", "5", "20", "5", "30", "0", "40", "1", "1", "1001"})
        ents.AddRange({"0", "TEXT", "8", "TXT", "10", "15", "20", "5", "30", "0", "40", "1", "1", "1003"})
        Dim drawing = IO.Path.Combine(dir, name & ".dxf")
        IO.File.WriteAllLines(drawing, {"0", "SECTION", "2", "ENTITIES"}.Concat(ents).Concat({"0", "ENDSEC", "0", "EOF"}))
        Dim exampleConfig As String = Settings.OOCConfigDatabaseName
        ' The plug-in reads the database name while it starts. Restoring the setting afterwards
        ' leaves this host on the test's own configuration, and later starts on the example.
        Settings.OOCConfigDatabaseName = config
        Try
            Dim host = StartPlugIn(drawing)
            ' Picks avoid x = 10, where the two base squares meet. (0,5) finds Wohnen and (20,5)
            ' finds Entwidmet.
            Assign(host, "402", "0,5")
            Assign(host, "401", "20,5")
            ' (1,5), (11,5) and (40,5) are on the left edges of the three Bauland squares.
            Assign(host, "501", "1,5", "11,5", "40,5")
            ' Fills KGNummer of theme 400 from the texts, so Wohnen gets 1001 and Entwidmet gets
            ' 1003.
            host.RunCommand("OOCAttFromText", "5,5", "400", "KGNummer")
            ' The host is returned from inside Try, and the Finally block still runs before the
            ' caller gets it.
            Return host
        Finally
            Settings.OOCConfigDatabaseName = exampleConfig
        End Try
    End Function

    ''' <summary>Clicks the DevEnv tab's button that queues its job (shown first: a click reaches only a
    ''' visible button), then runs the queued command with the answers.</summary>
    Private Shared Sub QueueFromDevEnv(host As CadHost.Host, name As String, ParamArray answers As String())
        Dim devEnv = OOC_UiMain.OOCDevEnvUI
        CType(devEnv.Parent.Parent, TabControl).SelectedTab = CType(devEnv.Parent, TabPage)
        ' The click only queues the job's command.
        CType(PlugInStart.Controls(devEnv).Single(Function(c) c.Name = name), Button).PerformClick()
        ' The empty command name runs the queued command with the answers.
        host.RunCommand("", answers)
    End Sub

    <Fact>
    Public Sub DevEnvCopyAttBetweenThemes_EachTargetAreaTakesTheValueOfTheBaseAreaItLiesIn()
        Dim host = StartWithNutzungAndFlwi("copyatt")
        Dim bauland = {EntityAt(1, 5), EntityAt(11, 5), EntityAt(40, 5)}

        QueueFromDevEnv(host, "CMD_CopyAttBetweenThemes", "400", "KGNummer", "500", "KGNummer")

        ' The third area, (40,0)-(50,10), lies in no Nutzung area and stays empty.
        Assert.Equal({"1001", "1003", ""}, bauland.Select(Function(id) KernelAttribute(500, id, "KGNummer")))
        ' The copied value also reaches the entity's XData.
        Assert.Contains("KGNummer:1001", XDataText(bauland(0)))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub DevEnvCopyAttBetweenThemesZalsaVex_JaInABaseAreaNotOfTheThemesDefaultObject_ElseEmpty()
        Dim host = StartWithNutzungAndFlwi("zalsavex")
        Dim bauland = {EntityAt(1, 5), EntityAt(11, 5), EntityAt(40, 5)}

        ' Base theme 400 and target theme 500.
        QueueFromDevEnv(host, "CMD_CopyAttBetweenThemes_NutzungZalsaVex", "400", "500")

        ' Only the first Bauland gets "Ja": it lies in Wohnen, which is not the default 401. The
        ' second lies in Entwidmet, the default, and the third lies in no base area.
        Assert.Equal({"Ja", "", ""}, bauland.Select(Function(id) KernelAttribute(500, id, "NutzungsUeberschreibung")))
        Assert.Contains("NutzungsUeberschreibung:Ja", XDataText(bauland(0)))
        StopPlugIn(host)
    End Sub

End Class

''' <summary>
''' A command of the tests: clicks a palette button while a command runs, so that the host reads the
''' answers of the button's prompts (the host reads typed input only for a running command).
''' </summary>
Public Class PaletteTestCommands

    ''' <summary>
    ''' Set by ClickDevEnv just before PALETTETESTCLICK runs.
    ''' </summary>
    Public Shared Button As Button

    <Teigha.Runtime.CommandMethod("PALETTETESTCLICK")>
    Public Shared Sub Click()
        ' The click happens inside this command, so the prompts it raises are answered from the
        ' answers given to RunCommand.
        Button.PerformClick()
    End Sub

End Class

''' <summary>
''' The palette (OOC_UiMain's palette set with its tabs), its forms and the commands around it, run
''' as the host joins the plug-in (StartPlugIn).
''' </summary>
Public Class PaletteTests

    ''' <summary>The palette set of OOC_UiMain.</summary>
    Private Shared Function Palette() As Bricscad.Windows.PaletteSet
        Return CType(GetType(OOC_UiMain).GetField("pOOCPalette", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Bricscad.Windows.PaletteSet)
    End Function

    <Fact>
    Public Sub LoadShowsTheMainTab_CTogglesTheGisSelection_UnDockFloats_UnLoadClosesThePalette()
        Dim host = StartPlugIn()
        Dim tabs = CType(OOC_UiMain.OOCMainUI.Parent.Parent, TabControl)

        Assert.True(Palette.Visible)
        Assert.Equal(0, tabs.SelectedIndex)
        Assert.Equal("OOC-Hauptmenü", tabs.SelectedTab.Text)

        host.RunCommand("C")
        Assert.True(OOC_UiMain.OOCMainUI.SelectAsGIS)
        host.RunCommand("C")
        Assert.False(OOC_UiMain.OOCMainUI.SelectAsGIS)

        Palette.Dock = CType(&H1000, Bricscad.Windows.DockSides) ' docked on the left (the host's DockSides.Left)
        host.RunCommand("OOCUnDock")
        Assert.Equal(Bricscad.Windows.DockSides.None, Palette.Dock)

        Dim form = OOC_UiMain.OOCMainUI.FindForm()
        host.RunCommand("OOCUnLoad")
        Assert.Null(Palette)
        Assert.True(form.IsDisposed)
        Assert.Null(OOC_UiMain.OOCMainUI)
        Assert.Null(OOC_UiMain.KernelConnApp)
        StopPlugIn(host)
    End Sub

    ''' <summary>Attributes as a GIS object holds them: TORTERIOAttribute keyed by "TORTERIOKey_" and the name.</summary>
    Private Shared Function Atts(ParamArray nameValues As String()) As Microsoft.VisualBasic.Collection
        Dim coll As New Microsoft.VisualBasic.Collection
        For i = 0 To nameValues.Length - 1 Step 2
            Dim att As New TORTERIO.OOC.OOCKernel.TORTERIOAttribute(nameValues(i), nameValues(i + 1))
            coll.Add(att, att.Key)
        Next
        Return coll
    End Function

    <Fact>
    Public Sub AttributeFilter_ComparesNumbersAsNumbers_WieWithWildcards_AndTheObjectType()
        Dim host = StartPlugIn()
        AnswerModal = Sub(f)
                          Dim grid = PlugInStart.Controls(f).OfType(Of DataGridView)().Single()
                          For Each row As DataGridViewRow In grid.Rows
                              If CStr(row.Cells(0).Value) = "Durchmesser" Then row.Cells(1).Value = "<" : row.Cells(2).Value = "150"
                              If CStr(row.Cells(0).Value) = "Material" Then row.Cells(1).Value = "wie" : row.Cells(2).Value = "p*"
                          Next
                          PlugInStart.Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                      End Sub
        Dim filter As New F_OOCAttributesFilter With {.OOCObject = CType(OOC_UiMain.OOCConfigData.OOCObjectColl("201"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)}
        filter.ShowDialog()

        Assert.True(filter.ButtonPressed_OK)
        Assert.True(filter.compareAsFilter(Atts("OOCObjectID", "201", "Durchmesser", "90", "Material", "PE")))
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "201", "Durchmesser", "200", "Material", "PE")))
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "201", "Durchmesser", "90", "Material", "Stahl")))
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "201", "Material", "PE")))
        Assert.False(filter.compareAsFilter(Atts("OOCObjectID", "202", "Durchmesser", "90", "Material", "PE")))
        filter.Dispose()
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' A drawing of two squares (0,0)-(10,10) and (20,0)-(30,10), a line (0,20)-(30,20) and the texts
    ''' "A1" at (5,5) and "B2" at (25,5) on layer TXT, as a DXF file.
    ''' </summary>
    Private Shared Function DrawingFile() As String
        Dim ents As New List(Of String)
        Dim poly = Sub(closed As Boolean, pts As Double())
                       ents.AddRange({"0", "LWPOLYLINE", "8", "0", "90", (pts.Length \ 2).ToString(), "70", If(closed, "1", "0")})
                       For i = 0 To pts.Length - 1 Step 2
                           ents.AddRange({"10", pts(i).ToString(Globalization.CultureInfo.InvariantCulture), "20", pts(i + 1).ToString(Globalization.CultureInfo.InvariantCulture)})
                       Next
                   End Sub
        poly(True, {0, 0, 10, 0, 10, 10, 0, 10})
        poly(True, {20, 0, 30, 0, 30, 10, 20, 10})
        poly(False, {0, 20, 30, 20})
        ents.AddRange({"0", "TEXT", "8", "TXT", "10", "5", "20", "5", "30", "0", "40", "1", "1", "A1"})
        ents.AddRange({"0", "TEXT", "8", "TXT", "10", "25", "20", "5", "30", "0", "40", "1", "1", "B2"})
        Dim fileName = IO.Path.Combine(IO.Path.GetTempPath(), "PaletteTests.dxf")
        IO.File.WriteAllLines(fileName, {"0", "SECTION", "2", "ENTITIES"}.Concat(ents).Concat({"0", "ENDSEC", "0", "EOF"}))
        Return fileName
    End Function

    ''' <summary>Assigns the object type (ID) to the drawing entities picked, as a drop from the tree does.</summary>
    Private Shared Sub Assign(host As CadHost.Host, objectID As String, ParamArray picks As String())
        OOCDocCommands.OOCLastDropped_OOCObject = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(objectID), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        OOCDocCommands.OOCCommandStartFromInternal("OOCDropTarget")
        host.RunCommand("", picks.Concat({""}).ToArray())
    End Sub

    ''' <summary>The GIS geometry (XData of the application "ISHXOOC_GISGeom") through the point, else the first entity there.</summary>
    Private Shared Function EntityAt(x As Double, y As Double) As Teigha.DatabaseServices.ObjectId
        Dim ed = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        Dim ids = ed.SelectCrossingWindow(New Teigha.Geometry.Point3d(x - 0.01, y - 0.01, 0), New Teigha.Geometry.Point3d(x + 0.01, y + 0.01, 0)).Value.GetObjectIds()
        Dim gis = ids.Where(Function(id) XDataText(id).Contains("ISHXOOC_GISGeom")).ToArray()
        Return If(gis.Length > 0, gis(0), ids(0))
    End Function

    ''' <summary>The XData of the entity as text.</summary>
    Private Shared Function XDataText(id As Teigha.DatabaseServices.ObjectId) As String
        Using tr = id.Database.TransactionManager.StartTransaction()
            Dim xdata = tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead).XData
            If xdata Is Nothing Then Return ""
            Return String.Join("|", xdata.AsArray().Select(Function(v) CStr(v.Value)))
        End Using
    End Function

    ''' <summary>The value of the attribute of the kernel object of the theme whose entity has the handle of id.</summary>
    Private Shared Function KernelAttribute(themeID As Integer, id As Teigha.DatabaseServices.ObjectId, name As String) As String
        Dim theme = OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel.Themes.Theme_GetByID(themeID)
        For Each geom As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase In theme.GeomObjects
            If geom.ExternalID = id.Handle.Value Then Return CStr(CType(geom.Attributes("TORTERIOKey_" & name), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub PickingAGisObjectShowsItsAttributes_AnEditedValueReachesTheXDataAndTheKernel()
        Dim host = StartPlugIn(DrawingFile())
        Try
            Assign(host, "301", "0,5")
            host.RunCommand("0,5")

            Dim wiese = EntityAt(0, 5)
            Dim grid = PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of PropertyGrid)().Single()
            Dim props = System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)
            Assert.Equal(Drawing.Color.Red, CType(OOC_UiMain.OOCConfigData.OOCObjectColl("301"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject).Node.ForeColor)
            Assert.True(props("OOCObjectID").IsReadOnly)
            Assert.Equal("301", props("OOCObjectID").GetValue(grid.SelectedObject))

            props("Bezeichnung").SetValue(grid.SelectedObject, "Festwiese")

            Assert.Contains("Festwiese", XDataText(wiese))
            Assert.Equal("Festwiese", KernelAttribute(300, wiese, "Bezeichnung"))
        Finally
            StopPlugIn(host)
        End Try
    End Sub

End Class

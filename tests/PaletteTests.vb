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
        host.Quit()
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
        host.Quit()
    End Sub

End Class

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

End Class

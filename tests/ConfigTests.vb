''' <summary>
''' The configuration: the example databases that the build puts beside the plug-in load into the
''' palette's object tree at the start, a missing database ends in the plug-in's own messages and the
''' settings tab, and the rows reach the properties that the draw code reads.
''' </summary>
Public Class ConfigTests

    ''' <summary>
    ''' Finds the palette's tree view by its control name among the controls of the main UI; Single
    ''' fails the test if there is none or more than one.
    ''' </summary>
    Private Shared Function ObjectTree() As TreeView
        Return PlugInStart.Controls(OOC_UiMain.OOCMainUI).OfType(Of TreeView)().Single(Function(t) t.Name = "TREE_OOCObjectStructure")
    End Function

    ''' <summary>
    ''' Gives the texts of one level of nodes in their order, so that Assert.Equal also checks the
    ''' order.
    ''' </summary>
    Private Shared Function NodeTexts(nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    <Fact>
    Public Sub TheExampleLoadsIntoTheObjectTreeAndReloads()
        Dim host = StartPlugIn()
        Assert.Contains("OOCConfigData loading", host.Output.ToString())
        Dim tree = ObjectTree()
        Assert.Equal({"Bäume", "Leitungen", "Flächennutzung"}, NodeTexts(tree.Nodes))
        ' each theme's node holds its object types, as many as the configuration has
        For Each themeNode As TreeNode In tree.Nodes
            ' The theme node's Tag must be the very theme object that the configuration objects
            ' hold, since Is compares references; the node's children must then list these
            ' objects' descriptions in the collection's order.
            Dim objects = OOC_UiMain.OOCConfigData.OOCObjectColl.Cast(Of OOCConfig.OOCConfigData.OOCObject)().Where(Function(o) o.OOCTheme Is themeNode.Tag)
            Assert.Equal(objects.Select(Function(o) o.Description), NodeTexts(themeNode.Nodes))
        Next
        ' Only the first two children are compared; the themes may hold more object types than
        ' these.
        Assert.Equal({"Laubbaum", "Nadelbaum"}, NodeTexts(tree.Nodes(0).Nodes).Take(2))
        Assert.Equal({"Wasserleitung", "Gasleitung"}, NodeTexts(tree.Nodes(1).Nodes).Take(2))
        ' each node links to its configuration object and back, the object to its theme
        Dim parkNode = tree.Nodes(2).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Park mit Waldanteil")
        ' The node's Tag holds the configuration object, and the object's Node points back to the
        ' same node.
        Dim park = CType(parkNode.Tag, OOCConfig.OOCConfigData.OOCObject)
        Assert.Same(parkNode, park.Node)
        Assert.Same(tree.Nodes(2).Tag, park.OOCTheme)
        Assert.Equal("Flächennutzung", parkNode.Parent.Text)
        ' The park's sub-object at index 1 is the same instance that the collection keeps under
        ' key 302, not a separate copy.
        Assert.Same(OOC_UiMain.OOCConfigData.OOCObjectColl("302"), park.OOCSubObjects(1))
        Assert.True(park.HoldsSubObjectsSameTheme)

        ' The old configuration is kept so that the reload can be shown to build a new one.
        Dim loaded = OOC_UiMain.OOCConfigData
        host.RunCommand("OOCConfigReinit_doNotUse")
        Assert.NotSame(loaded, OOC_UiMain.OOCConfigData)
        Assert.Equal(3, ObjectTree().Nodes.Count)
        ' The rebuilt tree is tied to the new configuration: its first node's Tag is the new
        ' collection's entry 101.
        Assert.Same(ObjectTree().Nodes(0).Nodes(0).Tag, OOC_UiMain.OOCConfigData.OOCObjectColl("101"))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub AMissingConfigurationDatabaseEndsInTheMessagesAndTheSettingsTab()
        ' The setting is restored in Finally, so later tests start again with the example
        ' database.
        Dim storedName As String = Settings.OOCConfigDatabaseName
        ' The placeholder in angle brackets stays as it is; the folder Fehlt does not exist, so
        ' the database cannot be found.
        Settings.OOCConfigDatabaseName = "<TORTERIOAcadAppsPath>TORTERIOOoC\Fehlt\OOCConfig.sqlite"
        Dim host As CadHost.Host = Nothing
        Try
            host = StartPlugIn()
            ' ModalTexts collects the texts of the modal dialogs the plug-in showed; one of them
            ' must name the missing folder.
            Assert.Contains(ModalTexts, Function(t) t.Contains("Fehlt") AndAlso t.Contains("existiert nicht"))
            Assert.Contains("ConfigurationDatabase not set", host.Output.ToString())
            Assert.Null(OOC_UiMain.OOCConfigData)
            ' No public member is used to reach the properties control here, so the test reads the
            ' private shared field pOOCProperties by reflection; the control sits on a tab page,
            ' and that page's parent is the tab control.
            Dim props = CType(GetType(OOC_UiMain).GetField("pOOCProperties", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), UC_OOCProperties)
            Dim tabs = CType(props.Parent.Parent, TabControl)
            Assert.Equal(1, tabs.TabPages.Count)
            Assert.Same(props.Parent, tabs.SelectedTab)
        Finally
            Settings.OOCConfigDatabaseName = storedName
            ' host stays Nothing if StartPlugIn threw, and then there is nothing to stop.
            If host IsNot Nothing Then
                StopPlugIn(host)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub DrawFunctionAndFormulaAttributeRowsReachTheirProperties()
        Dim host = StartPlugIn()
        Dim config = OOC_UiMain.OOCConfigData
        Dim gas = CType(config.OOCObjectColl("202"), OOCConfig.OOCConfigData.OOCObject)
        Dim pline = CType(gas.OOCDrawFuncColl()("2021"), OOCConfig.OOCConfigData.OOCObjectDrawFunc)
        ' OOCDefDrawFunc is a TORTERIOTypeDesc, whose default property reads a named value
        ' regardless of the key's case.
        Assert.Equal("PLine", CType(pline.OOCDefDrawFunc, TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)("Name"))
        Assert.IsType(Of OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLine)(pline.OOCDrawFuncPropsSubType)
        Assert.Same(config.OOCDispRepColl("1"), pline.OOCDispRep)
        Assert.Same(pline, pline.OOCDrawFuncPropsA.OOCObjectDrawFunc)
        Assert.Equal(0.35, pline.OOCDrawFuncPropsA.Width)
        ' The formula is kept as its text, with the leading = and the attribute name in double
        ' angle brackets.
        Assert.Equal("=<<Durchmesser>> / 100", pline.OOCDrawFuncPropsA.WidthMultiplyFormula)
        Assert.Equal(CShort(2), pline.OOCDrawFuncPropsA.EntColor)
        Assert.Equal("DR_GAS", pline.OOCDrawFuncPropsA.LayerName)

        ' the formula attribute is global to the line theme
        Dim formula = CType(gas.OOCAttributeColl(False)("TORTERIOKey_DurchmesserM"), OOCConfig.OOCConfigData.OOCObjectAttribute)
        ' The attribute's default property reads a column of its configuration row by name.
        Assert.Equal("=<<Durchmesser>> / 1000", formula("ValDefault"))
        Assert.Equal("Formel", formula("AttType"))
        Assert.Equal(3, gas.OOCAttributesGlobalCount())
        ' The value is changed in memory only; resetAttValues must bring back the configured
        ' default, which the next assert checks.
        formula("ValDefault") = "=1"
        gas.resetAttValues()
        Assert.Equal("=<<Durchmesser>> / 1000", formula("ValDefault"))

        ' the park's fill takes the hatch of its sub-object, as FillSingle looks it up
        Dim park = CType(config.OOCObjectColl("303"), OOCConfig.OOCConfigData.OOCObject)
        ' OOCDrawFuncColl(True) includes the draw functions of the sub-objects; the filter keeps
        ' the hatch of representation 1 that belongs to an object other than the park.
        Dim hatch = park.OOCDrawFuncColl(True).Cast(Of OOCConfig.OOCConfigData.OOCObjectDrawFunc)().Single(Function(f) f.OOCDispRep.ID = 1 AndAlso TypeOf f.OOCDrawFuncPropsSubType Is OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_Hatch AndAlso f.OOCObject IsNot park)
        Assert.Equal("ANSI31", hatch.OOCDrawFuncPropsA.HatchPatternName)
        Assert.Equal(2.0, hatch.OOCDrawFuncPropsA.HatchPatternScale)
        ' The key joins the sub-object's ID 302 and the attribute name with ||||, and gives the
        ' sub-object's attribute as seen from the park.
        Assert.Equal("Mischwald", CType(park.OOCAttributeColl(True)("TORTERIOKey_OOCSubObj||||302||||Bestand"), OOCConfig.OOCConfigData.OOCObjectAttribute)("ValDefault"))
        StopPlugIn(host)
    End Sub

End Class

''' <summary>
''' The kernel (OOCKernel.Application) and each drawing joined to it, run as the program joins them
''' (StartPlugIn with the example configuration): connecting a drawing, following its edits,
''' assigning object types by a drop from the palette's tree, formula labels and rule files.
''' </summary>
Public Class KernelTests

    ''' <summary>
    ''' Object type ids of the example configuration. The tests find the three area types (Wiese,
    ''' Wald, Park) under theme 300 and the tree type Laubbaum under theme 100. They are also keys
    ''' into OOCObjectColl, as CStr of the number.
    ''' </summary>
    Private Const Wiese As Integer = 301, Wald As Integer = 302, Park As Integer = 303, Laubbaum As Integer = 101

    ''' <summary>The kernel connection of the active drawing.</summary>
    Private Shared Function Conn() As OOCKernelConnDoc
        ' After OPEN this answers the newly opened drawing's connection, because that drawing
        ' becomes the active one.
        Return OOC_UiMain.KernelConnApp.KernelConnDocActive
    End Function

    ''' <summary>
    ''' Read on each call rather than cached, so helpers follow the active document when a test
    ''' opens another drawing.
    ''' </summary>
    Private Shared Function Db() As Teigha.DatabaseServices.Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ''' <summary>Draws a polyline (closed: an outline) on the layer into model space; answers its handle.</summary>
    Private Shared Function AddPolyline(layer As String, ParamArray xy As Double()) As Long
        ' Each helper opens and commits its own transaction, so the entity exists in the database
        ' before the plug-in is asked to pick it.
        Using tr = Db().TransactionManager.StartTransaction()
            Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim pl As New Teigha.DatabaseServices.Polyline()
            ' The coordinates come in x,y pairs, and i \ 2 is the vertex index. For example, 8
            ' numbers give vertices 0..3. An odd count makes xy(i + 1) run past the array and
            ' throw.
            For i = 0 To xy.Length - 1 Step 2
                pl.AddVertexAt(i \ 2, New Teigha.Geometry.Point2d(xy(i), xy(i + 1)), 0, 0, 0)
            Next
            ' Always closed, so the four corners passed by the tests form a rectangle whose
            ' closing edge joins the last vertex back to the first.
            pl.Closed = True
            ' The layer is addressed by name through createLayer, and its id is used. The tests
            ' pass the same names repeatedly, such as GRUND.
            pl.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Db(), layer)
            ms.AppendEntity(pl)
            ' Registering the new polyline with the transaction before Commit makes it part of the
            ' drawing; without it the entity would not be kept.
            tr.AddNewlyCreatedDBObject(pl, True)
            tr.Commit()
            ' The handle is read after Commit; tests compare it with the ExternalID the kernel
            ' stores for the assigned object.
            Return pl.Handle.Value
        End Using
    End Function

    ''' <summary>Writes a text on the layer at (x, y) into model space.</summary>
    Private Shared Sub AddText(layer As String, x As Double, y As Double, text As String)
        Using tr = Db().TransactionManager.StartTransaction()
            Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite)
            ' Height 2 is set explicitly; the rule-file test only needs the text's position to lie
            ' inside an outline.
            Dim t As New Teigha.DatabaseServices.DBText With {.Position = New Teigha.Geometry.Point3d(x, y, 0), .TextString = text, .Height = 2}
            t.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Db(), layer)
            ms.AppendEntity(t)
            tr.AddNewlyCreatedDBObject(t, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Answers an attribute form: types the values into its grid, then clicks OK (or Cancel).</summary>
    Private Shared Function FillForm(ok As Boolean, ParamArray nameValues As String()) As Action(Of Form)
        ' The returned lambda is stored in AnswerModal and runs when the plug-in shows its
        ' attribute form, so it must be set before the drop that opens the form.
        Return Sub(f)
                   ' Only the first PropertyGrid among the form's controls is filled.
                   Dim grid = Controls(f).OfType(Of PropertyGrid)().First()
                   ' nameValues alternates property name and value. For example, ("Bestand",
                   ' "Auwald") sets one property.
                   For i = 0 To nameValues.Length - 1 Step 2
                       ' Properties are looked up by display name on the grid's selected object.
                       ' An unknown name yields no descriptor, so the call fails rather than
                       ' silently skipping the value.
                       System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)(nameValues(i)).SetValue(grid.SelectedObject, nameValues(i + 1))
                   Next
                   ' The buttons are found by their captions "OK" or "Abbrechen"; First throws if
                   ' the form has no such button.
                   Controls(f).OfType(Of Button)().First(Function(b) b.Text = If(ok, "OK", "Abbrechen")).PerformClick()
               End Sub
    End Function

    ''' <summary>The entities of model space.</summary>
    Private Shared Function Entities() As List(Of Teigha.DatabaseServices.Entity)
        Dim result As New List(Of Teigha.DatabaseServices.Entity)
        ' The transaction is only read through and never committed, so nothing in the drawing
        ' changes.
        Using tr = Db().TransactionManager.StartTransaction()
            For Each id As Teigha.DatabaseServices.ObjectId In TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForRead)
                ' Every model-space object is cast to Entity, in model-space order; the undo test
                ' compares handle arrays in this order.
                result.Add(CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity))
            Next
        End Using
        Return result
    End Function

    ''' <summary>The XData of the entity as "code:value|code:value…".</summary>
    Private Shared Function XData(e As Teigha.DatabaseServices.Entity) As String
        ' Entities without XData give "", which the rule-file test expects for the line no rule
        ' touched.
        If e.XData Is Nothing Then Return ""
        ' Each TypedValue becomes "code:value", and InvariantCulture keeps number formatting
        ' independent of the machine locale. An assigned outline reads, for example,
        ' "1001:ISHXOOC_OOCInfo|1071:301|…".
        Return String.Join("|", e.XData.AsArray().Select(Function(v) v.TypeCode & ":" & Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>The entity with the handle.</summary>
    Private Shared Function Entity(handle As Long) As Teigha.DatabaseServices.Entity
        ' First throws if no model-space entity has the handle, so an erased entity makes the
        ' caller fail here.
        Return Entities().First(Function(e) e.Handle.Value = handle)
    End Function

    ''' <summary>The display entities drawn for the GIS entity (their ISHXOOC_DispRep group names its handle).</summary>
    Private Shared Function DisplayOf(handle As Long) As List(Of Teigha.DatabaseServices.Entity)
        ' Hex writes the handle in upper-case hexadecimal without leading zeros, for example 42 as
        ' "2A". The trailing "|" keeps "2A" from also matching a handle such as "2A3", but
        ' requires a further value after the handle in the group.
        Return Entities().Where(Function(e) XData(e).Contains("1001:ISHXOOC_DispRep|1005:" & Hex(handle) & "|")).ToList()
    End Function

    ''' <summary>The texts of the block reference's attributes, "TAG=text;…".</summary>
    Private Shared Function BlockTexts(e As Teigha.DatabaseServices.Entity) As String
        Dim texts As New List(Of String)
        Using tr = Db().TransactionManager.StartTransaction()
            ' A non-block entity fails this cast. Attribute references are opened in the same
            ' transaction that reads their tag and text.
            For Each id As Teigha.DatabaseServices.ObjectId In CType(e, Teigha.DatabaseServices.BlockReference).AttributeCollection
                Dim a = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)
                texts.Add(a.Tag & "=" & a.TextString)
            Next
        End Using
        Return String.Join(";", texts)
    End Function

    ''' <summary>A drawing file (in the run's folder) made by the plug-in: an area 100 x 80 with an island 20 x 20
    ''' assigned as Wiese (the island first: a picked point inside a drawn area picks its fill).</summary>
    Private Shared Function DrawingWithAreaAndIsland(name As String) As String
        ' Each test passes its own file name, so tests never share a saved drawing.
        Dim file = TempPath(name)
        ' A plug-in run of its own creates the drawing; it is stopped before the test starts its
        ' own run on the saved file.
        Dim host = StartPlugIn()
        AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        ' The island spans 20..40 in x and y inside the 100 x 80 outer outline.
        AddPolyline("GRUND", 20, 20, 40, 20, 40, 40, 20, 40)
        ' After the drop position 50,50, each typed point lies on an edge: 40,30 on the island's
        ' right edge, then 100,40 on the outer outline's right edge, and "" ends the picking.
        DropObjectType(host, Wiese, "Zuweisen (CAD-Objekt)", "50,50", "40,30", "100,40", "")
        ' SAVEAS writes the drawing with the plug-in's XData, so the next run can rebuild the
        ' kernel from the file alone.
        host.RunCommand("SAVEAS", file)
        StopPlugIn(host)
        Return file
    End Function

    ''' <summary>
    ''' Reopening the saved file must rebuild the area hierarchy and link the display entities to
    ''' the areas by their stored handles.
    ''' </summary>
    <Fact>
    Public Sub ConnectingADrawingWithGisObjects_FillsTheKernelWithTheAreaItsIslandAndTheirLabels_TheSavedHandlesStillLinkTheDisplay()
        Dim host = StartPlugIn(DrawingWithAreaAndIsland("KernelTests_connect.dxf"))

        ' Both the outer area and the island land in theme 300.
        Dim areas = KernelObjects(300)
        Assert.Equal(2, areas.Count)
        ' The perimeters, 360 and 80, tell the two areas apart.
        Dim outer = areas.OrderByDescending(Function(a) a.Length2D).First()
        Dim island = areas.OrderBy(Function(a) a.Length2D).First()
        Assert.Equal(New Object() {island}, outer.ChildObjects.Cast(Of Object)().ToArray())
        Assert.Same(outer, island.ParentObject)
        ' Net area is the outer area minus the island: 100·80 − 20·20 = 8000 − 400 = 7600,
        ' compared to 6 decimals.
        Assert.Equal(8000 - 400, outer.AreaNetto, 6)
        Assert.Equal(CStr(Wiese), Att(outer, "OOCObjectID"))
        ' Group 1071 carries the object type id 301 in the outline's ISHXOOC_OOCInfo XData.
        Assert.Contains("1001:ISHXOOC_OOCInfo|1071:301", XData(Entity(outer.ExternalID)))
        ' the display entities read back name the area by the handle it had when they were drawn
        Assert.Equal({"DR_WIESE_BESCHRIFTUNG", "DR_WIESE_FUELLUNG", "DR_WIESE_UMRISS", "DR_WIESE_UMRISS"}, DisplayOf(outer.ExternalID).Select(Function(e) e.Layer).OrderBy(Function(l) l))
        ' One annotation object per area, matching the single label of each.
        Assert.Equal(2, Conn().OOCKernel.Themes.Theme_GetByID(300).AnnotationObjects.Count)
        Assert.Equal(1, outer.LabelObjects.Count)
        Assert.Equal(1, island.LabelObjects.Count)
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' The plug-in is started without a file, and the saved drawing is opened afterwards to
    ''' exercise connecting a second document.
    ''' </summary>
    <Fact>
    Public Sub ADrawingOpenedLater_IsConnectedWithItsGisObjects_ClosingItDisconnectsIt()
        Dim file = DrawingWithAreaAndIsland("KernelTests_open.dxf")
        Dim host = StartPlugIn()

        host.RunCommand("OPEN", file)

        Dim opened = Conn()
        ' Two connections: the run's initial drawing plus the opened one.
        Assert.Equal(2, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        Assert.Equal(2, KernelObjects(300).Count)
        ' CLOSE closes the active document, which is the one just opened.
        host.RunCommand("CLOSE")
        Assert.Equal(1, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        ' The removed connection is the opened drawing's one, not the initial drawing's.
        Assert.DoesNotContain(opened, OOC_UiMain.KernelConnApp.KernelConnDocColl.Cast(Of OOCKernelConnDoc)())
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' Moving the outline must move its kernel object and redraw its fill; undoing the move must
    ''' restore both without adding a second label.
    ''' </summary>
    <Fact>
    Public Sub MovingAGisArea_MovesItsKernelObjectAndItsFill_UndoPutsThemBack()
        Dim host = StartPlugIn()
        AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        DropObjectType(host, Wiese, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")
        Dim area = KernelObjects(300).Single()

        ' an AUDIT that fails before: the commands after it still reach the kernel
        host.RegisterPlugInCommands(GetType(FailingAudit).Assembly)
        host.RunCommand("AUDIT")
        ' "C" and the point 100,40 on the outline's right edge are entered before MOVE, whose
        ' points below shift everything by (1000, 500).
        host.RunCommand("C")
        host.RunCommand("100,40")
        host.RunCommand("MOVE", "0,0", "1000,500")

        ' The 0..100 × 0..80 rectangle shifted by (1000, 500) spans x 1000..1100 and y 500..580.
        Assert.Equal(New Double() {1000, 500, 1100, 580}, {area.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)().Min(Function(p) p.X), area.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)().Min(Function(p) p.Y), area.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)().Max(Function(p) p.X), area.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)().Max(Function(p) p.Y)})
        ' Single fails if the move left zero fills or two fills for the area.
        Dim fill = DisplayOf(area.ExternalID).Single(Function(e) e.Layer = "DR_WIESE_FUELLUNG")
        Assert.Equal(1000, fill.GeometricExtents.MinPoint.X, 6)
        Assert.Equal(580, fill.GeometricExtents.MaxPoint.Y, 6)

        ' The empty string answers UNDO's prompt with its default.
        host.RunCommand("UNDO", "")

        ' The kernel object, the outline and its fill are all back at x 0 and y 80.
        Assert.Equal(0, area.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)().Min(Function(p) p.X), 6)
        Assert.Equal(0, Entity(area.ExternalID).GeometricExtents.MinPoint.X, 6)
        Assert.Equal(80, DisplayOf(area.ExternalID).Single(Function(e) e.Layer = "DR_WIESE_FUELLUNG").GeometricExtents.MaxPoint.Y, 6)
        ' Still one annotation object: the undo does not add a second label.
        Assert.Single(Conn().OOCKernel.Themes.Theme_GetByID(300).AnnotationObjects)
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' Erasing the GIS area and its label must remove both from the kernel and their display from
    ''' the drawing; UNDO must bring the drawing back whole.
    ''' </summary>
    <Fact>
    Public Sub ErasingAGisAreaWithItsLabel_TakesBothOutOfTheKernelAndItsDisplayOutOfTheDrawing_UndoBringsTheDrawingBack()
        Dim host = StartPlugIn()
        ' The handle of the drawn outline is kept; after the erase it is expected to be the only
        ' model-space entity left.
        Dim source = AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        DropObjectType(host, Wiese, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")
        Assert.Single(Conn().OOCKernel.Themes.Theme_GetByID(300).AnnotationObjects)

        host.RunCommand("C")
        host.RunCommand("100,40")
        ' All handles in model-space order before the erase; UNDO must restore exactly this array.
        Dim drawn = Entities().Select(Function(e) e.Handle.Value).ToArray()
        host.RunCommand("ERASE")

        Assert.Empty(KernelObjects(300))
        Assert.Empty(Conn().OOCKernel.Themes.Theme_GetByID(300).AnnotationObjects)
        ' Only the drawn source outline remains; the GIS outline, its fill and its label are gone.
        Assert.Equal({source}, Entities().Select(Function(e) e.Handle.Value).ToArray())

        ' UNDO brings the drawing back whole; the plug-in takes the unerase for no erase
        host.RunCommand("UNDO", "")
        ' Equal handles in equal order show the undo restored the same entities, not new copies.
        Assert.Equal(drawn, Entities().Select(Function(e) e.Handle.Value).ToArray())
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' A point object type is assigned at a typed position, with the attribute value typed into its
    ''' form.
    ''' </summary>
    <Fact>
    Public Sub AssignCAD_PointAtATypedPosition_WithTheValueTypedIntoTheAttributeForm()
        Dim host = StartPlugIn()
        ' The configured Laubbaum object is kept so that the Finally block can reset attribute
        ' values the form may have left in the shared configuration.
        Dim laub = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(CStr(Laubbaum)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        Try
            ' The form is answered with Nummer = B7 and OK.
            AnswerModal = FillForm(True, "Nummer", "B7")
            ' 10,10 is the drop position, 60,60 the typed insertion point, and "" ends the
            ' command.
            DropObjectType(host, Laubbaum, "Zuweisen (CAD-Objekt)", "10,10", "60,60", "")

            Dim tree = KernelObjects(100).Single()
            Dim p = CType(tree.Vertizes(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)
            ' The kernel point takes the typed position, not the drop position.
            Assert.Equal({60.0, 60.0}, {p.X, p.Y})
            Assert.Equal("B7", Att(tree, "Nummer"))
            Dim block = CType(Entity(tree.ExternalID), Teigha.DatabaseServices.BlockReference)
            Assert.Equal(New Teigha.Geometry.Point3d(60, 60, 0), block.Position)
            ' The block's XData carries the type id in group 1071, and the attribute in group 1000
            ' as "name:value".
            Assert.Contains("1071:101", XData(block))
            Assert.Contains("1000:Nummer:B7", XData(block))
            Assert.Contains(DisplayOf(tree.ExternalID), Function(e) e.Layer = "DR_BAEUME_SYMBOL" AndAlso TypeOf e Is Teigha.DatabaseServices.BlockReference)
        Finally
            ' Runs even when an assertion fails, so later tests start from the configured
            ' defaults.
            laub.resetAttValues()
            StopPlugIn(host)
        End Try
    End Sub

    ''' <summary>
    ''' A circle assigned as an area must become a closed GIS polyline that keeps the circle's arcs
    ''' and area.
    ''' </summary>
    <Fact>
    Public Sub AssignCAD_ACircleAsArea_GivesAClosedGisPolylineWithItsArcsAndArea()
        Dim host = StartPlugIn()
        Using tr = Db().TransactionManager.StartTransaction()
            ' Radius 3 gives an area of π·3² = 9π ≈ 28.274.
            Dim circle As New Teigha.DatabaseServices.Circle(New Teigha.Geometry.Point3d(40, 5, 0), Teigha.Geometry.Vector3d.ZAxis, 3)
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(circle)
            tr.AddNewlyCreatedDBObject(circle, True)
            tr.Commit()
        End Using

        ' 43,5 is a point on the circle (centre x 40 plus radius 3), so the pick hits the circle's
        ' curve.
        DropObjectType(host, Wiese, "Zuweisen (CAD-Objekt)", "40,5", "43,5", "")

        Dim area = KernelObjects(300).Single()
        Assert.Equal(9 * Math.PI, area.AreaNetto, 6)
        Dim outline = CType(Entity(area.ExternalID), Teigha.DatabaseServices.Polyline)
        Assert.True(outline.Closed)
        ' The outline keeps the circle's area, so the arcs are kept rather than replaced by
        ' straight chords.
        Assert.Equal(9 * Math.PI, outline.Area, 6)
        Dim shown = DisplayOf(area.ExternalID).OfType(Of Teigha.DatabaseServices.Polyline)().Single(Function(p) p.Layer = "DR_WIESE_UMRISS")
        ' Bulge 1 is the tangent of a quarter of 180°, so each of the two segments is a half
        ' circle.
        Assert.Equal({1.0, 1.0}, {shown.GetBulgeAt(0), shown.GetBulgeAt(1)})
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' Re-typing an existing area gives it the new object type, that type's attributes and that
    ''' type's display.
    ''' </summary>
    <Fact>
    Public Sub AssignOOC_GivesTheAreaUnderTheDropTheNewObjectTypeAndItsDisplay()
        Dim host = StartPlugIn()
        Dim waldObj = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(CStr(Wald)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        Try
            AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
            DropObjectType(host, Wiese, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")
            Dim area = KernelObjects(300).Single()
            ' Set before the second drop, so only the Wald form is answered with Bestand = Auwald.
            AnswerModal = FillForm(True, "Bestand", "Auwald")

            ' Umwidmen needs only the drop point 50,50 inside the area, then "" to end.
            DropObjectType(host, Wald, "Umwidmen (OOC-Objekt)", "50,50", "")

            Assert.Equal(CStr(Wald), Att(area, "OOCObjectID"))
            Assert.Equal("Auwald", Att(area, "Bestand"))
            Assert.Contains("1000:Bestand:Auwald", XData(Entity(area.ExternalID)))
            Dim layers = DisplayOf(area.ExternalID).Select(Function(e) e.Layer).ToList()
            Assert.Contains("DR_WALD_FUELLUNG", layers)
            ' The old type's fill is gone and not only hidden behind the new one.
            Assert.DoesNotContain("DR_WIESE_FUELLUNG", layers)
        Finally
            waldObj.resetAttValues()
            StopPlugIn(host)
        End Try
    End Sub

    ''' <summary>
    ''' A second forest's form takes the Bestand of the picked first forest instead of the
    ''' configured default.
    ''' </summary>
    <Fact>
    Public Sub AttributeForm_ValuesFromObject_ASecondForestTakesTheBestandOfThePickedFirstOne()
        Dim host = StartPlugIn()
        Dim waldObj = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(CStr(Wald)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        Try
            AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
            AddPolyline("GRUND", 200, 0, 260, 0, 260, 50, 200, 50)
            AnswerModal = FillForm(True, "Bestand", "Auwald")
            ' 100,40 lies on the first outline's right edge.
            DropObjectType(host, Wald, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")
            Dim first = KernelObjects(300).Single()
            ' the form starts from the configured value again, the first one's comes from the pick
            waldObj.resetAttValues()
            AnswerModal = Sub(f)
                              ' This button makes the form take its values from an object picked
                              ' in the drawing.
                              Controls(f).OfType(Of Button)().First(Function(b) b.Text = "Werte von Objekt ...").PerformClick()
                              Controls(f).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                          End Sub

            ' Besides the drop point, 100,40 lies on the first forest's edge and 260,20 on the
            ' second outline's right edge; together they pick the source of the values and the new
            ' outline.
            DropObjectType(host, Wald, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "260,20", "")

            ' The new forest is the theme-300 object that is not the first one.
            Assert.Equal("Auwald", Att(KernelObjects(300).Single(Function(o) o IsNot first), "Bestand"))
        Finally
            waldObj.resetAttValues()
            StopPlugIn(host)
        End Try
    End Sub

    ''' <summary>
    ''' Assigning by layer takes every outline on the picked layer and skips those on other layers;
    ''' a second run on the assigned outlines' layer updates them and adds a newly drawn one.
    ''' </summary>
    <Fact>
    Public Sub AssignMultiple_ByLayer_TakesEveryOutlineOfThePickedLayer_AgainOnTheirLayerWithANewOne()
        Dim host = StartPlugIn()
        Dim a = AddPolyline("WIESEN", 0, 0, 100, 0, 100, 80, 0, 80)
        Dim b = AddPolyline("WIESEN", 200, 0, 260, 0, 260, 50, 200, 50)
        AddPolyline("GRUND", 400, 0, 450, 0, 450, 50, 400, 50)

        ' 100,40 picks outline a, so every outline on WIESEN is assigned; the GRUND outline is
        ' left out.
        DropObjectType(host, Wiese, "Zuweisen mehrfach (nach Layer)", "50,50", "100,40")

        Assert.Equal({a, b}, KernelObjects(300).Select(Function(o) o.ExternalID).OrderBy(Function(h) h).ToArray())
        Assert.Contains("1001:ISHXOOC_OOCInfo|1071:301", XData(Entity(b)))
        Assert.Contains(DisplayOf(b), Function(e) e.Layer = "DR_WIESE_FUELLUNG")

        ' once more, on the layer of the assigned outlines with a third one drawn there: the two are
        ' updated, the new one added, all three counted
        Dim c = AddPolyline(Entity(a).Layer, 600, 0, 650, 0, 650, 50, 600, 50)
        ' 650,20 lies on c's right edge, picking that layer.
        Dim printed = DropObjectType(host, Wiese, "Zuweisen mehrfach (nach Layer)", "50,50", "650,20")
        ' The printed count includes the two updated outlines as well as the new one.
        Assert.Contains("3 Element(e) an Kernel übergeben", printed)
        Assert.Equal({a, b, c}, KernelObjects(300).Select(Function(o) o.ExternalID).OrderBy(Function(h) h).ToArray())
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' Assigning by selection takes exactly the outlines the typed window encloses.
    ''' </summary>
    <Fact>
    Public Sub AssignMultiple_BySelection_TakesTheSelectedOutlines()
        Dim host = StartPlugIn()
        Dim a = AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        Dim b = AddPolyline("GRUND", 200, 0, 260, 0, 260, 50, 200, 50)
        AddPolyline("GRUND", 400, 0, 450, 0, 450, 50, 400, 50)

        ' The window −10,−10 to 300,100 encloses a (x 0..100) and b (x 200..260) but not the
        ' outline at x 400..450. The first "" ends the selection, the second ends the command.
        DropObjectType(host, Wiese, "Zuweisen mehrfach (Auswahl)", "50,50", "W", "-10,-10", "300,100", "", "")

        Assert.Equal({a, b}, KernelObjects(300).Select(Function(o) o.ExternalID).OrderBy(Function(h) h).ToArray())
        Assert.Contains(DisplayOf(a), Function(e) e.Layer = "DR_WIESE_FUELLUNG")
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' A formula label must show an attribute typed into the sub-object form together with the
    ''' area.
    ''' </summary>
    <Fact>
    Public Sub FormulaLabel_ShowsAnAttributeTypedIntoTheSubObjectFormAndTheArea()
        Dim host = StartPlugIn()
        ' Draw function "3033" of the Park type holds the label's properties; the shared
        ' configuration object is changed in place, so the Finally block restores it.
        Dim label = CType(CType(OOC_UiMain.OOCConfigData.OOCObjectColl(CStr(Park)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject).OOCDrawFuncColl()("3033"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
        ' The old formula is kept to be restored.
        Dim attFill = label.AttFill
        Try
            ' the label of the example shows the name only; here with the area (the formula attribute Flaeche = <<OOCEntArea>>)
            label.AttFill = "TEXT:='<<Bezeichnung>> ' + Math.round(<<Flaeche>>) + ' m²'"
            AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
            AnswerModal = FillForm(True, "Bezeichnung", "Stadtpark")

            DropObjectType(host, Park, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")

            Dim area = KernelObjects(300).Single()
            Assert.Equal("Stadtpark", Att(area, "Bezeichnung"))
            Dim labelBlock = DisplayOf(area.ExternalID).Single(Function(e) e.Layer = "DR_PARK_BESCHRIFTUNG")
            ' The 100 × 80 outline has no island, so Math.round of its area gives 8000.
            Assert.Contains("TEXT=Stadtpark 8000 m²", BlockTexts(labelBlock))
        Finally
            label.AttFill = attFill
            StopPlugIn(host)
        End Try
    End Sub

    ''' <summary>
    ''' Each park drop gets the forest sub-object's attributes, and attribute values containing
    ''' colons must outlast a move.
    ''' </summary>
    <Fact>
    Public Sub ParkWithItsForestPart_EachDropGetsTheForestsAttributes_WhoseColonsOutlastAMove()
        Dim host = StartPlugIn()
        Dim forest = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(CStr(Wald)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        Try
            ' The default contains colons, the separator the XData uses between name and value,
            ' for example "1000:Bestand:Auwald".
            CType(forest.OOCAttributeColl()("TORTERIOKey_Bestand"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute)("ValDefault") = "Laub:Nadel 60:40"
            Dim a = AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
            AddPolyline("GRUND", 200, 0, 260, 0, 260, 50, 200, 50)
            AnswerModal = FillForm(True, "Bezeichnung", "Stadtpark")

            DropObjectType(host, Park, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")
            ' 260,20 lies on the second outline's right edge, so this drop assigns the second
            ' park.
            DropObjectType(host, Park, "Zuweisen (CAD-Objekt)", "50,50", "260,20", "")

            ' the second drop too (reading the first park's entities left the object type's sub-object in the configuration)
            Assert.All(KernelObjects(300), Sub(p) Assert.Equal("Laub:Nadel 60:40", Att(p, "OOCSubObj||||302||||Bestand")))
            ' a move sends the attributes as the moved entity's XData holds them
            host.RunCommand("C")
            host.RunCommand("100,40")
            host.RunCommand("MOVE", "0,0", "0,500")
            ' The moved park is found by its new lowest y, 0 + 500; the other stays at y 0.
            Dim moved = KernelObjects(300).Single(Function(p) p.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)().Min(Function(v) v.Y) = 500)
            Assert.Equal("Laub:Nadel 60:40", Att(moved, "OOCSubObj||||302||||Bestand"))
        Finally
            forest.resetAttValues()
            StopPlugIn(host)
        End Try
    End Sub

    <Fact>
    Public Sub RuleFile_RulesAssignTheAreasUnderTheirTextsByLayerOrXData_ALineNoRuleMatchesStaysAsItIs()
        ' The rule file is written to the temp folder before the run starts.
        Dim file = TempPath("KernelTests_rules.cfg")
        ' Each line gives a type and the Bezeichnung taken from the text string, then its
        ' conditions. A TXT_WALD text makes a Wald and a TXT_WIESE text a Wiese. Vermessung XData
        ' makes a Wald. A WALDTAFEL block on BLK needs attributes matching both A* and B*.
        IO.File.WriteAllText(file, "302(Bezeichnung:=<<TEXTSTRING>>);LayerName:=TXT_WALD" & vbCrLf & "301(Bezeichnung:=<<TEXTSTRING>>);LayerName:=TXT_WIESE" & vbCrLf & "302(Bezeichnung:=<<TEXTSTRING>>);Eed:=Vermessung|1|Wald" & vbCrLf & "302(Bezeichnung:=<<TEXTSTRING>>);LayerName:=BLK;BlockName:=WALDTAFEL;Att:=A*|WALD;Att:=B*|WALD" & vbCrLf)
        Dim host = StartPlugIn()
        Dim a = AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        Dim b = AddPolyline("GRUND", 200, 0, 260, 0, 260, 50, 200, 50)
        Dim c = AddPolyline("GRUND", 400, 0, 450, 0, 450, 50, 400, 50)
        Dim d = AddPolyline("GRUND", 600, 0, 650, 0, 650, 50, 600, 50)
        ' All four outlines start as Wiese, so any rule that matches visibly changes the type.
        DropObjectType(host, Wiese, "Zuweisen mehrfach (Auswahl)", "50,50", "W", "-10,-10", "700,100", "", "")
        ' Each text lies inside one outline: Forst in a, Anger in b, and Hain in c.
        AddText("TXT_WALD", 50, 40, "Forst")
        AddText("TXT_WIESE", 230, 20, "Anger")
        ' a text that another program marked in its XData (its application name in mixed case)
        AddText("NOTIZ", 420, 20, "Hain")
        ' The text just written is the last entity in model-space order.
        Dim textId = Entities().Last().ObjectId
        Using tr = Db().TransactionManager.StartTransaction()
            ' The application name must be in the registered-application table before XData may
            ' name it.
            Dim apps = CType(tr.GetObject(Db().RegAppTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.RegAppTable)
            Dim app As New Teigha.DatabaseServices.RegAppTableRecord() With {.Name = "Vermessung"}
            apps.Add(app)
            tr.AddNewlyCreatedDBObject(app, True)
            Dim text = tr.GetObject(textId, Teigha.DatabaseServices.OpenMode.ForWrite)
            ' The XData matches the Vermessung rule, which turns c into a Wald named after the
            ' text.
            text.XData = New Teigha.DatabaseServices.ResultBuffer(New Teigha.DatabaseServices.TypedValue(1001, "Vermessung"), New Teigha.DatabaseServices.TypedValue(1000, "Wald"))
            tr.Commit()
        End Using
        ' a block whose two attributes both meet the first attribute rule of its line, none the second
        Using tr = Db().TransactionManager.StartTransaction()
            Dim blocks = CType(tr.GetObject(Db().BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.BlockTable)
            ' The block definition stays empty; only the reference carries attributes, and it lies
            ' inside outline d.
            Dim def As New Teigha.DatabaseServices.BlockTableRecord With {.Name = "WALDTAFEL"}
            Dim defId = blocks.Add(def)
            tr.AddNewlyCreatedDBObject(def, True)
            Dim ref As New Teigha.DatabaseServices.BlockReference(New Teigha.Geometry.Point3d(620, 20, 0), defId)
            ref.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Db(), "BLK")
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(ref)
            tr.AddNewlyCreatedDBObject(ref, True)
            For Each tag In {"A1", "A2"}
                ' Both tags match A*, none matches B*, so d stays a Wiese.
                Dim att As New Teigha.DatabaseServices.AttributeReference With {.Tag = tag, .TextString = "Wald"}
                ref.AttributeCollection.AppendAttribute(att)
                tr.AddNewlyCreatedDBObject(att, True)
            Next
            tr.Commit()
        End Using
        Dim lineHandle As Long
        Using tr = Db().TransactionManager.StartTransaction()
            ' The line lies inside outline b on layer NOTIZ, which no rule names.
            Dim line As New Teigha.DatabaseServices.Line(New Teigha.Geometry.Point3d(210, 10, 0), New Teigha.Geometry.Point3d(250, 10, 0))
            line.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Db(), "NOTIZ")
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(line)
            tr.AddNewlyCreatedDBObject(line, True)
            tr.Commit()
            lineHandle = line.Handle.Value
        End Using

        ' After the drop point, the typed file path supplies the rules.
        DropObjectType(host, Wiese, "Zuweisen aus Konfigurationsdatei", "50,50", file)

        Dim areaA = CType(Conn().OOCKernel.GetObjectByExternalID(a), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
        Dim areaB = CType(Conn().OOCKernel.GetObjectByExternalID(b), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
        Assert.Equal({CStr(Wald), "Forst"}, {Att(areaA, "OOCObjectID"), Att(areaA, "Bezeichnung")})
        Assert.Equal({CStr(Wiese), "Anger"}, {Att(areaB, "OOCObjectID"), Att(areaB, "Bezeichnung")})
        Dim areaC = CType(Conn().OOCKernel.GetObjectByExternalID(c), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
        Assert.Equal({CStr(Wald), "Hain"}, {Att(areaC, "OOCObjectID"), Att(areaC, "Bezeichnung")})
        Assert.Equal(CStr(Wiese), Att(CType(Conn().OOCKernel.GetObjectByExternalID(d), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase), "OOCObjectID"))
        Assert.Contains("1000:Bezeichnung:Forst", XData(Entity(a)))
        Assert.Contains(DisplayOf(a), Function(e) e.Layer = "DR_WALD_FUELLUNG")
        ' No rule matched the line, so it gets no XData at all.
        Assert.Equal("", XData(Entity(lineHandle)))
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' Cancelling the attribute form must leave the kernel, the drawing and the configuration
    ''' unchanged.
    ''' </summary>
    <Fact>
    Public Sub DroppedObjectType_WhoseAttributeFormIsCancelled_ChangesNothing()
        Dim host = StartPlugIn()
        Dim laub = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(CStr(Laubbaum)), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        ' The model-space count before the drop, to show nothing was drawn.
        Dim before = Entities().Count
        ' The form gets a value typed in but is then cancelled with Abbrechen.
        AnswerModal = FillForm(False, "Nummer", "B7")

        Dim printed = DropObjectType(host, Laubbaum, "Zuweisen (CAD-Objekt)", "10,10", "60,60", "")

        Assert.DoesNotContain("Position zeigen", printed)
        Assert.Empty(KernelObjects(100))
        Assert.Equal(before, Entities().Count)
        ' The typed B7 is not kept as the configured default.
        Assert.Equal("", CStr(CType(laub.OOCAttributeColl()("TORTERIOKey_Nummer"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute)("ValDefault")))
        StopPlugIn(host)
    End Sub

    ''' <summary>
    ''' The DevEnv kernel window lists every theme with its object counts.
    ''' </summary>
    <Fact>
    Public Sub DevEnvKernelWindow_ListsTheThemesWithTheirObjectCounts()
        Dim host = StartPlugIn()
        AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        DropObjectType(host, Wiese, "Zuweisen (CAD-Objekt)", "50,50", "100,40", "")
        ' The palette's main UI sits two parents below the tab control.
        Dim tabs = CType(OOC_UiMain.OOCMainUI.Parent.Parent, TabControl)
        tabs.SelectedTab = tabs.TabPages.Cast(Of TabPage)().Single(Function(t) t.Text = "OOC-DevEnv")

        ' The button is found by its control name, not its caption.
        Controls(tabs.SelectedTab).OfType(Of Button)().Single(Function(b) b.Name = "CMD_Kernel_OpenForm").PerformClick()

        Dim window = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text = "OOC-Kernel")
        Dim rows = CType(window.Controls("LST_Themes"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(",", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(x) x.Text))).ToArray()
        ' Each row joins its subitems with commas. The last two columns read 0 in the other rows
        ' and 1 for theme 300 after the single meadow drop.
        Assert.Equal({"100,Baeume,1,0,0", "200,Leitungen,2,0,0", "300,Flaechen,3,1,1"}, rows)
        StopPlugIn(host)
        ' Stopping the plug-in disposes the kernel window as well.
        Assert.True(window.IsDisposed)
    End Sub

End Class

''' <summary>A command of the tests: an AUDIT that fails, as the host's own does on a drawing it cannot repair.</summary>
Public Class FailingAudit

    ''' <summary>
    ''' Registered under the host's command name AUDIT, so typing AUDIT runs this method.
    ''' </summary>
    <Teigha.Runtime.CommandMethod("AUDIT")>
    Public Shared Sub Audit()
        ' Each call throws, so the command always ends in an exception.
        Throw New InvalidOperationException("AUDIT failed")
    End Sub

End Class

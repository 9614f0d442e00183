''' <summary>
''' The display representations: each draw-function family drawn through the kernel's draw callback
''' for an object assigned as the program assigns it (an object type dropped onto the drawing), the
''' regeneration, the annotation jobs, the draw order, the drawing tab and the terrain; then the rules
''' they rest on. The example configuration holds an object type for each family.
''' </summary>
Public Class DisplayTests
    Implements IDisposable

    ''' <summary>
    ''' The host of the running test; it is kept so that Dispose can stop it, since xUnit disposes
    ''' the test class after each test.
    ''' </summary>
    Private pHost As CadHost.Host

    ''' <summary>Each test ends with the plug-in stopped, also when it fails.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Start may not have run, for instance when a test failed before it.
        If pHost IsNot Nothing Then StopPlugIn(pHost)
    End Sub

    ''' <summary>Starts the plug-in on a new drawing; the attribute form of a drop is answered with OK.</summary>
    Private Function Start() As CadHost.Host
        Dim host = StartPlugIn()
        pHost = host
        ' Answers each modal form the plug-in opens: it presses CMD_OK where the form has one (the
        ' attribute form of a drop), otherwise picks the first entry of the theme list LST_Themes,
        ' and closes any other form so that the command does not wait.
        AnswerModal = Sub(f)
                          Dim ok = PlugInStart.Controls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Name = "CMD_OK")
                          Dim themes = PlugInStart.Controls(f).OfType(Of ListBox)().FirstOrDefault(Function(l) l.Name = "LST_Themes")
                          If ok IsNot Nothing Then
                              ok.PerformClick()
                          ElseIf themes IsNot Nothing Then
                              themes.SelectedIndex = 0
                          Else
                              f.Close()
                          End If
                      End Sub
        Return host
    End Function

    Private Shared ReadOnly Property Doc As Bricscad.ApplicationServices.Document

        Get
            ' All helpers work on the active document, so a document opened by a test becomes
            ' their target.
            Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    Private Shared ReadOnly Property Info As OOCDrawingInfo
        Get
            ' The drawing information of the kernel connection's active document; its default
            ' property reads and writes settings by name, and getDispRepInfo gives one
            ' representation's settings.
            Return OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCDrawingInfo
        End Get
    End Property

    Private Shared Function ModelSpace(tr As Transaction, mode As Teigha.DatabaseServices.OpenMode) As BlockTableRecord
        ' Opens the block table for read and model space in the given mode, both within the
        ' caller's transaction.
        Return CType(tr.GetObject(CType(tr.GetObject(Doc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), mode), BlockTableRecord)
    End Function

    ''' <summary>Adds an entity to model space.</summary>
    Private Shared Function Add(ent As Entity) As ObjectId
        ' The document is locked because the entity is added from outside a command; without
        ' Commit the new entity would be rolled back.
        Using lock = Doc.LockDocument(), tr = Doc.Database.TransactionManager.StartTransaction()
            Dim id = ModelSpace(tr, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            tr.Commit()
            Return id
        End Using
    End Function

    ''' <summary>A polyline through the points (x, y pairs).</summary>
    Private Shared Function AddPolyline(closed As Boolean, ParamArray xy As Double()) As ObjectId
        Dim pl As New Polyline()
        For i = 0 To xy.Length - 1 Step 2
            ' The vertex index is i \ 2: for xy = (10, 10, 30, 10), i = 0 gives vertex 0 at (10,
            ' 10) and i = 2 gives vertex 1 at (30, 10), so xy must hold whole pairs.
            pl.AddVertexAt(i \ 2, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        pl.Closed = closed
        Return Add(pl)
    End Function

    ''' <summary>Drops the object type onto the drawing (assign CAD geometry) and answers its prompts: a
    ''' point on the polyline, or the position of a point object.</summary>
    Private Shared Function Assign(host As CadHost.Host, objectID As String, ParamArray answers As String()) As String
        ' The action type AssignCAD makes the drop command assign existing geometry instead of
        ' drawing new geometry. The object type is set as the last dropped one, the command is
        ' queued, and RunCommand("") runs it, taking the answers in order.
        OOC_UiMain.OOCMainUI.ActionType = OOCKernelConnDoc.OOCActionType.AssignCAD
        OOCDocCommands.OOCLastDropped_OOCObject = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(objectID), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        OOCDocCommands.OOCCommandStartFromInternal("OOCDropTarget")
        Return host.RunCommand("", answers)
    End Function

    ''' <summary>Runs an OOCDocCommands Sub as the palette queues it, its prompts answered.</summary>
    Private Shared Function Queued(host As CadHost.Host, name As String, ParamArray answers As String()) As String
        ' The command is queued as the palette queues it, and the empty RunCommand then runs it
        ' with the given answers.
        OOCDocCommands.OOCCommandStartFromInternal(name)
        Return host.RunCommand("", answers)
    End Function

    ''' <summary>The entities of model space on the layer, in draw order.</summary>
    Private Shared Function OnLayer(layerName As String) As List(Of Entity)
        Dim result As New List(Of Entity)
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            Dim ms = ModelSpace(tr, Teigha.DatabaseServices.OpenMode.ForRead)
            ' GetFullDrawOrder gives the IDs from bottom to top, so the result lists the entities
            ' in the order they are drawn.
            For Each id As ObjectId In CType(tr.GetObject(ms.DrawOrderTableId, Teigha.DatabaseServices.OpenMode.ForRead), DrawOrderTable).GetFullDrawOrder(0)
                Dim e = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Entity)
                ' Layer names are compared regardless of case.
                If String.Equals(e.Layer, layerName, StringComparison.OrdinalIgnoreCase) Then result.Add(e)
            Next
        End Using
        Return result
    End Function

    Private Shared Function Attribute(br As BlockReference, tag As String) As AttributeReference
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            ' Gives the first attribute whose tag matches exactly (= compares case-sensitively),
            ' or Nothing if the block has none.
            For Each id As ObjectId In br.AttributeCollection
                Dim ar = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), AttributeReference)
                If ar.Tag = tag Then Return ar
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>A terrain model named Gelaende over X, Y 0..100: Z = 100 + X/10 + Y/10 (a polyface mesh of one four-sided face).</summary>
    Private Shared Sub AddTerrain()
        Using lock = Doc.LockDocument(), tr = Doc.Database.TransactionManager.StartTransaction()
            Dim mesh As New PolyFaceMesh()
            ' The mesh is added to model space before its vertices and face record, because these
            ' are appended to a mesh that is already in the database.
            ModelSpace(tr, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(mesh)
            tr.AddNewlyCreatedDBObject(mesh, True)
            ' The corner heights follow Z = 100 + X/10 + Y/10; for example, (100, 0) gives 100 +
            ' 10 + 0 = 110. A single plane face thus gives that height everywhere inside it.
            For Each p In {New Point3d(0, 0, 100), New Point3d(100, 0, 110), New Point3d(100, 100, 120), New Point3d(0, 100, 110)}
                Dim v As New PolyFaceMeshVertex(p)
                mesh.AppendVertex(v)
                tr.AddNewlyCreatedDBObject(v, True)
            Next
            ' Face record indices are 1-based and refer to the four vertices just appended.
            Dim f As New FaceRecord(1, 2, 3, 4)
            mesh.AppendFaceRecord(f)
            tr.AddNewlyCreatedDBObject(f, True)
            ' The application name is registered first, because extended data under an
            ' unregistered name is rejected.
            Dim apps = CType(tr.GetObject(Doc.Database.RegAppTableId, Teigha.DatabaseServices.OpenMode.ForWrite), RegAppTable)
            Dim app As New RegAppTableRecord() With {.Name = TORTERIO.HMap.HMapDGM.DgmAppName}
            apps.Add(app)
            tr.AddNewlyCreatedDBObject(app, True)
            ' Group code 1001 names the application and 1000 carries the terrain's name, Gelaende,
            ' which Draw3D selects.
            mesh.XData = New ResultBuffer(New TypedValue(1001, TORTERIO.HMap.HMapDGM.DgmAppName), New TypedValue(1000, "Gelaende"))
            tr.Commit()
        End Using
    End Sub

    ''' <summary>The 3D representation on, drawn on the terrain Gelaende.</summary>
    Private Shared Sub Draw3D()
        AddTerrain()
        ' Turns on updating of the 3D representations, names the terrain to draw on, and activates
        ' representation 4.
        Info("OOCUpdate3DDispReps") = True
        Info("OOCDgmName") = "Gelaende"
        Info.getDispRepInfo("4").Active = 1
    End Sub

    Private Shared Function Vertices(tr As Transaction, mesh As PolyFaceMesh) As List(Of Point3d)
        ' Iterating a polyface mesh gives the IDs of both its vertices and its face records;
        ' OfType keeps only the vertices.
        Return mesh.Cast(Of ObjectId)().Select(Function(id) tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead)).OfType(Of PolyFaceMeshVertex)().Select(Function(v) v.Position).ToList()
    End Function

    ' ---------------- job 1: draw and regenerate ----------------

    <Fact>
    Public Sub AnAssignedAreaGetsItsOutlineAndFill_DeleteErasesThem_RegenDrawsThemAgain()
        Dim host = Start()
        ' A 20 × 10 rectangle, so both the outline and the fill enclose 200; the answer 20,10 is a
        ' point on its lower edge.
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "301", "20,10")

        Dim outline = Assert.IsType(Of Polyline)(Assert.Single(OnLayer("DR_WIESE_UMRISS")))
        Assert.Equal(4, outline.NumberOfVertices)
        Assert.Equal(200, Assert.IsType(Of Hatch)(Assert.Single(OnLayer("DR_WIESE_FUELLUNG"))).Area, 6)

        ' Deleting erases both entities of the representation, and the regeneration below draws
        ' them again from the assignment.
        OOCDocCommands.DrawingDispRep_Delete()
        Assert.Empty(OnLayer("DR_WIESE_UMRISS"))
        Assert.Empty(OnLayer("DR_WIESE_FUELLUNG"))

        host.RunCommand("OOCDispRepRegen")
        Assert.Single(OnLayer("DR_WIESE_UMRISS"))
        Assert.Equal(200, Assert.IsType(Of Hatch)(Assert.Single(OnLayer("DR_WIESE_FUELLUNG"))).Area, 6)

        ' a solid fill is not exploded, so it stays when exploding is on
        SolidExploded("301", "3012")
        host.RunCommand("OOCDispRepRegen")
        Assert.Equal(200, Assert.IsType(Of Hatch)(Assert.Single(OnLayer("DR_WIESE_FUELLUNG"))).Area, 6)
    End Sub

    ''' <summary>Gives the draw function the pattern SOLID and turns exploding on.</summary>
    Private Shared Sub SolidExploded(objectId As String, drawFuncId As String)
        ' This changes the loaded configuration in memory; it takes effect at the next
        ' regeneration.
        Dim props = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(objectId).OOCDrawFuncColl(False)(drawFuncId), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
        props.HatchPatternName = "SOLID"
        props.EntExplode = True
    End Sub

    <Fact>
    Public Sub Band_HatchesAStripAlongTheOutline()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "306", "20,10")
        ' Width 2 at 1:500 gives a strip 1 wide along the 60 long outline
        Assert.Equal(60, Assert.IsType(Of Hatch)(Assert.Single(OnLayer("DR_GEBAEUDE_BAND"))).Area, 3)

        ' With a solid pattern and exploding on, the band stays a single hatch of the same area.
        SolidExploded("306", "3061")
        host.RunCommand("OOCDispRepRegen")
        Assert.Equal(60, Assert.IsType(Of Hatch)(Assert.Single(OnLayer("DR_GEBAEUDE_BAND"))).Area, 3)
    End Sub

    <Fact>
    Public Sub SegmentedFill_HatchesEveryOtherStrip()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "304", "20,10")
        ' strips 2 and 1 high (4 and 2 at 1:500) across the 20 × 10 area: the 2-high ones and the last are hatched
        Dim hatches = OnLayer("DR_ACKER").OfType(Of Hatch)().ToList()
        ' The areas are sorted, so the order in which the hatches were drawn does not matter.
        ' Strips of 2, 1, 2, 1, 2 and 1 cover 9 of the 10, and the last strip is cut to 1, which
        ' gives 20 × 2 = 40 three times and 20 × 1 = 20.
        Assert.Equal({40.0, 40.0, 40.0, 20.0}, hatches.Select(Function(h) Math.Round(h.Area, 6)).OrderByDescending(Function(a) a))

        SolidExploded("304", "3041")
        host.RunCommand("OOCDispRepRegen")
        hatches = OnLayer("DR_ACKER").OfType(Of Hatch)().ToList()
        Assert.Equal({40.0, 40.0, 40.0, 20.0}, hatches.Select(Function(h) Math.Round(h.Area, 6)).OrderByDescending(Function(a) a))
    End Sub

    <Fact>
    Public Sub BlockFill_PutsTheSymbolOnAGridInsideTheArea()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "305", "20,10")
        Dim positions = OnLayer("DR_GEBUESCH").Cast(Of BlockReference)().Select(Function(b) b.Position).ToList()
        ' With a grid of 5, X takes 10, 15, 20, 25 and 30, and Y takes 10, 15 and 20, on the
        ' border included: 5 × 3 = 15 symbols.
        Assert.Equal(15, positions.Count)
        Assert.All(positions, Sub(p) Assert.True(p.X >= 10 AndAlso p.X <= 30 AndAlso p.Y >= 10 AndAlso p.Y <= 20 AndAlso p.X Mod 5 = 0 AndAlso p.Y Mod 5 = 0))
    End Sub

    <Fact>
    Public Sub BlockFill_TurnsTheSymbolsByTheConfiguredRotation_ExplodedTheirPartsLieOnItsLayer()
        Dim host = Start()
        Dim fill = CType(OOC_UiMain.OOCConfigData.OOCObjectColl("305").OOCDrawFuncColl(False)("3051"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
        ' The rotation is set before the drop, so that the very first drawing uses it.
        fill.RotationRad = 0.5
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "305", "20,10")
        Assert.All(OnLayer("DR_GEBUESCH").Cast(Of BlockReference)(), Sub(b) Assert.Equal(0.5, b.Rotation, 6))

        ' Once exploding is on, the regeneration replaces the blocks by their parts, which stay on
        ' the same layer.
        fill.EntExplode = True
        host.RunCommand("OOCDispRepRegen")
        Assert.NotEmpty(OnLayer("DR_GEBUESCH"))
        Assert.DoesNotContain(OnLayer("DR_GEBUESCH"), Function(e) TypeOf e Is BlockReference)
    End Sub

    <Fact>
    Public Sub LineSymbols_AlongTheLine_AtTheInnerVertex_AtTheStart()
        Dim host = Start()
        ' The line runs 30 along X, then about 14.1 diagonally, so posts every 10 from the start
        ' fall at 0, 10, 20 and 30, with a fifth on the diagonal segment.
        AddPolyline(False, 0, 50, 30, 50, 40, 60)
        Assign(host, "203", "10,50")
        Dim posts = OnLayer("DR_ZAUN_PFOSTEN").Cast(Of BlockReference)().Select(Function(b) b.Position).ToList()
        Assert.Equal({New Point3d(0, 50, 0), New Point3d(10, 50, 0), New Point3d(20, 50, 0), New Point3d(30, 50, 0)}, posts.Take(4))
        Assert.Equal(5, posts.Count)
        ' The corner symbol sits only at the one inner vertex, (30, 50), and the gate sits at the
        ' start at scale 1.
        Assert.Equal(New Point3d(30, 50, 0), CType(Assert.Single(OnLayer("DR_ZAUN_ECKEN")), BlockReference).Position)
        Dim gate = CType(Assert.Single(OnLayer("DR_ZAUN_TOR")), BlockReference)
        Assert.Equal(New Point3d(0, 50, 0), gate.Position)
        Assert.Equal(1.0, gate.ScaleFactors.X, 6)
    End Sub

    <Fact>
    Public Sub PointSymbolAndLabel()
        Dim host = Start()
        Assign(host, "101", "50,40")
        Dim symbol = CType(Assert.Single(OnLayer("DR_BAEUME_SYMBOL")), BlockReference)
        Assert.Equal(New Point3d(50, 40, 0), symbol.Position)
        ' The symbol is scaled by 0.5 at this representation's scale.
        Assert.Equal(0.5, symbol.ScaleFactors.X, 6)
        Dim label = CType(Assert.Single(OnLayer("DR_BAEUME_BESCHRIFTUNG")), BlockReference)
        Assert.NotNull(Attribute(label, "TEXT"))
    End Sub

    <Fact>
    Public Sub Extrude_BuildsWallsAndRoofFromTheTerrain_TheDrawingSavesAndReadsThemBack()
        Dim host = Start()
        Draw3D()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "306", "20,10")
        ' The walls are a single polyface mesh on the 3D layer.
        Dim walls = OnLayer("DR_GEBAEUDE_3D").OfType(Of PolyFaceMesh)().Single()
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            ' base: the lowest terrain height under the outline (at 10,10: 102), height 6
            Assert.Equal({102.0, 108.0}, Vertices(tr, walls).Select(Function(p) Math.Round(p.Z, 6)).Distinct().OrderBy(Function(z) z))
        End Using
        ' The roof is a region covering the 20 × 10 outline.
        Assert.Equal(200, OnLayer("DR_GEBAEUDE_3D").OfType(Of Region)().Single().Area, 6)
        Dim file = TempPath("DisplayTests_3d.dxf")
        ' Saving to DXF and opening the file again shows that the mesh and the region survive in
        ' the file; Doc then refers to the reopened document.
        host.RunCommand("SAVEAS", file)
        host.RunCommand("OPEN", file)
        Assert.Equal(file, Doc.Name)
        Assert.Single(OnLayer("DR_GEBAEUDE_3D").OfType(Of PolyFaceMesh)())
        Dim roof = OnLayer("DR_GEBAEUDE_3D").OfType(Of Region)().Single()
        Assert.Equal(200, roof.Area, 6)
        ' The roof lies at the base plus the height: 102 + 6 = 108.
        Assert.Equal(108, roof.GeometricExtents.MinPoint.Z, 6)
    End Sub

    <Fact>
    Public Sub Terrain_ACutCopyLowered_AndTheTreeOnTheTerrain()
        Dim host = Start()
        Draw3D()
        AddPolyline(True, 50, 50, 60, 50, 60, 60, 50, 60)
        ' The pit covers 50..60 in X and Y; its terrain copy must lie 2 below the terrain at every
        ' vertex.
        Assign(host, "307", "55,50")
        Dim pit = OnLayer("DR_BAUGRUBE_DGM").OfType(Of PolyFaceMesh)().Single()
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            Dim pts = Vertices(tr, pit)
            Assert.True(pts.Count >= 4)
            Assert.All(pts, Sub(p) Assert.Equal(100 + p.X / 10 + p.Y / 10 - 2, p.Z, 6))
            Assert.Equal(50.0, pts.Min(Function(p) p.X))
            Assert.Equal(60.0, pts.Max(Function(p) p.Y))
        End Using
        ' The tree at (40, 20) lands on the terrain at 100 + 4 + 2 = 106.
        Assign(host, "101", "40,20")
        Assert.Equal(New Point3d(40, 20, 106), CType(Assert.Single(OnLayer("DR_BAEUME_3D")), BlockReference).Position)
    End Sub

    ' ---------------- the rules ----------------

    <Fact>
    Public Sub DrawFilter_AFormulaThatAnswersFalseDrawsNothing()
        Dim host = Start()
        AddPolyline(False, 0, 50, 30, 50)
        Assign(host, "203", "10,50")
        ' Durchmesser is 100: "< 150" draws, ">= 150" does not
        Assert.Single(OnLayer("DR_ZAUN_DUENN"))
        Assert.Empty(OnLayer("DR_ZAUN_DICK"))
    End Sub

    <Fact>
    Public Sub DisplayScale_TheWaterLineWithItsLabel_DrawnAtAnotherScaleItsWidthScales()
        Dim host = Start()
        AddPolyline(False, 0, 0, 30, 0)
        Assign(host, "201", "10,0")
        ' The line's width is 0.25 at 1:500.
        Assert.Equal(0.25, CType(Assert.Single(OnLayer("DR_WASSER")), Polyline).ConstantWidth, 6)
        Assert.Equal("W", CType(Assert.Single(OnLayer("DR_WASSER_BESCHRIFTUNG")), DBText).TextString)

        ' At M2 = 2 the same line is drawn ten times as wide, 2.5.
        Info.getDispRepInfo("1").M2 = 2 ' 1:5000
        host.RunCommand("OOCDispRepRegen")
        Assert.Equal(2.5, CType(Assert.Single(OnLayer("DR_WASSER")), Polyline).ConstantWidth, 6)
    End Sub

    <Fact>
    Public Sub SubObjectAnnotations_AreStackedBelowEachOther()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        ' Object type 308 has sub-objects, each with its own label: Wiese and Mischwald.
        Assign(host, "308", "20,10")
        Dim meadow = CType(OnLayer("DR_WIESE_BESCHRIFTUNG").Single(), BlockReference)
        Dim wood = CType(OnLayer("DR_WALD_BESCHRIFTUNG").Single(), BlockReference)
        Assert.Equal("Wiese", Attribute(meadow, "TEXT").TextString)
        Assert.Equal("Mischwald", Attribute(wood, "TEXT").TextString)
        ' Both labels share the same X and differ only in Y.
        Assert.Equal(meadow.Position.X, wood.Position.X, 6)
        ' one label below the other: apart by more than a text's height
        Assert.True(meadow.Position.Y - wood.Position.Y > Attribute(meadow, "TEXT").Height, (meadow.Position.Y - wood.Position.Y).ToString())
    End Sub

    <Fact>
    Public Sub DissolvedOutline_OneOutlineAroundNeighbouringAreasOfTheSameKind()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "305", "20,10")
        AddPolyline(True, 30, 10, 50, 10, 50, 20, 30, 20)
        ' The second rectangle shares the edge x = 30 with the first.
        Assign(host, "305", "40,10")
        host.RunCommand("OOCDispRepRegen")
        Dim outline = CType(Assert.Single(OnLayer("DR_GEBUESCH_UMRISS")), Polyline)
        ' After the regeneration a single outline runs around both rectangles, 40 × 10 = 400, with
        ' only its four corners, since the shared edge is gone.
        Assert.Equal(400, outline.Area, 6)
        Assert.Equal(4, outline.NumberOfVertices)
    End Sub

    <Fact>
    Public Sub OutlineOffset_IntoTheArea_TheOuterRingInward_TheIslandsRingOutward()
        Dim host = Start()
        ' the meadow's outline 2 (1 at 1:500) to the inside of the area
        CType(OOC_UiMain.OOCConfigData.OOCObjectColl("301").OOCDrawFuncColl(False)("3011"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA.OffsetDist = -2
        AddPolyline(True, 0, 0, 100, 0, 100, 80, 0, 80)
        AddPolyline(True, 20, 20, 20, 40, 40, 40, 40, 20) ' the island clockwise, the outer ring not
        ' The island is assigned to object type 302 first; the area of type 301 is then picked on
        ' its outer ring at (100, 40).
        Assign(host, "302", "40,30")
        Assign(host, "301", "100,40")
        ' An offset of -2 is 1 at 1:500: the outer ring 100 × 80 shrinks to 98 × 78 = 7644, and
        ' the island 20 × 20 grows to 22 × 22 = 484.
        Assert.Equal({22.0 * 22, 98.0 * 78}, OnLayer("DR_WIESE_UMRISS").Select(Function(e) Math.Round(CType(e, Polyline).Area, 6)).OrderBy(Function(a) a))
    End Sub

    ' ---------------- job 2: annotations ----------------

    <Fact>
    Public Sub Labels_AtTypedPositions_TheThemeFromThePopupWhereSeveralObjectsHit()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "301", "20,10")
        ' The tree at (25, 15) lies inside the area, so a pick there hits two objects.
        Assign(host, "101", "25,15")
        ModalTexts.Clear()
        ' When the pick hits several objects, a popup asks for the theme, and this answer selects
        ' the entry Flaechen.
        AnswerModal = Sub(f)
                          Dim themes = PlugInStart.Controls(f).OfType(Of ListBox)().Single()
                          themes.SelectedIndex = themes.Items.Cast(Of Object)().ToList().FindIndex(Function(i) themes.GetItemText(i) = "Flaechen")
                      End Sub

        ' The first point hits both objects, the second hits only the area, and the empty answer
        ' ends the command.
        Queued(host, "OOCAnnotation_Create", "25,15", "15,15", "")

        ' The popup's text shows it was opened for the ambiguous pick.
        Assert.Contains(ModalTexts, Function(t) t.StartsWith("Thema wählen"))
        Dim labels = OnLayer("DR_WIESE_BESCHRIFTUNG").Cast(Of BlockReference)().Select(Function(b) b.Position).ToList()
        Assert.Contains(New Point3d(25, 15, 0), labels)
        Assert.Contains(New Point3d(15, 15, 0), labels)
    End Sub

    <Fact>
    Public Sub Labels_FromPointsInTheDrawing_AndForObjectsWithoutInAWindow()
        Dim host = Start()
        ' Drops then make no labels of their own; the setting is restored in Finally.
        Settings.GeomAdd_AutoSetAnno = False
        Try
            AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
            Assign(host, "301", "20,10")
            AddPolyline(True, 50, 10, 70, 10, 70, 20, 50, 20)
            Assign(host, "301", "60,10")
            Assert.Empty(OnLayer("DR_WIESE_BESCHRIFTUNG"))

            Add(New DBPoint(New Point3d(15, 15, 0)))
            ' The drawing point at (15, 15) is picked with the window 14,14 to 16,16. The label is
            ' placed at its position, and the point is then gone from layer 0.
            host.RunCommand("OOCCreateAnnoFromGeoms", "W", "14,14", "16,16", "", "300")
            Assert.Equal(New Point3d(15, 15, 0), CType(Assert.Single(OnLayer("DR_WIESE_BESCHRIFTUNG")), BlockReference).Position)
            Assert.Empty(OnLayer("0").OfType(Of DBPoint)())

            ' The window covers both areas; only the one without an annotation gets a new one.
            Queued(host, "CreateAnnoByWindow", "0,0", "100,100", "")
            ' the second area, which had none, gets its annotation (a label block on the theme's layer)
            Dim annos = OnLayer("OOC_FLAECHEN").OfType(Of BlockReference)().Select(Function(b) b.Position).ToList()
            Assert.Equal(2, annos.Count)
            Assert.Contains(annos, Function(p) p.X > 50 AndAlso p.X < 70 AndAlso p.Y > 10 AndAlso p.Y < 20)
            ' and the area is drawn again with its label there
            Assert.Contains(OnLayer("DR_WIESE_BESCHRIFTUNG").Cast(Of BlockReference)(), Function(b) b.Position.X > 50 AndAlso b.Position.X < 70)
        Finally
            Settings.GeomAdd_AutoSetAnno = True
        End Try
    End Sub

    <Fact>
    Public Sub AttMove_KeepsTheLabelsAttributeOffsetForTheNextDrawing()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "301", "20,10")
        Dim label = CType(Assert.Single(OnLayer("DR_WIESE_BESCHRIFTUNG")), BlockReference)
        Dim before = Attribute(label, "TEXT").Position

        ' The coordinates are written with the invariant culture, so the answer uses a decimal
        ' point whatever the current culture is.
        Queued(host, "AttMove", before.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & before.Y.ToString(Globalization.CultureInfo.InvariantCulture), "25,18")
        ' After the regeneration the attribute is still at the moved position, so its offset was
        ' stored with the label.
        host.RunCommand("OOCDispRepRegen")

        Dim moved = Attribute(CType(Assert.Single(OnLayer("DR_WIESE_BESCHRIFTUNG")), BlockReference), "TEXT").Position
        Assert.Equal(25.0, moved.X, 3)
        Assert.Equal(18.0, moved.Y, 3)
    End Sub

    <Fact>
    Public Sub LabelLeader_FromWhereTheLabelsBaseLineMeetsTheOutline_ToJustBeforeItsText()
        Dim host = Start()
        Dim label = CType(OOC_UiMain.OOCConfigData.OOCObjectColl("301").OOCDrawFuncColl(False)("3015"), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc).OOCDrawFuncPropsA
        ' Both leader options are switched on in the loaded configuration before the drop.
        label.AnnoLineDraw = True
        label.AnnoLineToBorder = True
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "301", "20,10")
        Dim block = OnLayer("DR_WIESE_BESCHRIFTUNG").OfType(Of BlockReference)().Single()
        Dim leader = OnLayer("DR_WIESE_BESCHRIFTUNG").OfType(Of Line)().Single()
        ' from the nearer edge along the base line, ending a tenth of the text's height before the text
        Assert.Equal(New Point3d(30, block.Position.Y, 0), leader.StartPoint)
        ' The leader ends a tenth of the text height to the right of the block's extents.
        Assert.Equal(block.GeometricExtents.MaxPoint.X + Attribute(block, "TEXT").Height / 10, leader.EndPoint.X, 6)
    End Sub

    ' ---------------- job 3: draw order ----------------

    <Fact>
    Public Sub DrawOrderRegen_PutsTheDisplayEntitiesInTheConfiguredOrder()
        Dim host = Start()
        AddPolyline(False, 0, 15, 40, 15)
        ' The water line crosses the area at y = 15.
        Assign(host, "201", "5,15")
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "301", "20,10")

        RunMenuItem(host, "DrawOrderRegen")

        ' final draw order: solid fill 10 (just below its rank), outline 50 (the default), water line 60
        Dim order As New List(Of String)
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In CType(tr.GetObject(ModelSpace(tr, Teigha.DatabaseServices.OpenMode.ForRead).DrawOrderTableId, Teigha.DatabaseServices.OpenMode.ForRead), DrawOrderTable).GetFullDrawOrder(0)
                Dim layer = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Entity).Layer
                ' Only these three layers are collected, in draw order from bottom to top.
                If {"DR_WIESE_UMRISS", "DR_WIESE_FUELLUNG", "DR_WASSER"}.Contains(layer) Then order.Add(layer)
            Next
        End Using
        Assert.Equal({"DR_WIESE_FUELLUNG", "DR_WIESE_UMRISS", "DR_WASSER"}, order)
    End Sub

    ' ---------------- job 4: the drawing tab ----------------

    <Fact>
    Public Sub DrawingTab_ShowsTheSettings_SwitchingARepresentationOnDrawsOnlyIt_OffErasesOnlyIt()
        Dim host = Start()
        AddPolyline(True, 10, 10, 30, 10, 30, 20, 10, 20)
        Assign(host, "301", "20,10")
        AddPolyline(True, 50, 10, 70, 10, 70, 20, 50, 20)
        Assign(host, "301", "60,10")
        Dim tab = OOC_UiMain.OOCDrawingProperties
        ' The tab lists the representations as checkboxes, and a property grid shows the drawing
        ' information.
        Dim list = PlugInStart.Controls(tab).OfType(Of CheckedListBox)().Single(Function(c) c.Name = "LST_DispReps")
        Dim grid = PlugInStart.Controls(tab).OfType(Of PropertyGrid)().Single(Function(c) c.Name = "PROPGRID_DrawingInfo")
        ' The terrain name OOCDgmName is one of the grid's properties.
        Assert.Contains("OOCDgmName", ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject).Cast(Of ComponentModel.PropertyDescriptor)().Select(Function(p) p.Name))
        ' the representation only for exchange (SHP) has nothing to draw
        Assert.Equal({"Plan (1:500)", "Uebersicht (1:5000)", "3D (1:500)"}, list.Items.Cast(Of Object)().Select(Function(i) i.ToString()))

        ' Checking item 1 sets representation 2 active and draws only it: one overview entity for
        ' each area, while the outlines stay at two.
        list.SetItemChecked(1, True)
        Assert.Equal(2, OnLayer("DR_WIESE_UMRISS").Count)
        Assert.Equal(2, OnLayer("DR_WIESE_UEBERSICHT").Count)
        Assert.Equal(1, Info.getDispRepInfo("2").Active)

        ' Unchecking erases only the overview entities and leaves the plan's outlines.
        list.SetItemChecked(1, False)
        Assert.Equal(2, OnLayer("DR_WIESE_UMRISS").Count)
        Assert.Empty(OnLayer("DR_WIESE_UEBERSICHT"))
    End Sub

End Class

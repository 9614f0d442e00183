''' <summary>
''' Exchange, plot and reports: shapefiles in and out (the example configuration's display
''' representation "SHP" with the shapes BAEUME, LEITUNGEN and FLAECHEN), DWG and IFC export, plotting
''' by sheet blocks, the two reports and the formula test program, and the DevEnv tab's layout drawings and
''' legend blocks of multi-storey areas, each started as the program starts it.
''' </summary>
Public Class ExchangeTests
    Implements IDisposable

    ''' <summary>Each test ends with the plug-in stopped, also when it fails.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance of the class for each test and disposes it after that test,
        ' so every test hands the next one a stopped plug-in. The host is taken from
        ' CadHost.Host.Current because the tests keep theirs only in locals.
        StopPlugIn(CadHost.Host.Current)
    End Sub

    ''' <summary>
    ''' Shared factory behind Square and the example shapes, so all test geometries are built with
    ''' the same default settings.
    ''' </summary>
    Private Shared ReadOnly Gf As New GeometryFactory()

    ''' <summary>A new empty folder for the test's files.</summary>
    Private Shared Function NewFolder(name As String) As String
        ' A leftover folder of the same name is deleted with everything in it, so a test sees only
        ' the files it writes in this run.
        Dim dir = TempPath("ooc_exchange_" & name)
        If IO.Directory.Exists(dir) Then IO.Directory.Delete(dir, True)
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Writes a shapefile: one record per geometry, its attributes as name/value pairs.</summary>
    Private Shared Sub WriteShp(fileName As String, ParamArray records As Tuple(Of Geometry, Object())())
        ' Each record's object array alternates name and value, read in pairs (i, i+1).
        ' "NR","B1","ART","Linde","HOEHE",12 gives the fields NR, ART and HOEHE. An odd count
        ' fails at i+1 with an index error.
        Dim features = records.Select(Function(r)
                                          Dim atts As New NetTopologySuite.Features.AttributesTable()
                                          For i = 0 To r.Item2.Length - 1 Step 2
                                              atts.Add(CStr(r.Item2(i)), r.Item2(i + 1))
                                          Next
                                          ' Cast to IFeature so the Select yields the sequence
                                          ' type that Shapefile.WriteAllFeatures takes.
                                          Return CType(New NetTopologySuite.Features.Feature(r.Item1, atts), NetTopologySuite.Features.IFeature)
                                      End Function)
        ' Writes the .shp, .shx and .dbf beside fileName. Each call here passes geometries of a
        ' single kind (points, lines or polygons), as one shapefile holds one shape type.
        Shapefile.WriteAllFeatures(features, fileName)
    End Sub

    ''' <summary>
    ''' Pairs a geometry with its name/value array; the ParamArray lets callers list the attributes
    ''' inline.
    ''' </summary>
    Private Shared Function Rec(g As Geometry, ParamArray atts As Object()) As Tuple(Of Geometry, Object())
        Return Tuple.Create(g, atts)
    End Function

    Private Shared Function Square(x As Double, y As Double, size As Double) As Polygon
        ' The ring runs up, right, down and back to its first coordinate, which closes it
        ' (clockwise, the outer-ring order of shapefiles). Square(100, 100, 20) covers 100..120 on
        ' both axes, an area of 400.
        Return Gf.CreatePolygon({New Coordinate(x, y), New Coordinate(x, y + size), New Coordinate(x + size, y + size), New Coordinate(x + size, y), New Coordinate(x, y)})
    End Function

    ''' <summary>The example's three shapes in the folder: two trees (a lime, which the configuration
    ''' takes, and an oak, which it does not), a water pipe and a meadow.</summary>
    Private Shared Sub WriteExampleShapes(dir As String)
        ' The lime B1 at 10,20 is the one the import keeps; the oak B2 at 30,20 ends on
        ' SHPInErr_BAEUME in the import test.
        WriteShp(IO.Path.Combine(dir, "BAEUME.shp"),
                 Rec(Gf.CreatePoint(New Coordinate(10, 20)), "NR", "B1", "ART", "Linde", "HOEHE", 12),
                 Rec(Gf.CreatePoint(New Coordinate(30, 20)), "NR", "B2", "ART", "Eiche", "HOEHE", 8))
        ' The pipe runs 50 along x and then 40 along y, a length of 90, which the export test
        ' checks after the round trip.
        WriteShp(IO.Path.Combine(dir, "LEITUNGEN.shp"),
                 Rec(Gf.CreateLineString({New Coordinate(0, 0), New Coordinate(50, 0), New Coordinate(50, 40)}), "MEDIUM", "Wasser", "DN", 150, "MAT", "GG"))
        ' A 20 x 20 square, so 400 is the area both the import (AreaNetto) and the export
        ' (Geometry.Area) must give.
        WriteShp(IO.Path.Combine(dir, "FLAECHEN.shp"),
                 Rec(Square(100, 100, 20), "NUTZUNG", "Wiese", "NAME", "Festwiese"))
    End Sub

    ''' <summary>Answers the shape exchange dialog: the folders, the display representation "SHP".</summary>
    Private Shared Function FillExchangeDialog(sourceDir As String, Optional destDir As String = "", Optional scaleFilter As Integer = 0) As Action(Of Form)
        ' The action answers every modal form the menu item opens. Any form other than the
        ' exchange dialog, such as a message box, is closed with its button lowest in tab order,
        ' so the command goes on.
        Return Sub(f)
                   If f.Name <> "F_Exchange_ShapeTORTERIO" Then
                       Controls(f).OfType(Of Button)().OrderBy(Function(b) b.TabIndex).First().PerformClick()
                       Return
                   End If
                   ' Finds a control by name; First throws if the dialog has no control of that
                   ' name, so a renamed control fails the test at once.
                   Dim c = Function(name As String) Controls(f).First(Function(x) x.Name = name)
                   c("TXT_SourceDir").Text = sourceDir
                   c("TXT_DestDir").Text = destDir
                   ' 0 unless the caller passes a scale; the scale filter test passes 1000.
                   CType(c("NUM_ExportScaleFilter"), NumericUpDown).Value = scaleFilter
                   CType(c("CBO_DispRep"), ComboBox).SelectedItem = "SHP"
                   ' Clicking OK closes the dialog and hands control back to the running menu
                   ' item.
                   CType(c("CMD_OK"), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>The types of the model space's entities.</summary>
    Private Shared Function ModelSpaceTypes() As List(Of Type)
        ' The active document is the drawing the plug-in was started on.
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' A read-only transaction that is never committed; disposing it aborts it, so nothing in
        ' the drawing changes.
        Using tr = doc.TransactionManager.StartTransaction()
            ' One Type per model space entity, in model space order; the plot test uses it to
            ' check that no RasterImage is left.
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database).Cast(Of Teigha.DatabaseServices.ObjectId)().Select(Function(id) tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead).GetType()).ToList()
        End Using
    End Function

    ''' <summary>The layers of the model space's entities.</summary>
    Private Shared Function ModelSpaceLayers() As List(Of String)
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using tr = doc.TransactionManager.StartTransaction()
            Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database)
            ' Every model space object is cast to Entity to read its layer. A duplicate layer name
            ' appears once per entity, which Contains does not mind.
            Return ms.Cast(Of Teigha.DatabaseServices.ObjectId)().Select(Function(id) CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity).Layer).ToList()
        End Using
    End Function

    ''' <summary>Empty template shapefiles of the example's three shapes (with a PRJ for BAEUME) in a new
    ''' folder, their extensions in capitals as the export looks for them.</summary>
    Private Shared Sub WriteTemplates(dir As String)
        ' Also creates missing parent folders; the templates folder is a subfolder of the test
        ' folder.
        IO.Directory.CreateDirectory(dir)
        ' c makes a character field 30 wide; n makes a 32-bit integer numeric field.
        Dim c = Function(name As String) CType(New NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField(name, 30), NetTopologySuite.IO.Esri.Dbf.Fields.DbfField)
        Dim n = Function(name As String) CType(New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field(name), NetTopologySuite.IO.Esri.Dbf.Fields.DbfField)
        ' The templates list their fields in an order other than that of the import shapefiles
        ' (HOEHE before ART, DN first). The export test reads the written attributes by name, so
        ' field order does not affect its checks.
        Dim templates As New Dictionary(Of String, Tuple(Of ShapeType, NetTopologySuite.IO.Esri.Dbf.Fields.DbfField())) From {
            {"BAEUME", Tuple.Create(ShapeType.Point, {c("NR"), n("HOEHE"), c("ART")})},
            {"LEITUNGEN", Tuple.Create(ShapeType.PolyLine, {n("DN"), c("MAT"), c("MEDIUM")})},
            {"FLAECHEN", Tuple.Create(ShapeType.Polygon, {c("NAME"), c("NUTZUNG")})}}
        For Each t In templates
            ' Each template file gets its extension in capitals, e.g. BAEUME.SHP, BAEUME.SHX and
            ' BAEUME.DBF.
            Dim f = Function(ext As String) IO.File.Create(IO.Path.Combine(dir, t.Key & ext))
            ' The writer is opened and closed with no records, which leaves empty shapefiles with
            ' only their headers and field definitions. Using disposes its resources in reverse
            ' order, so the writer finishes before its three streams close.
            Using shp = f(".SHP"), shx = f(".SHX"), dbf = f(".DBF"), w = Shapefile.OpenWrite(shp, shx, dbf, Nothing, New NetTopologySuite.IO.Esri.Shapefiles.Writers.ShapefileWriterOptions(t.Value.Item1, t.Value.Item2))
            End Using
        Next
        ' Any text will do here; the export test compares the copied BAEUME.PRJ with exactly this
        ' content.
        IO.File.WriteAllText(IO.Path.Combine(dir, "BAEUME.PRJ"), "LOCAL_CS[""Test""]")
    End Sub

    ''' <summary>The records of an exported shapefile: its attributes by field name.</summary>
    Private Shared Function ReadShp(fileName As String) As List(Of NetTopologySuite.Features.Feature)
        ' The DBF's extension follows the case of the SHP's: "out/BAEUME.SHP" becomes
        ' "out/BAEUME.DBF", a lower-case name gives ".dbf". The SHX is not opened, as the reader
        ' needs only these two.
        Using shp = IO.File.OpenRead(fileName), dbf = IO.File.OpenRead(IO.Path.ChangeExtension(fileName, If(fileName.EndsWith(".SHP"), ".DBF", ".dbf")))
            ' ToList reads every feature before the Using closes the two streams.
            Return Shapefile.ReadAllFeatures(shp, dbf).ToList()
        End Using
    End Function

    ''' <summary>A new empty drawing file plan.dwg in the folder (the host keeps drawings as DXF).</summary>
    Private Shared Function NewDrawingFile(dir As String) As String
        Dim fileName = IO.Path.Combine(dir, "plan.dwg")
        ' A new database with its default objects (the first True) and no document (the second
        ' True), saved straight to a file and closed.
        Using db As New Teigha.DatabaseServices.Database(True, True)
            db.SaveAs(fileName, Teigha.DatabaseServices.DwgVersion.AC1032)
        End Using
        Return fileName
    End Function

    ''' <summary>Starts the plug-in on a new drawing file in the folder and imports the example shapes written there.</summary>
    Private Shared Function StartWithImportedShapes(dir As String) As CadHost.Host
        ' The shapes must be in the folder before the import runs, and the answer to the modal
        ' dialog must be set before the menu item runs, because the dialog blocks until it is
        ' answered.
        WriteExampleShapes(dir)
        Dim host = StartPlugIn(NewDrawingFile(dir))
        AnswerModal = FillExchangeDialog(dir)
        ' The dialog points the import at the same folder; the destination stays empty for an
        ' import.
        RunMenuItem(host, "OOCExchange_ShapeImportFromISHSHP")
        Return host
    End Function


    ''' <summary>Clicks OK of the modal form (a message box: its first button).</summary>
    Private Shared Sub ClickOK(f As Form)
        ' A dialog's OK button is found by its name; a message box has no CMD_OK, so its button
        ' first in tab order is clicked instead. First throws if the form has no button at all.
        Dim ok = Controls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Name = "CMD_OK")
        If ok Is Nothing Then ok = Controls(f).OfType(Of Button)().OrderBy(Function(b) b.TabIndex).First()
        ok.PerformClick()
    End Sub

    ''' <summary>Adds the entity to the model space of the active drawing; its handle.</summary>
    Private Shared Function AddToModelSpace(ent As Teigha.DatabaseServices.Entity) As String
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' The document is locked because the tests write to it from outside a command; without the
        ' lock the write to model space fails.
        Using lck = doc.LockDocument(), tr = doc.TransactionManager.StartTransaction()
            Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
            ms.AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            ' Only after the commit is the entity part of the drawing; its handle, returned as
            ' text, is what the DWG export later puts in the file name.
            tr.Commit()
        End Using
        Return ent.Handle.ToString()
    End Function

    ''' <summary>
    ''' The arguments are x,y pairs; each vertex is appended at the current end, with bulge 0
    ''' (straight segments) and width 0. The polyline stays open: Polyline2d(0,0, 10,0) is one
    ''' segment.
    ''' </summary>
    Private Shared Function Polyline2d(ParamArray xy As Double()) As Teigha.DatabaseServices.Polyline
        Dim pl As New Teigha.DatabaseServices.Polyline()
        For i = 0 To xy.Length - 1 Step 2
            pl.AddVertexAt(pl.NumberOfVertices, New Teigha.Geometry.Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        Return pl
    End Function

    ''' <summary>
    ''' Counter-clockwise corners; Closed adds the fourth edge back to x,y, so Square2d(0, 0, 10)
    ''' encloses an area of 100.
    ''' </summary>
    Private Shared Function Square2d(x As Double, y As Double, size As Double) As Teigha.DatabaseServices.Polyline
        Dim pl As New Teigha.DatabaseServices.Polyline()
        For Each p In {New Teigha.Geometry.Point2d(x, y), New Teigha.Geometry.Point2d(x + size, y), New Teigha.Geometry.Point2d(x + size, y + size), New Teigha.Geometry.Point2d(x, y + size)}
            pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
        Next
        pl.Closed = True
        Return pl
    End Function

    <Fact>
    Public Sub ShapeImport_TheShapesRecordsBecomeKernelObjectsWithTheirAttributes_ARecordNoRuleTakesGoesToTheErrorLayer()
        ' The import test writes the shapes and starts on the plug-in's own drawing; the other
        ' tests use a drawing file in the folder.
        Dim dir = NewFolder("import")
        WriteExampleShapes(dir)
        Dim host = StartPlugIn()
        AnswerModal = FillExchangeDialog(dir)

        RunMenuItem(host, "OOCExchange_ShapeImportFromISHSHP")

        ' Assert.Single fails on zero or on two objects, so a single object here also shows that
        ' the oak was not taken.
        Dim tree = Assert.Single(KernelObjects(100))
        Assert.Equal("B1", Att(tree, "Nummer"))
        ' The shapefile's integer 12 comes back as the attribute text "12".
        Assert.Equal("12", Att(tree, "Hoehe"))
        Dim pipe = Assert.Single(KernelObjects(200))
        Assert.Equal("150", Att(pipe, "Durchmesser"))
        Assert.Equal("GG", Att(pipe, "Material"))
        Dim meadow = Assert.Single(KernelObjects(300))
        Assert.Equal("Festwiese", Att(meadow, "Bezeichnung"))
        ' 20 x 20 = 400, compared to 6 decimal places.
        Assert.Equal(400.0, meadow.AreaNetto, 6)
        Dim layers = ModelSpaceLayers()
        Assert.Contains("OOC_FLAECHEN", layers) ' the meadow's outline, on its theme's layer
        Assert.Contains("DR_WIESE_FUELLUNG", layers) ' and its display
        Assert.Contains("SHPInErr_BAEUME", layers) ' the oak
    End Sub

    <Fact>
    Public Sub ShapeExport_TheObjectsAreWrittenIntoCopiesOfTheTemplatesWithTheirAttributes_ThePrjIsCopied()
        Dim dir = NewFolder("export")
        Dim templates = IO.Path.Combine(dir, "templates")
        Dim dest = IO.Path.Combine(dir, "out")
        WriteTemplates(templates)
        ' The imported shapes are written into dir itself and the templates into its subfolder, so
        ' the export's source folder holds only the templates.
        Dim host = StartWithImportedShapes(dir)
        ' The answer set for the import is replaced: the export's dialog gets the templates as
        ' source and a destination folder that does not exist yet.
        AnswerModal = FillExchangeDialog(templates, dest)

        RunMenuItem(host, "OOCExchange_ShapeExportToISHSHP")

        ' The exported files keep the capital names of their templates, so they are read as
        ' BAEUME.SHP with BAEUME.DBF.
        Dim tree = Assert.Single(ReadShp(IO.Path.Combine(dest, "BAEUME.SHP")))
        Assert.Equal("B1", tree.Attributes("NR"))
        ' The value is converted with CInt, as the reader may return the numeric field as a type
        ' other than Integer.
        Assert.Equal(12, CInt(tree.Attributes("HOEHE")))
        Assert.Equal("Linde", tree.Attributes("ART"))
        Assert.Equal(New Coordinate(10, 20), tree.Geometry.Coordinate)
        Dim pipe = Assert.Single(ReadShp(IO.Path.Combine(dest, "LEITUNGEN.SHP")))
        Assert.Equal(150, CInt(pipe.Attributes("DN")))
        Assert.Equal("Wasser", pipe.Attributes("MEDIUM"))
        ' The pipe's 50 + 40 = 90 survives import and export.
        Assert.Equal(90.0, pipe.Geometry.Length, 6)
        Dim meadow = Assert.Single(ReadShp(IO.Path.Combine(dest, "FLAECHEN.SHP")))
        Assert.Equal("Festwiese", meadow.Attributes("NAME"))
        Assert.Equal(400.0, meadow.Geometry.Area, 6)
        ' The PRJ beside the BAEUME template is copied into the destination unchanged.
        Assert.Equal("LOCAL_CS[""Test""]", IO.File.ReadAllText(IO.Path.Combine(dest, "BAEUME.PRJ")))
    End Sub

    <Fact>
    Public Sub ShapeExport_AMissingTemplateFolderEndsInTheCodesMessage()
        Dim dir = NewFolder("export_notemplates")
        Dim host = StartWithImportedShapes(dir)
        ' The templates folder is named but never created.
        AnswerModal = FillExchangeDialog(IO.Path.Combine(dir, "templates"), IO.Path.Combine(dir, "out"))

        ' RunMenuItem returns what the command put out, so the messages can be checked.
        Dim answer = RunMenuItem(host, "OOCExchange_ShapeExportToISHSHP")

        Assert.Contains("Kein Quellverzeichnis angegeben", answer)
        Assert.Contains("Fehler bei Erstellen der Ziel-SHP's aus den Vorlagen.", answer)
        ' The export stops before creating the destination folder.
        Assert.False(IO.Directory.Exists(IO.Path.Combine(dir, "out")))
    End Sub

    <Fact>
    Public Sub ShapeExport_AScaleFilterLeavesOutThePointsNotShownAtThatScale()
        Dim dir = NewFolder("export_scalefilter")
        Dim templates = IO.Path.Combine(dir, "templates")
        Dim dest = IO.Path.Combine(dir, "out")
        WriteTemplates(templates)
        ' Set before the plug-in starts and the import runs, so the imported objects get 1:500 as
        ' the only scale they are shown at.
        Settings.OOCScalesToShowDefault = "500" ' the new points are shown at 1:500 only
        Try
            Dim host = StartWithImportedShapes(dir)
            AnswerModal = FillExchangeDialog(templates, dest, 1000)

            RunMenuItem(host, "OOCExchange_ShapeExportToISHSHP")
        Finally
            Settings.OOCScalesToShowDefault = ""
        End Try

        ' BAEUME.SHP is still written as a copy of the template, but the lime, shown only at
        ' 1:500, is left out at the filter 1000. The pipe is still exported, as the next assertion
        ' shows.
        Assert.Empty(ReadShp(IO.Path.Combine(dest, "BAEUME.SHP")))
        Assert.Single(ReadShp(IO.Path.Combine(dest, "LEITUNGEN.SHP")))
    End Sub

    <Fact>
    Public Sub ShpExportPrimitiv_WritesOneShapefilePerThemeBesideTheDrawing()
        Dim dir = NewFolder("primitiv")
        Dim host = StartWithImportedShapes(dir)

        ' Runs as a command with no dialog; the files are named after the drawing (plan) and the
        ' theme, and lie beside the drawing.
        host.RunCommand("OOCShpExportPrimitiv")

        Dim tree = Assert.Single(ReadShp(IO.Path.Combine(dir, "plan_Baeume.SHP")))
        Assert.Equal("Laubbaum", tree.Attributes("OOCObjName"))
        Assert.Equal("B1", tree.Attributes("Nummer"))
        Dim meadow = Assert.Single(ReadShp(IO.Path.Combine(dir, "plan_Flaechen.SHP")))
        ' OOCEntArea holds the meadow's area, 20 x 20 = 400.
        Assert.Equal(400.0, CDbl(meadow.Attributes("OOCEntArea")), 6)
    End Sub

    <Fact>
    Public Sub DwgExport_TheObjectsInsideAnOutlineAreWrittenToADrawingNamedAfterTheOutline()
        Dim dir = NewFolder("dwgexport")
        Dim host = StartWithImportedShapes(dir)
        ' The outline covers -10..70 on both axes: the lime at 10,20 and the whole pipe (0,0 to
        ' 50,40) lie inside, the meadow at 100..120 lies outside.
        Dim outline = AddToModelSpace(Square2d(-10, -10, 80))
        ' Any message the export shows is closed with its OK button.
        AnswerModal = AddressOf ClickOK

        ' "-10,30" lies on the outline's left edge (x = -10, y between -10 and 70) and picks it;
        ' the two empty answers end the prompts.
        RunMenuItem(host, "OOCExchange_DwgExport", "-10,30", "", "")

        ' The exported drawing is named after the drawing and the handle of the outline.
        Dim exported = IO.Path.Combine(dir, "plan_" & outline & ".dwg")
        Assert.True(IO.File.Exists(exported))
        ' An empty database (no default drawing), filled by reading the exported file.
        Using db As New Teigha.DatabaseServices.Database(False, True)
            db.ReadDwgFile(exported, IO.FileShare.Read, True, "")
            Using tr = db.TransactionManager.StartTransaction()
                Dim ents = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db).Cast(Of Teigha.DatabaseServices.ObjectId)().Select(Function(id) CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)).ToList()
                ' the lime tree and the pipe lie inside the outline, the meadow outside
                Dim tree = Assert.Single(ents, Function(e) e.Layer = "OOC_BAEUME")
                ' its link names the exported entity itself, as the host translates handles it copies
                Assert.Contains(New Teigha.DatabaseServices.TypedValue(1005, tree.Handle.ToString()), tree.XData.AsArray())
                ' The pipe is exported once on its theme's layer; the meadow's layer does not
                ' occur at all.
                Assert.Single(ents, Function(e) e.Layer = "OOC_LEITUNGEN")
                Assert.DoesNotContain(ents, Function(e) e.Layer = "OOC_FLAECHEN")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IfcExport_EachEntityIsAProxy_ADisplayEntityWithItsObjectsAttributes_AMeshWithItsFaces()
        Dim dir = NewFolder("ifc")
        Dim host = StartWithImportedShapes(dir)
        ' The mesh is added to model space empty, then filled in a second transaction.
        Dim mesh As New Teigha.DatabaseServices.PolyFaceMesh()
        AddToModelSpace(mesh)
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using lck = doc.LockDocument(), tr = doc.TransactionManager.StartTransaction()
            ' Opens the mesh for write in this transaction so vertices and faces can be appended
            ' to it.
            tr.GetObject(mesh.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
            ' Four corners of a tetrahedron.
            For Each p In {New Teigha.Geometry.Point3d(0, 0, 0), New Teigha.Geometry.Point3d(1, 0, 0), New Teigha.Geometry.Point3d(0, 1, 0), New Teigha.Geometry.Point3d(0, 0, 1)}
                Dim v As New Teigha.DatabaseServices.PolyFaceMeshVertex(p)
                mesh.AppendVertex(v)
                ' Every appended vertex and face record must be registered with the transaction,
                ' or it is not saved with the mesh.
                tr.AddNewlyCreatedDBObject(v, True)
            Next
            ' Face records name vertices by their 1-based position in the order appended: {1, 2,
            ' 3} is the triangle in the plane z = 0.
            For Each f In {New Short() {1, 2, 3}, New Short() {1, 2, 4}, New Short() {2, 3, 4}, New Short() {1, 3, 4}}
                Dim rec As New Teigha.DatabaseServices.FaceRecord(f(0), f(1), f(2), 0)
                mesh.AppendFaceRecord(rec)
                tr.AddNewlyCreatedDBObject(rec, True)
            Next
            tr.Commit()
        End Using
        ' Block references are counted before the export; the assertion below expects exactly one
        ' proxy per INSERT plus one for the mesh.
        Dim blockRefs = 0
        Using tr = doc.TransactionManager.StartTransaction()
            blockRefs = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database).Cast(Of Teigha.DatabaseServices.ObjectId)().Count(Function(id) id.ObjectClass.DxfName = "INSERT")
        End Using

        host.RunCommand("OOCIFCExport")

        ' The IFC file is named after the drawing and lies beside it.
        Dim ifc = IO.File.ReadAllLines(IO.Path.Combine(dir, "plan.ifc"))
        ' The first line is the STEP file header.
        Assert.Equal("ISO-10303-21;", ifc.First())
        Assert.Equal(blockRefs + 1, ifc.Count(Function(l) l.Contains("=IFCBUILDINGELEMENTPROXY(")))
        ' The tetrahedron's four faces.
        Assert.Equal(4, ifc.Count(Function(l) l.Contains("=IFCFACE(")))
        ' the lime tree's symbol (a display entity) with the tree's attributes as its property set; the tree's
        ' own block, whose XData is of other applications than ISHXOOC_DispRep, is no second 'Laubbaum' with a set
        Dim ref = Function(line As String) line.Substring(0, line.IndexOf("="c))
        Dim symbol = Assert.Single(ifc, Function(l) l.Contains("=IFCBUILDINGELEMENTPROXY(") AndAlso l.Contains(",'Laubbaum',"))
        Dim pset = Assert.Single(ifc, Function(l) l.Contains("=IFCPROPERTYSET("))
        Dim rel = Assert.Single(ifc, Function(l) l.Contains("=IFCRELDEFINESBYPROPERTIES("))
        ' The relation must end with the symbol's instance in parentheses and then the property
        ' set's, which links the set to the symbol.
        Assert.EndsWith(",(" & ref(symbol) & ")," & ref(pset) & ");", rel)
        For Each prop In {"'Nummer',$,IFCLABEL('B1')", "'Hoehe',$,IFCLABEL('12')", "'OOCIFCThemeName',$,IFCLABEL('Baeume')"}
            ' Splitting the set's line at parentheses and commas yields the instance names it
            ' lists; each property's own instance name must be one of them.
            Assert.Contains(ref(Assert.Single(ifc, Function(l) l.Contains("=IFCPROPERTYSINGLEVALUE(" & prop))), pset.Split("("c, ","c, ")"c))
        Next
    End Sub

    <Fact>
    Public Sub BilanzBloeckeCreate_OneSumLinePerAreaThemeOfTheTypedFilterAndOneLinePerObject()
        Dim host = StartPlugIn()
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using lck = doc.LockDocument(), tr = doc.TransactionManager.StartTransaction()
            ' Both block definitions are created before the command, each with the four attribute
            ' tags the report lines are checked for.
            Dim bt = CType(tr.GetObject(doc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.BlockTable)
            For Each name In {"OOCReportSumLine01", "OOCReportSumLine02"}
                Dim btr As New Teigha.DatabaseServices.BlockTableRecord With {.Name = name}
                bt.Add(btr)
                tr.AddNewlyCreatedDBObject(btr, True)
                For Each tag In {"OOCOBJIDS", "OOCOBJFILTER", "TEXT", "SUMME"}
                    Dim def As New Teigha.DatabaseServices.AttributeDefinition With {.Tag = tag, .TextString = ""}
                    btr.AppendEntity(def)
                    tr.AddNewlyCreatedDBObject(def, True)
                Next
            Next
            tr.Commit()
        End Using

        ' 0,0 is the insertion point; "Flae*" is the filter that selects the area theme
        ' "Flaechen".
        host.RunCommand("OOCBilanzBloeckeCreate", "0,0", "Flae*")

        Using tr = doc.TransactionManager.StartTransaction()
            ' Every block reference in model space becomes a dictionary of its attribute texts by
            ' tag. ToDictionary throws if a block has two attributes with the same tag.
            Dim lines = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database).Cast(Of Teigha.DatabaseServices.ObjectId)().
                Select(Function(id) TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)).Where(Function(br) br IsNot Nothing).
                Select(Function(br) br.AttributeCollection.Cast(Of Teigha.DatabaseServices.ObjectId)().Select(Function(a) CType(tr.GetObject(a, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)).ToDictionary(Function(a) a.Tag, Function(a) a.TextString)).ToList()
            ' The configuration's objects of theme 300, the meadow's theme in the import test, in
            ' collection order.
            Dim objs = OOC_UiMain.OOCConfigData.OOCObjectColl.Cast(Of TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)().Where(Function(o) o.ThemeVID = 300).ToList()
            ' One sum line plus one line per object; the checks below take the model space order,
            ' with the sum line first.
            Assert.Equal(1 + objs.Count, lines.Count)
            Assert.Equal("Flaechen", lines(0)("TEXT"))
            ' The sum line lists every object ID with a leading semicolon: for IDs 1 and 2,
            ' ";1;2".
            Assert.Equal(String.Concat(objs.Select(Function(o) ";" & o.ID.ToString())), lines(0)("OOCOBJIDS"))
            Assert.Equal(objs.Select(Function(o) o.Name), lines.Skip(1).Select(Function(l) l("TEXT")))
            Assert.Equal(objs.Select(Function(o) o.ID.ToString()), lines.Skip(1).Select(Function(l) l("OOCOBJIDS")))
        End Using
    End Sub

    <Fact>
    Public Sub StmkLtgKnickpunkteExport_WritesTheInnerVerticesOfEachSewerBesideTheDrawing()
        Dim dir = NewFolder("knickpunkte")
        ' its own configuration: the example's (with its blocks) and a line theme 800000001 of sewers with their number
        Dim config = ExampleConfigCopy(dir)
        ' The test's copy of the example configuration gets a line theme (type 2) with its layer,
        ' an object type and a text attribute HaltungNr.
        SqlExecute(config, "INSERT INTO OOCTheme (ID, Name, Description, DefThemeTypeVID, OOCLayerName) VALUES (@p0, @p1, @p1, 2, @p2)", 800000001, "Haltungen", "OOC_HALTUNGEN")
        SqlExecute(config, "INSERT INTO OOCObject (ID, ThemeVID, Name, Description) VALUES (@p0, @p1, @p2, @p2)", 800000101, 800000001, "Haltung")
        SqlExecute(config, "INSERT INTO OOCAttribute (ID, ObjectVID, Name, Description, AttTypeVID) VALUES (@p0, @p1, @p2, @p2, 1)", 800000001, 800000101, "HaltungNr")
        Dim exampleConfig As String = Settings.OOCConfigDatabaseName
        ' The copy is put in the settings before the plug-in starts, and the example's name is put
        ' back in Finally whatever happens.
        Settings.OOCConfigDatabaseName = config
        Try
            Dim host = StartPlugIn(NewDrawingFile(dir))
            ' The sewer runs 0,0 to 10,0 to 10,10 to 20,10: two inner vertices, 10,0 and 10,10.
            AddToModelSpace(Polyline2d(0, 0, 10, 0, 10, 10, 20, 10))
            ' The attribute dialog shows the new object in a PropertyGrid; HaltungNr is set
            ' through its property descriptor, as the grid would, and the dialog is confirmed.
            AnswerModal = Sub(f)
                              Dim grid = Controls(f).OfType(Of PropertyGrid)().First()
                              System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)("HaltungNr").SetValue(grid.SelectedObject, "H7")
                              Controls(f).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                          End Sub
            ' "5,0" lies on the polyline's first segment and selects it; the empty answer ends the
            ' selection.
            DropObjectType(host, 800000101, "Zuweisen (CAD-Objekt)", "5,5", "5,0", "")

            host.RunCommand("OOCStmkLtgKnickpunkteExport")
        Finally
            Settings.OOCConfigDatabaseName = exampleConfig
        End Try

        ' One line per inner vertex: number, index from 1, x and y with three decimals. The start
        ' and end points are not written.
        Assert.Equal("H7,1,10.000,0.000" & vbNewLine & "H7,2,10.000,10.000" & vbNewLine, IO.File.ReadAllText(IO.Path.Combine(dir, "knickpunkte.txt")))
    End Sub

    ''' <summary>Starts the plug-in on a new drawing in the folder with its own configuration (left in the
    ''' settings for the caller to restore): the example's and the multi-storey theme on the layer that the
    ''' DevEnv tab's jobs look for, its type 800000201 "Wohnen mehrgeschossig" with GeschossNr and Z_Index.
    ''' Three squares of 10 are assigned to it: at 0,0 index A1 floor 1, at 20,0 A1 floor 2, at 40,0 B7 floor 0.</summary>
    Private Shared Function StartOnMultiStoreyAreas(dir As String) As CadHost.Host
        Dim config = ExampleConfigCopy(dir)
        ' A theme of type 3 on the layer P_RA_FW_FWG2___LP, with one object type.
        SqlExecute(config, "INSERT INTO OOCTheme (ID, Name, Description, DefThemeTypeVID, OOCLayerName) VALUES (@p0, @p1, @p1, 3, @p2)", 800000002, "Mehrgeschosswidmung", "P_RA_FW_FWG2___LP")
        SqlExecute(config, "INSERT INTO OOCObject (ID, ThemeVID, Name, Description) VALUES (@p0, @p1, @p2, @p3)", 800000201, 800000002, "WohnenMG", "Wohnen mehrgeschossig")
        ' One INSERT adds both text attributes, GeschossNr with ID 800000002 and Z_Index with ID
        ' 800000003.
        SqlExecute(config, "INSERT INTO OOCAttribute (ID, ObjectVID, Name, Description, AttTypeVID) VALUES (@p0, @p1, @p2, @p2, 1), (@p3, @p1, @p4, @p4, 1)", 800000002, 800000201, "GeschossNr", 800000003, "Z_Index")
        Dim exampleConfig As String = Settings.OOCConfigDatabaseName
        Settings.OOCConfigDatabaseName = config
        Dim host As CadHost.Host
        Try
            ' The configuration is read when the plug-in starts, so the example's name can be put
            ' back right after the start.
            host = StartPlugIn(NewDrawingFile(dir))
        Finally
            Settings.OOCConfigDatabaseName = exampleConfig
        End Try
        ' Each tuple is x of the square, index and floor: A1 has floors 1 and 2, B7 has floor 0.
        For Each area In {Tuple.Create(0, "A1", "1"), Tuple.Create(20, "A1", "2"), Tuple.Create(40, "B7", "0")}
            AddToModelSpace(Square2d(area.Item1, 0, 10))
            AnswerModal = Sub(f)
                              Dim grid = Controls(f).OfType(Of PropertyGrid)().First()
                              System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)("Z_Index").SetValue(grid.SelectedObject, area.Item2)
                              System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)("GeschossNr").SetValue(grid.SelectedObject, area.Item3)
                              Controls(f).OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                          End Sub
            ' + binds tighter than &, so area.Item1 + 5 & ",0" gives "5,0", "25,0" and "45,0",
            ' points on each square's bottom edge.
            DropObjectType(host, 800000201, "Zuweisen (CAD-Objekt)", "5,5", area.Item1 + 5 & ",0", "")
        Next
        Return host
    End Function

    ''' <summary>The layout drawings' template in the folder: the layout "Anhang 4" and the sheet block SK_GeschossBlatt
    ''' (a frame of 185 x 287, a viewport and the attribute TITEL "Geschoss &lt;&lt;GESCHOSSNR&gt;&gt; Index &lt;&lt;Z_INDEX&gt;&gt;").</summary>
    Private Shared Function LayoutTemplate(dir As String) As String
        Dim fileName = IO.Path.Combine(dir, "vorlage.dwg")
        ' The working database is switched to the new one while the layout is created, as
        ' LayoutManager works on the working database, and switched back right after.
        Dim working = HostApplicationServices.WorkingDatabase
        Using db As New Database(True, True)
            HostApplicationServices.WorkingDatabase = db
            LayoutManager.Current.CreateLayout("Anhang 4")
            HostApplicationServices.WorkingDatabase = working
            Using tr = db.TransactionManager.StartTransaction()
                Dim sheet As New BlockTableRecord() With {.Name = "SK_GeschossBlatt"}
                CType(tr.GetObject(db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite), BlockTable).Add(sheet)
                tr.AddNewlyCreatedDBObject(sheet, True)
                ' The frame's four corners span 185 x 287; the viewport is centred on 92.5,150;
                ' the title's two placeholders are what the command fills in with the floor and
                ' the index.
                For Each e As Entity In {Polyline2d(0, 0, 185, 0, 185, 287, 0, 287), New Viewport() With {.CenterPoint = New Point3d(92.5, 150, 0), .Width = 170, .Height = 250},
                                         New AttributeDefinition() With {.Position = New Point3d(10, 10, 0), .Tag = "TITEL", .TextString = "Geschoss <<GESCHOSSNR>> Index <<Z_INDEX>>"}}
                    sheet.AppendEntity(e)
                    tr.AddNewlyCreatedDBObject(e, True)
                Next
                tr.Commit()
            End Using
            ' Saved and closed before the command reads it as the template.
            db.SaveAs(fileName, DwgVersion.AC1032)
        End Using
        Return fileName
    End Function

    ''' <summary>The sheets in the layout "Anhang 4" of the drawing file: each sheet block's title and position, each viewport's view centre.</summary>
    Private Shared Function LayoutSheets(fileName As String) As List(Of String)
        ' An empty database filled from the file, read-only (FileShare.Read).
        Using db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            Using tr = db.TransactionManager.StartTransaction()
                ' The layout's block record holds the sheet references and viewports in the order
                ' they were added.
                Dim anhang = TORTERIO.TORTERIOAcadConn.TORTERIOAcLayout.getLayout(tr, db, "Anhang 4", Teigha.DatabaseServices.OpenMode.ForRead)
                ' A block reference gives its first attribute's text and its position, a viewport
                ' its view centre; both come in drawing order.
                Return CType(tr.GetObject(anhang.BlockTableRecordId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId)().Select(Function(id) tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead)).
                    Where(Function(o) TypeOf o Is BlockReference OrElse TypeOf o Is Viewport).
                    Select(Function(o) If(TypeOf o Is Viewport, "viewport on " & CType(o, Viewport).ViewCenter.ToString(),
                                          CType(tr.GetObject(CType(o, BlockReference).AttributeCollection(0), Teigha.DatabaseServices.OpenMode.ForRead), AttributeReference).TextString & " at " & CType(o, BlockReference).Position.ToString())).ToList()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub MehrgeschossLayouts_OneDrawingPerIndexFromTheTemplate_ASheetWithItsViewportPerFloor()
        ' Checks the layout drawings the DevEnv job builds for the three multi-storey areas.
        Dim dir = NewFolder("mehrgeschoss")
        Dim host = StartOnMultiStoreyAreas(dir)
        Dim template = LayoutTemplate(dir)
        ' Control names and their texts in pairs, read two at a time by the answer below.
        Dim fields = {"TXT_TemplateFile", template, "TXT_TemplateLayout", "Anhang 4", "TXT_TemplateBlockName_GeschossBlatt", "SK_GeschossBlatt",
                      "TXT_DestDirName", IO.Path.Combine(dir, "layouts"), "TXT_FileNamePrefix", "FWP_"}
        AnswerModal = Sub(f)
                          For i = 0 To fields.Length - 1 Step 2
                              ' Single throws if the form has no control of that name or several.
                              Controls(f).Single(Function(c) c.Name = fields(i)).Text = fields(i + 1)
                          Next
                          ClickOK(f)
                      End Sub
        ClickDevEnv(host, "CMD_MehrgeschossigLayoutsCreate")

        ' One file per index: A1 with two floors and B7 with one, named with the prefix.
        Assert.Equal({"FWP_A1.dwg", "FWP_B7.dwg"}, IO.Directory.GetFiles(IO.Path.Combine(dir, "layouts")).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f))
        ' the floors' sheets side by side, each viewport on the middle of its whole index group
        Assert.Equal({"Geschoss 1 Index A1 at (37,15,0)", "viewport on (15,5)", "Geschoss 2 Index A1 at (222,15,0)", "viewport on (15,5)"}, LayoutSheets(IO.Path.Combine(dir, "layouts", "FWP_A1.dwg")))
        ' The A1 sheets lie 185 apart (37 and 222), the frame's width. The A1 squares span x 0..30
        ' and y 0..10, so both viewports centre on 15,5; B7's square at 40..50 gives 45,5.
        Assert.Equal({"Geschoss 0 Index B7 at (37,15,0)", "viewport on (45,5)"}, LayoutSheets(IO.Path.Combine(dir, "layouts", "FWP_B7.dwg")))
    End Sub

    <Fact>
    Public Sub LegendBesideAnnotation_OneLegendBlockPerOutlineWithItsObjectsNameDescriptionAndID()
        ' Tests one legend block per outline of the multi-storey areas.
        Dim dir = NewFolder("legende")
        Dim host = StartOnMultiStoreyAreas(dir)
        ' all selected, each legend 12 to the right and 3 up of its outline's middle, at scale 1
        ClickDevEnv(host, "CMD_CreateLegendTextBesideAnnotation", "ALL", "", "12", "3", "1")

        ' Reads the legend blocks the job placed in model space.
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using tr = doc.TransactionManager.StartTransaction()
            Dim legends = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database).Cast(Of ObjectId)().Select(Function(id) TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), BlockReference)).
                Where(Function(b) b IsNot Nothing AndAlso CType(tr.GetObject(b.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), BlockTableRecord).Name = "OOCLegendList").
                Select(Function(b) b.Position.ToString() & ": " & String.Join(", ", b.AttributeCollection.Cast(Of ObjectId)().Select(Function(a) CType(tr.GetObject(a, Teigha.DatabaseServices.OpenMode.ForRead), AttributeReference)).Select(Function(a) a.Tag & "=" & a.TextString)))
            ' The outlines' middles are 5,5, 25,5 and 45,5; plus 12 and 3 these give 17,8, 37,8
            ' and 57,8. Ordering the strings puts "(17", "(37" and "(57" in that numeric order
            ' too.
            Assert.Equal({17, 37, 57}.Select(Function(x) "(" & x & ",8,0): OOC_OBJNAME=WohnenMG, OOC_OBJDESC=Wohnen mehrgeschossig, OOC_OBJID=800000201"), legends.OrderBy(Function(l) l))
        End Using
    End Sub

    ''' <summary>The drawing with sheets (tests/Drawings/PlotSheets.dxf) as plan.dwg in the folder. Its model
    ''' space: the sheet blocks SCHACHTBLATT (40 x 40, the attribute SCHACHTID and a photo slot IMG01) of the
    ''' manholes S1 at 0,0 and S2 at 100,0, and the sheets MBL 1/1 (raster and layout) at 0,100 and 2/1
    ''' (layout) at 40,100. Its layouts, each with its paper viewport and a model viewport: "Schacht" (plot
    ''' configuration "DWG to PDF.pc3") and "Blatt" (none; a title block whose attribute's tag computes the
    ''' sheet's title).</summary>
    Private Shared Function SheetsDrawing(dir As String) As String
        Dim fileName = IO.Path.Combine(dir, "plan.dwg")
        ' The drawing is copied from the Drawings folder beside the test assembly; File.Copy would
        ' throw if plan.dwg existed, which the new empty folder rules out.
        IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ExchangeTests).Assembly.Location), "Drawings", "PlotSheets.dxf"), fileName)
        Return fileName
    End Function

    ''' <summary>The texts of the attributes of the model space's block references at the point, "TAG=text".</summary>
    Private Shared Function AttributesAt(x As Double, y As Double) As List(Of String)
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using tr = doc.TransactionManager.StartTransaction()
            ' The first block reference whose position is exactly x,y,0; First throws if there is
            ' none.
            Dim br = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, doc.Database).Cast(Of Teigha.DatabaseServices.ObjectId)().
                Select(Function(id) TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)).
                First(Function(b) b IsNot Nothing AndAlso b.Position = New Teigha.Geometry.Point3d(x, y, 0))
            Return br.AttributeCollection.Cast(Of Teigha.DatabaseServices.ObjectId)().Select(Function(a) CType(tr.GetObject(a, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)).Select(Function(a) a.Tag & "=" & a.TextString).ToList()
        End Using
    End Function

    <Fact>
    Public Sub PlotByBlock_PlotsTheLayoutToOneFilePerSheetBlockCentredOnIt_PhotosGoIntoTheSlots_OnlyForDwgToPdf()
        Dim dir = NewFolder("plotbyblock")
        ' The photo folder sits under a folder named after the manhole S1.
        Dim photos = IO.Directory.CreateDirectory(IO.Path.Combine(dir, "S1", "JPG_PROTOKOLL")).FullName
        ' A small 4 x 3 bitmap, saved as JPEG.
        Using photo As New Drawing.Bitmap(4, 3)
            photo.Save(IO.Path.Combine(photos, "FOTO1.JPG"), Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim host = StartPlugIn(SheetsDrawing(dir))
        Try
            ' a layout with another plot configuration: the code's message, nothing plotted
            Assert.Contains("nur die Plotkonfiguration 'DWG to PDF.PC3' unterstützt", host.RunCommand("OOCPlotByBlock", "40,20", "ALL", "", "SCHACHTID", "Blatt"))
            ' Nothing was plotted, not even the output folder.
            Assert.False(IO.Directory.Exists(IO.Path.Combine(dir, "PDF_DOKU")))

            ' The same answers with the layout "Schacht", which has the required plot
            ' configuration.
            host.RunCommand("OOCPlotByBlock", "40,20", "ALL", "", "SCHACHTID", "Schacht")
        Finally
            ' The three plot-by-block settings are cleared in Finally, so later tests see them
            ' empty whatever happened here.
            Settings.OOCPlotByBlock_BlockName = ""
            Settings.OOCPlotByBlock_BlockAttributeSchachtID = ""
            Settings.OOCPlotByBlock_LayoutName = ""
        End Try

        ' Sorted by name, so the plots pair with the expected centres in the same order.
        Dim plots = IO.Directory.GetFiles(IO.Path.Combine(dir, "PDF_DOKU")).OrderBy(Function(f) f).ToList()
        ' Each plot file is named after the drawing and the sheet's SCHACHTID.
        Assert.Equal({"plan_S1.PDF", "plan_S2.PDF"}, plots.Select(Function(f) IO.Path.GetFileName(f)))
        ' The 40 x 40 sheets at 0,0 and 100,0 have their centres at 20,20 and 120,20.
        For Each plot In plots.Zip({"20,20", "120,20"}, Function(f, center) Tuple.Create(IO.File.ReadAllLines(f), center))
            Assert.Contains("Layout: Schacht", plot.Item1)
            Assert.Contains("Device: DWG to PDF.pc3", plot.Item1)
            ' the model viewport (the second) shows the sheet block
            Assert.Contains(", View: " & plot.Item2 & " height", plot.Item1.Where(Function(l) l.StartsWith("Viewport: ")).ElementAt(1))
        Next
        ' the photo of S1 named in its slot; the photo itself is gone after the plot
        Assert.Contains("IMG01_FILENAME=FOTO1.JPG", AttributesAt(0, 0))
        ' S2 has no photo folder, so its slot stays empty.
        Assert.Contains("IMG01_FILENAME=", AttributesAt(100, 0))
        ' Any raster image placed for a photo during the plot has been removed again.
        Assert.DoesNotContain(ModelSpaceTypes(), Function(t) t Is GetType(Teigha.DatabaseServices.RasterImage))
    End Sub

    <Fact>
    Public Sub Plot_TheSheetsBecomeLayoutsWithTheirTitles_TheRasterSheetAnImageWithItsWorldFile()
        ' Tests the plot of every sheet in a window into layouts and a raster image.
        Dim dir = NewFolder("plot")
        Dim host = StartPlugIn(SheetsDrawing(dir))
        ' The window -1,99 to 81,141 encloses both sheets (0..40 and 40..80 on x, 100..140 on y);
        ' the empty answer ends the prompt.
        Dim answer = host.RunCommand("OOCPlot", "W", "-1,99", "81,141", "")

        ' One raster sheet (1/1) and two layouts.
        Assert.Contains("RasterFiles:  1 / Layouts: 2 erzeugt", answer)
        ' the window is the first answer to the sheet prompt
        Assert.DoesNotContain("Invalid selection", answer)
        ' each sheet's layout, a copy of "Blatt": its model viewport centred on the sheet, its title computed
        Dim db = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            ' The layouts are named after the sheet numbers 1/1 and 2/1. The view centres 20,120
            ' and 60,120 are the middles of the sheets at 0,100 and 40,100.
            For Each sheet In {Tuple.Create("Blatt_11", New Teigha.Geometry.Point2d(20, 120), "Blatt 1-1, rechts 2"), Tuple.Create("Blatt_21", New Teigha.Geometry.Point2d(60, 120), "Blatt 2-1, rechts ")}
                Dim layout = TORTERIO.TORTERIOAcadConn.TORTERIOAcLayout.getLayout(tr, db, sheet.Item1, Teigha.DatabaseServices.OpenMode.ForRead)
                Dim ents = CType(tr.GetObject(layout.BlockTableRecordId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord).Cast(Of Teigha.DatabaseServices.ObjectId)().Select(Function(id) tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead)).ToList()
                ' The second viewport of each layout is the model viewport.
                Assert.Equal(sheet.Item2, ents.OfType(Of Teigha.DatabaseServices.Viewport)().ElementAt(1).ViewCenter)
                ' The layout's single block reference is its title block; its first attribute
                ' holds the computed title.
                Dim title = CType(tr.GetObject(ents.OfType(Of Teigha.DatabaseServices.BlockReference)().Single().AttributeCollection(0), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)
                Assert.Equal(sheet.Item3, title.TextString)
            Next
        End Using
        ' the raster sheet 1/1 (40 x 40 at 0,100) as an image of 80 x 80 pixels with its world file
        Using image = Drawing.Image.FromFile(IO.Path.Combine(dir, "TIFF", "plan_11.tif"))
            Assert.Equal(New Drawing.Size(80, 80), image.Size)
        End Using
        ' World files use a decimal point, so the lines are parsed with the invariant culture.
        Dim world = IO.File.ReadAllLines(IO.Path.Combine(dir, "TIFF", "plan_11.tfw")).Select(Function(l) Double.Parse(l, Globalization.CultureInfo.InvariantCulture)).ToArray()
        ' The lines of a world file are x pixel size, two rotation terms, the negative y pixel
        ' size, and x and y of the upper-left pixel's centre. The first rotation term must be 0.
        Assert.Equal(0.0, world(1))
        ' Square pixels: the y size is the negative of the x size.
        Assert.True(world(0) > 0 AndAlso world(3) = -world(0))
        ' The centre of the upper-left pixel lies within one pixel of the sheet's left edge, x =
        ' 0.
        Assert.InRange(world(4), 0.0, world(0))
        ' It lies within one pixel below the sheet's top edge, y = 100 + 40 = 140.
        Assert.InRange(world(5), 140.0 - world(0), 140.0)
    End Sub

End Class

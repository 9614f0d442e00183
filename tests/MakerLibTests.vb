''' <summary>
''' The clean-up commands and helper geometry that run through the maker's libraries (selections and
''' prompts, boundaries, follow line, explode, the drawing query), each on a drawing the test builds,
''' started as the host joins the plug-in (StartPlugIn) with the answers typed; then the rules they
''' rest on.
''' </summary>
Public Class MakerLibTests

    ''' <summary>
    ''' Read on every access, so each helper works on whichever drawing is active at the moment it
    ''' is called.
    ''' </summary>
    Private Shared ReadOnly Property Doc As Bricscad.ApplicationServices.Document
        Get
            Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    ''' <summary>A lightweight polyline through the points (x1, y1, x2, y2, ...).</summary>
    Private Shared Function Poly(layer As String, closed As Boolean, ParamArray xy As Double()) As Polyline
        ' Pairs in xy become vertices in order, each with bulge and widths 0, so every segment is
        ' straight; an odd count of numbers fails at xy(i + 1). For example, Poly("NG", False, 10,
        ' 10, 40, 10, 40, 30) gives the vertices (10,10), (40,10) and (40,30).
        Dim pl As New Polyline()
        For i = 0 To xy.Length - 1 Step 2
            pl.AddVertexAt(i \ 2, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        pl.Closed = closed
        pl.Layer = layer
        Return pl
    End Function

    Private Shared Function Ln(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Line
        ' Every test line lies flat at z = 0, which is what the Point3d strings in the asserts
        ' expect.
        Return New Line(New Point3d(x1, y1, 0), New Point3d(x2, y2, 0))
    End Function

    ''' <summary>Adds the layers to the active drawing.</summary>
    Private Shared Sub AddLayers(ParamArray layers As String())
        ' The document lock is needed for writing to the active drawing's database; nothing is
        ' added until Commit.
        Using Doc.LockDocument()
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                For Each name In layers
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Doc.Database, name)
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>Adds the entities to the model space of the active drawing.</summary>
    Private Shared Sub Draw(ParamArray ents As Entity())
        Using Doc.LockDocument()
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                ' Model space is opened for write because AppendEntity changes it.
                Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                For Each e In ents
                    ms.AppendEntity(e)
                    ' Registering the new entity with the transaction lets Commit keep it in the
                    ' drawing.
                    tr.AddNewlyCreatedDBObject(e, True)
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>The model space's entities of the type, with what Read takes from each.</summary>
    Private Shared Function Model(Of T As Entity, R)(read As Func(Of T, R)) As List(Of R)
        ' Read-only query with no lock and no commit. ToList runs inside the Using, so read sees
        ' every object while the transaction is still open. OfType keeps only objects of type T,
        ' so Model(Of Entity, …) reads every entity.
        Using tr = Doc.Database.TransactionManager.StartTransaction()
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Doc.Database).Cast(Of ObjectId)().
                Select(Function(id) tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead)).OfType(Of T)().Select(read).ToList()
        End Using
    End Function

    Private Shared Function Vertices(pl As Polyline) As String
        ' Each vertex is written as "x,y" in invariant culture with at most two decimals, and
        ' vertices are separated by spaces: 10.0 becomes "10" and 29.7 stays "29.7". The expected
        ' strings in the asserts use this form.
        Return String.Join(" ", Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) pl.GetPoint2dAt(i).X.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & "," & pl.GetPoint2dAt(i).Y.ToString("0.##", Globalization.CultureInfo.InvariantCulture)))
    End Function

    ' ---------------- the jobs ----------------

    <Fact>
    Public Sub SnapToPoly_MovesVerticesOntoTheTarget_AndMarksTheirOldPlaces()
        Dim host = StartPlugIn()
        AddLayers("NG")
        Draw(Poly("NG", False, 10, 10, 40, 10, 40, 30), Poly("0", False, 10.1, 10.2, 25, 10.4, 39.8, 29.7))

        ' Answers in order: pick the target, end that selection, pick the polyline to move, end
        ' that selection, then 0.5 and 0.3.
        host.RunCommand("OOCSnapToPoly", "25,10", "", "25,10.4", "", "0.5", "0.3")

        ' within 0.3 of a target vertex: onto it; otherwise onto the foot point on the target
        Assert.Contains("10,10 25,10 40,29.7", Model(Of Polyline, String)(AddressOf Vertices))
        ' Each moved vertex leaves a point at its old position. Traced: (10.1,10.2) lies 0.22 from
        ' the target vertex (10,10), inside 0.3, so it goes onto that vertex. (25,10.4) drops to
        ' its foot point (25,10), 0.4 away. (39.8,29.7) is 0.36 from (40,30), outside 0.3, so it
        ' goes to the foot point (40,29.7).
        Assert.Equal({"(10.1,10.2,0)", "(25,10.4,0)", "(39.8,29.7,0)"}, Model(Of DBPoint, String)(Function(p) p.Position.ToString()))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub SnapToPoly2_SnapsOntoNGVertices_AndDrawsHelperLinesOnBothLayers()
        Dim host = StartPlugIn()
        AddLayers("NG")
        ' (0.1,0.1) is 0.14 from the vertex (0,0), inside 0.2, so it snaps. (10.6,10) is 0.6 from
        ' (10,10), within 1 but outside 0.2, so it stays put.
        Draw(Poly("NG", False, 0, 0, 10, 0, 10, 10), Poly("0", False, 0.1, 0.1, 5, 3, 10.6, 10), Poly("0", False, 5, 3.5, 5, 8))

        host.RunCommand("OOCSnapToPoly2", "ALL", "", "1", "0.2")

        Assert.Contains("0,0 5,3 10.6,10", Model(Of Polyline, String)(AddressOf Vertices))
        ' Only lines starting at (10,10) are compared here, so any other helper lines the command
        ' draws do not affect this check.
        Assert.Equal({"(10,10,0)-(10.6,10,0)"}, Model(Of Line, String)(Function(l) l.StartPoint.ToString() & "-" & l.EndPoint.ToString()).Where(Function(s) s.StartsWith("(10,10")).ToArray())
        Dim layers = Model(Of Line, String)(Function(l) l.Layer)
        ' Exactly one helper line is on SnapTypeA; SnapTypeB only needs to be present at least
        ' once.
        Assert.Single(layers.Where(Function(l) l = "SnapTypeA"))
        Assert.Contains("SnapTypeB", layers)
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub BPoly_DrawsTheOutlineAroundTheInnerPoint()
        Dim host = StartPlugIn()
        ' Four lines form a 40 by 30 frame, each overrunning its corners by 2, and the line x = 35
        ' splits the frame. The pick 50,20 lies in the right cell, 35..60 by 10..40.
        Draw(Ln(20, 10, 60, 10), Ln(60, 8, 60, 42), Ln(62, 40, 18, 40), Ln(20, 42, 20, 8), Ln(35, 10, 35, 40))

        host.RunCommand("OOCBPoly", "50,20")

        Dim outline = Model(Of Polyline, Polyline)(Function(p) p).Single()
        Assert.True(outline.Closed)
        ' 25 by 30 gives 750, checked to six decimal places. The extents check then shows that
        ' neither the overruns nor the left cell are part of the outline.
        Assert.Equal(25 * 30, outline.Area, 6)
        Assert.Equal(New Extents3d(New Point3d(35, 10, 0), New Point3d(60, 40, 0)).ToString(), outline.GeometricExtents.ToString())
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub ClearEntInfo_RemovesTheXDataOfEveryApplication_AndCounts()
        Dim host = StartPlugIn()
        Dim withData = Ln(10, 10, 20, 10)
        Dim plain = Ln(10, 20, 20, 20)
        Using Doc.LockDocument()
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                ' Application names used in XData must be registered in the RegApp table before an
                ' entity can carry them.
                Dim apps = CType(tr.GetObject(Doc.Database.RegAppTableId, Teigha.DatabaseServices.OpenMode.ForWrite), RegAppTable)
                For Each name In {"APP_A", "APP_B"}
                    Dim rec As New RegAppTableRecord With {.Name = name}
                    apps.Add(rec)
                    tr.AddNewlyCreatedDBObject(rec, True)
                Next
                tr.Commit()
            End Using
        End Using
        ' Group code 1001 starts each application's data, 1000 holds a string and 1070 a 16-bit
        ' integer, which is why the value is a CShort.
        withData.XData = New ResultBuffer(New TypedValue(1001, "APP_A"), New TypedValue(1000, "a"), New TypedValue(1001, "APP_B"), New TypedValue(1070, CShort(2)))
        Draw(withData, plain)

        Dim printed = host.RunCommand("OOCclearEntInfo", "ALL", "", "")

        ' Only one of the two lines had XData, so the count is 1 even though both lines were
        ' selected.
        Assert.Contains("Objekte geändert: 1", printed)
        Assert.All(Model(Of Line, ResultBuffer)(Function(l) l.XData), Sub(x) Assert.Null(x))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub DwgQuery_CopiesTheObjectsOfTheQueriedDrawing_AndReportsTheirCount()
        Dim host = StartPlugIn()
        Dim source = TempPath("MakerLibTests_query.dxf")
        ' A drawing built in memory with default tables and no open document, saved to a file for
        ' the query to read.
        Using db As New Database(True, True)
            Using tr = db.TransactionManager.StartTransaction()
                Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db, Teigha.DatabaseServices.OpenMode.ForWrite)
                Dim kanal = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, db, "Kanal")
                For Each e In {CType(Ln(0, 0, 5, 5), Entity), Ln(1, 1, 2, 2)}
                    ms.AppendEntity(e)
                    tr.AddNewlyCreatedDBObject(e, True)
                Next
                ' The entity taken last from model space is moved to the Kanal layer, so exactly
                ' one of the two lines passes the "Kan*" filter.
                CType(tr.GetObject(ms.Cast(Of ObjectId)().Last(), Teigha.DatabaseServices.OpenMode.ForWrite), Entity).LayerId = kanal
                tr.Commit()
            End Using
            db.SaveAs(source, DwgVersion.AC1032)
        End Using
        ' the query dialog: the drawing added, the layer filter set, queried; the message after it: OK
        AnswerModal = Sub(f)
                          ' The query dialog is recognised by its TXT_LayerFilter box. Any other
                          ' modal form is answered by clicking its first button.
                          Dim ctls = PlugInStart.Controls(f).ToList()
                          Dim layerFilter = ctls.FirstOrDefault(Function(c) c.Name = "TXT_LayerFilter")
                          If layerFilter Is Nothing Then
                              ctls.OfType(Of Button)().First().PerformClick()
                              Return
                          End If
                          ' The drawing is added before the filter is set and the query is run,
                          ' which is the order the dialog's buttons are pressed here.
                          ctls.Single(Function(c) c.Name = "TXT_Drawing").Text = source
                          CType(ctls.Single(Function(c) c.Name = "BTN_Add"), Button).PerformClick()
                          layerFilter.Text = "Kan*"
                          CType(ctls.Single(Function(c) c.Name = "BTN_Query"), Button).PerformClick()
                      End Sub

        Dim printed = host.RunCommand("TORTERIODwgQuery")

        Assert.Contains("1 Objekte abgefragt", printed)
        ' Only the Kanal line is copied, and it keeps its layer.
        Assert.Equal({"Kanal"}, Model(Of Entity, String)(Function(e) e.Layer))
        Assert.Contains(ModalTexts, Function(t) t.Contains("Bitte Zeichung mit Speichern beenden"))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub FollowLine_TracesAPolylineAlongTheLinesBetweenThePicks()
        Dim host = StartPlugIn()
        ' The line x = 40 crosses the first line at (40,20).
        Draw(Ln(20, 20, 60, 20), Ln(60, 20, 60, 50), Ln(40, 10, 40, 50))

        RunMenuItem(host, "OOCTempGeomFollowLine", "25,21", "61,45", "")

        ' The pick 25,21 projects to (25,20) and 61,45 projects to (60,45). The crossing at
        ' (40,20) becomes a vertex even though the path does not turn there.
        Assert.Equal({"25,20 40,20 60,20 60,45"}, Model(Of Polyline, String)(AddressOf Vertices))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub AN_Test01_ExplodesEveryBlockReference_AttributesAsTheirTexts()
        Dim host = StartPlugIn()
        Using Doc.LockDocument()
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                Dim bt = CType(tr.GetObject(Doc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite), BlockTable)
                Dim def As New BlockTableRecord With {.Name = "SCHACHT"}
                bt.Add(def)
                tr.AddNewlyCreatedDBObject(def, True)
                ' The definition holds a unit line and an NR attribute.
                For Each e In {CType(Ln(0, 0, 1, 0), Entity), New AttributeDefinition With {.Tag = "NR", .TextString = "?", .Position = New Point3d(0, 1, 0)}}
                    def.AppendEntity(e)
                    tr.AddNewlyCreatedDBObject(e, True)
                Next
                tr.Commit()
            End Using
            ' References are inserted in a second transaction, after the definition has been
            ' committed.
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Doc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                For Each x In {10.0, 20.0}
                    ' Scale 2 turns the unit line into (x,5)-(x+2,5).
                    Dim id = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(tr, ms, "SCHACHT", New Point3d(x, 5, 0), ObjectId.Null, New Scale3d(2), 0)
                    ' "S" & x turns 10.0 into "S10".
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(tr, CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), BlockReference).AttributeCollection, "NR", "S" & x)
                Next
                tr.Commit()
            End Using
        End Using

        host.RunCommand("AN_Test01")

        ' After the command no block reference is left in model space.
        Assert.Empty(Model(Of BlockReference, Point3d)(Function(b) b.Position))
        Assert.Equal({"(10,5,0)-(12,5,0)", "(20,5,0)-(22,5,0)"}, Model(Of Line, String)(Function(l) l.StartPoint.ToString() & "-" & l.EndPoint.ToString()).OrderBy(Function(s) s).ToArray())
        Assert.Equal({"S10", "S20"}, Model(Of DBText, String)(Function(t) t.TextString).OrderBy(Function(s) s).ToArray())
        StopPlugIn(host)
    End Sub

    ' ---------------- the rules they rest on ----------------

    <Fact>
    Public Sub SnapToPoly_LeavesAVertexBeyondTheDistance()
        Dim host = StartPlugIn()
        ' (5,0.6) is 0.6 from the target, beyond 0.5, so it stays. (15,0.4) is 5 from the vertex
        ' (20,0), so it takes the foot point (15,0).
        Draw(Poly("0", False, 0, 0, 20, 0), Poly("0", False, 5, 0.6, 15, 0.4))

        host.RunCommand("OOCSnapToPoly", "10,0", "", "10,0.5", "", "0.5", "0.3")

        Assert.Contains("5,0.6 15,0", Model(Of Polyline, String)(AddressOf Vertices))
        Assert.Equal({"(15,0.4,0)"}, Model(Of DBPoint, String)(Function(p) p.Position.ToString()))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub SnapToPoly_AndSnapToPoly2_EndWithoutChangesWhenADistancePromptIsCancelled()
        Dim host = StartPlugIn()
        AddLayers("NG")
        Draw(Poly("NG", False, 10, 10, 40, 10, 40, 30), Poly("0", False, 10.1, 10.2, 25, 10.4, 39.8, 29.7))

        ' Each command is cancelled at its last distance prompt.
        host.RunCommand("OOCSnapToPoly", "25,10", "", "25,10.4", "", "0.5", "ESC")
        host.RunCommand("OOCSnapToPoly2", "ALL", "", "1", "ESC")

        Assert.Contains("10.1,10.2 25,10.4 39.8,29.7", Model(Of Polyline, String)(AddressOf Vertices))
        Assert.Empty(Model(Of DBPoint, String)(Function(p) p.Position.ToString()))
        ' Draw added only polylines, so any line here would have been drawn by a command.
        Assert.Empty(Model(Of Line, String)(Function(l) l.Layer))
        StopPlugIn(host)
    End Sub

End Class

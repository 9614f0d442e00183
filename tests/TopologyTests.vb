''' <summary>
''' The kernel's topology and the jobs on it (split, join, dissolve, islands, vertices, centre line,
''' area balance …), run as the program starts them, on a drawing each test builds: two adjoining
''' squares with equal attributes (Wald), the first with an island (Park), and a line.
''' </summary>
Public Class TopologyTests
    Implements IDisposable

    ''' <summary>
    ''' The theme IDs of the drawing's objects: the area types 301, 302 and 303 belong to theme 300,
    ''' and the line type 201 belongs to theme 200. The assertions count and find kernel objects per
    ''' theme through these IDs.
    ''' </summary>
    Private Const AreaTheme As Integer = 300
    Private Const LineTheme As Integer = 200
    Private Const AreaLayer As String = "OOC_FLAECHEN"
    Private Const LineLayer As String = "OOC_LEITUNGEN"

    ''' <summary>The host of the test (stopped after the test).</summary>
    Private host As CadHost.Host

    ''' <summary>
    ''' AnswerModal is cleared so that a form handler set by one test cannot answer forms in a later
    ''' test. The plug-in is stopped only if StartWithDrawing got far enough to start a host.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        AnswerModal = Nothing
        If host IsNot Nothing Then StopPlugIn(host)
    End Sub

    ''' <summary>The kernel connection of the drawing.</summary>
    Private Shared ReadOnly Property Doc As OOCKernelConnDoc
        Get
            ' Read afresh on each call, so helpers always work on the connection of whichever
            ' drawing is active at that moment.
            Return OOC_UiMain.KernelConnApp.KernelConnDocActive
        End Get
    End Property

    ''' <summary>Kernel vertices of the points x1, y1, x2, y2, ….</summary>
    Private Shared Function Pts(ParamArray C As Double()) As TORTERIO.OOC.OOCKernel.TORTERIOArray
        ' The coordinates are read in pairs with Z set to 0, so an odd count makes C(i + 1) go
        ' past the end of the array. For example, Pts(0, 20, 20, 20) gives the two vertices (0,20)
        ' and (20,20).
        Dim A As New TORTERIO.OOC.OOCKernel.TORTERIOArray
        For i = 0 To C.Length - 1 Step 2
            A.Add(New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(C(i), C(i + 1), 0))
        Next
        Return A
    End Function

    ''' <summary>The attributes of a new object of the object type (its defaults).</summary>
    Private Shared Function Atts(ObjectID As Integer) As Collection
        ' A fresh OOCGeomInfo on the active document takes the object type from the configuration
        ' by its ID as a string key, and its attribute collection is returned unchanged.
        Dim Info As New OOCGeomInfo(Doc)
        Info.OOCObject = OOC_UiMain.OOCConfigData.OOCObjectColl(ObjectID.ToString)
        Return Info.OOCAttributes
    End Function

    ''' <summary>Has the kernel add objects of the object types (theme from the type), which it draws into the drawing.</summary>
    Private Shared Sub AddObjects(ObjectIDs As Integer(), ParamArray Points As TORTERIO.OOC.OOCKernel.TORTERIOArray())
        ' The kernel takes four parallel arrays, one entry per object: theme, ID, vertex list and
        ' attributes. Points must therefore hold at least as many lists as ObjectIDs holds IDs.
        Dim ThemeIDs As New TORTERIO.OOC.OOCKernel.TORTERIOArray, IDs As New TORTERIO.OOC.OOCKernel.TORTERIOArray
        Dim PointArr As New TORTERIO.OOC.OOCKernel.TORTERIOArray, Attributes As New TORTERIO.OOC.OOCKernel.TORTERIOArray
        For i = 0 To ObjectIDs.Length - 1
            ThemeIDs.Add(OOC_UiMain.OOCConfigData.OOCObjectColl(ObjectIDs(i).ToString).OOCTheme.ID)
            ' Every object is passed with the ID -1.
            IDs.Add(-1L)
            PointArr.Add(Points(i))
            Attributes.Add(Atts(ObjectIDs(i)))
        Next
        ' The return value of Kernel_GeomAdd must equal the number of objects passed in, so a call
        ' where the kernel adds fewer objects fails the test at this point.
        Assert.Equal(ObjectIDs.Length, Doc.Kernel_GeomAdd(ThemeIDs, IDs, PointArr, Attributes))
    End Sub

    ''' <summary>
    ''' Starts the plug-in on a new drawing and has the kernel add the test's objects: the squares
    ''' A (0,0)-(10,10) and B (10,0)-(20,10) (Wald), the island (2,2)-(4,4) in A (Park), the line
    ''' (0,20)-(20,20) (Wasserleitung).
    ''' </summary>
    Private Sub StartWithDrawing()
        host = StartPlugIn()
        ' The host's printed output is the failure message, so a start that leaves no active
        ' kernel document shows why.
        Assert.True(Doc IsNot Nothing, host.Output.ToString())
        ' The four type IDs line up with the four vertex lists. Wald 302 appears twice, then Park
        ' 303 and Wasserleitung 201, so A has an outline area of 100 and a net area of 96 after
        ' the 4 of the island.
        AddObjects({302, 302, 303, 201}, Pts(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), Pts(10, 0, 20, 0, 20, 10, 10, 10, 10, 0),
                   Pts(2, 2, 4, 2, 4, 4, 2, 4, 2, 2), Pts(0, 20, 20, 20))
    End Sub

    ''' <summary>The kernel object of the theme at the point (the innermost polygon).</summary>
    Private Shared Function ObjectAt(ThemeID As Integer, X As Double, Y As Double) As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase
        ' Only the first element found is taken, and an empty result throws. At (3,3) this is Park
        ' rather than A, and the tests reach A through ParentObject.
        Return CType(Doc.OOCKernel.GetElementsByPoint(ThemeID, New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(X, Y, 0))(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
    End Function

    ''' <summary>The entities of the drawing's model space of the type on the layer (Nothing: on any layer).</summary>
    Private Shared Function Entities(Of T As Teigha.DatabaseServices.Entity)(Layer As String) As List(Of T)
        ' The layer check happens only after TryCast succeeds, so entities of other types are
        ' skipped whatever their layer.
        Dim Db = Doc.AcadDocDB
        Using Tr = Db.TransactionManager.StartTransaction()
            Dim Ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Tr, Db, Teigha.DatabaseServices.OpenMode.ForRead)
            Dim Result As New List(Of T)
            For Each Id As Teigha.DatabaseServices.ObjectId In Ms
                ' Each entity is opened only for reading, inside a transaction that is never
                ' committed.
                Dim E = TryCast(Tr.GetObject(Id, Teigha.DatabaseServices.OpenMode.ForRead), T)
                If E IsNot Nothing AndAlso (Layer Is Nothing OrElse E.Layer = Layer) Then Result.Add(E)
            Next
            Return Result
        End Using
    End Function

    ''' <summary>The layers of the display entities drawn for the GIS entity with the handle value, sorted.</summary>
    Private Shared Function Display(Handle As Long) As String
        ' The XData values are joined with "|" and searched for the tag followed by the
        ' hexadecimal handle and a closing "|". The closing "|" stops a handle from matching a
        ' longer one that starts with the same digits. Sorting the layer names alphabetically
        ' gives a fixed order, which the tests match with a pattern.
        Return String.Join(" ", Entities(Of Teigha.DatabaseServices.Entity)(Nothing).Where(Function(E) E.XData IsNot Nothing AndAlso
            String.Join("|", E.XData.AsArray().Select(Function(V) V.Value)).Contains("ISHXOOC_DispRep|" & Hex(Handle) & "|")).Select(Function(E) E.Layer).OrderBy(Function(L) L))
    End Function

    ''' <summary>The GIS link (XData) of the drawing entity with the handle value.</summary>
    Private Shared Function Link(Handle As Long) As OOCGeomInfo
        ' The handle value is turned into an ObjectId of the active database without creating one,
        ' and the GIS link is read from that entity.
        Return OOCGeomInfo.getOOCGeomInfo(Doc, Doc.AcadDocDB.GetObjectId(False, New Teigha.DatabaseServices.Handle(Handle), 0), Nothing)
    End Function

    ''' <summary>Draws a plain polyline (no GIS object) through the points x1, y1, x2, y2, ….</summary>
    Private Shared Sub DrawPolyline(Closed As Boolean, ParamArray C As Double())
        Dim Db = Doc.AcadDocDB
        ' Writing to model space needs the document lock as well as the transaction. Without the
        ' commit, the polyline would be lost when the Using block disposes the transaction.
        Using Lock = Doc.AcadDoc.LockDocument(), Tr = Db.TransactionManager.StartTransaction()
            Dim P As New Teigha.DatabaseServices.Polyline
            For i = 0 To C.Length - 1 Step 2
                ' The vertex index is i \ 2, one per coordinate pair, with no bulge and no width.
                ' Closed polylines are shut through P.Closed rather than by repeating the first
                ' point.
                P.AddVertexAt(i \ 2, New Teigha.Geometry.Point2d(C(i), C(i + 1)), 0, 0, 0)
            Next
            P.Closed = Closed
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Tr, Db, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(P)
            Tr.AddNewlyCreatedDBObject(P, True)
            Tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Drags the object type's node from the palette's tree onto the drawing at DropPoint with the
    ''' action chosen in the palette; the attribute form is answered with OK; answers the queued
    ''' drop's prompts.
    ''' </summary>
    Private Function Drop(ObjectID As Integer, Action As String, DropPoint As String, ParamArray Input As String()) As String
        ' Every modal form opened during the drop is answered by clicking its first button whose
        ' text is "OK", so a form without such a button throws.
        AnswerModal = Sub(F) Controls(F).OfType(Of Button)().First(Function(B) B.Text = "OK").PerformClick()
        ' A last empty answer is appended after the given input, with the same reason as in
        ' RunQueued.
        Return DropObjectType(host, ObjectID, Action, DropPoint, Input.Concat({""}).ToArray())
    End Function

    ''' <summary>The area inside the polygon's outline (its islands not taken off).</summary>
    Private Shared Function OutlineArea(Obj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase) As Double
        ' The net area is added to the outline area of each child, computed recursively. For A
        ' this is 96 + 4 = 100, and for Park with an inner island it is 3 + 1 = 4.
        Return Obj.AreaNetto + Obj.ChildObjects.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase).Sum(Function(C) OutlineArea(C))
    End Function

    ''' <summary>Queues the OOCDocCommands Sub as the palette's menu does and lets the host run it, the prompts answered by Input.</summary>
    Private Shared Function RunQueued(host As CadHost.Host, Name As String, ParamArray Input As String()) As String
        ' The command is queued by name, and RunCommand with an empty command name then makes the
        ' host run the queued one.
        OOCDocCommands.OOCCommandStartFromInternal(Name)
        ' The host reads the answers as lines, so a last empty answer (Enter) needs a line end after it.
        Return host.RunCommand("", Input.Concat({""}).ToArray())
    End Function

#Region "Topology and selection"

    <Fact>
    Public Sub Dissolve_JoinsNeighboursOfEqualAttributes_KeepsOthersApart()
        ' Of the four area polylines, the two Wald squares share an edge and have equal
        ' attributes, while Park is an island in A and C (303) touches B.
        StartWithDrawing()
        ' C beside B, of another kind (Park)
        AddObjects({303}, Pts(20, 0, 30, 0, 30, 10, 20, 10, 20, 0))
        Assert.Equal(4, Entities(Of Teigha.DatabaseServices.Polyline)(AreaLayer).Count)

        ' The theme is set in a shared field before the queued command runs; the second dissolve
        ' test later sets this same field to -1.
        OOCDocCommands.OOCGeom_Dissolve_ThemeID = AreaTheme
        RunQueued(host, "OOCGeom_Dissolve")

        Dim Wald = ObjectAt(AreaTheme, 15, 5)
        Assert.Equal(3, KernelObjects(AreaTheme).Count)
        Assert.Same(Wald, ObjectAt(AreaTheme, 5, 8))
        ' A and B join to an outline of 200, less Park's island of 4, which gives a net area of
        ' 196. The polyline keeps the full 200 because a polyline's area ignores islands.
        Assert.Equal(196.0, Wald.AreaNetto, 6)
        Assert.Same(Wald, ObjectAt(AreaTheme, 3, 3).ParentObject)
        ' C keeps its own type 303 and stays a separate object.
        Assert.Equal("303", Att(ObjectAt(AreaTheme, 25, 5), "OOCObjectID"))
        Dim Plines = Entities(Of Teigha.DatabaseServices.Polyline)(AreaLayer)
        Assert.Equal(3, Plines.Count)
        Assert.Equal(200.0, Plines.Single(Function(P) P.Handle.Value = Wald.ExternalID).Area, 6)
        Assert.Equal(302, Link(Wald.ExternalID).OOCObjectID)
    End Sub

    <Fact>
    Public Sub Dissolve_DrawsEveryAreaLeftOnce_AndTheOtherThemesAgain()
        StartWithDrawing()
        ' C beside B, the theme's default type (Wiese), which the dissolve leaves alone
        AddObjects({301}, Pts(20, 0, 30, 0, 30, 10, 20, 10, 20, 0))
        ' The line's display layers are taken before any dissolve, as the reference for the final
        ' check.
        Dim Line = KernelObjects(LineTheme).Single().ExternalID
        Dim LineDisplay = Display(Line)

        OOCDocCommands.OOCGeom_Dissolve_ThemeID = AreaTheme
        RunQueued(host, "OOCGeom_Dissolve")
        ' each area left has its outline, fill and label, as a regeneration draws them (none twice)
        Dim Drawn = KernelObjects(AreaTheme).Select(Function(A) Display(A.ExternalID)).ToList()
        ' Three area objects remain: the joined Wald, Park and C.
        Assert.Equal(3, Drawn.Count)
        ' The layers come sorted by name from Display, so the pattern checks that each of the
        ' three display parts is present.
        Assert.All(Drawn, Sub(D) Assert.Matches("BESCHRIFTUNG .*FUELLUNG .*UMRISS", D))
        host.RunCommand("OOCDispRepRegen")
        ' After a full regeneration each area has the same display layers, so the dissolve drew no
        ' duplicates.
        Assert.Equal(KernelObjects(AreaTheme).Select(Function(A) Display(A.ExternalID)), Drawn)

        ' Run with theme -1, the line's display must come out unchanged.
        OOCDocCommands.OOCGeom_Dissolve_ThemeID = -1
        RunQueued(host, "OOCGeom_Dissolve")
        Assert.NotEmpty(LineDisplay)
        ' NotEmpty first makes sure the comparison is not between two empty strings.
        Assert.Equal(LineDisplay, Display(Line))
    End Sub

    <Fact>
    Public Sub FindIslands_DrawsALineAcrossTheGap_AndTheOutlineOfOverlappingAreas()
        StartWithDrawing()
        ' around the gap (8,10)-(12,14) above A and B; F lies on B
        AddObjects({302, 302, 302, 303}, Pts(0, 10, 8, 10, 8, 14, 0, 14, 0, 10), Pts(12, 10, 20, 10, 20, 14, 12, 14, 12, 10),
                   Pts(0, 14, 20, 14, 20, 16, 0, 16, 0, 14), Pts(15, 5, 25, 5, 25, 8, 15, 8, 15, 5))

        OOCDocCommands.OOCGeom_FindIslands_ThemeID = AreaTheme
        Dim Printed = RunQueued(host, "OOCFindIslands")

        Const Audit As String = "OOC_GEOMAUDIT"
        Dim GapLine = Entities(Of Teigha.DatabaseServices.Line)(Audit).Single()
        ' The gap line has a length of √(4² + 4²) = √32, the diagonal of the gap.
        Assert.Equal(Math.Sqrt(32), GapLine.Length, 6)
        Dim Overlap = Entities(Of Teigha.DatabaseServices.Polyline)(Audit).Single()
        ' Either outline is accepted, B's area of 100 or F's area of 30.
        Assert.True(Math.Abs(Overlap.Area - 100) < 0.000001 OrElse Math.Abs(Overlap.Area - 30) < 0.000001)
        Assert.Contains("Topologie-Löcher gefunden", Printed)
        Assert.Contains("Überlagerungsflächen gefunden", Printed)
    End Sub


    <Fact>
    Public Sub SelAtPoint_ListsTheAreasThere_ADoubleClickSelectsOne_InfoAtPointListsTheTypes()
        StartWithDrawing()
        Dim Island = ObjectAt(AreaTheme, 3, 3)
        Dim Listed As New List(Of String)
        AnswerModal = Sub(F)
                          Dim List = CType(F, F_OOCObjectsList)
                          ' The first four columns of each list row are recorded, giving theme ID,
                          ' theme name, type ID and type name.
                          For Each Row As DataRow In List.DataSource.Rows
                              Listed.Add(String.Join(" ", Row.ItemArray.Take(4)))
                          Next
                          Dim Grid = CType(F.Controls.Find("DGV_Objects", True)(0), DataGridView)
                          ' The double-click happens only in lists that have an OOCHandle column;
                          ' the row is found by comparing with the island's handle written in
                          ' hexadecimal.
                          If List.DataSource.Columns.Contains("OOCHandle") Then
                              Dim RowIndex = List.DataSource.Rows.IndexOf(List.DataSource.Select("OOCHandle = '" & Hex(Island.ExternalID) & "'")(0))
                              ' OnCellDoubleClick is protected, so reflection raises the event as
                              ' a user's double-click on column 0 of that row would.
                              GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Grid, {New DataGridViewCellEventArgs(0, RowIndex)})
                          End If
                          ' The form is closed by the handler itself, so that the modal call
                          ' returns.
                          F.Close()
                      End Sub

        RunQueued(host, "OOCGeomSelAtPoint", "3,3")

        ' At (3,3) the island Park is listed before the Wald square that contains it.
        Assert.Equal({"300 Flächennutzung 303 Park", "300 Flächennutzung 302 Wald"}, Listed.ToArray())
        ' The double-click leaves exactly one object selected in the editor: the island.
        Assert.Equal({Island.ExternalID}, Doc.AcadDocED.SelectImplied().Value.GetObjectIds().Select(Function(Id) Id.Handle.Value).ToArray())

        Listed.Clear()
        ' The empty answer gives the point prompt no point at all.
        RunQueued(host, "OOCGeomInfoAtPoint", "")

        ' The line appears here too, although it lies far from (3,3).
        Assert.Equal({"200 Leitungen 201 Wasserleitung", "300 Flächennutzung 302 Wald", "300 Flächennutzung 303 Park mit Waldanteil"}, Listed.ToArray())
    End Sub

#End Region

#Region "Split and join by drop"

    <Fact>
    Public Sub SplitAndJoinByDrop_AreasAndLines()
        StartWithDrawing()
        ' The open cut line x = 6 crosses A fully from y = -2 to 12. The closed rectangle x 15–25
        ' has its left edge across B at x = 15.
        DrawPolyline(False, 6, -2, 6, 12)
        DrawPolyline(True, 15, -2, 25, -2, 25, 12, 15, 12)

        ' A is cut at x = 6 and the dropped type goes to the part at (8,5). That leaves A with an
        ' outline of 60 and a net of 56 after the island, and the piece with 40.
        Drop(303, "Teilen", "8,5", "6,-1", "8,5", "")

        Dim A = ObjectAt(AreaTheme, 3, 8)
        Dim Piece = ObjectAt(AreaTheme, 8, 5)
        Assert.Equal(56.0, A.AreaNetto, 6)
        Assert.Same(A, ObjectAt(AreaTheme, 3, 3).ParentObject)
        Assert.Equal("303", Att(Piece, "OOCObjectID"))
        Assert.Equal(303, Link(Piece.ExternalID).OOCObjectID)
        Assert.Equal(40.0, Entities(Of Teigha.DatabaseServices.Polyline)(AreaLayer).Single(Function(P) P.Handle.Value = Piece.ExternalID).Area, 6)

        ' The pick point (20,-2) lies on the rectangle's bottom edge, so B is split at x = 15 into
        ' two halves of 50 each.
        Drop(302, "Teilen mehrfach (Auswahl)", "15,5", "20,-2", "")

        ' Only top-level objects are summed, by outline: the piece is 40, B's halves are 50 and
        ' 50, and A is 60 including Park.
        Assert.Equal({40.0, 50.0, 50.0, 60.0}, KernelObjects(AreaTheme).Where(Function(O) O.ParentObject Is Nothing).Select(Function(O) Math.Round(OutlineArea(O), 6)).OrderBy(Function(X) X).ToArray())
        Assert.Equal("302", Att(ObjectAt(AreaTheme, 18, 5), "OOCObjectID"))

        DisplayLayersOff()
        ' The line is broken at (5,20) into 5 and 15 units.
        Drop(201, "Teilen", "5,20", "5,20", "5,20", "", "")
        Assert.Equal({5.0, 15.0}, KernelObjects(LineTheme).Select(Function(L) Math.Round(L.Length2D, 6)).OrderBy(Function(X) X).ToArray())

        Drop(201, "Vereinigen", "5,20", "2,20", "12,20", "")
        Assert.Equal(20.0, KernelObjects(LineTheme).Single().Length2D, 6)
        Dim Line = Entities(Of Teigha.DatabaseServices.Polyline)(LineLayer).Single()
        Assert.Equal(20.0, Line.GetDistanceAtParameter(Line.EndParam), 6)

        ' A is joined with the piece, which gives a net area of 96 and an outline of 100. The
        ' joined object is A itself, and four areas remain: A, Park and B's two halves.
        Drop(302, "Vereinigen", "3,8", "8,5", "", "")
        Dim Joined = ObjectAt(AreaTheme, 8, 5)
        Assert.Same(A, Joined)
        Assert.Equal(96.0, Joined.AreaNetto, 6)
        Assert.Equal(100.0, Entities(Of Teigha.DatabaseServices.Polyline)(AreaLayer).Single(Function(P) P.Handle.Value = A.ExternalID).Area, 6)
        Assert.Equal(4, KernelObjects(AreaTheme).Count)
    End Sub

    <Fact>
    Public Sub DebugDraw_WhileTheDevEnvBoxIsChecked_ASplitDrawsItsTwoPartsAsDebugPolylines()
        StartWithDrawing()
        DrawPolyline(False, 6, -2, 6, 12)
        DrawPolyline(False, 15, -2, 15, 12)
        Dim Box = CType(Controls(OOC_UiMain.OOCDevEnvUI).Single(Function(C) C.Name = "CHK_Kernel_DebugDrawEnable"), CheckBox)
        ' Debug polylines are picked out by layer "0" and colour index 1, and only their areas are
        ' compared.
        Dim DebugPlines = Function() Entities(Of Teigha.DatabaseServices.Polyline)("0").Where(Function(P) P.ColorIndex = 1).Select(Function(P) Math.Round(P.Area, 6)).OrderBy(Function(X) X).ToArray()

        Box.Checked = True
        Assert.Contains("Objects drawn", Drop(303, "Teilen", "8,5", "6,-1", "8,5", ""))
        ' A (0,0)-(6,10) and the piece (6,0)-(10,10), their islands not taken off
        Assert.Equal({40.0, 60.0}, DebugPlines())

        Box.Checked = False
        ' The same split with the box unchecked prints no debug note and adds no polylines, so the
        ' two areas 40 and 60 stay as they were.
        Assert.DoesNotContain("Objects drawn", Drop(303, "Teilen", "17,5", "15,-1", "17,5", ""))
        Assert.Equal({40.0, 60.0}, DebugPlines())
        ' Four top-level areas remain: A's two parts and B's two parts.
        Assert.Equal(4, KernelObjects(AreaTheme).Where(Function(O) O.ParentObject Is Nothing).Count)
    End Sub

    <Fact>
    Public Sub ACutThatMissesTheArea_AndAJoinOfLinesThatDoNotTouch_ChangeNothing()
        StartWithDrawing()
        ' The second line, from (30,20) to (40,20), leaves a gap of 10 to the first line's end at
        ' (20,20).
        AddObjects({201}, Pts(30, 20, 40, 20))
        ' The cut line at x = 30 lies wholly outside A.
        DrawPolyline(False, 30, -2, 30, 12)

        Dim Printed = Drop(303, "Teilen", "5,8", "30,-1", "5,8", "")

        Assert.Contains("Schnittlinie teilt die Fläche nicht", Printed)
        Assert.Equal(3, KernelObjects(AreaTheme).Count)
        Assert.Equal(96.0, ObjectAt(AreaTheme, 5, 8).AreaNetto, 6)

        DisplayLayersOff()
        Printed = Drop(201, "Vereinigen", "5,20", "5,20", "35,20", "")

        Assert.Contains("Elemente konnten nicht vereinigt werden", Printed)
        ' Both lines, of lengths 10 and 20, are left as they were.
        Assert.Equal({10.0, 20.0}, KernelObjects(LineTheme).Select(Function(L) Math.Round(L.Length2D, 6)).OrderBy(Function(X) X).ToArray())
    End Sub

#End Region

#Region "Editing GIS geometry"

    <Fact>
    Public Sub Island_IslandInIsland_Entwidmen_BreakAndReverseALine()
        StartWithDrawing()
        ' Two closed squares of area 4 and 1: the first lies inside B, and the second lies inside
        ' Park.
        DrawPolyline(True, 12, 2, 14, 2, 14, 4, 12, 4)
        DrawPolyline(True, 2.5, 2.5, 3.5, 2.5, 3.5, 3.5, 2.5, 3.5)

        ' Each group of answers is an area pick, a pick on the new island's edge, and an empty
        ' answer. At (3,3) the innermost area is Park, so the smaller square becomes an island in
        ' Park.
        RunQueued(host, "OOCGisIsland", "15,5", "13,2", "", "3,3", "3,2.5", "", "")

        Dim B = ObjectAt(AreaTheme, 15, 5)
        Dim IslandInB = ObjectAt(AreaTheme, 13, 3)
        Assert.Same(B, IslandInB.ParentObject)
        ' B has a net area of 100 less the island's 4, which gives 96. The new island takes type
        ' 301.
        Assert.Equal(96.0, B.AreaNetto, 6)
        Assert.Equal("301", Att(IslandInB, "OOCObjectID"))
        Assert.Equal(301, Link(IslandInB.ExternalID).OOCObjectID)
        Dim Park = ObjectAt(AreaTheme, 2.2, 2.2)
        Assert.Same(Park, ObjectAt(AreaTheme, 3, 3).ParentObject)
        ' Park has a net area of 4 less 1, which gives 3.
        Assert.Equal(3.0, Park.AreaNetto, 6)
        ' Five area polylines exist: A, B, Park and the two new islands.
        Assert.Equal(5, Entities(Of Teigha.DatabaseServices.Polyline)(AreaLayer).Count)

        RunQueued(host, "OOCGisEntwidmen", "5,8", "")

        Dim A = ObjectAt(AreaTheme, 5, 8)
        Assert.Equal("301", Att(A, "OOCObjectID"))
        Assert.Equal(301, Link(A.ExternalID).OOCObjectID)

        DisplayLayersOff()
        RunQueued(host, "OOCGeomPedit_PlineBreak", "5,20", "5,20", "", "")

        Dim Lines = KernelObjects(LineTheme).OrderBy(Function(L) L.Length2D).ToList()
        Assert.Equal({5.0, 15.0}, Lines.Select(Function(L) Math.Round(L.Length2D, 6)).ToArray())
        Assert.Equal(2, Entities(Of Teigha.DatabaseServices.Polyline)(LineLayer).Count)
        ' The longer part, (5,20)-(20,20), keeps the line's type 201.
        Assert.Equal(201, Link(Lines(1).ExternalID).OOCObjectID)

        RunQueued(host, "OOCGeomPedit_PlineReverse", "15,20")

        Dim Reversed = Entities(Of Teigha.DatabaseServices.Polyline)(LineLayer).Single(Function(P) P.Handle.Value = Lines(1).ExternalID)
        ' Reversing the line swaps its ends.
        Assert.Equal(New Teigha.Geometry.Point3d(20, 20, 0), Reversed.StartPoint)
        Assert.Equal(New Teigha.Geometry.Point3d(5, 20, 0), Reversed.EndPoint)
    End Sub

    <Fact>
    Public Sub VertexAdd_OnASharedBoundary_MovesItForBothAreas()
        StartWithDrawing()
        DisplayLayersOff()
        Dim A = ObjectAt(AreaTheme, 5, 8), B = ObjectAt(AreaTheme, 15, 5)

        ' the redraw writes the GIS link of the changed entity (no "Entity does not exist")
        Assert.DoesNotContain("Entity does not exist", RunQueued(host, "OOCGeomPedit_VertexAdd", "10,5", "10,5", "12,5"))

        ' The shared vertex (10,5) moves to (12,5), so A gains the triangle (10,0)-(12,5)-(10,10)
        ' of ½·10·2 = 10. A's net area becomes 96 + 10 = 106 and its outline 110, while B becomes
        ' 90.
        Assert.Equal(106.0, A.AreaNetto, 6)
        Assert.Equal(90.0, B.AreaNetto, 6)
        Dim Plines = Entities(Of Teigha.DatabaseServices.Polyline)(AreaLayer)
        Assert.Equal(110.0, Plines.Single(Function(P) P.Handle.Value = A.ExternalID).Area, 6)
        Assert.Equal(90.0, Plines.Single(Function(P) P.Handle.Value = B.ExternalID).Area, 6)
    End Sub

#End Region

#Region "Temporary geometry and reports"

    <Fact>
    Public Sub CenterLine_Buffer_TempLayerMoveSetErase()
        StartWithDrawing()
        DrawPolyline(True, 0, 30, 100, 30, 100, 40, 0, 40)
        Const TempLayer As String = "OOC_TEMP"

        ' The rectangle is 10 wide, so its centre line runs along y = 35 from end to end, a length
        ' of 100.
        RunQueued(host, "OOCTempGeomCenterLine", "50,30", "0,35")

        Dim Center = Entities(Of Teigha.DatabaseServices.Polyline)(TempLayer).Single()
        Assert.Equal(New Teigha.Geometry.Point3d(0, 35, 0), Center.StartPoint)
        Assert.Equal(New Teigha.Geometry.Point3d(100, 35, 0), Center.EndPoint)
        Assert.Equal(100.0, Center.GetDistanceAtParameter(Center.EndParam), 6)

        DisplayLayersOff()
        ' The user's buffer distance is read here so it can be written back after the job.
        Dim BufferDist As Double = Settings.GeomBufferDist
        RunQueued(host, "OOCTempGeomBufferCreate", "15,20", "2")

        Dim Buffer = Entities(Of Teigha.DatabaseServices.Polyline)(TempLayer).Single(Function(P) P.Closed)
        ' The area is 80 = 20 × (2 × 2), the area of a band along the 20-unit line with ends cut
        ' square.
        Assert.Equal(80.0, Buffer.Area, 6)
        Assert.Equal(2.0, CDbl(Settings.GeomBufferDist))
        ' the job keeps the distance in the user's settings; put the earlier one back
        Settings.GeomBufferDist = BufferDist
        Settings.Save()

        DrawPolyline(False, 50, 50, 60, 50)
        Dim Moved = RunQueued(host, "OOCTempLayerMoveObjectsTo", "55,50", "15,0", "")

        ' The move reports a single element with OOC information that it did not move.
        Assert.Contains("Elemente mit OOC-Informationen nicht verschoben: 1", Moved)
        Assert.Equal(3, Entities(Of Teigha.DatabaseServices.Entity)(TempLayer).Count)

        RunQueued(host, "OOCTempLayerSet")

        ' Afterwards the current layer, CLAYER, is the temporary layer.
        Assert.Equal(TempLayer, CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("CLAYER")))

        RunQueued(host, "OOCTempLayerObjectsErase")

        ' The erase leaves nothing on the temporary layer.
        Assert.Empty(Entities(Of Teigha.DatabaseServices.Entity)(TempLayer))
    End Sub

    <Fact>
    Public Sub AreaReport_SumsTheNetAreasOfTheObjectTypes()
        StartWithDrawing()
        Dim Db = Doc.AcadDocDB
        Using Lock = Doc.AcadDoc.LockDocument(), Tr = Db.TransactionManager.StartTransaction()
            Dim Blocks = CType(Tr.GetObject(Db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.BlockTable)
            ' A block definition with this name, but without entities, is what the report looks
            ' for; each reference carries its own attributes.
            Dim Def As New Teigha.DatabaseServices.BlockTableRecord With {.Name = "OOCReportSumLine1"}
            Dim DefId = Blocks.Add(Def)
            Tr.AddNewlyCreatedDBObject(Def, True)
            ' the second list without a filter, a blank after its semicolon
            For Each Ids In {"302;303(Bestand='Fichte')", "302; 303"}
                Dim Ref As New Teigha.DatabaseServices.BlockReference(New Teigha.Geometry.Point3d(50, 50, 0), DefId)
                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Tr, Db, Teigha.DatabaseServices.OpenMode.ForWrite).AppendEntity(Ref)
                Tr.AddNewlyCreatedDBObject(Ref, True)
                ' Each reference gets an OOCOBJIDS attribute holding its type list and an empty
                ' SUMME attribute for the report to fill.
                For Each TagText In {({"OOCOBJIDS", Ids}), ({"SUMME", ""})}
                    Dim A As New Teigha.DatabaseServices.AttributeReference With {.Tag = TagText(0), .TextString = TagText(1)}
                    Ref.AttributeCollection.AppendAttribute(A)
                    Tr.AddNewlyCreatedDBObject(A, True)
                Next
            Next
            Tr.Commit()
        End Using

        RunQueued(host, "OOCAreaReport_Update", "ALL", "")

        Using Tr = Db.TransactionManager.StartTransaction()
            Dim Summen = Entities(Of Teigha.DatabaseServices.BlockReference)("0").Select(Function(Ref) Ref.AttributeCollection.Cast(Of Teigha.DatabaseServices.ObjectId).
                Select(Function(Id) CType(Tr.GetObject(Id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)).Single(Function(A) A.Tag = "SUMME").TextString)
            ' The sums come in model-space order with a decimal comma. The first list gives 196,
            ' the net areas of A and B, because the filtered Park adds nothing. The second gives
            ' 200, that is 196 + Park's 4.
            Assert.Equal({"196,00", "200,00"}, Summen)
        End Using
    End Sub

#End Region

End Class

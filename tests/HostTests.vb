''' <summary>
''' The host stand-in's work as the plug-in's commands and helpers rely on it: a drawing handed in as
''' DXF, selected by typed input, changed by a command and saved back; offsets and intersections of the
''' maker's polyline tools.
''' </summary>
Public Class HostTests

    ''' <summary>A copy of a drawing of tests/Drawings in the temp folder (the test may overwrite it).</summary>
    Private Shared Function CopyOfDrawing(name As String) As String
        Dim source = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(HostTests).Assembly.CodeBase).LocalPath), "Drawings", name)
        Dim copy = IO.Path.Combine(IO.Path.GetTempPath(), "HostTests_" & Guid.NewGuid().ToString("N") & ".dxf")
        IO.File.Copy(source, copy)
        Return copy
    End Function

    Private Shared Function XDataOf(db As Teigha.DatabaseServices.Database, handle As Long) As Teigha.DatabaseServices.ResultBuffer
        Using tr = db.TransactionManager.StartTransaction()
            Return tr.GetObject(db.GetObjectId(False, New Teigha.DatabaseServices.Handle(handle), 0), Teigha.DatabaseServices.OpenMode.ForRead).XData
        End Using
    End Function

    <Fact>
    Public Sub ClearEntInfoOnAWindow_TheDrawingSavedByTheCloseKeepsHandlesAndTheOtherXData()
        Dim file = CopyOfDrawing("TwoEntitiesWithXData.dxf")
        Try
            Dim host = StartPlugIn(file)

            ' the window takes the line (wholly inside), not the polyline that it crosses
            Dim printed = host.RunCommand("OOCclearEntInfo", "W", "15,-1", "35,5", "")
            Assert.Contains("Objekte geändert: 1", printed)
            Dim docs = Bricscad.ApplicationServices.Application.DocumentManager
            TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.closeAcadDocument(docs, docs.MdiActiveDocument, False)

            Using db As New Teigha.DatabaseServices.Database(False, True)
                db.ReadDwgFile(file, IO.FileShare.Read, True, "")
                Assert.Null(XDataOf(db, &H2B))
                Assert.Equal({New Teigha.DatabaseServices.TypedValue(1001, "OOC"), New Teigha.DatabaseServices.TypedValue(1000, "Flaeche 1"), New Teigha.DatabaseServices.TypedValue(1070, CShort(7))},
                             XDataOf(db, &H2A).AsArray())
            End Using
            StopPlugIn(host)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ATypedPointPicksTheEntityUnderIt()
        Dim file = CopyOfDrawing("TwoEntitiesWithXData.dxf")
        Try
            Dim host = StartPlugIn(file)

            ' a point on the polyline's edge picks it: it is no block reference
            Assert.Contains("Selektiertes Element ist kein Block", host.RunCommand("OOCPlotByBlock", "5,0.02"))
            ' a point beside everything picks nothing, so the next point is asked for
            Assert.Contains("Kein Block selektiert", host.RunCommand("OOCPlotByBlock", "50,50", ""))
            StopPlugIn(host)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AWindowSelectionWithTheFilterForPolylines_FindEqualVerticesLinksOnlyThePolylinesNearVertices()
        Dim file = CopyOfDrawing("NearVertices.dxf")
        Try
            Dim host = StartPlugIn(file)

            ' the window takes both polylines and the line; the filter keeps the polylines, so the line's
            ' start beside the first polyline's start gets no link
            host.RunCommand("OOCFindEqualVertices", "W", "-1,-1", "25,6", "", "0.5")
            Dim db = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            Using tr = db.TransactionManager.StartTransaction()
                Dim lines = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db).Cast(Of Teigha.DatabaseServices.ObjectId)().
                    Select(Function(id) tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead)).OfType(Of Teigha.DatabaseServices.Line)().ToList()
                Assert.Equal(2, lines.Count)
                Assert.Equal(New Teigha.Geometry.Point3d(10, 0, 0), lines(1).StartPoint)
                Assert.Equal(New Teigha.Geometry.Point3d(10.2, 0.1, 0), lines(1).EndPoint)
            End Using
            StopPlugIn(host)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub TheOffsetSignFollowsThePolylinesDirection_ALabelLineIsExtendedToMeetTheOutline()
        Dim host = StartPlugIn()
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim square = Function(clockwise As Boolean)
                         Dim pl As New Teigha.DatabaseServices.Polyline()
                         Dim corners = {New Teigha.Geometry.Point2d(0, 0), New Teigha.Geometry.Point2d(10, 0), New Teigha.Geometry.Point2d(10, 10), New Teigha.Geometry.Point2d(0, 10)}
                         If clockwise Then Array.Reverse(corners)
                         For i = 0 To 3
                             pl.AddVertexAt(i, corners(i), 0, 0, 0)
                         Next
                         pl.Closed = True
                         Return pl
                     End Function

        Assert.Equal(1.0, TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(doc, square(False), 0.5))
        Assert.Equal(-1.0, TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(doc, square(True), 0.5))
        Dim outer = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset(doc, square(True), -1.0, False)(0), Teigha.DatabaseServices.Polyline)
        Assert.Equal(144.0, outer.Area, 9)

        Dim label As New Teigha.DatabaseServices.Line(New Teigha.Geometry.Point3d(5, 5, 0), New Teigha.Geometry.Point3d(7, 5, 0))
        Dim hits = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(square(False), label, Teigha.DatabaseServices.Intersect.ExtendArgument)
        Assert.Equal({New Teigha.Geometry.Point3d(0, 5, 0), New Teigha.Geometry.Point3d(10, 5, 0)}, hits.Cast(Of Teigha.Geometry.Point3d)().OrderBy(Function(p) p.X))
        Assert.Equal(0, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(square(False), label, Teigha.DatabaseServices.Intersect.OnBothOperands).Count)
        StopPlugIn(host)
    End Sub

End Class

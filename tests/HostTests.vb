''' <summary>
''' Drawings handed in as DXF files and their entities picked and selected by typed input, as the
''' plug-in's commands rely on it.
''' </summary>
Public Class HostTests

    ''' <summary>A copy of a drawing of tests/Drawings in the temp folder (the test may overwrite it).</summary>
    Private Shared Function CopyOfDrawing(name As String) As String
        Dim copy = TempPath("HostTests_" & name)
        IO.File.Copy(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(HostTests).Assembly.CodeBase).LocalPath), "Drawings", name), copy, True)
        Return copy
    End Function

    <Fact>
    Public Sub ATypedPointPicksTheEntityUnderIt()
        Dim host = StartPlugIn(CopyOfDrawing("TwoEntitiesWithXData.dxf"))

        ' a point on the polyline's edge picks it: it is no block reference
        Assert.Contains("Selektiertes Element ist kein Block", host.RunCommand("OOCPlotByBlock", "5,0.02"))
        ' a point beside everything picks nothing, so the next point is asked for
        Assert.Contains("Kein Block selektiert", host.RunCommand("OOCPlotByBlock", "50,50", ""))
        StopPlugIn(host)
    End Sub

    <Fact>
    Public Sub AWindowSelectionWithTheFilterForPolylines_FindEqualVerticesLinksOnlyThePolylinesNearVertices()
        Dim host = StartPlugIn(CopyOfDrawing("NearVertices.dxf"))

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
    End Sub

End Class

''' <summary>
''' The kernel (OOCKernel.Application) and each drawing joined to it, run as the program joins them
''' (StartPlugIn with the example configuration): connecting a drawing, following its edits,
''' assigning object types by a drop from the palette's tree, formula labels and rule files.
''' </summary>
Public Class KernelTests

    Private Const Wiese As Integer = 301, Wald As Integer = 302, Park As Integer = 303, Laubbaum As Integer = 101

    ''' <summary>The kernel connection of the active drawing.</summary>
    Private Shared Function Conn() As OOCKernelConnDoc
        Return OOC_UiMain.KernelConnApp.KernelConnDocActive
    End Function

    Private Shared Function Db() As Teigha.DatabaseServices.Database
        Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ''' <summary>The kernel's objects of the theme.</summary>
    Private Shared Function KernelObjects(themeID As Integer) As List(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
        Return Conn().OOCKernel.Themes.Theme_GetByID(themeID).GeomObjects.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)().ToList()
    End Function

    Private Shared Function Att(obj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase, name As String) As String
        Return CStr(CType(obj.Attributes("TORTERIOKey_" & name), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value)
    End Function

    ''' <summary>
    ''' Starts the plug-in (StartPlugIn) on a new drawing or the drawing file; a start before it
    ''' that was not unloaded is unloaded first, so that the kernel connection is built anew.
    ''' </summary>
    Private Shared Function Start(Optional file As String = Nothing) As CadHost.Host
        If OOC_UiMain.KernelConnApp IsNot Nothing Then OOC_UiMain.OOCInitialize.myFinalize()
        Return StartPlugIn(file)
    End Function

    ''' <summary>Unloads the plug-in (so that the next start builds its connections anew) and closes the host.</summary>
    Private Shared Sub Finish(host As CadHost.Host)
        host.RunCommand("OOCUnLoad")
        host.Quit()
    End Sub

    ''' <summary>Draws a polyline (closed: an outline) on the layer into model space; answers its handle.</summary>
    Private Shared Function AddPolyline(layer As String, ParamArray xy As Double()) As Long
        Using tr = Db().TransactionManager.StartTransaction()
            Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim pl As New Teigha.DatabaseServices.Polyline()
            For i = 0 To xy.Length - 1 Step 2
                pl.AddVertexAt(i \ 2, New Teigha.Geometry.Point2d(xy(i), xy(i + 1)), 0, 0, 0)
            Next
            pl.Closed = True
            pl.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Db(), layer)
            ms.AppendEntity(pl)
            tr.AddNewlyCreatedDBObject(pl, True)
            tr.Commit()
            Return pl.Handle.Value
        End Using
    End Function

    ''' <summary>Writes a text on the layer at (x, y) into model space.</summary>
    Private Shared Sub AddText(layer As String, x As Double, y As Double, text As String)
        Using tr = Db().TransactionManager.StartTransaction()
            Dim ms = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim t As New Teigha.DatabaseServices.DBText With {.Position = New Teigha.Geometry.Point3d(x, y, 0), .TextString = text, .Height = 2}
            t.LayerId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(tr, Db(), layer)
            ms.AppendEntity(t)
            tr.AddNewlyCreatedDBObject(t, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Drags the object type's node from the palette's tree onto the drawing at DropPoint with the
    ''' action chosen in the palette, as a person does it; answers the queued drop's prompts.
    ''' </summary>
    Private Shared Function Drop(host As CadHost.Host, objectID As Integer, action As String, dropPoint As String, ParamArray answers As String()) As String
        Dim ui = OOC_UiMain.OOCMainUI
        Controls(ui).OfType(Of ComboBox)().First(Function(c) c.Name = "CBO_ActionType").SelectedItem = action
        Dim tree = Controls(ui).OfType(Of TreeView)().First(Function(t) t.Name = "TREE_OOCObjectStructure")
        host.TypeAhead(dropPoint)
        GetType(TreeView).GetMethod("OnItemDrag", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tree, {New ItemDragEventArgs(MouseButtons.Left, OOC_UiMain.OOCConfigData.OOCObjectColl(objectID.ToString).Node)})
        Return host.RunCommand("", answers)
    End Function

    ''' <summary>Answers an attribute form: types the values into its grid, then clicks OK (or Cancel).</summary>
    Private Shared Function FillForm(ok As Boolean, ParamArray nameValues As String()) As Action(Of Form)
        Return Sub(f)
                   Dim grid = Controls(f).OfType(Of PropertyGrid)().First()
                   For i = 0 To nameValues.Length - 1 Step 2
                       System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)(nameValues(i)).SetValue(grid.SelectedObject, nameValues(i + 1))
                   Next
                   Controls(f).OfType(Of Button)().First(Function(b) b.Text = If(ok, "OK", "Abbrechen")).PerformClick()
               End Sub
    End Function

    ''' <summary>The entities of model space.</summary>
    Private Shared Function Entities() As List(Of Teigha.DatabaseServices.Entity)
        Dim result As New List(Of Teigha.DatabaseServices.Entity)
        Using tr = Db().TransactionManager.StartTransaction()
            For Each id As Teigha.DatabaseServices.ObjectId In TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, Db(), Teigha.DatabaseServices.OpenMode.ForRead)
                result.Add(CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity))
            Next
        End Using
        Return result
    End Function

    ''' <summary>The XData of the entity as "code:value|code:value…".</summary>
    Private Shared Function XData(e As Teigha.DatabaseServices.Entity) As String
        If e.XData Is Nothing Then Return ""
        Return String.Join("|", e.XData.AsArray().Select(Function(v) v.TypeCode & ":" & Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>The entity with the handle.</summary>
    Private Shared Function Entity(handle As Long) As Teigha.DatabaseServices.Entity
        Return Entities().First(Function(e) e.Handle.Value = handle)
    End Function

    ''' <summary>The display entities drawn for the GIS entity (their ISHXOOC_DispRep group names its handle).</summary>
    Private Shared Function DisplayOf(handle As Long) As List(Of Teigha.DatabaseServices.Entity)
        Return Entities().Where(Function(e) XData(e).Contains("1001:ISHXOOC_DispRep|1005:" & Hex(handle) & "|")).ToList()
    End Function

    ''' <summary>The texts of the block reference's attributes, "TAG=text;…".</summary>
    Private Shared Function BlockTexts(e As Teigha.DatabaseServices.Entity) As String
        Dim texts As New List(Of String)
        Using tr = Db().TransactionManager.StartTransaction()
            For Each id As Teigha.DatabaseServices.ObjectId In CType(e, Teigha.DatabaseServices.BlockReference).AttributeCollection
                Dim a = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)
                texts.Add(a.Tag & "=" & a.TextString)
            Next
        End Using
        Return String.Join(";", texts)
    End Function

    ''' <summary>An area 100 x 80 with an island 20 x 20 assigned as Wiese (the island first: a picked point inside a drawn area picks its fill).</summary>
    Private Shared Sub AssignAreaWithIsland(host As CadHost.Host)
        AddPolyline("GRUND", 0, 0, 100, 0, 100, 80, 0, 80)
        AddPolyline("GRUND", 20, 20, 40, 20, 40, 40, 20, 40)
        Drop(host, Wiese, "Zuweisen (CAD-Objekt)", "50,50", "40,30", "100,40", "")
    End Sub

    <Fact>
    Public Sub ConnectingADrawingWithGisObjects_FillsTheKernelWithTheAreaItsIslandAndTheirLabels()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "KernelTests_connect.dxf")
        Dim host = Start()
        AssignAreaWithIsland(host)
        Db().SaveAs(file, Teigha.DatabaseServices.DwgVersion.AC1018)
        Finish(host)

        host = Start(file)

        Dim areas = KernelObjects(300)
        Assert.Equal(2, areas.Count)
        Dim outer = areas.OrderByDescending(Function(a) a.Length2D).First()
        Dim island = areas.OrderBy(Function(a) a.Length2D).First()
        Assert.Equal(New Object() {island}, outer.ChildObjects.Cast(Of Object)().ToArray())
        Assert.Same(outer, island.ParentObject)
        Assert.Equal(8000 - 400, outer.AreaNetto, 6)
        Assert.Equal(CStr(Wiese), Att(outer, "OOCObjectID"))
        Assert.Contains("1001:ISHXOOC_OOCInfo|1071:301", XData(Entity(outer.ExternalID)))
        Assert.Equal(2, Conn().OOCKernel.Themes.Theme_GetByID(300).AnnotationObjects.Count)
        Assert.Equal(1, outer.LabelObjects.Count)
        Assert.Equal(1, island.LabelObjects.Count)
        Finish(host)
        IO.File.Delete(file)
    End Sub

End Class

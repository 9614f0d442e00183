' Stand-in for the CAD host's own (built-in) commands that the plug-in sends or follows, and that a user of
' the stand-in needs to edit drawings: REDRAW, REGEN, REGENALL (there is no screen: they change nothing);
' the editing commands MOVE, COPY, ERASE, ROTATE, SCALE, STRETCH and UNDO; BPOLY (boundary polylines
' around internal points); the drawing commands NEW, OPEN, CLOSE, QSAVE and SAVEAS. The host registers them
' as its own before any plug-in (see Host); they run like any command (command events, pick-first set,
' document lock) and prompt as the host does with FILEDIA=0. The edits run in one transaction each, so
' that the database raises ObjectModified, ObjectAppended and ObjectErased as the real edits do, and UNDO
' takes the last command's changes back.
Namespace CadHost

    Friend NotInheritable Class BuiltInCommands

        Private Sub New()
        End Sub

        Private Shared ReadOnly Property Doc As Bricscad.ApplicationServices.Document
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        ' ---------------- the display (there is none) ----------------

        <Teigha.Runtime.CommandMethod("REDRAW", Teigha.Runtime.CommandFlags.UsePickSet Or Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub Redraw()
        End Sub

        <Teigha.Runtime.CommandMethod("REGEN", Teigha.Runtime.CommandFlags.UsePickSet Or Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub Regen()
        End Sub

        <Teigha.Runtime.CommandMethod("REGENALL", Teigha.Runtime.CommandFlags.UsePickSet Or Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub RegenAll()
        End Sub

        ' ---------------- editing ----------------

        ''' <summary>The entities to edit: the pick-first selection (the command has UsePickSet), else the
        ''' ones selected at the prompt; Nothing when none.</summary>
        Private Shared Function SelectEntities(verb As String) As Teigha.DatabaseServices.ObjectId()
            Dim r = Doc.Editor.GetSelection(New Bricscad.EditorInput.PromptSelectionOptions() With {.MessageForAdding = "Select entities to " & verb & ": "})
            If r.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return Nothing
            Return r.Value.GetObjectIds()
        End Function

        ''' <summary>A point of the prompt in world coordinates; Nothing when cancelled (or Enter where allowed).</summary>
        Private Shared Function AskPoint(message As String, Optional basePoint As Teigha.Geometry.Point3d? = Nothing, Optional allowNone As Boolean = False) As Teigha.Geometry.Point3d?
            Dim options As New Bricscad.EditorInput.PromptPointOptions(message) With {.AllowNone = allowNone}
            If basePoint.HasValue Then
                options.UseBasePoint = True
                options.BasePoint = basePoint.Value
            End If
            Dim r = Doc.Editor.GetPoint(options)
            If r.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return Nothing
            Return r.Value.TransformBy(Doc.Editor.CurrentUserCoordinateSystem)
        End Function

        ''' <summary>Transforms the entities in one transaction (ObjectModified for each at its end).</summary>
        Private Shared Sub TransformEntities(ids As Teigha.DatabaseServices.ObjectId(), transform As Teigha.Geometry.Matrix3d)
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                For Each id In ids
                    CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Entity).TransformBy(transform)
                Next
                tr.Commit()
            End Using
        End Sub

        ''' <summary>MOVE: the entities, a base point and a second point.</summary>
        <Teigha.Runtime.CommandMethod("MOVE", Teigha.Runtime.CommandFlags.UsePickSet)>
        Friend Shared Sub MoveEntities()
            Dim ids = SelectEntities("move")
            If ids Is Nothing Then Return
            Dim basePoint = AskPoint("Enter base point: ")
            If Not basePoint.HasValue Then Return
            Dim secondPoint = AskPoint("Enter second point: ", basePoint)
            If Not secondPoint.HasValue Then Return
            TransformEntities(ids, Teigha.Geometry.Matrix3d.Displacement(basePoint.Value.GetVectorTo(secondPoint.Value)))
        End Sub

        ''' <summary>COPY: the entities, a base point, then a second point for each copy until Enter; each copy
        ''' (with its attributes, XData and extension dictionary) is appended to the entity's space.</summary>
        <Teigha.Runtime.CommandMethod("COPY", Teigha.Runtime.CommandFlags.UsePickSet)>
        Friend Shared Sub CopyEntities()
            Dim ids = SelectEntities("copy")
            If ids Is Nothing Then Return
            Dim basePoint = AskPoint("Enter base point: ")
            If Not basePoint.HasValue Then Return
            Dim db = Doc.Database
            Do
                Dim secondPoint = AskPoint("Enter second point <Exit>: ", basePoint, True)
                If Not secondPoint.HasValue Then Return
                Dim move = Teigha.Geometry.Matrix3d.Displacement(basePoint.Value.GetVectorTo(secondPoint.Value))
                Using tr = db.TransactionManager.StartTransaction()
                    For Each id In ids
                        Dim owner = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead).OwnerId.Target, Teigha.DatabaseServices.BlockTableRecord)
                        Teigha.DatabaseServices.DbCloner.CloneEntities(db, {id}, db, owner, Teigha.DatabaseServices.DuplicateRecordCloning.Ignore, Nothing, move)
                    Next
                    tr.Commit()
                End Using
            Loop
        End Sub

        ''' <summary>ERASE: the entities.</summary>
        <Teigha.Runtime.CommandMethod("ERASE", Teigha.Runtime.CommandFlags.UsePickSet)>
        Friend Shared Sub EraseEntities()
            Dim ids = SelectEntities("erase")
            If ids Is Nothing Then Return
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                For Each id In ids
                    tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite).Erase()
                Next
                tr.Commit()
            End Using
        End Sub

        ''' <summary>ROTATE: the entities, a base point and the angle (degrees, or a point: the angle from the
        ''' base point to it), about the Z axis of the current UCS.</summary>
        <Teigha.Runtime.CommandMethod("ROTATE", Teigha.Runtime.CommandFlags.UsePickSet)>
        Friend Shared Sub RotateEntities()
            Dim ids = SelectEntities("rotate")
            If ids Is Nothing Then Return
            Dim ucs = Doc.Editor.CurrentUserCoordinateSystem
            Dim basePoint = AskPoint("Enter base point: ")
            If Not basePoint.HasValue Then Return
            Dim angle = Doc.Editor.GetAngle(New Bricscad.EditorInput.PromptAngleOptions("Enter rotation angle: ") With {.UseBasePoint = True, .BasePoint = basePoint.Value.TransformBy(ucs.Inverse())})
            If angle.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
            TransformEntities(ids, Teigha.Geometry.Matrix3d.Rotation(angle.Value, ucs.CoordinateSystem3d.Zaxis, basePoint.Value))
        End Sub

        ''' <summary>SCALE: the entities, a base point and the scale factor.</summary>
        <Teigha.Runtime.CommandMethod("SCALE", Teigha.Runtime.CommandFlags.UsePickSet)>
        Friend Shared Sub ScaleEntities()
            Dim ids = SelectEntities("scale")
            If ids Is Nothing Then Return
            Dim basePoint = AskPoint("Enter base point: ")
            If Not basePoint.HasValue Then Return
            Dim factor = Doc.Editor.GetDouble(New Bricscad.EditorInput.PromptDoubleOptions("Enter scale factor: ") With {.AllowZero = False, .AllowNegative = False})
            If factor.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
            TransformEntities(ids, Teigha.Geometry.Matrix3d.Scaling(factor.Value, basePoint.Value))
        End Sub

        ''' <summary>STRETCH: a crossing window (the pick-first set is not taken), a base point and a second
        ''' point. An entity whose grip points all lie in the window moves; of a polyline or a line crossing
        ''' it only the vertices in the window move.</summary>
        <Teigha.Runtime.CommandMethod("STRETCH")>
        Friend Shared Sub StretchEntities()
            Dim ed = Doc.Editor
            ed.WriteMessage("Select entities to stretch by crossing-window:" & vbLf)
            Dim c1 = ed.GetPoint("First corner: ")
            If c1.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
            Dim c2 = ed.GetCorner("Opposite corner: ", c1.Value)
            If c2.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
            Dim selected = ed.SelectCrossingWindow(c1.Value, c2.Value)
            If selected.Status <> Bricscad.EditorInput.PromptStatus.OK Then
                ed.WriteMessage("Nothing selected." & vbLf)
                Return
            End If
            ed.WriteMessage(selected.Value.Count & " found" & vbLf)
            Dim basePoint = AskPoint("Enter base point: ")
            If Not basePoint.HasValue Then Return
            Dim secondPoint = AskPoint("Enter second point: ", basePoint)
            If Not secondPoint.HasValue Then Return
            Dim move = basePoint.Value.GetVectorTo(secondPoint.Value)
            Dim a = c1.Value.TransformBy(ed.CurrentUserCoordinateSystem), b = c2.Value.TransformBy(ed.CurrentUserCoordinateSystem)
            Dim inWindow = Function(p As Teigha.Geometry.Point3d) p.X >= Math.Min(a.X, b.X) AndAlso p.X <= Math.Max(a.X, b.X) AndAlso p.Y >= Math.Min(a.Y, b.Y) AndAlso p.Y <= Math.Max(a.Y, b.Y)
            Using tr = Doc.Database.TransactionManager.StartTransaction()
                For Each id In selected.Value.GetObjectIds()
                    Dim ent = CType(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Entity)
                    Dim grips As New Teigha.Geometry.Point3dCollection()
                    ent.GetStretchPoints(grips)
                    Dim inside = Enumerable.Range(0, grips.Count).Where(Function(i) inWindow(grips(i))).ToList()
                    If inside.Count = 0 Then Continue For
                    If inside.Count = grips.Count Then
                        ent.TransformBy(Teigha.Geometry.Matrix3d.Displacement(move))
                    ElseIf TypeOf ent Is Teigha.DatabaseServices.Polyline Then
                        Dim pl = DirectCast(ent, Teigha.DatabaseServices.Polyline)
                        For Each i In inside
                            Dim p = pl.GetPoint3dAt(i) + move
                            pl.SetPointAt(i, New Teigha.Geometry.Point2d(p.X, p.Y))
                        Next
                    ElseIf TypeOf ent Is Teigha.DatabaseServices.Line Then
                        Dim ln = DirectCast(ent, Teigha.DatabaseServices.Line)
                        If inside.Contains(0) Then ln.StartPoint = ln.StartPoint + move
                        If inside.Contains(1) Then ln.EndPoint = ln.EndPoint + move
                    End If
                Next
                tr.Commit()
            End Using
        End Sub

        ''' <summary>UNDO: takes back the changes of the last commands (as many as typed, Enter: one), each
        ''' with the database events of its objects (see Database.UndoLastGroup), and names them.</summary>
        <Teigha.Runtime.CommandMethod("UNDO", Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub UndoCommands()
            Dim ed = Doc.Editor
            Dim count As Integer
            Do
                Dim r = ed.GetString(New Bricscad.EditorInput.PromptStringOptions("Enter the number of operations to undo") With {.DefaultValue = "1", .UseDefaultValue = True})
                If r.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
                If Integer.TryParse(r.StringResult, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, count) AndAlso count > 0 Then Exit Do
                ed.WriteMessage("Requires a positive integer." & vbLf)
            Loop
            For i = 1 To count
                Dim name = Doc.Database.UndoLastGroup()
                If name Is Nothing Then
                    ed.WriteMessage("Everything has been undone" & vbLf)
                    Return
                End If
                ed.WriteMessage(name & vbLf)
            Next
        End Sub

        ' ---------------- boundaries ----------------

        ''' <summary>BPOLY: internal points, one a prompt until Enter; each makes the closed polylines of the
        ''' boundary around it (Editor.TraceBoundary) in the current space, on the current layer. Advanced
        ''' leads to the options: Island detection (asked Yes/No; on at the start of the command: the
        ''' islands in the area get polylines of their own), eXit back to the points.</summary>
        <Teigha.Runtime.CommandMethod("BPOLY")>
        Friend Shared Sub BoundaryPolylines()
            Dim ed = Doc.Editor
            Dim islands = True
            Do
                Dim pointOptions As New Bricscad.EditorInput.PromptPointOptions("Pick internal point or") With {.AllowNone = True}
                pointOptions.Keywords.Add("Advanced")
                Dim r = ed.GetPoint(pointOptions)
                If r.Status = Bricscad.EditorInput.PromptStatus.Keyword Then
                    Do
                        Dim optionPrompt As New Bricscad.EditorInput.PromptKeywordOptions("Enter an option")
                        optionPrompt.Keywords.Add("Island")
                        optionPrompt.Keywords.Add("eXit")
                        optionPrompt.Keywords.Default = "eXit"
                        Dim o = ed.GetKeywords(optionPrompt)
                        If o.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
                        If o.StringResult = "eXit" Then Exit Do
                        Dim islandPrompt As New Bricscad.EditorInput.PromptKeywordOptions("Do you want island detection?")
                        islandPrompt.Keywords.Add("Yes")
                        islandPrompt.Keywords.Add("No")
                        islandPrompt.Keywords.Default = If(islands, "Yes", "No")
                        Dim yesNo = ed.GetKeywords(islandPrompt)
                        If yesNo.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
                        islands = yesNo.StringResult = "Yes"
                    Loop
                    Continue Do
                End If
                If r.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return
                Dim boundary = ed.TraceBoundary(r.Value.TransformBy(ed.CurrentUserCoordinateSystem), islands)
                If boundary.Count = 0 Then
                    ed.WriteMessage("No closed boundary found around the point." & vbLf)
                    Continue Do
                End If
                Using tr = Doc.Database.TransactionManager.StartTransaction()
                    Dim space = CType(tr.GetObject(ed.CurrentSpace().ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.BlockTableRecord)
                    For Each pl As Teigha.DatabaseServices.Entity In boundary
                        pl.SetDatabaseDefaults()
                        space.AppendEntity(pl)
                        tr.AddNewlyCreatedDBObject(pl, True)
                    Next
                    tr.Commit()
                End Using
                ed.WriteMessage("BPOLY created " & boundary.Count & If(boundary.Count = 1, " polyline", " polylines") & vbLf)
            Loop
        End Sub

        ' ---------------- drawings ----------------

        ''' <summary>NEW: a new, untitled drawing (no template) becomes the active document.</summary>
        <Teigha.Runtime.CommandMethod("NEW", Teigha.Runtime.CommandFlags.Session Or Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub NewDrawing()
            Bricscad.ApplicationServices.Application.DocumentManager.AddNew()
        End Sub

        ''' <summary>OPEN: the drawing file's name (a file that does not exist is asked for again, Enter ends);
        ''' it opens as a new active document.</summary>
        <Teigha.Runtime.CommandMethod("OPEN", Teigha.Runtime.CommandFlags.Session Or Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub OpenDrawing()
            Do
                Dim r = AskString("Enter name of drawing to open: ")
                If r Is Nothing OrElse r.Length = 0 Then Return
                If IO.File.Exists(r) Then
                    Bricscad.ApplicationServices.Application.DocumentManager.Open(r, False)
                    Return
                End If
                Host.CommandLine.Write("Drawing file not found: " & r & vbLf)
            Loop
        End Sub

        ''' <summary>CLOSE: closes the active drawing without saving; the last opened other one becomes active.</summary>
        <Teigha.Runtime.CommandMethod("CLOSE", Teigha.Runtime.CommandFlags.Session Or Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub CloseDrawing()
            Doc.CloseAndDiscard()
        End Sub

        ''' <summary>QSAVE: saves the drawing to its file; an untitled drawing asks for the name (SAVEAS).</summary>
        <Teigha.Runtime.CommandMethod("QSAVE", Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub QuickSave()
            If String.IsNullOrEmpty(Doc.Database.Filename) Then
                SaveAs()
            Else
                Doc.Database.SaveAs(Doc.Database.Filename, Teigha.DatabaseServices.DwgVersion.AC1032)
            End If
        End Sub

        ''' <summary>SAVEAS: the file's name (Enter: the drawing's name); the drawing is saved there and is
        ''' that file from then on.</summary>
        <Teigha.Runtime.CommandMethod("SAVEAS", Teigha.Runtime.CommandFlags.NoUndoMarker)>
        Friend Shared Sub SaveAs()
            Dim name = AskString("Save drawing as", Doc.Name)
            If String.IsNullOrEmpty(name) Then Return
            Doc.Database.SaveAs(name, Teigha.DatabaseServices.DwgVersion.AC1032)
            Doc.Rename(Doc.Database.Filename)
        End Sub

        ''' <summary>A file name typed at the prompt (spaces allowed, quotes taken off); Nothing when cancelled.</summary>
        Private Shared Function AskString(message As String, Optional defaultValue As String = Nothing) As String
            Dim options As New Bricscad.EditorInput.PromptStringOptions(message) With {.AllowSpaces = True}
            If defaultValue IsNot Nothing Then
                options.DefaultValue = defaultValue
                options.UseDefaultValue = True
            End If
            If Doc Is Nothing Then
                ' no drawing is open (OPEN): the command line asks
                Dim line = Host.CommandLine.ReadLine(message)
                If line Is Nothing OrElse Bricscad.EditorInput.Editor.IsCancel(line) Then Return Nothing
                Return line.Trim().Trim(""""c)
            End If
            Dim r = Doc.Editor.GetString(options)
            If r.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return Nothing
            Return r.StringResult.Trim().Trim(""""c)
        End Function
    End Class

End Namespace

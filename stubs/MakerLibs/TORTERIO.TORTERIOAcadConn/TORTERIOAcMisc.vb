' Stand-in for smaller parts of the maker's host libraries in TORTERIO.TORTERIOAcadConn: raster images,
' editor hooks, the drawing query dialog, layouts, jigs, materials, block previews, LISP evaluation,
' line following and vertex editing.
Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcImage

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Inserts the image file with its bottom edge centred on InsPnt, Width wide and as high as the
        ''' image's proportions give, on the layer; the new image entity (appended, open). The image's
        ''' definition is kept in the drawing's image dictionary under the file's name. The last value's
        ''' meaning is not known; it has no effect here.
        ''' </summary>
        Public Shared Function insertRasterImageRef(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, LayerId As Teigha.DatabaseServices.ObjectId, FilePath As String, InsPnt As Teigha.Geometry.Point3d, Width As Double, d7 As Double) As Teigha.DatabaseServices.RasterImage
            Dim pixels As System.Drawing.Size
            Using img As System.Drawing.Image = System.Drawing.Image.FromFile(FilePath)
                pixels = img.Size
            End Using
            Dim db As Teigha.DatabaseServices.Database = Space.Database
            Dim dictId = Teigha.DatabaseServices.RasterImageDef.GetImageDictionary(db)
            If dictId.IsNull Then dictId = Teigha.DatabaseServices.RasterImageDef.CreateImageDictionary(db)
            Dim dict = DirectCast(TrAct.GetObject(dictId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
            Dim defName As String = IO.Path.GetFileNameWithoutExtension(FilePath)
            Dim defId As Teigha.DatabaseServices.ObjectId
            If dict.Contains(defName) Then
                defId = dict.GetAt(defName)
            Else
                Dim def As New Teigha.DatabaseServices.RasterImageDef()
                def.SourceFileName = FilePath
                dict.UpgradeOpen()
                defId = dict.SetAt(defName, def)
                TrAct.AddNewlyCreatedDBObject(def, True)
            End If
            Dim height As Double = Width * pixels.Height / pixels.Width
            Dim rimg As New Teigha.DatabaseServices.RasterImage()
            rimg.ImageDefId = defId
            rimg.Orientation = New Teigha.Geometry.CoordinateSystem3d(New Teigha.Geometry.Point3d(InsPnt.X - Width / 2, InsPnt.Y, InsPnt.Z), New Teigha.Geometry.Vector3d(Width, 0, 0), New Teigha.Geometry.Vector3d(0, height, 0))
            If LayerId.IsValid Then rimg.LayerId = LayerId
            If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
            Space.AppendEntity(rimg)
            TrAct.AddNewlyCreatedDBObject(rimg, True)
            Return rimg
        End Function

    End Class

    Public Class TORTERIOAcDocED

        ''' <summary>Releases the editor hooks shared by all documents. The stand-in sets no hooks, so there is nothing to release.</summary>
        Public Shared Sub SharedExit()
        End Sub

    End Class

    ''' <summary>
    ''' The query dialog that loads objects of other drawings into the active one: the drawings to ask
    ''' (typed as file names and added to the list), a layer filter (the host's wildcards) and, if
    ''' wanted, a window the objects must reach into. "Abfragen" copies the matching model space objects
    ''' of each drawing, with their XData, into the active drawing's model space.
    ''' </summary>
    Public Class TORTERIODwgQuery

        Private pForm As DwgQueryForm

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Shows the query dialog for the document; the number of objects queried (copied), 0 when it
        ''' is cancelled. The meaning of the other arguments is not known; they have no effect here.
        ''' </summary>
        Public Function showDialog(AcadDoc As Bricscad.ApplicationServices.Document, s2 As String, s3 As String, b4 As Boolean, b5 As Boolean, b6 As Boolean, b7 As Boolean) As Integer
            If pForm Is Nothing Then pForm = New DwgQueryForm()
            If Bricscad.ApplicationServices.Application.ShowModalDialog(pForm) <> System.Windows.Forms.DialogResult.OK Then Return 0
            Dim count As Integer = 0
            Using AcadDoc.LockDocument()
                For Each fileName As String In pForm.LST_Drawings.Items
                    count += queryDrawing(AcadDoc.Database, fileName, pForm.TXT_LayerFilter.Text, pForm.Window)
                Next
            End Using
            Return count
        End Function

        ''' <summary>Copies the model space objects of the drawing file on the layers that pass and (with a window) reaching into it; their number.</summary>
        Private Shared Function queryDrawing(Db As Teigha.DatabaseServices.Database, FileName As String, LayerFilter As String, Window As Double()) As Integer
            Using src As New Teigha.DatabaseServices.Database(False, True)
                src.ReadDwgFile(FileName, IO.FileShare.Read, True, "")
                Dim ids As New Teigha.DatabaseServices.ObjectIdCollection()
                Using tr As Teigha.DatabaseServices.Transaction = src.TransactionManager.StartTransaction()
                    For Each id As Teigha.DatabaseServices.ObjectId In TORTERIOAcTools.getModelSpace(tr, src)
                        Dim ent = TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        If ent Is Nothing OrElse Not CadHost.Wildcards.Match(ent.Layer, If(String.IsNullOrEmpty(LayerFilter), "*", LayerFilter)) Then Continue For
                        If Window IsNot Nothing Then
                            Dim e = ent.GeometricExtents
                            If e.MaxPoint.X < Window(0) OrElse e.MinPoint.X > Window(2) OrElse e.MaxPoint.Y < Window(1) OrElse e.MinPoint.Y > Window(3) Then Continue For
                        End If
                        ids.Add(id)
                    Next
                End Using
                If ids.Count = 0 Then Return 0
                src.WblockCloneObjects(ids, TORTERIOAcTools.getModelSpaceID(Db), New Teigha.DatabaseServices.IdMapping(), Teigha.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                Return ids.Count
            End Using
        End Function

        ''' <summary>Releases the dialog's resources.</summary>
        Public Sub myFinalize()
            If pForm IsNot Nothing Then pForm.Dispose()
            pForm = Nothing
        End Sub

    End Class

    ''' <summary>The window of TORTERIODwgQuery.</summary>
    Friend Class DwgQueryForm
        Inherits System.Windows.Forms.Form

        Friend ReadOnly LST_Drawings As New System.Windows.Forms.ListBox With {.Name = "LST_Drawings", .Location = New System.Drawing.Point(12, 28), .Size = New System.Drawing.Size(420, 95)}
        Friend ReadOnly TXT_Drawing As New System.Windows.Forms.TextBox With {.Name = "TXT_Drawing", .Location = New System.Drawing.Point(12, 130), .Size = New System.Drawing.Size(250, 20)}
        Friend ReadOnly BTN_Add As New System.Windows.Forms.Button With {.Name = "BTN_Add", .Text = "Hinzufügen", .Location = New System.Drawing.Point(270, 128), .Size = New System.Drawing.Size(78, 24), .TabIndex = 2}
        Friend ReadOnly BTN_Remove As New System.Windows.Forms.Button With {.Name = "BTN_Remove", .Text = "Entfernen", .Location = New System.Drawing.Point(354, 128), .Size = New System.Drawing.Size(78, 24), .TabIndex = 3}
        Friend ReadOnly TXT_LayerFilter As New System.Windows.Forms.TextBox With {.Name = "TXT_LayerFilter", .Text = "*", .Location = New System.Drawing.Point(100, 162), .Size = New System.Drawing.Size(332, 20)}
        Friend ReadOnly CHK_Window As New System.Windows.Forms.CheckBox With {.Name = "CHK_Window", .Text = "Nur Objekte im Bereich (xmin, ymin, xmax, ymax):", .Location = New System.Drawing.Point(12, 192), .Size = New System.Drawing.Size(420, 20)}
        Friend ReadOnly TXT_Window As New System.Windows.Forms.TextBox With {.Name = "TXT_Window", .Location = New System.Drawing.Point(12, 216), .Size = New System.Drawing.Size(420, 20)}
        Friend ReadOnly BTN_Cancel As New System.Windows.Forms.Button With {.Name = "BTN_Cancel", .Text = "Abbrechen", .DialogResult = System.Windows.Forms.DialogResult.Cancel, .Location = New System.Drawing.Point(354, 250), .Size = New System.Drawing.Size(78, 24), .TabIndex = 0}
        Friend ReadOnly BTN_Query As New System.Windows.Forms.Button With {.Name = "BTN_Query", .Text = "Abfragen", .Location = New System.Drawing.Point(270, 250), .Size = New System.Drawing.Size(78, 24), .TabIndex = 1}

        Friend Sub New()
            Text = "TORTERIODwgQuery - Zeichnungen abfragen"
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ClientSize = New System.Drawing.Size(444, 286)
            Controls.Add(New System.Windows.Forms.Label With {.Text = "Zeichnungen:", .Location = New System.Drawing.Point(12, 9), .AutoSize = True})
            Controls.Add(New System.Windows.Forms.Label With {.Text = "Layerfilter:", .Location = New System.Drawing.Point(12, 165), .AutoSize = True})
            Controls.AddRange({LST_Drawings, TXT_Drawing, BTN_Add, BTN_Remove, TXT_LayerFilter, CHK_Window, TXT_Window, BTN_Cancel, BTN_Query})
            CancelButton = BTN_Cancel
            AddHandler BTN_Add.Click, AddressOf BTN_Add_Click
            AddHandler BTN_Remove.Click, AddressOf BTN_Remove_Click
            AddHandler BTN_Query.Click, AddressOf BTN_Query_Click
        End Sub

        ''' <summary>The window as {xmin, ymin, xmax, ymax}; Nothing when none is asked for.</summary>
        Friend Window As Double()

        Private Sub BTN_Add_Click(sender As Object, e As EventArgs)
            Dim fileName As String = TXT_Drawing.Text.Trim().Trim(""""c)
            If fileName.Length = 0 Then Return
            If Not IO.File.Exists(fileName) Then
                MsgBox("Zeichnung '" & fileName & "' nicht gefunden", MsgBoxStyle.Exclamation, Text)
                Return
            End If
            If Not LST_Drawings.Items.Contains(fileName) Then LST_Drawings.Items.Add(fileName)
            TXT_Drawing.Text = ""
        End Sub

        Private Sub BTN_Remove_Click(sender As Object, e As EventArgs)
            If LST_Drawings.SelectedIndex >= 0 Then LST_Drawings.Items.RemoveAt(LST_Drawings.SelectedIndex)
        End Sub

        Private Sub BTN_Query_Click(sender As Object, e As EventArgs)
            If LST_Drawings.Items.Count = 0 Then
                MsgBox("Keine Zeichnung zum Abfragen gewählt", MsgBoxStyle.Exclamation, Text)
                Return
            End If
            Window = Nothing
            If CHK_Window.Checked Then
                Dim parts = TXT_Window.Text.Split(","c)
                Dim values(3) As Double
                If parts.Length <> 4 OrElse Not Enumerable.Range(0, 4).All(Function(i) Double.TryParse(parts(i).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, values(i))) Then
                    MsgBox("Bereich als xmin, ymin, xmax, ymax angeben", MsgBoxStyle.Exclamation, Text)
                    Return
                End If
                Window = {Math.Min(values(0), values(2)), Math.Min(values(1), values(3)), Math.Max(values(0), values(2)), Math.Max(values(1), values(3))}
            End If
            DialogResult = System.Windows.Forms.DialogResult.OK
        End Sub

    End Class

    Public NotInheritable Class TORTERIOAcLayout

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Copies the layout TemplateLayoutName of the template drawing (or of the drawing itself with
        ''' UseLocalLayout) as NewLayoutName, with its entities (viewports among them) and its plot
        ''' settings; True on success. A layout NewLayoutName that exists already is kept (True), or
        ''' replaced with Overwrite. RegenWillBeRequired is set when a layout was made. The meaning of
        ''' the last two flags is not known; they have no effect here.
        ''' </summary>
        Public Shared Function createLayoutFromTemplate(AcadDoc As Bricscad.ApplicationServices.Document, TemplateDwg As String, TemplateLayoutName As String, NewLayoutName As String, Overwrite As Boolean, UseLocalLayout As Boolean, ByRef RegenWillBeRequired As Boolean, b8 As Boolean, b9 As Boolean) As Boolean
            Dim db As Teigha.DatabaseServices.Database = AcadDoc.Database
            Dim oldWorking = Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase
            Dim src As Teigha.DatabaseServices.Database = Nothing
            Try
                Using AcadDoc.LockDocument()
                    Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = db
                    Using tr As Teigha.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                        If getLayout(tr, db, NewLayoutName, Teigha.DatabaseServices.OpenMode.ForRead) IsNot Nothing Then
                            If Not Overwrite Then Return True
                            Teigha.DatabaseServices.LayoutManager.Current.DeleteLayout(NewLayoutName)
                        End If
                        If UseLocalLayout Then
                            Dim template = getLayout(tr, db, TemplateLayoutName, Teigha.DatabaseServices.OpenMode.ForRead)
                            If template Is Nothing Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layout '" & TemplateLayoutName & "' nicht gefunden")
                                Return False
                            End If
                            Teigha.DatabaseServices.LayoutManager.Current.CloneLayout(template, NewLayoutName, 0)
                        Else
                            src = New Teigha.DatabaseServices.Database(False, True)
                            src.ReadDwgFile(TemplateDwg, IO.FileShare.Read, True, "")
                            Using srcTr As Teigha.DatabaseServices.Transaction = src.TransactionManager.StartTransaction()
                                Dim template = getLayout(srcTr, src, TemplateLayoutName, Teigha.DatabaseServices.OpenMode.ForRead)
                                If template Is Nothing Then
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layout '" & TemplateLayoutName & "' in '" & TemplateDwg & "' nicht gefunden")
                                    Return False
                                End If
                                Dim newId = Teigha.DatabaseServices.LayoutManager.Current.CreateLayout(NewLayoutName)
                                Dim newLayout = DirectCast(tr.GetObject(newId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Layout)
                                newLayout.CopyFrom(template)
                                Dim ids As New Teigha.DatabaseServices.ObjectIdCollection()
                                For Each id As Teigha.DatabaseServices.ObjectId In DirectCast(srcTr.GetObject(template.BlockTableRecordId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                                    ids.Add(id)
                                Next
                                If ids.Count > 0 Then src.WblockCloneObjects(ids, newLayout.BlockTableRecordId, New Teigha.DatabaseServices.IdMapping(), Teigha.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                            End Using
                        End If
                        tr.Commit()
                    End Using
                End Using
                RegenWillBeRequired = True
                Return True
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen des Layouts '" & NewLayoutName & "'", ex)
                Return False
            Finally
                Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = oldWorking
                If src IsNot Nothing Then src.Dispose()
            End Try
        End Function

        ''' <summary>Opens the layout of that name; Nothing when the drawing has none.</summary>
        Public Shared Function getLayout(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, LayoutName As String, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.Layout
            Dim dict As Teigha.DatabaseServices.DBDictionary = DirectCast(TrAct.GetObject(Db.LayoutDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
            If String.IsNullOrEmpty(LayoutName) OrElse Not dict.Contains(LayoutName) Then Return Nothing
            Return DirectCast(TrAct.GetObject(dict.GetAt(LayoutName), Mode), Teigha.DatabaseServices.Layout)
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcJig

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Moves the entity from BasePnt to the point the user gives (asked with BasePnt as base point,
        ''' typed in the UCS); NewPnt gets that world point. True when it was moved; on a cancel the
        ''' entity stays.
        ''' </summary>
        Public Shared Function moveEnt(TrAct As Teigha.DatabaseServices.Transaction, Ed As Bricscad.EditorInput.Editor, Ent As Teigha.DatabaseServices.Entity, Prompt As String, BasePnt As Teigha.Geometry.Point3d, ByRef NewPnt As Teigha.Geometry.Point3d) As Boolean
            Dim opts As New Bricscad.EditorInput.PromptPointOptions(Prompt)
            opts.UseBasePoint = True
            opts.BasePoint = BasePnt
            Dim res As Bricscad.EditorInput.PromptPointResult = Ed.GetPoint(opts)
            If res.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return False
            NewPnt = res.Value.TransformBy(Ed.CurrentUserCoordinateSystem)
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            Ent.TransformBy(Teigha.Geometry.Matrix3d.Displacement(BasePnt.GetVectorTo(NewPnt)))
            Return True
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcMaterial

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The id of the material Name; when the drawing lacks it, it is made with the colour as its
        ''' diffuse colour. The value's meaning is not known; it has no effect here.
        ''' </summary>
        Public Shared Function createMaterial(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, Name As String, MatColor As System.Drawing.Color, Value As Double) As Teigha.DatabaseServices.ObjectId
            Dim dict = DirectCast(TrAct.GetObject(Db.MaterialDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
            If dict.Contains(Name) Then Return dict.GetAt(Name)
            Dim mat As New Teigha.DatabaseServices.Material()
            mat.Name = Name
            mat.DiffuseColor = Teigha.Colors.Color.FromRgb(MatColor.R, MatColor.G, MatColor.B)
            dict.UpgradeOpen()
            Dim id = dict.SetAt(Name, mat)
            TrAct.AddNewlyCreatedDBObject(mat, True)
            Return id
        End Function

        ''' <summary>Gives the entity the material; False when it cannot take it.</summary>
        Public Shared Function setMaterial(Ent As Teigha.DatabaseServices.Entity, MaterialId As Teigha.DatabaseServices.ObjectId) As Boolean
            Try
                If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
                Ent.MaterialId = MaterialId
                Return True
            Catch ex As System.Exception
                Return False
            End Try
        End Function

    End Class

    Public NotInheritable Class TORTERIOAcBlockPreview

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A picture of the window ExtMin-ExtMax of the space in the size: white, with the entities in
        ''' their colours (black for white and by-layer colour 7) as lines, points, texts and solid fills;
        ''' block references are drawn with their parts. Entities on the layers LayerIds and on layers
        ''' that are off or frozen are left out. Line weights are drawn in pixels of the picture as
        ''' millimetres times LineWeightScale. The flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Shared Function getImage(AcadDoc As Bricscad.ApplicationServices.Document, SpaceId As Teigha.DatabaseServices.ObjectId, ExtMin As Teigha.Geometry.Point3d, ExtMax As Teigha.Geometry.Point3d, ImgSize As System.Drawing.Size, b6 As Boolean, LayerIds As Teigha.DatabaseServices.ObjectIdCollection, LineWeightScale As Double) As System.Drawing.Image
            Dim bmp As New System.Drawing.Bitmap(ImgSize.Width, ImgSize.Height)
            Dim sx As Double = ImgSize.Width / Math.Max(ExtMax.X - ExtMin.X, Double.Epsilon)
            Dim sy As Double = ImgSize.Height / Math.Max(ExtMax.Y - ExtMin.Y, Double.Epsilon)
            Dim toPixel = Function(p As Teigha.Geometry.Point3d) New System.Drawing.PointF(CSng((p.X - ExtMin.X) * sx), CSng((ExtMax.Y - p.Y) * sy))
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                g.Clear(System.Drawing.Color.White)
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
                Dim db As Teigha.DatabaseServices.Database = AcadDoc.Database
                Using tr As Teigha.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                    Dim hidden As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each id As Teigha.DatabaseServices.ObjectId In DirectCast(tr.GetObject(db.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTable)
                        Dim lay = DirectCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTableRecord)
                        If lay.IsOff OrElse lay.IsFrozen OrElse (LayerIds IsNot Nothing AndAlso LayerIds.Contains(id)) Then hidden.Add(lay.Name)
                    Next
                    For Each id As Teigha.DatabaseServices.ObjectId In DirectCast(tr.GetObject(SpaceId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                        Dim ent = TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        If ent IsNot Nothing Then drawEntity(g, tr, ent, hidden, toPixel, sx, LineWeightScale)
                    Next
                End Using
            End Using
            Return bmp
        End Function

        Private Shared Sub drawEntity(G As System.Drawing.Graphics, TrAct As Teigha.DatabaseServices.Transaction, Ent As Teigha.DatabaseServices.Entity, Hidden As HashSet(Of String), ToPixel As Func(Of Teigha.Geometry.Point3d, System.Drawing.PointF), Scale As Double, LineWeightScale As Double)
            If Not Ent.Visible OrElse Hidden.Contains(Ent.Layer) Then Return
            Dim col As System.Drawing.Color = colorOf(TrAct, Ent)
            Dim widthMm As Double = Math.Max(0, CInt(Ent.LineWeight)) / 100.0
            Using pen As New System.Drawing.Pen(col, CSng(Math.Max(1.0, widthMm * LineWeightScale)))
                If TypeOf Ent Is Teigha.DatabaseServices.BlockReference Then
                    Dim br = DirectCast(Ent, Teigha.DatabaseServices.BlockReference)
                    Dim parts As New Teigha.DatabaseServices.DBObjectCollection()
                    br.Explode(parts)
                    For Each part As Teigha.DatabaseServices.DBObject In parts
                        If TypeOf part Is Teigha.DatabaseServices.Entity AndAlso Not TypeOf part Is Teigha.DatabaseServices.AttributeDefinition Then drawEntity(G, TrAct, DirectCast(part, Teigha.DatabaseServices.Entity), Hidden, ToPixel, Scale, LineWeightScale)
                    Next
                    For Each attId As Teigha.DatabaseServices.ObjectId In br.AttributeCollection
                        drawEntity(G, TrAct, DirectCast(TrAct.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity), Hidden, ToPixel, Scale, LineWeightScale)
                    Next
                ElseIf TypeOf Ent Is Teigha.DatabaseServices.Hatch Then
                    Dim parts As New Teigha.DatabaseServices.DBObjectCollection()
                    If DirectCast(Ent, Teigha.DatabaseServices.Hatch).PatternName.ToUpperInvariant() = "SOLID" Then
                        ' a solid fill: its boundary loops filled (explode gives them)
                        Ent.Explode(parts)
                        Using path As New System.Drawing.Drawing2D.GraphicsPath(System.Drawing.Drawing2D.FillMode.Alternate)
                            For Each part As Object In parts
                                If TypeOf part Is Teigha.DatabaseServices.Curve Then path.AddPolygon(StandInHelpers.CurvePoints(DirectCast(part, Teigha.DatabaseServices.Curve)).Select(ToPixel).ToArray())
                            Next
                            Using brush As New System.Drawing.SolidBrush(col)
                                G.FillPath(brush, path)
                            End Using
                        End Using
                    Else
                        Ent.Explode(parts)
                        For Each part As Object In parts
                            If TypeOf part Is Teigha.DatabaseServices.Entity Then drawEntity(G, TrAct, DirectCast(part, Teigha.DatabaseServices.Entity), Hidden, ToPixel, Scale, LineWeightScale)
                        Next
                    End If
                ElseIf TypeOf Ent Is Teigha.DatabaseServices.Curve Then
                    Dim pts = StandInHelpers.CurvePoints(DirectCast(Ent, Teigha.DatabaseServices.Curve)).Select(ToPixel).ToArray()
                    If pts.Length > 1 Then G.DrawLines(pen, pts)
                ElseIf TypeOf Ent Is Teigha.DatabaseServices.DBPoint Then
                    Dim p = ToPixel(DirectCast(Ent, Teigha.DatabaseServices.DBPoint).Position)
                    G.FillRectangle(New System.Drawing.SolidBrush(col), p.X, p.Y, 1, 1)
                ElseIf TypeOf Ent Is Teigha.DatabaseServices.DBText Then
                    Dim txt = DirectCast(Ent, Teigha.DatabaseServices.DBText)
                    If String.IsNullOrEmpty(txt.TextString) Then Return
                    Dim p = ToPixel(txt.Position)
                    Dim heightPx As Single = CSng(txt.Height * Scale)
                    If heightPx < 1 Then Return
                    Dim state = G.Save()
                    G.TranslateTransform(p.X, p.Y)
                    G.RotateTransform(CSng(-txt.Rotation * 180 / Math.PI))
                    Using font As New System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, heightPx, System.Drawing.GraphicsUnit.Pixel)
                        Using brush As New System.Drawing.SolidBrush(col)
                            ' the text stands on its base line at the position
                            G.DrawString(txt.TextString, font, brush, 0, -heightPx * 1.25F)
                        End Using
                    End Using
                    G.Restore(state)
                End If
            End Using
        End Sub

        ''' <summary>The drawing colour of the entity (its own or its layer's index colour; true colours are not read here).</summary>
        Private Shared Function colorOf(TrAct As Teigha.DatabaseServices.Transaction, Ent As Teigha.DatabaseServices.Entity) As System.Drawing.Color
            Dim index As Integer = Ent.ColorIndex
            If index = 256 OrElse index = 0 Then
                Dim lay = DirectCast(TrAct.GetObject(Ent.LayerId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTableRecord)
                index = lay.Color.ColorIndex
            End If
            Select Case index
                Case 1 : Return System.Drawing.Color.Red
                Case 2 : Return System.Drawing.Color.Yellow
                Case 3 : Return System.Drawing.Color.Lime
                Case 4 : Return System.Drawing.Color.Cyan
                Case 5 : Return System.Drawing.Color.Blue
                Case 6 : Return System.Drawing.Color.Magenta
                Case 8 : Return System.Drawing.Color.Gray
                Case 9 : Return System.Drawing.Color.LightGray
                Case Else : Return System.Drawing.Color.Black
            End Select
        End Function

    End Class

    ''' <summary>
    ''' The host's LISP engine is not rebuilt. The stand-in runs the one kind of expression the plug-in
    ''' hands it: a definition of a function without arguments whose body is one (command ...) call.
    ''' Such a function is kept; a later LispEval of "(NAME)" types its command with the arguments at
    ''' the host's command line. Any other expression is refused with a message. The host's command line
    ''' hands its LISP lines ("(NAME)" sent with AcSendCommand) here.
    ''' </summary>
    Public NotInheritable Class TORTERIOAcadLisp

        Private Sub New()
        End Sub

        Private Shared ReadOnly pFunctions As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        Shared Sub New()
            CadHost.Host.LispEvaluator = Sub(expr) LispEval(CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.AcadApplication), expr)
        End Sub

        ''' <summary>Evaluates the LISP expression in the host (see the class).</summary>
        Public Shared Sub LispEval(AcadApp As BricscadApp.AcadApplication, LispExpression As String)
            Dim expr As String = If(LispExpression, "").Trim()
            Dim defun = Text.RegularExpressions.Regex.Match(expr, "^\(\s*defun\s+([^\s()]+)\s*\(\s*\)\s*\(\s*command((?:\s+""[^""]*"")*)\s*\)\s*\)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If defun.Success Then
                pFunctions(defun.Groups(1).Value) = Text.RegularExpressions.Regex.Matches(defun.Groups(2).Value, """([^""]*)""").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToList()
                Return
            End If
            Dim fnCall = Text.RegularExpressions.Regex.Match(expr, "^\(\s*([^\s()]+)\s*\)$")
            If fnCall.Success AndAlso pFunctions.ContainsKey(fnCall.Groups(1).Value) Then
                TORTERIOAcConn.AcSendCommand(String.Join(vbCr, pFunctions(fnCall.Groups(1).Value)) & vbCr)
                Return
            End If
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("LISP-Ausdruck wird nicht ausgewertet (kein LISP im Host): " & expr, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
        End Sub

    End Class

    ''' <summary>
    ''' Follow line: the user picks points near existing lines of the model space; the new polyline
    ''' runs from pick to pick along the lines (the shortest way through the line work, which is noded
    ''' where lines cross or meet within the tolerance).
    ''' </summary>
    Public NotInheritable Class TORTERIOAcadFollowLine

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Lets the user trace a polyline along existing lines: a start point, then further points
        ''' (Enter ends). Each pick is taken to its nearest point on the line work. The new polyline is
        ''' appended to model space on the current layer and returned; Nothing when fewer than two
        ''' points were given. The flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Shared Function FollowLine(AcadDoc As Bricscad.ApplicationServices.Document, b2 As Boolean, Tolerance As Double) As Teigha.DatabaseServices.DBObject
            Dim graph As New LineGraph(Math.Max(Tolerance, 0.000001))
            Using AcadDoc.LockDocument()
                Using tr As Teigha.DatabaseServices.Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Dim lines As New List(Of NetTopologySuite.Geometries.Geometry)
                    For Each id As Teigha.DatabaseServices.ObjectId In TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database)
                        Dim c = TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Curve)
                        If c Is Nothing Then Continue For
                        Dim ls = StandInHelpers.ToLineString(c)
                        If ls IsNot Nothing Then lines.Add(ls)
                    Next
                    If lines.Count = 0 Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Linien zum Verfolgen vorhanden")
                        Return Nothing
                    End If
                    Dim noded = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(lines)
                    For k As Integer = 0 To noded.NumGeometries - 1
                        Dim cs = noded.GetGeometryN(k).Coordinates
                        For i As Integer = 0 To cs.Length - 2
                            graph.AddEdge(graph.Node(cs(i).X, cs(i).Y), graph.Node(cs(i + 1).X, cs(i + 1).Y))
                        Next
                    Next
                    Dim path As New List(Of Integer)
                    Dim prompt As String = "Startpunkt auf Linie zeigen: "
                    Do
                        Dim pnt As Teigha.Geometry.Point3d
                        If Not TORTERIOAcTools.getPoint(AcadDoc.Editor, prompt, pnt) Then Exit Do
                        pnt = TORTERIOAcTools.getWcsPoint(AcadDoc, pnt)
                        Dim node As Integer = graph.NodeOnLines(pnt.X, pnt.Y)
                        If path.Count = 0 Then
                            path.Add(node)
                        Else
                            Dim way = graph.ShortestPath(path(path.Count - 1), node)
                            If way Is Nothing Then
                                AcadDoc.Editor.WriteMessage(vbLf & "Kein Weg entlang der Linien zu diesem Punkt." & vbLf)
                                Continue Do
                            End If
                            path.AddRange(way.Skip(1))
                        End If
                        prompt = "Nächsten Punkt auf Linie zeigen (Enter beendet): "
                    Loop
                    If path.Count < 2 Then Return Nothing
                    Dim pts = path.Select(Function(n) New Teigha.Geometry.Point3d(graph.X(n), graph.Y(n), 0)).ToList()
                    Dim pl = StandInHelpers.PolylineFromPoints(pts, False)
                    Dim ms = TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                    ms.AppendEntity(pl)
                    tr.AddNewlyCreatedDBObject(pl, True)
                    tr.Commit()
                    Return pl
                End Using
            End Using
        End Function

        ''' <summary>The noded line work as a graph: nodes (points closer than the tolerance are one) and straight edges.</summary>
        Private Class LineGraph
            Private ReadOnly pTol As Double
            Friend ReadOnly X As New List(Of Double)
            Friend ReadOnly Y As New List(Of Double)
            Private ReadOnly pEdges As New List(Of Tuple(Of Integer, Integer))
            Private ReadOnly pAdjacent As New List(Of List(Of Integer))

            Friend Sub New(Tol As Double)
                pTol = Tol
            End Sub

            Friend Function Node(px As Double, py As Double) As Integer
                For i As Integer = 0 To X.Count - 1
                    If Math.Abs(X(i) - px) <= pTol AndAlso Math.Abs(Y(i) - py) <= pTol AndAlso Math.Sqrt((X(i) - px) ^ 2 + (Y(i) - py) ^ 2) <= pTol Then Return i
                Next
                X.Add(px)
                Y.Add(py)
                pAdjacent.Add(New List(Of Integer))
                Return X.Count - 1
            End Function

            Friend Sub AddEdge(a As Integer, b As Integer)
                If a = b OrElse pAdjacent(a).Contains(b) Then Return
                pEdges.Add(Tuple.Create(a, b))
                pAdjacent(a).Add(b)
                pAdjacent(b).Add(a)
            End Sub

            ''' <summary>The node at the point of the line work nearest to (px, py): the foot point on the nearest edge, which is split there.</summary>
            Friend Function NodeOnLines(px As Double, py As Double) As Integer
                Dim best As Tuple(Of Integer, Integer) = Nothing
                Dim bestDist As Double = Double.MaxValue
                Dim bestT As Double = 0
                For Each e In pEdges
                    Dim ax = X(e.Item1), ay = Y(e.Item1), bx = X(e.Item2), by = Y(e.Item2)
                    Dim len2 = (bx - ax) ^ 2 + (by - ay) ^ 2
                    Dim t = If(len2 > 0, Math.Max(0.0, Math.Min(1.0, ((px - ax) * (bx - ax) + (py - ay) * (by - ay)) / len2)), 0.0)
                    Dim d = Math.Sqrt((ax + t * (bx - ax) - px) ^ 2 + (ay + t * (by - ay) - py) ^ 2)
                    If d < bestDist Then
                        bestDist = d
                        best = e
                        bestT = t
                    End If
                Next
                Dim fx = X(best.Item1) + bestT * (X(best.Item2) - X(best.Item1))
                Dim fy = Y(best.Item1) + bestT * (Y(best.Item2) - Y(best.Item1))
                Dim n = Node(fx, fy)
                AddEdge(n, best.Item1)
                AddEdge(n, best.Item2)
                Return n
            End Function

            ''' <summary>The nodes of the shortest way from a to b (both included); Nothing when there is none.</summary>
            Friend Function ShortestPath(a As Integer, b As Integer) As List(Of Integer)
                Dim dist(X.Count - 1) As Double
                Dim prev(X.Count - 1) As Integer
                Dim done(X.Count - 1) As Boolean
                For i As Integer = 0 To X.Count - 1
                    dist(i) = Double.PositiveInfinity
                    prev(i) = -1
                Next
                dist(a) = 0
                Do
                    Dim u As Integer = -1
                    For i As Integer = 0 To X.Count - 1
                        If Not done(i) AndAlso (u < 0 OrElse dist(i) < dist(u)) Then u = i
                    Next
                    If u < 0 OrElse Double.IsPositiveInfinity(dist(u)) Then Return Nothing
                    If u = b Then Exit Do
                    done(u) = True
                    For Each v In pAdjacent(u)
                        Dim d = dist(u) + Math.Sqrt((X(u) - X(v)) ^ 2 + (Y(u) - Y(v)) ^ 2)
                        If d < dist(v) Then
                            dist(v) = d
                            prev(v) = u
                        End If
                    Next
                Loop
                Dim way As New List(Of Integer)
                Dim k As Integer = b
                Do While k >= 0
                    way.Insert(0, k)
                    k = prev(k)
                Loop
                Return way
            End Function
        End Class

    End Class

    Public NotInheritable Class TORTERIOAcadPedit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Lets the user add a vertex to the curve: a point on the curve picks the segment (the nearest
        ''' one), then the new vertex's position is asked. NewPoly gets a working copy (not in the
        ''' drawing) with the vertex inserted in that segment (its two new segments are straight);
        ''' InsPnt gets the new vertex, Pnt2 the point picked on the curve (world points). False on a
        ''' cancel or for a curve that is not a polyline.
        ''' </summary>
        Public Shared Function VertexAdd(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, C As Teigha.DatabaseServices.Curve, ByRef NewPoly As Teigha.DatabaseServices.Polyline, ByRef InsPnt As Teigha.Geometry.Point3d, ByRef Pnt2 As Teigha.Geometry.Point3d) As Boolean
            ' the vertices with their bulges
            Dim verts As New List(Of Teigha.Geometry.Point3d)
            Dim bulges As New List(Of Double)
            If TypeOf C Is Teigha.DatabaseServices.Polyline Then
                Dim pl = DirectCast(C, Teigha.DatabaseServices.Polyline)
                For i As Integer = 0 To pl.NumberOfVertices - 1
                    verts.Add(pl.GetPoint3dAt(i))
                    bulges.Add(pl.GetBulgeAt(i))
                Next
            ElseIf TypeOf C Is Teigha.DatabaseServices.Polyline2d Then
                Dim n As Integer = CInt(Math.Round(C.EndParam)) + If(C.Closed, 0, 1)
                For i As Integer = 0 To n - 1
                    verts.Add(C.GetPointAtParameter(i))
                    bulges.Add(0)
                Next
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Scheitelpunkte lassen sich nur in Polylinien einfügen")
                Return False
            End If
            If verts.Count < 2 Then Return False
            Dim pick As Teigha.Geometry.Point3d
            If Not TORTERIOAcTools.getPoint(AcadDoc.Editor, "Punkt auf dem Segment für den neuen Scheitelpunkt zeigen: ", pick) Then Return False
            pick = TORTERIOAcTools.getWcsPoint(AcadDoc, pick)
            Dim segments As Integer = If(C.Closed, verts.Count, verts.Count - 1)
            Dim seg As Integer = Enumerable.Range(0, segments).OrderBy(Function(i) StandInHelpers.DistanceToSegment2d(pick, verts(i), verts((i + 1) Mod verts.Count))).First()
            Dim opts As New Bricscad.EditorInput.PromptPointOptions("Position des neuen Scheitelpunkts zeigen: ")
            opts.UseBasePoint = True
            opts.BasePoint = pick
            Dim res As Bricscad.EditorInput.PromptPointResult = AcadDoc.Editor.GetPoint(opts)
            If res.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return False
            Dim newVertex As Teigha.Geometry.Point3d = TORTERIOAcTools.getWcsPoint(AcadDoc, res.Value)
            verts.Insert(seg + 1, newVertex)
            bulges(seg) = 0
            bulges.Insert(seg + 1, 0)
            NewPoly = New Teigha.DatabaseServices.Polyline()
            For i As Integer = 0 To verts.Count - 1
                NewPoly.AddVertexAt(i, New Teigha.Geometry.Point2d(verts(i).X, verts(i).Y), bulges(i), 0, 0)
            Next
            NewPoly.Elevation = verts(0).Z
            NewPoly.Closed = C.Closed
            InsPnt = newVertex
            Pnt2 = pick
            Return True
        End Function

    End Class

End Namespace

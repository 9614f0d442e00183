' Stand-in for the maker's drawing-tools library (TORTERIO.TORTERIOAcadConn.TORTERIOAcTools): helpers over
' the CAD host's database and editor (model space, objects by handle, layers, blocks and attributes, texts,
' selections and prompts, small geometry). A Module: the plug-in calls its members unqualified and uses
' TORTERIOGetVectorTo as an extension method.
Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcTools

        ' ---------------- database: spaces, objects, handles ----------------

        ''' <summary>Opens the model space of the database.</summary>
        Public Function getModelSpace(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, Optional Mode As Teigha.DatabaseServices.OpenMode = Teigha.DatabaseServices.OpenMode.ForRead) As Teigha.DatabaseServices.BlockTableRecord
            Dim bt As Teigha.DatabaseServices.BlockTable = DirectCast(TrAct.GetObject(Db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTable)
            Return DirectCast(TrAct.GetObject(bt(Teigha.DatabaseServices.BlockTableRecord.ModelSpace), Mode), Teigha.DatabaseServices.BlockTableRecord)
        End Function

        ''' <summary>The id of the database's model space.</summary>
        Public Function getModelSpaceID(Db As Teigha.DatabaseServices.Database) As Teigha.DatabaseServices.ObjectId
            Using tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                Dim bt As Teigha.DatabaseServices.BlockTable = DirectCast(tr.GetObject(Db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTable)
                Return bt(Teigha.DatabaseServices.BlockTableRecord.ModelSpace)
            End Using
        End Function

        ''' <summary>The id of the object whose handle is given as hex text ("1F"); ObjectId.Null when the text is no handle of the database.</summary>
        Public Function getObjectIDByHandle(Db As Teigha.DatabaseServices.Database, HandleHex As String) As Teigha.DatabaseServices.ObjectId
            If String.IsNullOrWhiteSpace(HandleHex) Then Return Teigha.DatabaseServices.ObjectId.Null
            Dim value As Long
            If Not Long.TryParse(HandleHex.Trim(), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, value) Then Return Teigha.DatabaseServices.ObjectId.Null
            Return getObjectIDByHandle(Db, value)
        End Function

        ''' <summary>The id of the object with the handle value (255 = handle "FF"); ObjectId.Null when the database has no such handle.</summary>
        Public Function getObjectIDByHandle(Db As Teigha.DatabaseServices.Database, HandleValue As Long) As Teigha.DatabaseServices.ObjectId
            If Db Is Nothing OrElse HandleValue <= 0 Then Return Teigha.DatabaseServices.ObjectId.Null
            Try
                Return Db.GetObjectId(False, New Teigha.DatabaseServices.Handle(HandleValue), 0)
            Catch ex As Teigha.Runtime.Exception When ex.ErrorStatus = Teigha.Runtime.ErrorStatus.UnknownHandle
                Return Teigha.DatabaseServices.ObjectId.Null
            End Try
        End Function

        ''' <summary>Opens the object whose handle is given as hex text; Nothing when there is none or it is erased.</summary>
        Public Function getObjectByHandle(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, HandleHex As String, Optional Mode As Teigha.DatabaseServices.OpenMode = Teigha.DatabaseServices.OpenMode.ForRead) As Teigha.DatabaseServices.DBObject
            Return OpenIfThere(TrAct, getObjectIDByHandle(Db, HandleHex), Mode)
        End Function

        ''' <summary>Opens the object with the handle value; Nothing when there is none or it is erased.</summary>
        Public Function getObjectByHandle(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, HandleValue As Long, Optional Mode As Teigha.DatabaseServices.OpenMode = Teigha.DatabaseServices.OpenMode.ForRead) As Teigha.DatabaseServices.DBObject
            Return OpenIfThere(TrAct, getObjectIDByHandle(Db, HandleValue), Mode)
        End Function

        Private Function OpenIfThere(TrAct As Teigha.DatabaseServices.Transaction, Id As Teigha.DatabaseServices.ObjectId, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DBObject
            If Id.IsNull OrElse Id.IsErased Then Return Nothing
            Return TrAct.GetObject(Id, Mode)
        End Function

        ''' <summary>Opens the object.</summary>
        Public Function getObjectByObjectID(TrAct As Teigha.DatabaseServices.Transaction, Id As Teigha.DatabaseServices.ObjectId, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DBObject
            Return TrAct.GetObject(Id, Mode)
        End Function

        ''' <summary>Opens the object as an entity; Nothing when it is no entity.</summary>
        Public Function getEntityByObjectID(TrAct As Teigha.DatabaseServices.Transaction, Id As Teigha.DatabaseServices.ObjectId, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.Entity
            Return TryCast(TrAct.GetObject(Id, Mode), Teigha.DatabaseServices.Entity)
        End Function

        ''' <summary>Opens the objects of the selection set.</summary>
        Public Function SelectionSet_to_DBObjectCollection(SelSet As Bricscad.EditorInput.SelectionSet, TrAct As Teigha.DatabaseServices.Transaction, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DBObjectCollection
            Dim coll As New Teigha.DatabaseServices.DBObjectCollection()
            If SelSet Is Nothing Then Return coll
            For Each id As Teigha.DatabaseServices.ObjectId In SelSet.GetObjectIds()
                coll.Add(TrAct.GetObject(id, Mode))
            Next
            Return coll
        End Function

        ''' <summary>
        ''' The extents of the drawing's model space as {minX, minY, maxX, maxY}: the box around the
        ''' extents of its entities (entities without extents are left out; a drawing without any gives
        ''' the origin). The flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Function getExtents(Db As Teigha.DatabaseServices.Database, b2 As Boolean) As Double()
            Dim ext As Double() = Nothing
            Using tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                For Each id As Teigha.DatabaseServices.ObjectId In getModelSpace(tr, Db)
                    Dim ent = TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                    If ent Is Nothing Then Continue For
                    Dim e As Teigha.DatabaseServices.Extents3d
                    Try
                        e = ent.GeometricExtents
                    Catch ex As System.Exception
                        Continue For
                    End Try
                    If ext Is Nothing Then
                        ext = {e.MinPoint.X, e.MinPoint.Y, e.MaxPoint.X, e.MaxPoint.Y}
                    Else
                        ext = {Math.Min(ext(0), e.MinPoint.X), Math.Min(ext(1), e.MinPoint.Y), Math.Max(ext(2), e.MaxPoint.X), Math.Max(ext(3), e.MaxPoint.Y)}
                    End If
                Next
            End Using
            Return If(ext, New Double() {0, 0, 0, 0})
        End Function

        ' draw-order changes waiting for DrawOrder_DoNow: the object and True for the bottom
        Private ReadOnly s_drawOrderQueue As New List(Of KeyValuePair(Of Teigha.DatabaseServices.ObjectId, Boolean))

        ''' <summary>
        ''' Carries out the draw-order changes queued so far by setObjectDrawOrder, in their order, each
        ''' in the draw order table of the object's block; erased objects are skipped. The arguments'
        ''' meaning is not known (they are always Nothing); they have no effect here.
        ''' </summary>
        Public Sub DrawOrder_DoNow(o1 As Object, o2 As Object)
            Dim queued = s_drawOrderQueue.ToList()
            s_drawOrderQueue.Clear()
            For Each dbGroup In queued.Where(Function(q) q.Key.IsValid AndAlso Not q.Key.IsErased).GroupBy(Function(q) q.Key.Database)
                Using tr As Teigha.DatabaseServices.Transaction = dbGroup.Key.TransactionManager.StartTransaction()
                    For Each q In dbGroup
                        Dim ent = DirectCast(tr.GetObject(q.Key, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                        Dim space = DirectCast(tr.GetObject(ent.BlockId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                        Dim table = DirectCast(tr.GetObject(space.DrawOrderTableId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.DrawOrderTable)
                        Dim ids As New Teigha.DatabaseServices.ObjectIdCollection({q.Key})
                        If q.Value Then table.MoveToBottom(ids) Else table.MoveToTop(ids)
                    Next
                    tr.Commit()
                End Using
            Next
        End Sub

        ''' <summary>
        ''' Moves the object to the bottom (ToBottom) or the top of the draw order of its block. With the
        ''' last flag the change waits for DrawOrder_DoNow (the object may not be committed yet);
        ''' otherwise it is made at once. The meaning of the other flag is not known; it has no effect here.
        ''' </summary>
        Public Sub setObjectDrawOrder(AcadDoc As Bricscad.ApplicationServices.Document, Id As Teigha.DatabaseServices.ObjectId, ToBottom As Boolean, b4 As Boolean, b5 As Boolean)
            s_drawOrderQueue.Add(New KeyValuePair(Of Teigha.DatabaseServices.ObjectId, Boolean)(Id, ToBottom))
            If Not b5 Then DrawOrder_DoNow(Nothing, Nothing)
        End Sub

        ' ---------------- layers and styles ----------------

        ''' <summary>
        ''' The id of the layer; the layer is created with these properties when it is missing: the
        ''' colour index, or the true colour when TrueColor is not -1 (&amp;HRRGGBB), the line weight in
        ''' millimetres (0: the default), the linetype (when the drawing has it), plotting and the
        ''' transparency in percent. An existing layer keeps its properties. The meaning of b9 is not
        ''' known; it has no effect here.
        ''' </summary>
        Public Function createLayer(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, LayerName As String, Optional ColorIndex As Short = 7, Optional TrueColor As Integer = -1, Optional LineWeight As Double = 0.0, Optional LineType As String = "", Optional Plotable As Boolean = True, Optional b9 As Boolean = True, Optional Transparency As Integer = 0) As Teigha.DatabaseServices.ObjectId
            Dim lt = DirectCast(TrAct.GetObject(Db.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTable)
            If lt.Has(LayerName) Then Return lt(LayerName)
            Dim rec As New Teigha.DatabaseServices.LayerTableRecord()
            rec.Name = LayerName
            If TrueColor >= 0 Then
                rec.Color = Teigha.Colors.Color.FromRgb(CByte((TrueColor >> 16) And 255), CByte((TrueColor >> 8) And 255), CByte(TrueColor And 255))
            ElseIf ColorIndex >= 1 AndAlso ColorIndex <= 255 Then
                rec.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, ColorIndex)
            End If
            rec.LineWeight = LineWeightFromMillimetres(LineWeight)
            If Not String.IsNullOrEmpty(LineType) Then
                Dim ltt = DirectCast(TrAct.GetObject(Db.LinetypeTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LinetypeTable)
                If ltt.Has(LineType) Then rec.LinetypeObjectId = ltt(LineType)
            End If
            rec.IsPlottable = Plotable
            rec.Transparency = TransparencyFromPercent(Transparency)
            lt.UpgradeOpen()
            Dim id As Teigha.DatabaseServices.ObjectId = lt.Add(rec)
            TrAct.AddNewlyCreatedDBObject(rec, True)
            Return id
        End Function

        ''' <summary>The host's line weight nearest to the width in millimetres; 0 or less: the default.</summary>
        Private Function LineWeightFromMillimetres(mm As Double) As Teigha.DatabaseServices.LineWeight
            If mm <= 0 Then Return Teigha.DatabaseServices.LineWeight.ByLineWeightDefault
            Dim hundredths As Double = mm * 100
            Return [Enum].GetValues(GetType(Teigha.DatabaseServices.LineWeight)).Cast(Of Teigha.DatabaseServices.LineWeight)().Where(Function(w) w >= 0).OrderBy(Function(w) Math.Abs(CInt(w) - hundredths)).First()
        End Function

        Private Function TransparencyFromPercent(Percent As Integer) As Teigha.Colors.Transparency
            Dim pct As Integer = Math.Max(0, Math.Min(100, Percent))
            Return New Teigha.Colors.Transparency(CByte(Math.Round(255.0 * (100 - pct) / 100.0)))
        End Function

        ''' <summary>
        ''' Puts the entity on the layer, which is created with these properties when it is missing (as
        ''' createLayer; the line weight is given as the host's value here).
        ''' </summary>
        Public Sub setEntLayer(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, Ent As Teigha.DatabaseServices.Entity, LayerName As String, ColorIndex As Short, TrueColor As Integer, LineWeight As Teigha.DatabaseServices.LineWeight, LineType As String, Plotable As Boolean, Transparency As Short)
            Dim lt = DirectCast(TrAct.GetObject(Db.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTable)
            Dim isNew As Boolean = Not lt.Has(LayerName)
            Dim id = createLayer(TrAct, Db, LayerName, ColorIndex, TrueColor, 0.0, LineType, Plotable, True, Transparency)
            If isNew Then
                Dim rec = DirectCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTableRecord)
                rec.LineWeight = If(LineWeight < 0, Teigha.DatabaseServices.LineWeight.ByLineWeightDefault, LineWeight)
            End If
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            Ent.LayerId = id
        End Sub

        ''' <summary>The id of the text style Name; a style of that name is created when it is missing.</summary>
        Public Function createTextStyle(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, Name As String) As Teigha.DatabaseServices.ObjectId
            Dim tst As Teigha.DatabaseServices.TextStyleTable = DirectCast(TrAct.GetObject(Db.TextStyleTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.TextStyleTable)
            If tst.Has(Name) Then Return tst(Name)
            Dim rec As New Teigha.DatabaseServices.TextStyleTableRecord()
            rec.Name = Name
            tst.UpgradeOpen()
            Dim id As Teigha.DatabaseServices.ObjectId = tst.Add(rec)
            TrAct.AddNewlyCreatedDBObject(rec, True)
            Return id
        End Function

        ''' <summary>Gives the text the text style.</summary>
        Public Sub setTextStyle(Txt As Teigha.DatabaseServices.DBText, TextStyleId As Teigha.DatabaseServices.ObjectId)
            Txt.TextStyleId = TextStyleId
        End Sub

        ' ---------------- blocks and attributes ----------------

        ''' <summary>Opens the block definition Name; Nothing when the drawing has none of that name.</summary>
        Public Function getBlockDef(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlockName As String, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.BlockTableRecord
            Dim bt As Teigha.DatabaseServices.BlockTable = DirectCast(TrAct.GetObject(Db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTable)
            If String.IsNullOrEmpty(BlockName) OrElse Not bt.Has(BlockName) Then Return Nothing
            Return DirectCast(TrAct.GetObject(bt(BlockName), Mode), Teigha.DatabaseServices.BlockTableRecord)
        End Function

        ''' <summary>True when the document's drawing defines a block of that name.</summary>
        Public Function BlockExistsInDocument(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, BlockName As String) As Boolean
            Return getBlockDef(TrAct, AcadDoc.Database, BlockName, Teigha.DatabaseServices.OpenMode.ForRead) IsNot Nothing
        End Function

        ''' <summary>
        ''' Resolves a block name: the name itself when the drawing defines that block, else the full path
        ''' of "Name.dwg" (or of Name when it is a drawing file) in the first of the block paths that holds it
        ''' (with SearchSubDirs also in their sub-folders), else "".
        ''' </summary>
        Public Function BlockNameToFullName(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlockName As String, BlockPaths As String(), SearchSubDirs As Boolean) As String
            If String.IsNullOrWhiteSpace(BlockName) Then Return ""
            Dim defined As Boolean
            If TrAct IsNot Nothing Then
                defined = getBlockDef(TrAct, Db, BlockName, Teigha.DatabaseServices.OpenMode.ForRead) IsNot Nothing
            Else
                Using tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                    defined = getBlockDef(tr, Db, BlockName, Teigha.DatabaseServices.OpenMode.ForRead) IsNot Nothing
                End Using
            End If
            If defined Then Return BlockName
            Dim fileName As String = If(BlockName.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase), BlockName, BlockName & ".dwg")
            If IO.Path.IsPathRooted(fileName) Then Return If(IO.File.Exists(fileName), fileName, "")
            If BlockPaths Is Nothing Then Return ""
            For Each folder As String In BlockPaths
                If String.IsNullOrWhiteSpace(folder) OrElse Not IO.Directory.Exists(folder) Then Continue For
                Dim full As String = IO.Path.Combine(folder, fileName)
                If IO.File.Exists(full) Then Return full
                If SearchSubDirs Then
                    Dim found() As String = IO.Directory.GetFiles(folder, IO.Path.GetFileName(fileName), IO.SearchOption.AllDirectories)
                    If found.Length > 0 Then Return found(0)
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Inserts the block into Space with its attributes (their default texts): a block the drawing
        ''' defines, or a drawing file (a full path, or a name found as "name.dwg"), whose model space
        ''' becomes the block of the file's name. An invalid id when it fails; the failure is logged with
        ''' MsgType. The meaning of b8 is not known; it has no effect here.
        ''' </summary>
        Public Function BlockRefInsert(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, BlockName As String, InsPnt As Teigha.Geometry.Point3d, LayerId As Teigha.DatabaseServices.ObjectId, Scale As Teigha.Geometry.Scale3d, Rotation As Double, Optional b8 As Boolean = False, Optional MsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) As Teigha.DatabaseServices.ObjectId
            Try
                Dim btrId As Teigha.DatabaseServices.ObjectId = DefineBlock(TrAct, Space.Database, BlockName)
                If btrId.IsNull Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block '" & BlockName & "' nicht gefunden", Nothing, MsgType)
                    Return Teigha.DatabaseServices.ObjectId.Null
                End If
                Dim br As New Teigha.DatabaseServices.BlockReference(InsPnt, btrId)
                br.ScaleFactors = Scale
                br.Rotation = Rotation
                If LayerId.IsValid Then br.LayerId = LayerId
                If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
                Dim id As Teigha.DatabaseServices.ObjectId = Space.AppendEntity(br)
                TrAct.AddNewlyCreatedDBObject(br, True)
                Dim btr = DirectCast(TrAct.GetObject(btrId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                For Each entId As Teigha.DatabaseServices.ObjectId In btr
                    Dim def = TryCast(TrAct.GetObject(entId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeDefinition)
                    If def Is Nothing OrElse def.Constant Then Continue For
                    Dim att As New Teigha.DatabaseServices.AttributeReference()
                    att.SetAttributeFromBlock(def, br.BlockTransform)
                    If LayerId.IsValid Then att.LayerId = LayerId
                    br.AttributeCollection.AppendAttribute(att)
                    TrAct.AddNewlyCreatedDBObject(att, True)
                Next
                Return id
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einfügen des Blocks '" & BlockName & "'", ex, MsgType)
                Return Teigha.DatabaseServices.ObjectId.Null
            End Try
        End Function

        ''' <summary>The block definition of the name or drawing file (read in when the drawing lacks it); Null when there is none.</summary>
        Private Function DefineBlock(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlockName As String) As Teigha.DatabaseServices.ObjectId
            If String.IsNullOrEmpty(BlockName) Then Return Teigha.DatabaseServices.ObjectId.Null
            Dim def = getBlockDef(TrAct, Db, BlockName, Teigha.DatabaseServices.OpenMode.ForRead)
            If def IsNot Nothing Then Return def.ObjectId
            Dim fileName As String = If(IO.File.Exists(BlockName), BlockName, BlockName & ".dwg")
            If Not IO.File.Exists(fileName) Then Return Teigha.DatabaseServices.ObjectId.Null
            Dim name As String = IO.Path.GetFileNameWithoutExtension(fileName)
            def = getBlockDef(TrAct, Db, name, Teigha.DatabaseServices.OpenMode.ForRead)
            If def IsNot Nothing Then Return def.ObjectId
            Using src As New Teigha.DatabaseServices.Database(False, True)
                src.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
                Return Db.Insert(name, src, True)
            End Using
        End Function

        ''' <summary>The same for a document; Space Nothing means its model space, TrAct Nothing a transaction of its own (committed).</summary>
        Public Function BlockRefInsert(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Space As Teigha.DatabaseServices.BlockTableRecord, BlockName As String, InsPnt As Teigha.Geometry.Point3d, LayerId As Teigha.DatabaseServices.ObjectId, Scale As Teigha.Geometry.Scale3d, Rotation As Double, Optional b9 As Boolean = False, Optional MsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) As Teigha.DatabaseServices.ObjectId
            If TrAct Is Nothing Then
                Using tr As Teigha.DatabaseServices.Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Dim id = BlockRefInsert(tr, AcadDoc, Space, BlockName, InsPnt, LayerId, Scale, Rotation, b9, MsgType)
                    tr.Commit()
                    Return id
                End Using
            End If
            If Space Is Nothing Then Space = getModelSpace(TrAct, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
            Return BlockRefInsert(TrAct, Space, BlockName, InsPnt, LayerId, Scale, Rotation, b9, MsgType)
        End Function

        ''' <summary>The block name of the reference; with Effective the name of the dynamic block it shows.</summary>
        Public Function getBlockName(TrAct As Teigha.DatabaseServices.Transaction, BlkRef As Teigha.DatabaseServices.BlockReference, Effective As Boolean) As String
            Dim btrId As Teigha.DatabaseServices.ObjectId = BlkRef.BlockTableRecord
            If Effective AndAlso BlkRef.IsDynamicBlock Then btrId = BlkRef.DynamicBlockTableRecord
            Return DirectCast(TrAct.GetObject(btrId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord).Name
        End Function

        ''' <summary>The attribute reference with the tag (case does not matter); Nothing when there is none.</summary>
        Public Function BlockRefGetAttRef(TrAct As Teigha.DatabaseServices.Transaction, Atts As Teigha.DatabaseServices.AttributeCollection, Tag As String, Mode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.AttributeReference
            If Atts Is Nothing Then Return Nothing
            For Each id As Teigha.DatabaseServices.ObjectId In Atts
                Dim att As Teigha.DatabaseServices.AttributeReference = TryCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)
                If att IsNot Nothing AndAlso String.Equals(att.Tag, Tag, StringComparison.OrdinalIgnoreCase) Then
                    If Mode = Teigha.DatabaseServices.OpenMode.ForWrite Then att.UpgradeOpen()
                    Return att
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The text of the attribute with the tag; "" when there is none.</summary>
        Public Function BlockRefGetAttValue(TrAct As Teigha.DatabaseServices.Transaction, Atts As Teigha.DatabaseServices.AttributeCollection, Tag As String) As String
            Dim att As Teigha.DatabaseServices.AttributeReference = BlockRefGetAttRef(TrAct, Atts, Tag, Teigha.DatabaseServices.OpenMode.ForRead)
            If att Is Nothing Then Return ""
            Return att.TextString
        End Function

        ''' <summary>
        ''' Sets the text of the attribute with the tag (nothing happens when there is none). The meaning of
        ''' the last flag is not known; it has no effect here.
        ''' </summary>
        Public Sub BlockRefSetAttValue(TrAct As Teigha.DatabaseServices.Transaction, Atts As Teigha.DatabaseServices.AttributeCollection, Tag As String, Value As String, Optional b5 As Boolean = False)
            Dim att As Teigha.DatabaseServices.AttributeReference = BlockRefGetAttRef(TrAct, Atts, Tag, Teigha.DatabaseServices.OpenMode.ForWrite)
            If att Is Nothing Then Return
            att.TextString = If(Value, "")
        End Sub

        ''' <summary>Moves the block reference (with its attributes) to the new position.</summary>
        Public Sub BlockRefMove(TrAct As Teigha.DatabaseServices.Transaction, BlkRef As Teigha.DatabaseServices.BlockReference, NewPos As Teigha.Geometry.Point3d)
            If Not BlkRef.IsWriteEnabled Then BlkRef.UpgradeOpen()
            BlkRef.TransformBy(Teigha.Geometry.Matrix3d.Displacement(BlkRef.Position.GetVectorTo(NewPos)))
        End Sub

        ''' <summary>Gives the block reference the uniform scale (attributes scale with it about the insertion point).</summary>
        Public Sub BlockRefScale(TrAct As Teigha.DatabaseServices.Transaction, BlkRef As Teigha.DatabaseServices.BlockReference, NewScale As Double)
            If Not BlkRef.IsWriteEnabled Then BlkRef.UpgradeOpen()
            Dim current As Double = BlkRef.ScaleFactors.X
            If current = 0 Then Throw New ArgumentException("Der Block hat den Maßstab 0.", NameOf(BlkRef))
            BlkRef.TransformBy(Teigha.Geometry.Matrix3d.Scaling(Math.Abs(NewScale / current), BlkRef.Position))
            BlkRef.ScaleFactors = New Teigha.Geometry.Scale3d(NewScale, NewScale, NewScale)
        End Sub

        ''' <summary>
        ''' Explodes the block reference: its parts as the host explodes it, with the attributes as texts
        ''' that show their values (instead of the block's attribute definitions), appended to the
        ''' reference's space. The reference stays; the caller erases it.
        ''' </summary>
        Public Function BlockRefExplode(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlkRef As Teigha.DatabaseServices.BlockReference) As Teigha.DatabaseServices.DBObjectCollection
            Dim parts As New Teigha.DatabaseServices.DBObjectCollection()
            Dim exploded As New Teigha.DatabaseServices.DBObjectCollection()
            BlkRef.Explode(exploded)
            For Each o As Teigha.DatabaseServices.DBObject In exploded
                If TypeOf o Is Teigha.DatabaseServices.AttributeDefinition Then Continue For
                parts.Add(o)
            Next
            For Each attId As Teigha.DatabaseServices.ObjectId In BlkRef.AttributeCollection
                Dim att = DirectCast(TrAct.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)
                If Not att.Visible Then Continue For
                parts.Add(TextOf(att))
            Next
            Return AppendToSpace(TrAct, BlkRef.OwnerId, parts)
        End Function

        ''' <summary>Appends the parts to the space (block) of that id; answers the parts.</summary>
        Private Function AppendToSpace(TrAct As Teigha.DatabaseServices.Transaction, SpaceId As Teigha.DatabaseServices.ObjectId, Parts As Teigha.DatabaseServices.DBObjectCollection) As Teigha.DatabaseServices.DBObjectCollection
            Dim space = DirectCast(TrAct.GetObject(SpaceId, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.BlockTableRecord)
            For Each o As Teigha.DatabaseServices.DBObject In Parts
                space.AppendEntity(DirectCast(o, Teigha.DatabaseServices.Entity))
                TrAct.AddNewlyCreatedDBObject(o, True)
            Next
            Return Parts
        End Function

        ''' <summary>A text like the attribute (place, size, text, style, layer, colour).</summary>
        Private Function TextOf(Att As Teigha.DatabaseServices.AttributeReference) As Teigha.DatabaseServices.DBText
            Dim txt As New Teigha.DatabaseServices.DBText()
            txt.TextStyleId = Att.TextStyleId
            txt.Height = Att.Height
            txt.Rotation = Att.Rotation
            txt.TextString = Att.TextString
            txt.HorizontalMode = Att.HorizontalMode
            txt.VerticalMode = Att.VerticalMode
            txt.Position = Att.Position
            txt.AlignmentPoint = Att.AlignmentPoint
            txt.Layer = Att.Layer
            txt.Color = Att.Color
            txt.Linetype = Att.Linetype
            txt.LineWeight = Att.LineWeight
            Return txt
        End Function

        ''' <summary>
        ''' Explodes the block reference as the host's EXPLODE command does: the parts as BlockRefExplode
        ''' gives them, appended to the reference's space, and the reference erased.
        ''' </summary>
        Public Function BlockRefExplode2(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlkRef As Teigha.DatabaseServices.BlockReference) As Teigha.DatabaseServices.DBObjectCollection
            Dim parts = BlockRefExplode(TrAct, Db, BlkRef)
            If Not BlkRef.IsWriteEnabled Then BlkRef.UpgradeOpen()
            BlkRef.Erase()
            Return parts
        End Function

        ''' <summary>Explodes the hatch as the host does; the parts are appended to the hatch's space (the hatch stays).</summary>
        Public Function HatchExplode(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, HatchEnt As Teigha.DatabaseServices.Hatch) As Teigha.DatabaseServices.DBObjectCollection
            Dim parts As New Teigha.DatabaseServices.DBObjectCollection()
            HatchEnt.Explode(parts)
            Return AppendToSpace(TrAct, HatchEnt.OwnerId, parts)
        End Function

        ''' <summary>
        ''' Fills MinPnt/MaxPnt with the extents of the block reference: with WithAttributes the box
        ''' around its parts and its attributes (the labels measure their texts so), otherwise around
        ''' its parts only (a plot sheet's frame). The meaning of the last argument is not known; it
        ''' has no effect here.
        ''' </summary>
        Public Sub getBlockRefExtents(TrAct As Teigha.DatabaseServices.Transaction, BlkRef As Teigha.DatabaseServices.BlockReference, WithAttributes As Boolean, ByRef MinPnt As Teigha.Geometry.Point3d, ByRef MaxPnt As Teigha.Geometry.Point3d, b6 As Boolean)
            Dim ext As Teigha.DatabaseServices.Extents3d
            If WithAttributes Then
                ext = BlkRef.GeometricExtents
            Else
                Dim boxes = EntityExtents(TrAct, BlkRef.BlockTableRecord, BlkRef.BlockTransform)
                If boxes.Count = 0 Then
                    MinPnt = BlkRef.Position
                    MaxPnt = BlkRef.Position
                    Return
                End If
                ext = Around(boxes)
            End If
            MinPnt = ext.MinPoint
            MaxPnt = ext.MaxPoint
        End Sub

        ''' <summary>The extents of the block definition's entities (attribute definitions left out), transformed.</summary>
        Private Function EntityExtents(TrAct As Teigha.DatabaseServices.Transaction, BlockDefId As Teigha.DatabaseServices.ObjectId, Transform As Teigha.Geometry.Matrix3d) As List(Of Teigha.DatabaseServices.Extents3d)
            Dim boxes As New List(Of Teigha.DatabaseServices.Extents3d)
            Dim btr = DirectCast(TrAct.GetObject(BlockDefId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
            For Each id As Teigha.DatabaseServices.ObjectId In btr
                Dim ent = TryCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                If ent Is Nothing OrElse TypeOf ent Is Teigha.DatabaseServices.AttributeDefinition Then Continue For
                Dim copy = DirectCast(ent.Clone(), Teigha.DatabaseServices.Entity)
                copy.TransformBy(Transform)
                boxes.Add(copy.GeometricExtents)
            Next
            Return boxes
        End Function

        Private Function Around(Boxes As IEnumerable(Of Teigha.DatabaseServices.Extents3d)) As Teigha.DatabaseServices.Extents3d
            Dim result As Teigha.DatabaseServices.Extents3d = Boxes.First()
            For Each b In Boxes.Skip(1)
                result.AddPoint(b.MinPoint)
                result.AddPoint(b.MaxPoint)
            Next
            Return result
        End Function

        ''' <summary>{min, max} of the block definition's entities (attribute definitions left out); the origin twice when it has none.</summary>
        Public Function BlockDefExtents(Db As Teigha.DatabaseServices.Database, BlockDefId As Teigha.DatabaseServices.ObjectId) As Teigha.Geometry.Point3d()
            Using tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                Return BlockDefExtents(tr, BlockDefId, False)
            End Using
        End Function

        ''' <summary>The same within a transaction. The flag's meaning is not known; it has no effect here.</summary>
        Public Function BlockDefExtents(TrAct As Teigha.DatabaseServices.Transaction, BlockDefId As Teigha.DatabaseServices.ObjectId, b3 As Boolean) As Teigha.Geometry.Point3d()
            Dim boxes = EntityExtents(TrAct, BlockDefId, New Teigha.Geometry.Matrix3d())
            If boxes.Count = 0 Then Return {Teigha.Geometry.Point3d.Origin, Teigha.Geometry.Point3d.Origin}
            Dim ext = Around(boxes)
            Return {ext.MinPoint, ext.MaxPoint}
        End Function

        ''' <summary>
        ''' Makes a static block definition NewName from the dynamic reference's current state: a copy of
        ''' the entities of the definition the reference shows. True on success, and when the drawing
        ''' has a block of that name already. The flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Function BlockDefConvertToStatic(Db As Teigha.DatabaseServices.Database, BlockRefId As Teigha.DatabaseServices.ObjectId, NewName As String, b4 As Boolean) As Boolean
            Try
                Using tr As Teigha.DatabaseServices.Transaction = Db.TransactionManager.StartTransaction()
                    Dim bt = DirectCast(tr.GetObject(Db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTable)
                    If bt.Has(NewName) Then Return True
                    Dim br = DirectCast(tr.GetObject(BlockRefId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                    Dim src = DirectCast(tr.GetObject(br.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                    Dim btr As New Teigha.DatabaseServices.BlockTableRecord()
                    btr.Name = NewName
                    bt.UpgradeOpen()
                    bt.Add(btr)
                    tr.AddNewlyCreatedDBObject(btr, True)
                    For Each id As Teigha.DatabaseServices.ObjectId In src
                        Dim copy = DirectCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead).Clone(), Teigha.DatabaseServices.Entity)
                        btr.AppendEntity(copy)
                        tr.AddNewlyCreatedDBObject(copy, True)
                    Next
                    tr.Commit()
                    Return True
                End Using
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen des statischen Blocks '" & NewName & "'", ex)
                Return False
            End Try
        End Function

        ' ---------------- texts ----------------

        ''' <summary>The point that places the text: Position for left/base texts, else AlignmentPoint.</summary>
        Public Function getTextPositionPoint(Txt As Teigha.DatabaseServices.DBText) As Teigha.Geometry.Point3d
            If IsLeftBase(Txt) Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

        ''' <summary>
        ''' The placing point of the text (second variant): Position for texts on the base line that are
        ''' left-justified, aligned or fitted (their Position is their first point), else AlignmentPoint.
        ''' </summary>
        Public Function getTextPositionPoint2(Txt As Teigha.DatabaseServices.DBText) As Teigha.Geometry.Point3d
            If Txt.VerticalMode = Teigha.DatabaseServices.TextVerticalMode.TextBase AndAlso
               (Txt.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextLeft OrElse
                Txt.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextAlign OrElse
                Txt.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextFit) Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

        ''' <summary>Moves the text so that its placing point (see getTextPositionPoint) is Pnt.</summary>
        Public Sub setPositionPoint(Txt As Teigha.DatabaseServices.DBText, Pnt As Teigha.Geometry.Point3d)
            If IsLeftBase(Txt) Then
                Txt.Position = Pnt
            Else
                Txt.AlignmentPoint = Pnt
            End If
        End Sub

        Private Function IsLeftBase(Txt As Teigha.DatabaseServices.DBText) As Boolean
            Return Txt.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextLeft AndAlso Txt.VerticalMode = Teigha.DatabaseServices.TextVerticalMode.TextBase
        End Function

        ''' <summary>
        ''' Turns the text so that it reads from left to right, a vertical text from bottom to top: a
        ''' text whose direction points to the left (more than 90° up to 270°) is turned by 180° about the
        ''' middle of its box. Every mode above 0 turns alike; how the modes differ is not known.
        ''' </summary>
        Public Sub TextLesbarWCS(Txt As Teigha.DatabaseServices.DBText, Mode As Integer)
            If Mode <= 0 OrElse Not ReadsBackwards(Txt) Then Return
            Dim corners = TextBoxCorners(Txt)
            TurnText(Txt, New Teigha.Geometry.Point3d((corners(0).X + corners(2).X) / 2, (corners(0).Y + corners(2).Y) / 2, (corners(0).Z + corners(2).Z) / 2))
        End Sub

        ''' <summary>The same, turning the text about BasePnt (the insertion point of its block).</summary>
        Public Sub TextLesbarWCS(Txt As Teigha.DatabaseServices.DBText, Mode As Integer, BasePnt As Teigha.Geometry.Point3d)
            If Mode <= 0 OrElse Not ReadsBackwards(Txt) Then Return
            TurnText(Txt, BasePnt)
        End Sub

        Private Function ReadsBackwards(Txt As Teigha.DatabaseServices.DBText) As Boolean
            Const eps As Double = 0.000000001
            Dim a As Double = Txt.Rotation Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            Return a > Math.PI / 2 + eps AndAlso a <= 3 * Math.PI / 2 + eps
        End Function

        Private Sub TurnText(Txt As Teigha.DatabaseServices.DBText, Pivot As Teigha.Geometry.Point3d)
            If Not Txt.IsWriteEnabled Then Txt.UpgradeOpen()
            Txt.TransformBy(Teigha.Geometry.Matrix3d.Rotation(Math.PI, Teigha.Geometry.Vector3d.ZAxis, Pivot))
        End Sub

        ''' <summary>
        ''' The corners of the box around the text, turned with it (lower left, lower right, upper
        ''' right, upper left as the text reads): the host's extents of the text laid flat about its
        ''' placing point, turned back.
        ''' </summary>
        Private Function TextBoxCorners(Txt As Teigha.DatabaseServices.DBText) As Teigha.Geometry.Point3d()
            Dim pivot As Teigha.Geometry.Point3d = getTextPositionPoint(Txt)
            Dim flat = DirectCast(Txt.Clone(), Teigha.DatabaseServices.DBText)
            flat.TransformBy(Teigha.Geometry.Matrix3d.Rotation(-Txt.Rotation, Teigha.Geometry.Vector3d.ZAxis, pivot))
            Dim ext = flat.GeometricExtents
            Dim back = Teigha.Geometry.Matrix3d.Rotation(Txt.Rotation, Teigha.Geometry.Vector3d.ZAxis, pivot)
            Dim mn = ext.MinPoint, mx = ext.MaxPoint
            Return {New Teigha.Geometry.Point3d(mn.X, mn.Y, mn.Z).TransformBy(back),
                    New Teigha.Geometry.Point3d(mx.X, mn.Y, mn.Z).TransformBy(back),
                    New Teigha.Geometry.Point3d(mx.X, mx.Y, mn.Z).TransformBy(back),
                    New Teigha.Geometry.Point3d(mn.X, mx.Y, mn.Z).TransformBy(back)}
        End Function

        ''' <summary>The box around the text, turned with it, as a closed polyline (not in the drawing).</summary>
        Public Function getStringBorder(Txt As Teigha.DatabaseServices.DBText) As Teigha.DatabaseServices.Curve
            Return StandInHelpers.PolylineFromPoints(TextBoxCorners(Txt), True)
        End Function

        ' ---------------- entities and geometry ----------------

        ''' <summary>The geometric extents of the entity.</summary>
        Public Function getAcadOrigExtents3D(Ent As Teigha.DatabaseServices.Entity) As Teigha.DatabaseServices.Extents3d
            Return Ent.GeometricExtents
        End Function

        ''' <summary>The extents of an entity read through the COM interface; False when it has none.</summary>
        Public Function getObjectExtents(Ent As BricscadDb.AcadEntity, ByRef MinPnt As Teigha.Geometry.Point3d, ByRef MaxPnt As Teigha.Geometry.Point3d) As Boolean
            Try
                Dim mn As Object = Nothing, mx As Object = Nothing
                Ent.GetBoundingBox(mn, mx)
                MinPnt = New Teigha.Geometry.Point3d(CType(mn, Double()))
                MaxPnt = New Teigha.Geometry.Point3d(CType(mx, Double()))
                Return True
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        ''' <summary>How the curve is closed: 0 open, 1 closed (a closed polyline, a circle), 2 open but ending within Tolerance of its start.</summary>
        Public Function CurveClosedType(C As Teigha.DatabaseServices.Curve, Tolerance As Double) As Integer
            If C.Closed Then Return 1
            If C.StartPoint.DistanceTo(C.EndPoint) <= Tolerance Then Return 2
            Return 0
        End Function

        ''' <summary>Highlights the entity (or removes the highlight).</summary>
        Public Sub setObjectHighlight(Ent As Teigha.DatabaseServices.Entity, Optional HighlightOn As Boolean = True)
            If HighlightOn Then
                Ent.Highlight()
            Else
                Ent.Unhighlight()
            End If
        End Sub

        ''' <summary>Highlights the entity with the id (or removes the highlight).</summary>
        Public Sub setObjectHighlight(TrAct As Teigha.DatabaseServices.Transaction, Id As Teigha.DatabaseServices.ObjectId, HighlightOn As Boolean)
            setObjectHighlight(DirectCast(TrAct.GetObject(Id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity), HighlightOn)
        End Sub

        ''' <summary>The points where the two entities meet.</summary>
        Public Function getIntersectPoints(Ent1 As Teigha.DatabaseServices.Entity, Ent2 As Teigha.DatabaseServices.Entity, Mode As Teigha.DatabaseServices.Intersect) As Teigha.Geometry.Point3dCollection
            Dim pts As New Teigha.Geometry.Point3dCollection()
            Ent1.IntersectWith(Ent2, Mode, pts, IntPtr.Zero, IntPtr.Zero)
            Return pts
        End Function

        ''' <summary>
        ''' The points where the curve meets the box of a text, or the boxes of the texts and attributes
        ''' of a block reference (Mode as for IntersectWith, with the curve as the argument).
        ''' </summary>
        Public Function getIntersectPointsWithText(Ent As Teigha.DatabaseServices.Entity, C As Teigha.DatabaseServices.Curve, Mode As Teigha.DatabaseServices.Intersect) As Teigha.Geometry.Point3dCollection
            Dim texts As New List(Of Teigha.DatabaseServices.DBText)
            If TypeOf Ent Is Teigha.DatabaseServices.DBText Then
                texts.Add(DirectCast(Ent, Teigha.DatabaseServices.DBText))
            ElseIf TypeOf Ent Is Teigha.DatabaseServices.BlockReference Then
                Dim br = DirectCast(Ent, Teigha.DatabaseServices.BlockReference)
                Dim parts As New Teigha.DatabaseServices.DBObjectCollection()
                br.Explode(parts)
                For Each o As Object In parts
                    If TypeOf o Is Teigha.DatabaseServices.DBText AndAlso Not TypeOf o Is Teigha.DatabaseServices.AttributeDefinition Then texts.Add(DirectCast(o, Teigha.DatabaseServices.DBText))
                Next
                Using tr As Teigha.DatabaseServices.Transaction = br.Database.TransactionManager.StartTransaction()
                    For Each attId As Teigha.DatabaseServices.ObjectId In br.AttributeCollection
                        texts.Add(DirectCast(tr.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBText))
                    Next
                End Using
            End If
            Dim pts As New Teigha.Geometry.Point3dCollection()
            For Each txt In texts
                If String.IsNullOrEmpty(txt.TextString) Then Continue For
                Dim border = getStringBorder(txt)
                border.IntersectWith(C, Mode, pts, IntPtr.Zero, IntPtr.Zero)
                border.Dispose()
            Next
            Return pts
        End Function

        ''' <summary>The point of the collection nearest to Pnt.</summary>
        Public Function getNearestPointInCollection(Pnt As Teigha.Geometry.Point3d, Pnts As Teigha.Geometry.Point3dCollection) As Teigha.Geometry.Point3d
            If Pnts Is Nothing OrElse Pnts.Count = 0 Then Throw New ArgumentException("Keine Punkte", NameOf(Pnts))
            Dim best As Teigha.Geometry.Point3d = Pnts(0)
            Dim bestDist As Double = Pnt.DistanceTo(best)
            For i As Integer = 1 To Pnts.Count - 1
                Dim d As Double = Pnt.DistanceTo(Pnts(i))
                If d < bestDist Then
                    best = Pnts(i)
                    bestDist = d
                End If
            Next
            Return best
        End Function

        ''' <summary>The direction angle from P1 to P2 in radians, 0 to 2π.</summary>
        Public Function getAngle(P1 As Teigha.Geometry.Point2d, P2 As Teigha.Geometry.Point2d) As Double
            Return DirectionAngle(P2.X - P1.X, P2.Y - P1.Y)
        End Function

        ''' <summary>The direction angle from P1 to P2 in the XY plane in radians, 0 to 2π.</summary>
        Public Function getAngle(P1 As Teigha.Geometry.Point3d, P2 As Teigha.Geometry.Point3d) As Double
            Return DirectionAngle(P2.X - P1.X, P2.Y - P1.Y)
        End Function

        Private Function DirectionAngle(dx As Double, dy As Double) As Double
            Dim a As Double = Math.Atan2(dy, dx)
            If a < 0 Then a += 2 * Math.PI
            Return a
        End Function

        ''' <summary>The point at the distance from BasePnt in the direction Angle (radians, XY plane).</summary>
        Public Function getPolarPoint(BasePnt As Teigha.Geometry.Point3d, Dist As Double, Angle As Double) As Teigha.Geometry.Point3d
            Return New Teigha.Geometry.Point3d(BasePnt.X + Dist * Math.Cos(Angle), BasePnt.Y + Dist * Math.Sin(Angle), BasePnt.Z)
        End Function

        ''' <summary>The vector from P1 to P2.</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function TORTERIOGetVectorTo(P1 As Teigha.Geometry.Point3d, P2 As Teigha.Geometry.Point3d) As Teigha.Geometry.Vector3d
            Return P1.GetVectorTo(P2)
        End Function

        ' ---------------- prompts and selections ----------------

        ''' <summary>The point given in the current UCS as a world point.</summary>
        Public Function getWcsPoint(AcadDoc As Bricscad.ApplicationServices.Document, UcsPnt As Teigha.Geometry.Point3d) As Teigha.Geometry.Point3d
            Return UcsPnt.TransformBy(AcadDoc.Editor.CurrentUserCoordinateSystem)
        End Function

        ''' <summary>
        ''' Asks for a point (in the UCS; the caller converts it with getWcsPoint). PointOK and the result
        ''' tell whether a point was given (Enter and a cancel give none). OsMode is the object snap (the host's OSMODE) while asking;
        ''' -1 leaves the snap as it is. The last flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Function getPoint(Ed As Bricscad.EditorInput.Editor, Prompt As String, ByRef Pnt As Teigha.Geometry.Point3d, Optional ByRef PointOK As Boolean = False, Optional OsMode As Integer = -1, Optional b6 As Boolean = False) As Boolean
            Dim opts As New Bricscad.EditorInput.PromptPointOptions(Prompt)
            opts.AllowNone = True
            Dim res As Bricscad.EditorInput.PromptPointResult = WithOsMode(OsMode, Function() Ed.GetPoint(opts))
            PointOK = res.Status = Bricscad.EditorInput.PromptStatus.OK
            If PointOK Then Pnt = res.Value
            Return PointOK
        End Function

        ''' <summary>Runs the prompt with the host's OSMODE set to OsMode (unless it is -1), and sets it back.</summary>
        Private Function WithOsMode(Of T)(OsMode As Integer, Ask As Func(Of T)) As T
            If OsMode < 0 Then Return Ask()
            Dim old As Object = Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE")
            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", OsMode)
            Try
                Return Ask()
            Finally
                Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", old)
            End Try
        End Function

        ''' <summary>
        ''' Asks for a number; Enter gives DefaultValue. True when a value was given (it is written to Value).
        ''' </summary>
        Public Function getDouble(Ed As Bricscad.EditorInput.Editor, Prompt As String, ByRef Value As Double, Optional AllowNegative As Boolean = False, Optional AllowZero As Boolean = False, Optional DefaultValue As Double = 0.0) As Boolean
            Dim opts As New Bricscad.EditorInput.PromptDoubleOptions(Prompt)
            opts.AllowNegative = AllowNegative
            opts.AllowZero = AllowZero
            opts.AllowNone = True
            Dim res As Bricscad.EditorInput.PromptDoubleResult = Ed.GetDouble(opts)
            Select Case res.Status
                Case Bricscad.EditorInput.PromptStatus.OK
                    Value = res.Value
                    Return True
                Case Bricscad.EditorInput.PromptStatus.None
                    Value = DefaultValue
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Asks for a rotation angle around BasePnt (radians); Enter or a cancel gives 0. OsMode as for
        ''' getPoint. The flag's meaning is not known; it has no effect here.
        ''' </summary>
        Public Function getRotAngle(Ed As Bricscad.EditorInput.Editor, Prompt As String, BasePnt As Teigha.Geometry.Point3d, b4 As Boolean, OsMode As Integer) As Double
            Dim opts As New Bricscad.EditorInput.PromptAngleOptions(Prompt)
            opts.BasePoint = BasePnt
            opts.UseBasePoint = True
            opts.AllowNone = True
            Dim res As Bricscad.EditorInput.PromptDoubleResult = WithOsMode(OsMode, Function() Ed.GetAngle(opts))
            If res.Status = Bricscad.EditorInput.PromptStatus.OK Then Return res.Value
            Return 0.0
        End Function

        ''' <summary>Asks for a window by two corners; Corners gets them (world points). False on a cancel.</summary>
        Public Function getWindow(Ed As Bricscad.EditorInput.Editor, Prompt1 As String, Prompt2 As String, ByRef Corners As Teigha.Geometry.Point3dCollection) As Boolean
            Dim res1 As Bricscad.EditorInput.PromptPointResult = Ed.GetPoint(New Bricscad.EditorInput.PromptPointOptions(Prompt1))
            If res1.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return False
            Dim res2 As Bricscad.EditorInput.PromptPointResult = Ed.GetCorner(New Bricscad.EditorInput.PromptCornerOptions(Prompt2, res1.Value))
            If res2.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return False
            Corners = New Teigha.Geometry.Point3dCollection()
            Corners.Add(res1.Value.TransformBy(Ed.CurrentUserCoordinateSystem))
            Corners.Add(res2.Value.TransformBy(Ed.CurrentUserCoordinateSystem))
            Return True
        End Function

        ''' <summary>
        ''' Selects the entities on the layers LayerFilter (the host's wildcards): with AskUser by asking
        ''' with Prompt (the host takes the pickfirst set instead when UsePickfirst and the command allows
        ''' it), else all of the drawing. Nothing when there are none or the user cancels.
        ''' </summary>
        Public Function getSelectionSet(Ed As Bricscad.EditorInput.Editor, LayerFilter As String, UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Bricscad.EditorInput.SelectionSet
            Return SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(8, LayerFilter)}, UsePickfirst, AskUser, Prompt)
        End Function

        ''' <summary>
        ''' The selection by the filter: asked for with AskUser (in a command that allows it, the host's
        ''' prompt takes the pickfirst set first when UsePickfirst), else all of the drawing that passes;
        ''' Nothing when empty or cancelled.
        ''' </summary>
        Private Function SelectFiltered(Ed As Bricscad.EditorInput.Editor, Filter As Teigha.DatabaseServices.TypedValue(), UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Bricscad.EditorInput.SelectionSet
            Dim sf As New Bricscad.EditorInput.SelectionFilter(Filter)
            Dim res As Bricscad.EditorInput.PromptSelectionResult
            If AskUser Then
                Dim opts As New Bricscad.EditorInput.PromptSelectionOptions()
                opts.MessageForAdding = Prompt
                res = Ed.GetSelection(opts, sf)
            Else
                res = Ed.SelectAll(sf)
            End If
            If res.Status <> Bricscad.EditorInput.PromptStatus.OK OrElse res.Value Is Nothing OrElse res.Value.Count = 0 Then Return Nothing
            Return res.Value
        End Function

        ''' <summary>
        ''' Selects entities of the object types (DXF names with the host's wildcards, any case, several
        ''' separated by commas) on the layers LayerFilter; pickfirst set, asking and all as for
        ''' getSelectionSet.
        ''' </summary>
        Public Function getSelectionSet_ByObjectType(Ed As Bricscad.EditorInput.Editor, ObjectTypes As String, LayerFilter As String, UsePickfirst As Boolean, Optional AskUser As Boolean = False, Optional Prompt As String = "") As Bricscad.EditorInput.SelectionSet
            Return SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(0, ObjectTypes), New Teigha.DatabaseServices.TypedValue(8, LayerFilter)}, UsePickfirst, AskUser, Prompt)
        End Function

        ''' <summary>Selects block references of the block names (wildcards) on the layers LayerFilter, as getSelectionSet.</summary>
        Public Function getSelectionSet_ByBlockNames(Ed As Bricscad.EditorInput.Editor, BlockNames As String, LayerFilter As String, UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Bricscad.EditorInput.SelectionSet
            Return SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(0, "INSERT"), New Teigha.DatabaseServices.TypedValue(2, BlockNames), New Teigha.DatabaseServices.TypedValue(8, LayerFilter)}, UsePickfirst, AskUser, Prompt)
        End Function

        ''' <summary>
        ''' The ids of the references on the layer whose (dynamic) block is BlockName (wildcards): block
        ''' references selected as getSelectionSet, kept by the name of the block they show.
        ''' </summary>
        Public Function getSelectionSet_ByDynamicBlockNames(Ed As Bricscad.EditorInput.Editor, TrAct As Teigha.DatabaseServices.Transaction, BlockName As String, LayerName As String, UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Teigha.DatabaseServices.ObjectIdCollection
            Dim ids As New Teigha.DatabaseServices.ObjectIdCollection()
            Dim ss = SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(0, "INSERT"), New Teigha.DatabaseServices.TypedValue(8, LayerName)}, UsePickfirst, AskUser, Prompt)
            If ss Is Nothing Then Return ids
            For Each id As Teigha.DatabaseServices.ObjectId In ss.GetObjectIds()
                Dim br = TryCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                If br IsNot Nothing AndAlso CadHost.Wildcards.Match(getBlockName(TrAct, br, True), BlockName) Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>
        ''' Selects the entities that carry XData of the application (wildcards): with AskUser by asking
        ''' with Prompt, else all of them. Nothing when there are none. The last flag's meaning is not
        ''' known; it has no effect here.
        ''' </summary>
        Public Function getSelectionSet_ByEEDAppName(Ed As Bricscad.EditorInput.Editor, AppName As String, AskUser As Boolean, Prompt As String, b5 As Boolean) As Bricscad.EditorInput.SelectionSet
            Return SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(1001, AppName)}, False, AskUser, Prompt)
        End Function

        ''' <summary>The ids of all entities that carry XData of an application matching AppName (wildcards); empty when none.</summary>
        Public Function getSelectionObjIDs_ByEEDAppName(Ed As Bricscad.EditorInput.Editor, AppName As String) As Teigha.DatabaseServices.ObjectIdCollection
            Dim ss = SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(1001, AppName)}, False, False, "")
            If ss Is Nothing Then Return New Teigha.DatabaseServices.ObjectIdCollection()
            Return New Teigha.DatabaseServices.ObjectIdCollection(ss.GetObjectIds())
        End Function

        ''' <summary>
        ''' The ids of the objects the user selects (empty on a cancel). The meaning of the last two
        ''' arguments is not known; they have no effect here.
        ''' </summary>
        Public Function getSelectionSet_byUser_asIDs(Ed As Bricscad.EditorInput.Editor, Prompt As String, b3 As Boolean, s4 As String) As Teigha.DatabaseServices.ObjectIdCollection
            Dim ss = SelectFiltered(Ed, {New Teigha.DatabaseServices.TypedValue(8, "*")}, False, True, Prompt)
            If ss Is Nothing Then Return New Teigha.DatabaseServices.ObjectIdCollection()
            Return New Teigha.DatabaseServices.ObjectIdCollection(ss.GetObjectIds())
        End Function

        ''' <summary>
        ''' Lets the user pick one entity whose DXF name matches GeomName (the host's wildcards, any
        ''' case); another one is refused and the user asked again. ObjectId.Null on a cancel.
        ''' </summary>
        Public Function selectSingle_byGeomName_asID(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, GeomName As String) As Teigha.DatabaseServices.ObjectId
            Return PickEntity(AcadDoc.Editor, Prompt, Function(id) CadHost.Wildcards.Match(id.ObjectClass.DxfName, GeomName))
        End Function

        ''' <summary>Asks until an entity that passes is picked; ObjectId.Null on a cancel or Enter.</summary>
        Private Function PickEntity(Ed As Bricscad.EditorInput.Editor, Prompt As String, Passes As Func(Of Teigha.DatabaseServices.ObjectId, Boolean)) As Teigha.DatabaseServices.ObjectId
            Do
                Dim res As Bricscad.EditorInput.PromptEntityResult = Ed.GetEntity(New Bricscad.EditorInput.PromptEntityOptions(Prompt))
                If res.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return Teigha.DatabaseServices.ObjectId.Null
                If Passes(res.ObjectId) Then Return res.ObjectId
                Ed.WriteMessage(vbLf & "Objekt hat nicht den verlangten Typ." & vbLf)
            Loop
        End Function

        ''' <summary>Lets the user pick one entity of one of the types (full class names); others are refused. ObjectId.Null on a cancel.</summary>
        Public Function selectSingle_byGeomName_asID(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, GeomNames As String()) As Teigha.DatabaseServices.ObjectId
            Return PickEntity(AcadDoc.Editor, Prompt, Function(id) GeomNames.Contains(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead).GetType().ToString()))
        End Function

        ''' <summary>Lets the user pick one curve (others are refused); ObjectId.Null on a cancel. The flag's meaning is not known; it has no effect here.</summary>
        Public Function selectSingleCurve_asID(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, Optional b4 As Boolean = False) As Teigha.DatabaseServices.ObjectId
            Return PickEntity(AcadDoc.Editor, Prompt, Function(id) TypeOf TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead) Is Teigha.DatabaseServices.Curve)
        End Function

        ''' <summary>
        ''' Lets the user pick an entity, also one inside a block (an attribute of an insertion), of the
        ''' type TypeName (full class name); others are refused. The entity is opened with Mode;
        ''' PickPnt gets the picked point {x, y, z}. Nothing on a cancel. The string's meaning is not
        ''' known; it has no effect here.
        ''' </summary>
        Public Function selectSingleNested_byGeomName(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, TypeName As String, Mode As Teigha.DatabaseServices.OpenMode, s6 As String, ByRef PickPnt As Double()) As Teigha.DatabaseServices.DBObject
            Do
                Dim res As Bricscad.EditorInput.PromptNestedEntityResult = AcadDoc.Editor.GetNestedEntity(New Bricscad.EditorInput.PromptNestedEntityOptions(Prompt))
                If res.Status <> Bricscad.EditorInput.PromptStatus.OK Then Return Nothing
                Dim obj = TrAct.GetObject(res.ObjectId, Mode)
                If obj.GetType().ToString() = TypeName Then
                    PickPnt = res.PickedPoint.ToArray()
                    Return obj
                End If
                AcadDoc.Editor.WriteMessage(vbLf & "Objekt hat nicht den verlangten Typ." & vbLf)
            Loop
        End Function

        ''' <summary>
        ''' The ids of the curves the user selects on the layers LayerFilter (other objects are left
        ''' out); empty on a cancel. The meaning of the flags and of Mode is not known; they have no
        ''' effect here.
        ''' </summary>
        Public Function selectMultipleCurves(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, LayerFilter As String, b5 As Boolean, Mode As Teigha.DatabaseServices.OpenMode, b7 As Boolean, b8 As Boolean, b9 As Boolean, b10 As Boolean) As Teigha.DatabaseServices.ObjectIdCollection
            Dim ids As New Teigha.DatabaseServices.ObjectIdCollection()
            Dim ss = SelectFiltered(AcadDoc.Editor, {New Teigha.DatabaseServices.TypedValue(8, LayerFilter)}, False, True, Prompt)
            If ss Is Nothing Then Return ids
            For Each id As Teigha.DatabaseServices.ObjectId In ss.GetObjectIds()
                If TypeOf TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead) Is Teigha.DatabaseServices.Curve Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>
        ''' All entities on the layer of an object the user picks; Nothing on a cancel. The meaning of
        ''' the last three arguments is not known; they have no effect here.
        ''' </summary>
        Public Function selectMultiple_byLayerShow(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, b4 As Boolean, b5 As Boolean, o6 As Object) As Bricscad.EditorInput.SelectionSet
            Dim id = PickEntity(AcadDoc.Editor, Prompt, Function(x) True)
            If id.IsNull Then Return Nothing
            Dim layer As String = DirectCast(TrAct.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Entity).Layer
            ' the layer's name taken literally: wildcard characters in it are escaped
            Dim literal As String = String.Concat(layer.Select(Function(ch) If("#@.*?~[]-,`".Contains(ch), "`" & ch, ch.ToString())))
            Return SelectFiltered(AcadDoc.Editor, {New Teigha.DatabaseServices.TypedValue(8, literal)}, False, False, "")
        End Function

    End Module

End Namespace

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

        ''' <summary>The extents of the whole drawing as {minX, minY, maxX, maxY}.</summary>
        Public Function getExtents(Db As Teigha.DatabaseServices.Database, b2 As Boolean) As Double()
            Throw New NotImplementedException()
        End Function

        ''' <summary>Carries out the draw-order changes queued so far.</summary>
        Public Sub DrawOrder_DoNow(o1 As Object, o2 As Object)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Moves the object to the bottom or the top of the draw order of its space.</summary>
        Public Sub setObjectDrawOrder(AcadDoc As Bricscad.ApplicationServices.Document, Id As Teigha.DatabaseServices.ObjectId, ToBottom As Boolean, b4 As Boolean, b5 As Boolean)
            Throw New NotImplementedException()
        End Sub

        ' ---------------- layers and styles ----------------

        ''' <summary>The id of the layer; the layer is created with these properties when it is missing.</summary>
        Public Function createLayer(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, LayerName As String, Optional ColorIndex As Short = 7, Optional TrueColor As Integer = -1, Optional LineWeight As Double = 0.0, Optional LineType As String = "", Optional Plotable As Boolean = True, Optional b9 As Boolean = True, Optional Transparency As Integer = 0) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>Puts the entity on the layer, which is created with these properties when it is missing.</summary>
        Public Sub setEntLayer(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, Ent As Teigha.DatabaseServices.Entity, LayerName As String, ColorIndex As Short, TrueColor As Integer, LineWeight As Teigha.DatabaseServices.LineWeight, LineType As String, Plotable As Boolean, Transparency As Short)
            Throw New NotImplementedException()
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
        ''' Inserts the block (loading its definition from the drawing file when BlockName is a file path)
        ''' into Space with its attributes; an invalid id when it fails.
        ''' </summary>
        Public Function BlockRefInsert(TrAct As Teigha.DatabaseServices.Transaction, Space As Teigha.DatabaseServices.BlockTableRecord, BlockName As String, InsPnt As Teigha.Geometry.Point3d, LayerId As Teigha.DatabaseServices.ObjectId, Scale As Teigha.Geometry.Scale3d, Rotation As Double, Optional b8 As Boolean = False, Optional MsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>The same for a document; Space Nothing means its model space, TrAct Nothing a transaction of its own.</summary>
        Public Function BlockRefInsert(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Space As Teigha.DatabaseServices.BlockTableRecord, BlockName As String, InsPnt As Teigha.Geometry.Point3d, LayerId As Teigha.DatabaseServices.ObjectId, Scale As Teigha.Geometry.Scale3d, Rotation As Double, Optional b9 As Boolean = False, Optional MsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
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

        ''' <summary>Gives the block reference the uniform scale.</summary>
        Public Sub BlockRefScale(TrAct As Teigha.DatabaseServices.Transaction, BlkRef As Teigha.DatabaseServices.BlockReference, NewScale As Double)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Explodes the block reference; the parts are appended to the reference's space.</summary>
        Public Function BlockRefExplode(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlkRef As Teigha.DatabaseServices.BlockReference) As Teigha.DatabaseServices.DBObjectCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Explodes the block reference (second variant).</summary>
        Public Function BlockRefExplode2(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, BlkRef As Teigha.DatabaseServices.BlockReference) As Teigha.DatabaseServices.DBObjectCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Explodes the hatch; the parts are appended to the hatch's space.</summary>
        Public Function HatchExplode(TrAct As Teigha.DatabaseServices.Transaction, Db As Teigha.DatabaseServices.Database, HatchEnt As Teigha.DatabaseServices.Hatch) As Teigha.DatabaseServices.DBObjectCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Fills MinPnt/MaxPnt with the extents of the block reference.</summary>
        Public Sub getBlockRefExtents(TrAct As Teigha.DatabaseServices.Transaction, BlkRef As Teigha.DatabaseServices.BlockReference, b3 As Boolean, ByRef MinPnt As Teigha.Geometry.Point3d, ByRef MaxPnt As Teigha.Geometry.Point3d, b6 As Boolean)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>{min, max} of the block definition.</summary>
        Public Function BlockDefExtents(Db As Teigha.DatabaseServices.Database, BlockDefId As Teigha.DatabaseServices.ObjectId) As Teigha.Geometry.Point3d()
            Throw New NotImplementedException()
        End Function

        ''' <summary>{min, max} of the block definition (within a transaction).</summary>
        Public Function BlockDefExtents(TrAct As Teigha.DatabaseServices.Transaction, BlockDefId As Teigha.DatabaseServices.ObjectId, b3 As Boolean) As Teigha.Geometry.Point3d()
            Throw New NotImplementedException()
        End Function

        ''' <summary>Makes a static block definition NewName from the dynamic reference's current state.</summary>
        Public Function BlockDefConvertToStatic(Db As Teigha.DatabaseServices.Database, BlockRefId As Teigha.DatabaseServices.ObjectId, NewName As String, b4 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        ' ---------------- texts ----------------

        ''' <summary>The point that places the text: Position for left/base texts, else AlignmentPoint.</summary>
        Public Function getTextPositionPoint(Txt As Teigha.DatabaseServices.DBText) As Teigha.Geometry.Point3d
            If IsLeftBase(Txt) Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

        ''' <summary>The placing point of the text (second variant).</summary>
        Public Function getTextPositionPoint2(Txt As Teigha.DatabaseServices.DBText) As Teigha.Geometry.Point3d
            Throw New NotImplementedException()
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

        ''' <summary>Turns the text so that it reads from left to right / bottom to top.</summary>
        Public Sub TextLesbarWCS(Txt As Teigha.DatabaseServices.DBText, Mode As Integer, Optional BasePnt As Teigha.Geometry.Point3d = Nothing)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>The box around the text as a closed curve.</summary>
        Public Function getStringBorder(Txt As Teigha.DatabaseServices.DBText) As Teigha.DatabaseServices.Curve
            Throw New NotImplementedException()
        End Function

        ' ---------------- entities and geometry ----------------

        ''' <summary>The geometric extents of the entity.</summary>
        Public Function getAcadOrigExtents3D(Ent As Teigha.DatabaseServices.Entity) As Teigha.DatabaseServices.Extents3d
            Return Ent.GeometricExtents
        End Function

        ''' <summary>The extents of an entity read through the COM interface.</summary>
        Public Function getObjectExtents(Ent As BricscadDb.AcadEntity, ByRef MinPnt As Teigha.Geometry.Point3d, ByRef MaxPnt As Teigha.Geometry.Point3d) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>How the curve is closed (0 = open).</summary>
        Public Function CurveClosedType(C As Teigha.DatabaseServices.Curve, Tolerance As Double) As Integer
            Throw New NotImplementedException()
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

        ''' <summary>The points where the curve meets the box of a text (or of the texts of a block).</summary>
        Public Function getIntersectPointsWithText(Ent As Teigha.DatabaseServices.Entity, C As Teigha.DatabaseServices.Curve, Mode As Teigha.DatabaseServices.Intersect) As Teigha.Geometry.Point3dCollection
            Throw New NotImplementedException()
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
        ''' Asks for a point (in the UCS). PointOK tells whether a point was given; OsMode is the object
        ''' snap to use while asking (-1: snap off).
        ''' </summary>
        Public Function getPoint(Ed As Bricscad.EditorInput.Editor, Prompt As String, ByRef Pnt As Teigha.Geometry.Point3d, Optional ByRef PointOK As Boolean = False, Optional OsMode As Integer = -1, Optional b6 As Boolean = False) As Boolean
            Throw New NotImplementedException()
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

        ''' <summary>Asks for a rotation angle around BasePnt (radians).</summary>
        Public Function getRotAngle(Ed As Bricscad.EditorInput.Editor, Prompt As String, BasePnt As Teigha.Geometry.Point3d, b4 As Boolean, OsMode As Integer) As Double
            Throw New NotImplementedException()
        End Function

        ''' <summary>Asks for a window; Corners gets its corner points.</summary>
        Public Function getWindow(Ed As Bricscad.EditorInput.Editor, Prompt1 As String, Prompt2 As String, ByRef Corners As Teigha.Geometry.Point3dCollection) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>Selects the entities on the layers LayerFilter (wildcards), from the pickfirst set or by asking the user.</summary>
        Public Function getSelectionSet(Ed As Bricscad.EditorInput.Editor, LayerFilter As String, UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Bricscad.EditorInput.SelectionSet
            Throw New NotImplementedException()
        End Function

        ''' <summary>Selects entities of the object types (DXF names, wildcards, any case) on the layers LayerFilter; without AskUser all of them.</summary>
        Public Function getSelectionSet_ByObjectType(Ed As Bricscad.EditorInput.Editor, ObjectTypes As String, LayerFilter As String, UsePickfirst As Boolean, Optional AskUser As Boolean = False, Optional Prompt As String = "") As Bricscad.EditorInput.SelectionSet
            Throw New NotImplementedException()
        End Function

        ''' <summary>Selects block references of the block names on the layers LayerFilter.</summary>
        Public Function getSelectionSet_ByBlockNames(Ed As Bricscad.EditorInput.Editor, BlockNames As String, LayerFilter As String, UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Bricscad.EditorInput.SelectionSet
            Throw New NotImplementedException()
        End Function

        ''' <summary>The ids of the references of the dynamic block on the layer.</summary>
        Public Function getSelectionSet_ByDynamicBlockNames(Ed As Bricscad.EditorInput.Editor, TrAct As Teigha.DatabaseServices.Transaction, BlockName As String, LayerName As String, UsePickfirst As Boolean, AskUser As Boolean, Prompt As String) As Teigha.DatabaseServices.ObjectIdCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Selects the entities that carry XData of the application.</summary>
        Public Function getSelectionSet_ByEEDAppName(Ed As Bricscad.EditorInput.Editor, AppName As String, AskUser As Boolean, Prompt As String, b5 As Boolean) As Bricscad.EditorInput.SelectionSet
            Throw New NotImplementedException()
        End Function

        ''' <summary>The ids of all entities that carry XData of an application matching AppName (wildcards).</summary>
        Public Function getSelectionObjIDs_ByEEDAppName(Ed As Bricscad.EditorInput.Editor, AppName As String) As Teigha.DatabaseServices.ObjectIdCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>The ids of the objects the user selects.</summary>
        Public Function getSelectionSet_byUser_asIDs(Ed As Bricscad.EditorInput.Editor, Prompt As String, b3 As Boolean, s4 As String) As Teigha.DatabaseServices.ObjectIdCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Lets the user pick one entity of the type (DXF name, wildcards); ObjectId.Null on cancel.</summary>
        Public Function selectSingle_byGeomName_asID(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, GeomName As String) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>Lets the user pick one entity of one of the types (class names); ObjectId.Null on cancel.</summary>
        Public Function selectSingle_byGeomName_asID(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, GeomNames As String()) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>Lets the user pick one curve; ObjectId.Null on cancel.</summary>
        Public Function selectSingleCurve_asID(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, Optional b4 As Boolean = False) As Teigha.DatabaseServices.ObjectId
            Throw New NotImplementedException()
        End Function

        ''' <summary>Lets the user pick a nested entity of the type; PickPnt gets the picked point {x, y, z}.</summary>
        Public Function selectSingleNested_byGeomName(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, TypeName As String, Mode As Teigha.DatabaseServices.OpenMode, s6 As String, ByRef PickPnt As Double()) As Teigha.DatabaseServices.DBObject
            Throw New NotImplementedException()
        End Function

        ''' <summary>The ids of the curves the user selects on the layers LayerFilter.</summary>
        Public Function selectMultipleCurves(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, LayerFilter As String, b5 As Boolean, Mode As Teigha.DatabaseServices.OpenMode, b7 As Boolean, b8 As Boolean, b9 As Boolean, b10 As Boolean) As Teigha.DatabaseServices.ObjectIdCollection
            Throw New NotImplementedException()
        End Function

        ''' <summary>All entities on the layer of an object the user picks.</summary>
        Public Function selectMultiple_byLayerShow(TrAct As Teigha.DatabaseServices.Transaction, AcadDoc As Bricscad.ApplicationServices.Document, Prompt As String, b4 As Boolean, b5 As Boolean, o6 As Object) As Bricscad.EditorInput.SelectionSet
            Throw New NotImplementedException()
        End Function

    End Module

End Namespace

' Stand-in for the CAD host's drawing file writer: a database is stored as ASCII DXF (AC1015 layout: HEADER,
' TABLES, BLOCKS, ENTITIES, OBJECTS) with its handles, layers, linetypes, text styles, applications, block
' definitions and references with attributes, the entities the plug-in uses, dictionaries, Xrecords,
' layouts, draw order and the XData of every object. Raster images are not written.
Namespace Teigha.DatabaseServices

    ''' <summary>Group codes and values as DXF text.</summary>
    Friend NotInheritable Class DxfOut
        Private ReadOnly _sb As New System.Text.StringBuilder()
        Private _next As Long

        Friend Sub New(firstFreeHandle As Long)
            _next = firstFreeHandle
        End Sub

        ''' <summary>A handle for a record that is no object of the database (BLOCK, ENDBLK, VERTEX, SEQEND).</summary>
        Friend Function NewHandle() As Long
            _next += 1
            Return _next - 1
        End Function

        Friend ReadOnly Property NextHandle As Long
            Get
                Return _next
            End Get
        End Property

        Friend Sub G(code As Integer, value As String)
            _sb.Append(code.ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(3)).Append(vbCrLf)
            _sb.Append(If(value, "").Replace(vbCr, "").Replace(vbLf, "\P")).Append(vbCrLf)
        End Sub

        Friend Sub G(code As Integer, value As Double)
            G(code, value.ToString("R", Globalization.CultureInfo.InvariantCulture))
        End Sub

        Friend Sub G(code As Integer, value As Integer)
            G(code, value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        Friend Sub H(code As Integer, handle As Long)
            G(code, handle.ToString("X"))
        End Sub

        ''' <summary>A point: x under code, y under code + 10, z under code + 20.</summary>
        Friend Sub P(code As Integer, p As Teigha.Geometry.Point3d)
            G(code, p.X)
            G(code + 10, p.Y)
            G(code + 20, p.Z)
        End Sub

        Friend Sub V(code As Integer, v As Teigha.Geometry.Vector3d)
            G(code, v.X)
            G(code + 10, v.Y)
            G(code + 20, v.Z)
        End Sub

        Friend Sub Append(other As DxfOut)
            _sb.Append(other._sb)
        End Sub

        Public Overrides Function ToString() As String
            Return _sb.ToString()
        End Function
    End Class

    Friend Module DxfWriter

        Private Function Deg(rad As Double) As Double
            Return rad * 180 / Math.PI
        End Function

        ''' <summary>
        ''' Always writes AC1015 text with round-trip precision and returns it as a string, whereas
        ''' the library's Database.DxfOut writes to a file in the DXF version and decimal precision
        ''' the caller passes.
        ''' </summary>
        Friend Function Write(db As Database) As String
            Dim body As New DxfOut(db._nextHandle)
            WriteTables(db, body)
            WriteBlocks(db, body)
            body.G(0, "SECTION")
            body.G(2, "ENTITIES")
            Dim ms = db.ModelSpaceRecord()
            For Each id In ms._entities
                If Not id.IsErased Then WriteEntity(body, DirectCast(id.Target, Entity))
            Next
            body.G(0, "ENDSEC")
            WriteObjects(db, body)
            body.G(0, "EOF")

            ' The header holds only the version, handle seed, insertion base and current layer,
            ' and the CLASSES section stays empty; the library writes the drawing's full set of
            ' header variables and the class definitions it needs.
            Dim head As New DxfOut(0)
            head.G(0, "SECTION")
            head.G(2, "HEADER")
            head.G(9, "$ACADVER")
            head.G(1, "AC1015")
            head.G(9, "$HANDSEED")
            head.H(5, body.NextHandle)
            head.G(9, "$INSBASE")
            head.P(10, Teigha.Geometry.Point3d.Origin)
            If Not db._clayer.IsNull Then
                head.G(9, "$CLAYER")
                head.G(8, DirectCast(db._clayer.Target, LayerTableRecord).Name)
            End If
            head.G(0, "ENDSEC")
            head.G(0, "SECTION")
            head.G(2, "CLASSES")
            head.G(0, "ENDSEC")
            head.Append(body)
            Return head.ToString()
        End Function

        ' ---------------- common parts ----------------

        Private Sub Start(w As DxfOut, type As String, o As DBObject)
            w.G(0, type)
            w.H(5, o._handle)
            If Not o._extDict.IsNull AndAlso Not o._extDict.IsErased Then
                w.G(102, "{ACAD_XDICTIONARY")
                w.H(360, o._extDict.Handle.Value)
                w.G(102, "}")
            End If
            w.H(330, If(o._ownerId.IsNull, 0, o._ownerId.Handle.Value))
        End Sub

        Private Sub WriteXData(w As DxfOut, o As DBObject)
            If o._xdata Is Nothing Then Return
            For Each tv In o._xdata
                WriteTyped(w, tv)
            Next
        End Sub

        ''' <summary>A typed value of XData or Xrecord data: points in three groups, ids as handles.</summary>
        Friend Sub WriteTyped(w As DxfOut, tv As TypedValue)
            Dim v = tv.Value
            If TypeOf v Is Teigha.Geometry.Point3d Then
                w.P(tv.TypeCode, DirectCast(v, Teigha.Geometry.Point3d))
            ElseIf TypeOf v Is Teigha.Geometry.Point2d Then
                Dim p2 = DirectCast(v, Teigha.Geometry.Point2d)
                w.G(tv.TypeCode, p2.X)
                w.G(tv.TypeCode + 10, p2.Y)
            ElseIf TypeOf v Is ObjectId Then
                w.H(tv.TypeCode, DirectCast(v, ObjectId).Handle.Value)
            ElseIf TypeOf v Is Handle Then
                w.H(tv.TypeCode, DirectCast(v, Handle).Value)
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Single Then
                w.G(tv.TypeCode, CDbl(v))
            ElseIf TypeOf v Is Boolean Then
                w.G(tv.TypeCode, If(CBool(v), 1, 0))
            ElseIf TypeOf v Is Byte() Then
                w.G(tv.TypeCode, BitConverter.ToString(DirectCast(v, Byte())).Replace("-", ""))
            Else
                w.G(tv.TypeCode, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
            End If
        End Sub

        Private Sub EntityCommon(w As DxfOut, e As Entity, type As String)
            Start(w, type, e)
            w.G(100, "AcDbEntity")
            w.G(8, e.LayerNameInternal)
            If Not String.Equals(e.LinetypeInternal, "ByLayer", StringComparison.OrdinalIgnoreCase) Then w.G(6, e.LinetypeInternal)
            Dim c = e.Color
            Select Case c.Method
                Case Teigha.Colors.ColorMethod.ByBlock : w.G(62, 0)
                Case Teigha.Colors.ColorMethod.ByAci : w.G(62, CInt(c.ColorIndex))
                Case Teigha.Colors.ColorMethod.ByColor : w.G(420, c.Rgb)
            End Select
            If e.LineWeight <> LineWeight.ByLayer Then w.G(370, CInt(e.LineWeight))
            If e.LinetypeScale <> 1.0 Then w.G(48, e.LinetypeScale)
            If Not e.Visible Then w.G(60, 1)
            If e.Transparency.IsByAlpha Then w.G(440, &H2000000 Or e.Transparency.Alpha)
        End Sub

        Private Sub WriteNormal(w As DxfOut, n As Teigha.Geometry.Vector3d)
            If n.X <> 0 OrElse n.Y <> 0 OrElse n.Z <> 1 Then w.V(210, n)
        End Sub

        ' ---------------- tables ----------------

        Private Sub WriteTables(db As Database, w As DxfOut)
            w.G(0, "SECTION")
            w.G(2, "TABLES")
            WriteTable(db, w, db._linetypeTableId, "LTYPE", "AcDbLinetypeTableRecord",
                       Sub(r)
                           Dim lt = DirectCast(r, LinetypeTableRecord)
                           w.G(3, lt._comments)
                           w.G(72, 65)
                           Dim parts = PatternParts(lt._pattern)
                           w.G(73, parts.Count)
                           w.G(40, parts.Sum(Function(x) Math.Abs(x)))
                           For Each x In parts
                               w.G(49, x)
                               ' Each dash gets element flag 0, so no element carries text or
                               ' shape data, unlike the library, which writes those elements'
                               ' extra groups.
                               w.G(74, 0)
                           Next
                       End Sub)
            WriteTable(db, w, db._layerTableId, "LAYER", "AcDbLayerTableRecord",
                       Sub(r)
                           Dim l = DirectCast(r, LayerTableRecord)
                           Dim idx = If(l.Color.ColorIndex > 0 AndAlso l.Color.ColorIndex < 256, CInt(l.Color.ColorIndex), 7)
                           w.G(62, If(l.IsOff, -idx, idx))
                           If l.Color.Method = Teigha.Colors.ColorMethod.ByColor Then w.G(420, l.Color.Rgb)
                           w.G(6, If(l.LinetypeObjectId.IsNull, "Continuous", DirectCast(l.LinetypeObjectId.Target, LinetypeTableRecord).Name))
                           w.G(290, If(l.IsPlottable, 1, 0))
                           w.G(370, CInt(l.LineWeight))
                           If l.Transparency.IsByAlpha Then
                               w.G(1001, "AcCmTransparency")
                               w.G(1071, &H2000000 Or l.Transparency.Alpha)
                           End If
                       End Sub)
            WriteTable(db, w, db._textStyleTableId, "STYLE", "AcDbTextStyleTableRecord",
                       Sub(r)
                           ' Every text style gets the same fixed height, width factor, oblique
                           ' angle and font "txt", whatever the record holds; the library writes
                           ' each style's own font file and settings.
                           w.G(40, 0.0)
                           w.G(41, 1.0)
                           w.G(50, 0.0)
                           w.G(71, 0)
                           w.G(42, 2.5)
                           w.G(3, "txt")
                           w.G(4, "")
                       End Sub)
            WriteTable(db, w, db._regAppTableId, "APPID", "AcDbRegAppTableRecord", Sub(r)
                                                                                   End Sub)
            WriteTable(db, w, db._blockTableId, "BLOCK_RECORD", "AcDbBlockTableRecord",
                       Sub(r)
                           Dim b = DirectCast(r, BlockTableRecord)
                           w.H(340, If(b._layoutId.IsNull, 0, b._layoutId.Handle.Value))
                       End Sub)
            w.G(0, "ENDSEC")
        End Sub

        Private Sub WriteTable(db As Database, w As DxfOut, tableId As ObjectId, type As String, subclass As String, fields As Action(Of SymbolTableRecord))
            If tableId.IsNull Then Return
            Dim table = DirectCast(tableId.Target, SymbolTable)
            Dim live = table._records.Where(Function(id) Not id.IsErased).Select(Function(id) DirectCast(id.Target, SymbolTableRecord)).ToList()
            w.G(0, "TABLE")
            w.G(2, type)
            w.H(5, table._handle)
            w.H(330, 0)
            w.G(100, "AcDbSymbolTable")
            w.G(70, live.Count)
            For Each r In live
                Start(w, type, r)
                w.G(100, "AcDbSymbolTableRecord")
                w.G(100, subclass)
                w.G(2, r.Name)
                Dim flags = 0
                Dim layer = TryCast(r, LayerTableRecord)
                If layer IsNot Nothing AndAlso layer.IsFrozen Then flags = flags Or 1
                If type <> "BLOCK_RECORD" Then w.G(70, flags)
                fields(r)
                WriteXData(w, r)
            Next
            w.G(0, "ENDTAB")
        End Sub

        Friend Function PatternParts(pattern As String) As List(Of Double)
            Dim r As New List(Of Double)
            If String.IsNullOrEmpty(pattern) Then Return r
            For Each part In pattern.Split(","c).Skip(1)
                Dim d As Double
                If Double.TryParse(part.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then r.Add(d)
            Next
            Return r
        End Function

        ' ---------------- blocks ----------------

        Private Sub WriteBlocks(db As Database, w As DxfOut)
            w.G(0, "SECTION")
            w.G(2, "BLOCKS")
            Dim bt = DirectCast(db._blockTableId.Target, BlockTable)
            For Each id In bt._records
                If id.IsErased Then Continue For
                Dim b = DirectCast(id.Target, BlockTableRecord)
                Dim isModel = String.Equals(b.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
                w.G(0, "BLOCK")
                w.H(5, w.NewHandle())
                w.H(330, b._handle)
                w.G(100, "AcDbEntity")
                w.G(8, "0")
                w.G(100, "AcDbBlockBegin")
                w.G(2, b.Name)
                Dim hasAttDefs = b._entities.Any(Function(e) Not e.IsErased AndAlso TypeOf e.Target Is AttributeDefinition)
                w.G(70, If(b.IsAnonymous, 1, 0) Or If(hasAttDefs, 2, 0))
                w.P(10, Teigha.Geometry.Point3d.Origin)
                w.G(3, b.Name)
                w.G(1, "")
                If Not isModel Then
                    For Each eid In b._entities
                        If Not eid.IsErased Then WriteEntity(w, DirectCast(eid.Target, Entity))
                    Next
                End If
                w.G(0, "ENDBLK")
                w.H(5, w.NewHandle())
                w.H(330, b._handle)
                w.G(100, "AcDbEntity")
                w.G(8, "0")
                w.G(100, "AcDbBlockEnd")
            Next
            w.G(0, "ENDSEC")
        End Sub

        ' ---------------- entities ----------------

        Friend Sub WriteEntity(w As DxfOut, e As Entity)
            Select Case True
                Case TypeOf e Is Line
                    Dim l = DirectCast(e, Line)
                    EntityCommon(w, e, "LINE")
                    w.G(100, "AcDbLine")
                    w.P(10, l.StartPoint)
                    w.P(11, l.EndPoint)
                Case TypeOf e Is Arc
                    Dim a = DirectCast(e, Arc)
                    EntityCommon(w, e, "ARC")
                    w.G(100, "AcDbCircle")
                    w.P(10, New Ocs(a.Normal).ToPlane(a.Center))
                    w.G(40, a.Radius)
                    WriteNormal(w, a.Normal)
                    w.G(100, "AcDbArc")
                    w.G(50, Deg(a.StartAngle))
                    w.G(51, Deg(a.EndAngle))
                Case TypeOf e Is Circle
                    Dim c = DirectCast(e, Circle)
                    EntityCommon(w, e, "CIRCLE")
                    w.G(100, "AcDbCircle")
                    w.P(10, New Ocs(c.NormalInternal).ToPlane(c.Center))
                    w.G(40, c.Radius)
                    WriteNormal(w, c.NormalInternal)
                Case TypeOf e Is Polyline
                    Dim p = DirectCast(e, Polyline)
                    EntityCommon(w, e, "LWPOLYLINE")
                    w.G(100, "AcDbPolyline")
                    w.G(90, p.NumberOfVertices)
                    w.G(70, If(p.Closed, 1, 0) Or If(p.Plinegen, 128, 0))
                    w.G(38, p.Elevation)
                    For Each v In p._vertices
                        w.G(10, v.Pt.X)
                        w.G(20, v.Pt.Y)
                        If v.StartWidth <> 0 OrElse v.EndWidth <> 0 Then
                            w.G(40, v.StartWidth)
                            w.G(41, v.EndWidth)
                        End If
                        If v.Bulge <> 0 Then w.G(42, v.Bulge)
                    Next
                    WriteNormal(w, p.Normal)
                Case TypeOf e Is Polyline2d
                    Dim p = DirectCast(e, Polyline2d)
                    EntityCommon(w, e, "POLYLINE")
                    w.G(100, "AcDb2dPolyline")
                    w.G(66, 1)
                    w.P(10, New Teigha.Geometry.Point3d(0, 0, p.Elevation))
                    w.G(70, If(p.Closed, 1, 0))
                    WriteNormal(w, p.NormalInternal)
                    WriteXData(w, e)
                    Dim plane As New Ocs(p.NormalInternal)
                    For i = 0 To p.VertexCount - 1
                        w.G(0, "VERTEX")
                        w.H(5, w.NewHandle())
                        w.H(330, e._handle)
                        w.G(100, "AcDbEntity")
                        w.G(8, e.LayerNameInternal)
                        w.G(100, "AcDbVertex")
                        w.G(100, "AcDb2dVertex")
                        w.P(10, plane.ToPlane(p.VertexPosition(i)))
                        If p.VertexBulge(i) <> 0 Then w.G(42, p.VertexBulge(i))
                        w.G(70, 0)
                    Next
                    SeqEnd(w, e)
                    Return
                Case TypeOf e Is DBPoint
                    EntityCommon(w, e, "POINT")
                    w.G(100, "AcDbPoint")
                    w.P(10, DirectCast(e, DBPoint).Position)
                Case TypeOf e Is AttributeDefinition
                    Dim a = DirectCast(e, AttributeDefinition)
                    EntityCommon(w, e, "ATTDEF")
                    TextBody(w, a)
                    w.G(100, "AcDbAttributeDefinition")
                    w.G(3, a.Prompt)
                    w.G(2, a.Tag)
                    w.G(70, If(a.Invisible, 1, 0) Or If(a.Constant, 2, 0))
                    w.G(74, CInt(a.VerticalMode))
                Case TypeOf e Is AttributeReference
                    Dim a = DirectCast(e, AttributeReference)
                    EntityCommon(w, e, "ATTRIB")
                    TextBody(w, a)
                    w.G(100, "AcDbAttribute")
                    w.G(2, a.Tag)
                    w.G(70, If(a.Invisible, 1, 0))
                    w.G(74, CInt(a.VerticalMode))
                Case TypeOf e Is DBText
                    Dim t = DirectCast(e, DBText)
                    EntityCommon(w, e, "TEXT")
                    TextBody(w, t)
                    w.G(100, "AcDbText")
                    w.G(73, CInt(t.VerticalMode))
                Case TypeOf e Is MText
                    Dim m = DirectCast(e, MText)
                    EntityCommon(w, e, "MTEXT")
                    w.G(100, "AcDbMText")
                    w.P(10, m.Location)
                    w.G(40, m._textHeight)
                    w.G(41, m._width)
                    w.G(71, m._attachment)
                    w.G(72, 1)
                    Dim s = m.Contents
                    Do While s.Length > 250
                        w.G(3, s.Substring(0, 250))
                        s = s.Substring(250)
                    Loop
                    w.G(1, s)
                    WriteNormal(w, m._normal)
                    w.G(50, Deg(m._rotation))
                Case TypeOf e Is BlockReference
                    WriteInsert(w, DirectCast(e, BlockReference))
                    Return
                Case TypeOf e Is Hatch
                    WriteHatch(w, DirectCast(e, Hatch))
                Case TypeOf e Is Region
                    Dim r = DirectCast(e, Region)
                    EntityCommon(w, e, "REGION")
                    w.G(100, "AcDbModelerGeometry")
                    w.G(70, 1)
                    ' the stand-in's own modeler data: the polygon as well-known text with heights
                    Dim wkt = New NetTopologySuite.IO.WKTWriter(3).Write(WithElevation(r._shape, r._elevation))
                    Do While wkt.Length > 250
                        w.G(1, wkt.Substring(0, 250))
                        wkt = wkt.Substring(250)
                    Loop
                    w.G(1, wkt)
                Case TypeOf e Is Viewport
                    Dim v = DirectCast(e, Viewport)
                    EntityCommon(w, e, "VIEWPORT")
                    w.G(100, "AcDbViewport")
                    w.P(10, v.CenterPoint)
                    w.G(40, v.Width)
                    w.G(41, v.Height)
                    w.G(68, If(v.On, 1, 0))
                    w.G(12, v.ViewCenter.X)
                    w.G(22, v.ViewCenter.Y)
                    w.G(45, v.ViewHeight)
                    For Each l In v.FrozenLayers
                        If Not l.IsErased Then w.H(341, l.Handle.Value)
                    Next
                    w.G(90, 0)
                Case TypeOf e Is PolyFaceMesh
                    WriteMesh(w, DirectCast(e, PolyFaceMesh))
                    Return
                Case Else
                    ' raster images and the mesh's own parts are not written as entities of their own
                    Return
            End Select
            WriteXData(w, e)
        End Sub

        Private Function WithElevation(g As NetTopologySuite.Geometries.Geometry, z As Double) As NetTopologySuite.Geometries.Geometry
            ' the shape's coordinates are XY only: copied as XYZ
            Return New NetTopologySuite.Geometries.Utilities.GeometryEditor(g.Factory).Edit(g, New NetTopologySuite.Geometries.Utilities.GeometryEditor.CoordinateSequenceOperation(
                Function(s, x) g.Factory.CoordinateSequenceFactory.Create(s.ToCoordinateArray().Select(Function(c) New NetTopologySuite.Geometries.CoordinateZ(c.X, c.Y, z)).ToArray())))
        End Function

        Private Sub TextBody(w As DxfOut, t As DBText)
            Dim plane As New Ocs(t.NormalSet)
            w.G(100, "AcDbText")
            w.P(10, plane.ToPlane(t.Position))
            w.G(40, t.Height)
            w.G(1, t.TextString)
            w.G(50, Deg(t.Rotation))
            If Not t.TextStyleIdInternal.IsNull Then w.G(7, DirectCast(t.TextStyleIdInternal.Target, TextStyleTableRecord).Name)
            w.G(72, CInt(t.HorizontalMode))
            If Not t.IsDefaultAlignment Then w.P(11, plane.ToPlane(t.AlignmentPoint))
            WriteNormal(w, t.NormalSet)
        End Sub

        Private Sub SeqEnd(w As DxfOut, owner As Entity)
            w.G(0, "SEQEND")
            w.H(5, w.NewHandle())
            w.H(330, owner._handle)
            w.G(100, "AcDbEntity")
            w.G(8, owner.LayerNameInternal)
        End Sub

        Private Sub WriteInsert(w As DxfOut, b As BlockReference)
            Dim atts = b._attributes.Where(Function(id) Not id.IsErased).ToList()
            EntityCommon(w, b, "INSERT")
            w.G(100, "AcDbBlockReference")
            If atts.Count > 0 Then w.G(66, 1)
            w.G(2, If(b.BlockTableRecord.IsNull, "", DirectCast(b.BlockTableRecord.Target, BlockTableRecord).Name))
            w.P(10, New Ocs(b.NormalInternal).ToPlane(b.Position))
            w.G(41, b.ScaleFactors.X)
            w.G(42, b.ScaleFactors.Y)
            w.G(43, b.ScaleFactors.Z)
            w.G(50, Deg(b.Rotation))
            WriteNormal(w, b.NormalInternal)
            WriteXData(w, b)
            If atts.Count = 0 Then Return
            For Each a In atts
                WriteEntity(w, DirectCast(a.Target, Entity))
            Next
            SeqEnd(w, b)
        End Sub

        Private Sub WriteMesh(w As DxfOut, m As PolyFaceMesh)
            EntityCommon(w, m, "POLYLINE")
            w.G(100, "AcDbPolyFaceMesh")
            w.G(66, 1)
            w.P(10, Teigha.Geometry.Point3d.Origin)
            w.G(70, 64)
            w.G(71, m._vertices.Count)
            w.G(72, m._faces.Count)
            WriteXData(w, m)
            For Each id In m._vertices
                Dim v = DirectCast(id.Target, PolyFaceMeshVertex)
                Start(w, "VERTEX", v)
                w.G(100, "AcDbEntity")
                w.G(8, m.LayerNameInternal)
                w.G(100, "AcDbVertex")
                w.G(100, "AcDbPolyFaceMeshVertex")
                w.P(10, v.Position)
                w.G(70, 192)
            Next
            For Each id In m._faces
                Dim f = DirectCast(id.Target, FaceRecord)
                Start(w, "VERTEX", f)
                w.G(100, "AcDbEntity")
                w.G(8, m.LayerNameInternal)
                w.G(100, "AcDbFaceRecord")
                w.P(10, Teigha.Geometry.Point3d.Origin)
                w.G(70, 128)
                For k = 0 To 3
                    If f.GetVertexAt(k) <> 0 Then w.G(71 + k, CInt(f.GetVertexAt(k)))
                Next
            Next
            SeqEnd(w, m)
        End Sub

        ''' <summary>A hatch with each loop as edges (lines and counter-clockwise arcs).</summary>
        Private Sub WriteHatch(w As DxfOut, h As Hatch)
            EntityCommon(w, h, "HATCH")
            w.G(100, "AcDbHatch")
            Dim loops = h.Loops.Select(Function(l)
                                           Dim closed As Boolean
                                           Return LoopSegments(l, closed)
                                       End Function).Where(Function(l) l.Count > 0).ToList()
            Dim elev = If(loops.Count > 0, loops(0)(0).P0.Z, 0.0)
            w.P(10, New Teigha.Geometry.Point3d(0, 0, elev))
            w.V(210, Teigha.Geometry.Vector3d.ZAxis)
            w.G(2, h.PatternName)
            w.G(70, If(String.Equals(h.PatternName, "SOLID", StringComparison.OrdinalIgnoreCase), 1, 0))
            w.G(71, If(h.Associative, 1, 0))
            w.G(91, loops.Count)
            For Each l In loops
                w.G(92, 1)
                w.G(93, l.Count)
                For Each s In l
                    If Not s.IsArc Then
                        w.G(72, 1)
                        w.G(10, s.P0.X)
                        w.G(20, s.P0.Y)
                        w.G(11, s.P1.X)
                        w.G(21, s.P1.Y)
                    Else
                        Dim cx, cy, a0, sw As Double
                        s.CircleXY(cx, cy, a0, sw)
                        Dim startA = If(sw >= 0, a0, a0 + sw)
                        w.G(72, 2)
                        w.G(10, cx)
                        w.G(20, cy)
                        w.G(40, s.R)
                        w.G(50, Deg(startA))
                        w.G(51, Deg(startA + Math.Abs(sw)))
                        w.G(73, 1)
                    End If
                Next
                w.G(97, 0)
            Next
            w.G(75, CInt(h.HatchStyle))
            w.G(76, 1)
            w.G(52, Deg(h.PatternAngle))
            w.G(41, h.PatternScale)
            w.G(77, 0)
            w.G(78, 0)
            w.G(98, 0)
        End Sub

        ' ---------------- objects ----------------

        Private Sub WriteObjects(db As Database, w As DxfOut)
            w.G(0, "SECTION")
            w.G(2, "OBJECTS")
            Dim objs = db.AllObjects().Where(Function(o) Not o._erased AndAlso (TypeOf o Is DBDictionary OrElse TypeOf o Is Xrecord OrElse TypeOf o Is Layout OrElse TypeOf o Is DrawOrderTable)).ToList()
            If Not db._namedObjectsDictionaryId.IsNull Then
                Dim nod = db._namedObjectsDictionaryId.Target
                objs.Remove(nod)
                objs.Insert(0, nod)
            End If
            For Each o In objs
                Select Case True
                    Case TypeOf o Is DBDictionary
                        Dim d = DirectCast(o, DBDictionary)
                        Start(w, "DICTIONARY", d)
                        w.G(100, "AcDbDictionary")
                        w.G(281, 1)
                        For Each kv In d._entries
                            If kv.Value.IsErased Then Continue For
                            w.G(3, kv.Key)
                            w.H(350, kv.Value.Handle.Value)
                        Next
                    Case TypeOf o Is Xrecord
                        Start(w, "XRECORD", o)
                        w.G(100, "AcDbXrecord")
                        w.G(280, 1)
                        Dim data = DirectCast(o, Xrecord).Data
                        If data IsNot Nothing Then
                            For Each tv In data.AsArray()
                                WriteTyped(w, tv)
                            Next
                        End If
                    Case TypeOf o Is Layout
                        Dim l = DirectCast(o, Layout)
                        ' Only the plot configuration name, layout name and block record are
                        ' written here; the library also writes the layout's plot settings,
                        ' limits, extents and UCS data.
                        Start(w, "LAYOUT", l)
                        w.G(100, "AcDbPlotSettings")
                        w.G(1, "")
                        w.G(2, l.PlotConfigurationName)
                        w.G(100, "AcDbLayout")
                        w.G(1, l.LayoutName)
                        w.G(70, 1)
                        w.H(330, If(l.BlockTableRecordId.IsNull, 0, l.BlockTableRecordId.Handle.Value))
                    Case TypeOf o Is DrawOrderTable
                        Dim t = DirectCast(o, DrawOrderTable)
                        Start(w, "SORTENTSTABLE", t)
                        w.G(100, "AcDbSortentsTable")
                        w.H(330, t.BlockIdInternal.Handle.Value)
                        Dim n = 1L
                        For Each id In t._order
                            If id.IsErased Then Continue For
                            w.H(331, id.Handle.Value)
                            w.H(5, n)
                            n += 1
                        Next
                End Select
                WriteXData(w, o)
            Next
            w.G(0, "ENDSEC")
        End Sub
    End Module

End Namespace

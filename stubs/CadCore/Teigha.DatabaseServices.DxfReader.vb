' Stand-in for the CAD host's drawing file reader: ASCII DXF (from the stand-in's writer or another one,
' R12 to current) into a database, with the file's handles. Read: the LTYPE, LAYER, STYLE, APPID and
' BLOCK_RECORD tables; blocks (their base point is moved to the origin) with LINE, ARC, CIRCLE, POINT,
' LWPOLYLINE, POLYLINE (2D and polyface), TEXT, MTEXT, ATTDEF, INSERT/ATTRIB, HATCH, REGION (the stand-in's
' own data), VIEWPORT; dictionaries, Xrecords, layouts and draw order; extension dictionaries and XData.
' Other entity kinds are left out and named in Database.SkippedOnRead.
Namespace Teigha.DatabaseServices

    ''' <summary>One record of a DXF file: its type (the value of group 0) and its groups in order.</summary>
    Friend NotInheritable Class DxfRec
        Friend Type As String = ""
        Friend ReadOnly Codes As New List(Of Integer)
        Friend ReadOnly Values As New List(Of String)

        Friend ReadOnly Property Count As Integer
            Get
                Return Codes.Count
            End Get
        End Property

        ''' <summary>The index where the XData begins (Count when there is none).</summary>
        Friend Function DataEnd() As Integer
            Dim i = Codes.IndexOf(1001)
            Return If(i < 0, Codes.Count, i)
        End Function

        ''' <summary>The first value of the code before the XData and outside "{…}" groups; Nothing when absent.</summary>
        Friend Function Str(code As Integer, Optional after As Integer = 0) As String
            Dim depth = 0
            For i = after To DataEnd() - 1
                If Codes(i) = 102 Then
                    depth += If(Values(i).StartsWith("{"), 1, -1)
                    Continue For
                End If
                If depth = 0 AndAlso Codes(i) = code Then Return Values(i)
            Next
            Return Nothing
        End Function

        Friend Function Dbl(code As Integer, dflt As Double, Optional after As Integer = 0) As Double
            Dim s = Str(code, after)
            If s Is Nothing Then Return dflt
            Return ParseDouble(s)
        End Function

        Friend Function Int(code As Integer, dflt As Integer, Optional after As Integer = 0) As Integer
            Dim s = Str(code, after)
            If s Is Nothing Then Return dflt
            Return CInt(Math.Round(ParseDouble(s)))
        End Function

        Friend Function Hnd(code As Integer, Optional after As Integer = 0) As Long
            Return ParseHandle(Str(code, after))
        End Function

        Friend Function Pt(code As Integer, Optional after As Integer = 0) As Teigha.Geometry.Point3d
            Return New Teigha.Geometry.Point3d(Dbl(code, 0, after), Dbl(code + 10, 0, after), Dbl(code + 20, 0, after))
        End Function

        Friend Function Normal() As Teigha.Geometry.Vector3d
            Return New Teigha.Geometry.Vector3d(Dbl(210, 0), Dbl(220, 0), Dbl(230, 1)).Normalized()
        End Function

        ''' <summary>The index of the subclass marker (group 100 with that value); -1 when absent.</summary>
        Friend Function Marker(name As String) As Integer
            For i = 0 To Codes.Count - 1
                If Codes(i) = 100 AndAlso String.Equals(Values(i).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Friend Shared Function ParseDouble(s As String) As Double
            Return Double.Parse(s.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ParseHandle(s As String) As Long
            If String.IsNullOrWhiteSpace(s) Then Return 0
            Dim v As Long
            If Long.TryParse(s.Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, v) Then Return v
            Return 0
        End Function
    End Class

    Friend NotInheritable Class DxfReader
        Private ReadOnly _db As Database
        Private ReadOnly _recs As New List(Of DxfRec)
        Private ReadOnly _byHandle As New Dictionary(Of Long, DBObject)
        Private ReadOnly _fixups As New List(Of Action)
        Private ReadOnly _skipped As New SortedDictionary(Of String, Integer)
        Private ReadOnly _blocksByName As New Dictionary(Of String, BlockTableRecord)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _xdataApps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private _clayerName As String
        Private _blockTable As BlockTable
        Private _layerTable As LayerTable
        Private _styleTable As TextStyleTable
        Private _linetypeTable As LinetypeTable
        Private _appTable As RegAppTable

        Private Sub New(db As Database)
            _db = db
        End Sub

        Friend Shared Sub Read(db As Database, text As String)
            Dim r As New DxfReader(db)
            DBObject.RunInternal(Sub() r.Run(text))
            db.SkippedOnRead = String.Join(", ", r._skipped.Select(Function(kv) kv.Value & " " & kv.Key))
            For Each o In db.AllObjects()
                o._state.Close()
            Next
        End Sub

        ' ---------------- records ----------------

        Private Sub Parse(text As String)
            ' Binary DXF is refused here with InvalidInput, unlike the host's DXF reading, which
            ' also accepts binary DXF files.
            If text.StartsWith("AutoCAD Binary DXF") Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "binary DXF")
            Dim lines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            Dim cur As DxfRec = Nothing
            Dim i = 0
            Do While i + 1 < lines.Length
                Dim codeText = lines(i).Trim()
                If codeText.Length = 0 Then
                    i += 1
                    Continue Do
                End If
                Dim code = Integer.Parse(codeText, Globalization.CultureInfo.InvariantCulture)
                Dim value = lines(i + 1)
                i += 2
                If code = 999 Then Continue Do
                If code = 0 Then
                    cur = New DxfRec With {.Type = value.Trim().ToUpperInvariant()}
                    _recs.Add(cur)
                ElseIf cur IsNot Nothing Then
                    cur.Codes.Add(code)
                    cur.Values.Add(value)
                End If
            Loop
        End Sub

        Private Sub Run(text As String)
            Parse(text)
            ' handles: new objects get handles above the file's highest one
            Dim maxHandle = 0L
            For Each r In _recs
                For k = 0 To r.Count - 1
                    If r.Codes(k) = 5 OrElse r.Codes(k) = 105 Then maxHandle = Math.Max(maxHandle, DxfRec.ParseHandle(r.Values(k)))
                Next
            Next
            _db._nextHandle = maxHandle + 1
            Dim i = 0
            Do While i < _recs.Count
                Dim r = _recs(i)
                i += 1
                If r.Type <> "SECTION" Then Continue Do
                Dim name = If(r.Str(2), "").Trim().ToUpperInvariant()
                Dim stop_ = _recs.FindIndex(i, Function(x) x.Type = "ENDSEC")
                If stop_ < 0 Then stop_ = _recs.Count
                Dim part = _recs.GetRange(i, stop_ - i)
                Select Case name
                    Case "HEADER" : ReadHeader(r, part)
                    Case "TABLES" : ReadTables(part)
                    Case "BLOCKS" : ReadBlocks(part)
                    Case "ENTITIES" : ReadEntitySection(part)
                    Case "OBJECTS" : ReadObjects(part)
                End Select
                i = stop_ + 1
            Loop
            Complete()
            For Each f In _fixups
                f()
            Next
            For Each o In _db.AllObjects()
                If o._xdata IsNot Nothing Then
                    For Each tv In o._xdata
                        If tv.TypeCode = 1001 Then _xdataApps.Add(CStr(tv.Value))
                    Next
                End If
            Next
            For Each app In _xdataApps
                If Not _appTable.Has(app) Then AddRecord(_appTable, New RegAppTableRecord() With {.Name = app}, 0)
            Next
            If _clayerName IsNot Nothing AndAlso _layerTable.Has(_clayerName) Then
                _db._clayer = _layerTable(_clayerName)
            Else
                _db._clayer = _layerTable("0")
            End If
        End Sub

        ''' <summary>The header: the variables come as records of one SECTION whose groups are "9 $NAME" then values.</summary>
        Private Sub ReadHeader(sectionRec As DxfRec, part As List(Of DxfRec))
            ' all header variables are groups of the SECTION record itself (no group 0 inside)
            For k = 0 To sectionRec.Count - 1
                ' Only $CLAYER is taken from the header in this stub and every other header
                ' variable is ignored, whereas the host loads the header variables into the
                ' database.
                If sectionRec.Codes(k) = 9 AndAlso sectionRec.Values(k).Trim().ToUpperInvariant() = "$CLAYER" AndAlso k + 1 < sectionRec.Count Then
                    _clayerName = sectionRec.Values(k + 1).Trim()
                End If
            Next
        End Sub

        Private Function Known(handle As Long) As DBObject
            Dim o As DBObject = Nothing
            If handle > 0 Then _byHandle.TryGetValue(handle, o)
            Return o
        End Function

        Private Function IdOf(handle As Long) As ObjectId
            Dim o = Known(handle)
            If o Is Nothing Then Return ObjectId.Null
            Return o.ObjectId
        End Function

        Private Sub Add(o As DBObject, handle As Long)
            _db.AddObjectAt(o, handle)
            If handle > 0 AndAlso o._handle = handle Then _byHandle(handle) = o
        End Sub

        Private Function AddRecord(table As SymbolTable, rec As SymbolTableRecord, handle As Long) As SymbolTableRecord
            Add(rec, handle)
            rec._ownerId = table.ObjectId
            table._records.Add(rec.ObjectId)
            Return rec
        End Function

        ' ---------------- tables ----------------

        Private Sub ReadTables(part As List(Of DxfRec))
            Dim table As SymbolTable = Nothing
            Dim kind = ""
            For Each r In part
                Select Case r.Type
                    Case "TABLE"
                        kind = If(r.Str(2), "").Trim().ToUpperInvariant()
                        table = MakeTable(kind, r.Hnd(5))
                    Case "ENDTAB"
                        table = Nothing
                    Case Else
                        If table Is Nothing Then Continue For
                        ReadTableRecord(table, kind, r)
                End Select
            Next
        End Sub

        Private Function MakeTable(kind As String, handle As Long) As SymbolTable
            Select Case kind
                Case "BLOCK_RECORD"
                    If _blockTable Is Nothing Then _blockTable = New BlockTable() : Add(_blockTable, handle)
                    Return _blockTable
                Case "LAYER"
                    If _layerTable Is Nothing Then _layerTable = New LayerTable() : Add(_layerTable, handle)
                    Return _layerTable
                Case "STYLE"
                    If _styleTable Is Nothing Then _styleTable = New TextStyleTable() : Add(_styleTable, handle)
                    Return _styleTable
                Case "LTYPE"
                    If _linetypeTable Is Nothing Then _linetypeTable = New LinetypeTable() : Add(_linetypeTable, handle)
                    Return _linetypeTable
                Case "APPID"
                    If _appTable Is Nothing Then _appTable = New RegAppTable() : Add(_appTable, handle)
                    Return _appTable
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Sub ReadTableRecord(table As SymbolTable, kind As String, r As DxfRec)
            Dim name = r.Str(2)
            If String.IsNullOrEmpty(name) Then Return
            If table.Has(name) Then Return
            Dim handle = r.Hnd(5)
            Select Case kind
                Case "LAYER"
                    Dim l As New LayerTableRecord()
                    AddRecord(table, l, handle)
                    l.Name = name
                    Dim flags = r.Int(70, 0)
                    l.IsFrozen = (flags And 1) <> 0
                    Dim c = r.Int(62, 7)
                    l.IsOff = c < 0
                    If r.Str(420) IsNot Nothing Then
                        l.Color = RgbColor(r.Int(420, 0))
                    Else
                        l.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, CShort(Math.Min(255, Math.Max(1, Math.Abs(c)))))
                    End If
                    l.IsPlottable = r.Int(290, 1) <> 0
                    l.LineWeight = CType(r.Int(370, -3), LineWeight)
                    Dim lt = r.Str(6)
                    If lt IsNot Nothing Then _fixups.Add(Sub() If _linetypeTable.Has(lt) AndAlso Not String.Equals(lt, "Continuous", StringComparison.OrdinalIgnoreCase) Then l.LinetypeObjectId = _linetypeTable(lt))
                    Dim xd = ReadXData(r)
                    Dim tr = xd.FindIndex(Function(tv) tv.TypeCode = 1001 AndAlso String.Equals(CStr(tv.Value), "AcCmTransparency", StringComparison.OrdinalIgnoreCase))
                    If tr >= 0 AndAlso tr + 1 < xd.Count Then l.Transparency = New Teigha.Colors.Transparency(CByte(CInt(xd(tr + 1).Value) And &HFF))
                Case "LTYPE"
                    Dim lt As New LinetypeTableRecord()
                    AddRecord(table, lt, handle)
                    lt.Name = name
                    lt._comments = If(r.Str(3), "")
                    Dim dashes As New List(Of String)
                    For k = 0 To r.Count - 1
                        If r.Codes(k) = 49 Then dashes.Add(DxfRec.ParseDouble(r.Values(k)).ToString("R", Globalization.CultureInfo.InvariantCulture))
                    Next
                    If dashes.Count > 0 Then lt._pattern = "A," & String.Join(",", dashes)
                Case "STYLE"
                    ' A style record flagged as a shape file entry is dropped in this stub, while
                    ' the host keeps such records in the text style table.
                    If (r.Int(70, 0) And 1) <> 0 Then Return
                    AddRecord(table, New TextStyleTableRecord() With {.Name = name}, handle)
                Case "APPID"
                    AddRecord(table, New RegAppTableRecord() With {.Name = name}, handle)
                Case "BLOCK_RECORD"
                    Dim b = NewBlock(name, handle)
                    Dim layoutHandle = r.Hnd(340)
                    If layoutHandle > 0 Then _fixups.Insert(0, Sub()
                                                                   Dim lo = TryCast(Known(layoutHandle), Layout)
                                                                   If lo IsNot Nothing Then b._layoutId = lo.ObjectId
                                                               End Sub)
                    Return
                Case Else
                    Return
            End Select
            Dim rec = table.FindRecord(name)
            If rec IsNot Nothing AndAlso kind <> "LAYER" Then rec._xdata = NonEmpty(ReadXData(r))
        End Sub

        Private Shared Function NonEmpty(l As List(Of TypedValue)) As List(Of TypedValue)
            Return If(l.Count = 0, Nothing, l)
        End Function

        Private Shared Function CanonicalBlockName(name As String) As String
            If String.Equals(name, "$MODEL_SPACE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) Then Return BlockTableRecord.ModelSpace
            If String.Equals(name, "$PAPER_SPACE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(name, BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase) Then Return BlockTableRecord.PaperSpace
            Return name
        End Function

        Private Function NewBlock(name As String, handle As Long) As BlockTableRecord
            name = CanonicalBlockName(name)
            Dim b As BlockTableRecord = Nothing
            If _blocksByName.TryGetValue(name, b) Then Return b
            If _blockTable Is Nothing Then MakeTable("BLOCK_RECORD", 0)
            b = New BlockTableRecord()
            AddRecord(_blockTable, b, handle)
            b.Name = name
            _blocksByName(name) = b
            Return b
        End Function

        ' ---------------- blocks and entities ----------------

        Private Sub ReadBlocks(part As List(Of DxfRec))
            Dim i = 0
            Do While i < part.Count
                Dim r = part(i)
                i += 1
                If r.Type <> "BLOCK" Then Continue Do
                Dim name = If(r.Str(2), r.Str(3))
                Dim b = NewBlock(name, 0)
                Dim basePoint = r.Pt(10)
                Dim move As Teigha.Geometry.Matrix3d? = Nothing
                ' The stub shifts the block's contents so that the base point lands at the origin.
                ' The host keeps the contents as drawn and stores the base point as the block
                ' table record's Origin.
                If basePoint <> Teigha.Geometry.Point3d.Origin Then move = Teigha.Geometry.Matrix3d.Displacement(Teigha.Geometry.Point3d.Origin - basePoint)
                Dim stop_ = part.FindIndex(i, Function(x) x.Type = "ENDBLK")
                If stop_ < 0 Then stop_ = part.Count
                Dim ents = part.GetRange(i, stop_ - i)
                Dim k = 0
                Do While k < ents.Count
                    ReadEntity(ents, k, b, move)
                Loop
                i = stop_ + 1
            Loop
        End Sub

        Private Sub ReadEntitySection(part As List(Of DxfRec))
            Dim k = 0
            Dim ms = NewBlock(BlockTableRecord.ModelSpace, 0)
            Dim ps = NewBlock(BlockTableRecord.PaperSpace, 0)
            Do While k < part.Count
                ReadEntity(part, k, If(part(k).Int(67, 0) = 1, ps, ms), Nothing)
            Loop
        End Sub

        ''' <summary>Reads the entity at index k (with its sub-records) into the block; k moves past it.</summary>
        Private Sub ReadEntity(recs As List(Of DxfRec), ByRef k As Integer, space As BlockTableRecord, move As Teigha.Geometry.Matrix3d?)
            Dim r = recs(k)
            k += 1
            Dim ent As Entity = Nothing
            Select Case r.Type
                Case "LINE"
                    ent = New Line(r.Pt(10), r.Pt(11))
                Case "POINT"
                    ent = New DBPoint(r.Pt(10))
                Case "CIRCLE"
                    Dim n = r.Normal()
                    ent = New Circle(New Ocs(n).ToWorld(r.Dbl(10, 0), r.Dbl(20, 0), r.Dbl(30, 0)), n, r.Dbl(40, 0))
                Case "ARC"
                    Dim n = r.Normal()
                    ent = New Arc(New Ocs(n).ToWorld(r.Dbl(10, 0), r.Dbl(20, 0), r.Dbl(30, 0)), n, r.Dbl(40, 0), Rad(r.Dbl(50, 0)), Rad(r.Dbl(51, 360)))
                Case "LWPOLYLINE"
                    ent = ReadLwPolyline(r)
                Case "POLYLINE"
                    ent = ReadPolyline(recs, k, r)
                    If ent Is Nothing Then Return
                Case "TEXT"
                    Dim t As New DBText()
                    ReadText(t, r, 73)
                    ent = t
                Case "ATTDEF"
                    Dim a As New AttributeDefinition()
                    ReadText(a, r, 74)
                    a.Tag = If(r.Str(2), "")
                    a.Prompt = If(r.Str(3), "")
                    Dim flags = r.Int(70, 0)
                    a.Invisible = (flags And 1) <> 0
                    a.Constant = (flags And 2) <> 0
                    ent = a
                Case "MTEXT"
                    ent = ReadMText(r)
                Case "INSERT"
                    ReadInsert(recs, k, r, space, move)
                    Return
                Case "HATCH"
                    ent = ReadHatch(r)
                Case "REGION"
                    ent = ReadRegion(r)
                Case "VIEWPORT"
                    Dim v As New Viewport()
                    v.CenterPoint = r.Pt(10)
                    v.Width = r.Dbl(40, 0)
                    v.Height = r.Dbl(41, 0)
                    v.ViewCenter = New Teigha.Geometry.Point2d(r.Dbl(12, 0), r.Dbl(22, 0))
                    v.ViewHeight = r.Dbl(45, 1)
                    v.On = r.Int(68, 1) > 0
                    Dim frozen As New List(Of Long)
                    For j = 0 To r.DataEnd() - 1
                        If r.Codes(j) = 341 Then frozen.Add(DxfRec.ParseHandle(r.Values(j)))
                    Next
                    _fixups.Add(Sub()
                                    For Each fh In frozen
                                        Dim l = Known(fh)
                                        If l IsNot Nothing AndAlso Not v.FrozenLayers.Contains(l.ObjectId) Then v.FrozenLayers.Add(l.ObjectId)
                                    Next
                                End Sub)
                    ent = v
            End Select
            If ent Is Nothing Then
                ' Entity kinds with no case above are counted and dropped in this stub. The host
                ' reads the other standard kinds too, such as splines, ellipses, solids and
                ' dimensions.
                If r.Type <> "SEQEND" AndAlso r.Type <> "VERTEX" AndAlso r.Type <> "ATTRIB" Then Skip(r.Type)
                Return
            End If
            Place(ent, r, space, move)
        End Sub

        Private Sub Skip(type As String)
            Dim n = 0
            _skipped.TryGetValue(type, n)
            _skipped(type) = n + 1
        End Sub

        ''' <summary>Adds the entity to the block with the record's handle and common properties.</summary>
        Private Sub Place(ent As Entity, r As DxfRec, space As BlockTableRecord, move As Teigha.Geometry.Matrix3d?)
            Common(ent, r)
            If move.HasValue Then ent.TransformBy(move.Value)
            Add(ent, r.Hnd(5))
            ent._ownerId = space.ObjectId
            space._entities.Add(ent.ObjectId)
            AfterAdd(ent, r)
        End Sub

        Private Sub Common(ent As Entity, r As DxfRec)
            ent.LayerNameInternal = If(r.Str(8), "0")
            Dim lt = r.Str(6)
            If lt IsNot Nothing Then ent.LinetypeInternal = lt
            If r.Str(420) IsNot Nothing Then
                ent.Color = RgbColor(r.Int(420, 0))
            ElseIf r.Str(62) IsNot Nothing Then
                ent.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, CShort(Math.Min(256, Math.Abs(r.Int(62, 256)))))
            End If
            If r.Str(370) IsNot Nothing Then ent.LineWeight = CType(r.Int(370, -1), LineWeight)
            ent.LinetypeScale = r.Dbl(48, 1.0)
            ent.Visible = r.Int(60, 0) = 0
            Dim tr = r.Str(440)
            If tr IsNot Nothing Then
                Dim v = CLng(DxfRec.ParseDouble(tr))
                If (v >> 24) = 2 Then ent.Transparency = New Teigha.Colors.Transparency(CByte(v And &HFF))
            End If
        End Sub

        ''' <summary>The parts that need the object in the database: extension dictionary and XData.</summary>
        Private Sub AfterAdd(o As DBObject, r As DxfRec)
            o._xdata = NonEmpty(ReadXData(r))
            Dim inDict = False
            For j = 0 To r.DataEnd() - 1
                If r.Codes(j) = 102 Then inDict = r.Values(j).Trim().ToUpperInvariant() = "{ACAD_XDICTIONARY"
                If inDict AndAlso r.Codes(j) = 360 Then
                    Dim h = DxfRec.ParseHandle(r.Values(j))
                    _fixups.Add(Sub()
                                    Dim d = TryCast(Known(h), DBDictionary)
                                    If d IsNot Nothing Then o._extDict = d.ObjectId
                                End Sub)
                End If
            Next
        End Sub

        Private Shared Function RgbColor(v As Integer) As Teigha.Colors.Color
            Return Teigha.Colors.Color.FromRgb(CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF))
        End Function

        Private Shared Function Rad(deg As Double) As Double
            Return deg * Math.PI / 180
        End Function

        ''' <summary>The XData of a record as typed values (points for 1010 .. 1013, hex strings for handles).</summary>
        Friend Shared Function ReadXData(r As DxfRec) As List(Of TypedValue)
            Dim l As New List(Of TypedValue)
            Dim i = r.DataEnd()
            Do While i < r.Count
                Dim c = r.Codes(i), v = r.Values(i)
                Select Case c
                    Case 1001, 1000, 1002, 1003
                        l.Add(New TypedValue(c, v))
                    Case 1005
                        l.Add(New TypedValue(c, v.Trim().ToUpperInvariant()))
                    Case 1004
                        l.Add(New TypedValue(c, HexBytes(v.Trim())))
                    Case 1010 To 1013
                        Dim y = 0.0, z = 0.0
                        If i + 1 < r.Count AndAlso r.Codes(i + 1) = c + 10 Then y = DxfRec.ParseDouble(r.Values(i + 1)) : i += 1
                        If i + 1 < r.Count AndAlso r.Codes(i + 1) = c + 20 Then z = DxfRec.ParseDouble(r.Values(i + 1)) : i += 1
                        l.Add(New TypedValue(c, New Teigha.Geometry.Point3d(DxfRec.ParseDouble(v), y, z)))
                    Case 1040, 1041, 1042
                        l.Add(New TypedValue(c, DxfRec.ParseDouble(v)))
                    Case 1070
                        l.Add(New TypedValue(c, CShort(DxfRec.ParseDouble(v))))
                    Case 1071
                        l.Add(New TypedValue(c, CInt(DxfRec.ParseDouble(v))))
                End Select
                i += 1
            Loop
            Return l
        End Function

        Private Shared Function HexBytes(s As String) As Byte()
            Dim b((s.Length \ 2) - 1) As Byte
            For j = 0 To b.Length - 1
                b(j) = Convert.ToByte(s.Substring(2 * j, 2), 16)
            Next
            Return b
        End Function

        Private Function ReadLwPolyline(r As DxfRec) As Polyline
            Dim p As New Polyline()
            Dim pts As New List(Of Teigha.Geometry.Point2d), bulges As New List(Of Double), sw As New List(Of Double), ew As New List(Of Double)
            Dim constW = r.Dbl(43, 0)
            Dim e = r.DataEnd()
            For j = 0 To e - 1
                Select Case r.Codes(j)
                    Case 10
                        pts.Add(New Teigha.Geometry.Point2d(DxfRec.ParseDouble(r.Values(j)), 0))
                        bulges.Add(0)
                        sw.Add(constW)
                        ew.Add(constW)
                    Case 20
                        If pts.Count > 0 Then pts(pts.Count - 1) = New Teigha.Geometry.Point2d(pts(pts.Count - 1).X, DxfRec.ParseDouble(r.Values(j)))
                    Case 40
                        If pts.Count > 0 Then sw(sw.Count - 1) = DxfRec.ParseDouble(r.Values(j))
                    Case 41
                        If pts.Count > 0 Then ew(ew.Count - 1) = DxfRec.ParseDouble(r.Values(j))
                    Case 42
                        If pts.Count > 0 Then bulges(bulges.Count - 1) = DxfRec.ParseDouble(r.Values(j))
                End Select
            Next
            Dim flags = r.Int(70, 0)
            p.SetGeometry(pts, bulges, (flags And 1) <> 0, r.Dbl(38, 0), r.Normal())
            For j = 0 To pts.Count - 1
                Dim v = p._vertices(j)
                v.StartWidth = sw(j)
                v.EndWidth = ew(j)
                p._vertices(j) = v
            Next
            p.Plinegen = (flags And 128) <> 0
            Return p
        End Function

        ''' <summary>A POLYLINE with its VERTEX records (k moves past the SEQEND): a 2D polyline (its
        ''' curve-fit or spline vertices as a simple one), a polyface mesh; 3D polylines and meshes are left out.</summary>
        Private Function ReadPolyline(recs As List(Of DxfRec), ByRef k As Integer, r As DxfRec) As Entity
            Dim verts As New List(Of DxfRec)
            Do While k < recs.Count AndAlso recs(k).Type = "VERTEX"
                verts.Add(recs(k))
                k += 1
            Loop
            If k < recs.Count AndAlso recs(k).Type = "SEQEND" Then k += 1
            Dim flags = r.Int(70, 0)
            If (flags And 64) <> 0 Then
                ' the vertices and faces follow the mesh into the database (Complete)
                Dim mesh As New PolyFaceMesh()
                _meshes.Add(Tuple.Create(mesh, verts))
                Return mesh
            End If
            If (flags And (8 Or 16)) <> 0 Then
                ' 3D polylines and polygon meshes are counted as skipped and not read here, unlike
                ' the host, which reads both.
                Skip(If((flags And 8) <> 0, "3D POLYLINE", "POLYGON MESH"))
                Return Nothing
            End If
            Dim n = r.Normal()
            Dim pts As New List(Of Teigha.Geometry.Point2d), bulges As New List(Of Double)
            For Each v In verts
                If (v.Int(70, 0) And 16) <> 0 Then Continue For
                pts.Add(New Teigha.Geometry.Point2d(v.Dbl(10, 0), v.Dbl(20, 0)))
                bulges.Add(v.Dbl(42, 0))
            Next
            Dim p As New Polyline2d()
            p.SetGeometry(pts, bulges, (flags And 1) <> 0, r.Dbl(30, 0), n)
            Return p
        End Function

        Private Sub ReadText(t As DBText, r As DxfRec, verticalCode As Integer)
            Dim n = r.Normal()
            Dim plane As New Ocs(n)
            t.NormalSet = n
            Dim p10 = r.Pt(10), p11 = r.Pt(11)
            t.Position = plane.ToWorld(p10.X, p10.Y, p10.Z)
            t.Height = r.Dbl(40, 2.5)
            t.TextString = If(r.Str(1), "")
            t.Rotation = Rad(r.Dbl(50, 0))
            t.HorizontalMode = CType(r.Int(72, 0), TextHorizontalMode)
            t.VerticalMode = CType(r.Int(verticalCode, 0), TextVerticalMode)
            t.AlignmentPoint = If(r.Str(11) IsNot Nothing, plane.ToWorld(p11.X, p11.Y, p11.Z), t.Position)
            Dim style = r.Str(7)
            _fixups.Add(Sub()
                            Dim s = If(style IsNot Nothing AndAlso _styleTable.Has(style), style, "Standard")
                            If _styleTable.Has(s) Then t.TextStyleIdInternal = _styleTable(s)
                        End Sub)
        End Sub

        Private Function ReadMText(r As DxfRec) As MText
            Dim m As New MText()
            m.Location = r.Pt(10)
            m._textHeight = r.Dbl(40, 2.5)
            m._width = r.Dbl(41, 0)
            m._attachment = r.Int(71, 1)
            m._normal = r.Normal()
            Dim sb As New System.Text.StringBuilder()
            For j = 0 To r.DataEnd() - 1
                If r.Codes(j) = 3 Then sb.Append(r.Values(j))
            Next
            sb.Append(If(r.Str(1), ""))
            m.Contents = sb.ToString()
            If r.Str(11) IsNot Nothing Then
                Dim dir = New Teigha.Geometry.Vector3d(r.Dbl(11, 1), r.Dbl(21, 0), r.Dbl(31, 0))
                Dim plane As New Ocs(m._normal)
                m._rotation = Math.Atan2(dir.Dot(plane.YAxis), dir.Dot(plane.XAxis))
            Else
                m._rotation = Rad(r.Dbl(50, 0))
            End If
            Return m
        End Function

        Private Sub ReadInsert(recs As List(Of DxfRec), ByRef k As Integer, r As DxfRec, space As BlockTableRecord, move As Teigha.Geometry.Matrix3d?)
            Dim n = r.Normal()
            Dim p10 = r.Pt(10)
            Dim b As New BlockReference(New Ocs(n).ToWorld(p10.X, p10.Y, p10.Z), ObjectId.Null)
            b.NormalInternal = n
            b.Rotation = Rad(r.Dbl(50, 0))
            b.ScaleFactors = New Teigha.Geometry.Scale3d(r.Dbl(41, 1), r.Dbl(42, 1), r.Dbl(43, 1))
            Dim name = CanonicalBlockName(If(r.Str(2), ""))
            Dim atts As New List(Of DxfRec)
            If r.Int(66, 0) = 1 Then
                Do While k < recs.Count AndAlso recs(k).Type = "ATTRIB"
                    atts.Add(recs(k))
                    k += 1
                Loop
                If k < recs.Count AndAlso recs(k).Type = "SEQEND" Then k += 1
            End If
            Place(b, r, space, move)
            _fixups.Insert(0, Sub()
                                  Dim def As BlockTableRecord = Nothing
                                  If Not _blocksByName.TryGetValue(name, def) Then
                                      def = NewBlock(name, 0)
                                      def._state.Close()
                                  End If
                                  b.BlockIdInternal = def.ObjectId
                              End Sub)
            For Each ar In atts
                Dim a As New AttributeReference()
                ReadText(a, ar, 74)
                a.Tag = If(ar.Str(2), "")
                a.Invisible = (ar.Int(70, 0) And 1) <> 0
                Common(a, ar)
                If move.HasValue Then a.TransformBy(move.Value)
                Add(a, ar.Hnd(5))
                a._ownerId = b.ObjectId
                b._attributes.Add(a.ObjectId)
                AfterAdd(a, ar)
            Next
        End Sub

        ''' <summary>A hatch with its boundary loops (polyline loops and edge loops: lines, arcs; ellipse and
        ''' spline edges by points along them).</summary>
        Private Function ReadHatch(r As DxfRec) As Hatch
            Dim h As New Hatch()
            h.PatternNameInternal = If(r.Str(2), "")
            h.Associative = r.Int(71, 0) = 1
            Dim elev = r.Dbl(30, 0)
            Dim e = r.DataEnd()
            Dim j = r.Codes.IndexOf(91)
            Dim loops = If(j >= 0, CInt(DxfRec.ParseDouble(r.Values(j))), 0)
            j += 1
            Dim num = Function(idx As Integer) DxfRec.ParseDouble(r.Values(idx))
            Dim pt = Function(x As Double, y As Double) New Teigha.Geometry.Point3d(x, y, elev)
            For li = 1 To loops
                Do While j < e AndAlso r.Codes(j) <> 92 : j += 1 : Loop
                If j >= e Then Exit For
                Dim loopFlags = CInt(num(j))
                j += 1
                Dim curves As New List(Of Entity)
                If (loopFlags And 2) <> 0 Then
                    Dim hasBulge = False, closed = True, count = 0
                    Do While j < e AndAlso r.Codes(j) <> 10
                        Select Case r.Codes(j)
                            Case 72 : hasBulge = num(j) <> 0
                            Case 73 : closed = num(j) <> 0
                            Case 93 : count = CInt(num(j))
                        End Select
                        j += 1
                    Loop
                    Dim pts As New List(Of Teigha.Geometry.Point2d), bulges As New List(Of Double)
                    For vi = 1 To count
                        Dim x = num(j), y = num(j + 1)
                        j += 2
                        Dim bg = 0.0
                        If j < e AndAlso r.Codes(j) = 42 Then bg = num(j) : j += 1
                        pts.Add(New Teigha.Geometry.Point2d(x, y))
                        bulges.Add(bg)
                    Next
                    Dim pl As New Polyline()
                    pl.SetGeometry(pts, bulges, True, elev, Teigha.Geometry.Vector3d.ZAxis)
                    curves.Add(pl)
                Else
                    Do While j < e AndAlso r.Codes(j) <> 93 : j += 1 : Loop
                    Dim edges = CInt(num(j))
                    j += 1
                    For ei = 1 To edges
                        Do While j < e AndAlso r.Codes(j) <> 72 : j += 1 : Loop
                        Dim kind = CInt(num(j))
                        j += 1
                        Dim vals As New Dictionary(Of Integer, List(Of Double))
                        ' the edge's groups up to the next edge, loop or source count
                        Do While j < e AndAlso r.Codes(j) <> 72 AndAlso r.Codes(j) <> 92 AndAlso r.Codes(j) <> 97 AndAlso r.Codes(j) <> 75
                            If Not vals.ContainsKey(r.Codes(j)) Then vals(r.Codes(j)) = New List(Of Double)
                            vals(r.Codes(j)).Add(num(j))
                            j += 1
                        Loop
                        Dim g = Function(c As Integer, i As Integer) If(vals.ContainsKey(c) AndAlso vals(c).Count > i, vals(c)(i), 0.0)
                        Select Case kind
                            Case 1
                                curves.Add(New Line(pt(g(10, 0), g(20, 0)), pt(g(11, 0), g(21, 0))))
                            Case 2
                                Dim ccw = Not vals.ContainsKey(73) OrElse g(73, 0) <> 0
                                Dim a0 = g(50, 0), a1 = g(51, 0)
                                If Not ccw Then
                                    ' a clockwise edge keeps its angles mirrored
                                    Dim t = 360 - a1 : a1 = 360 - a0 : a0 = t
                                End If
                                If Math.Abs(a1 - a0) >= 360 - 0.000001 Then
                                    curves.Add(New Circle(pt(g(10, 0), g(20, 0)), Teigha.Geometry.Vector3d.ZAxis, g(40, 0)))
                                Else
                                    curves.Add(New Arc(pt(g(10, 0), g(20, 0)), g(40, 0), Rad(a0), Rad(a1)))
                                End If
                            Case 3
                                ' ellipse: centre, major axis end (relative), minor/major ratio, angles
                                Dim cx = g(10, 0), cy = g(20, 0), mx = g(11, 0), my = g(21, 0), ratio = g(40, 0)
                                Dim a0 = Rad(g(50, 0)), a1 = Rad(g(51, 360))
                                If a1 <= a0 Then a1 += 2 * Math.PI
                                Dim pts As New List(Of Teigha.Geometry.Point2d)
                                For s = 0 To 32
                                    Dim a = a0 + (a1 - a0) * s / 32
                                    pts.Add(New Teigha.Geometry.Point2d(cx + mx * Math.Cos(a) - my * ratio * Math.Sin(a), cy + my * Math.Cos(a) + mx * ratio * Math.Sin(a)))
                                Next
                                Dim pl As New Polyline()
                                pl.SetGeometry(pts, pts.Select(Function(x) 0.0).ToList(), False, elev, Teigha.Geometry.Vector3d.ZAxis)
                                curves.Add(pl)
                            Case 4
                                ' spline: by its fit points, else its control points
                                Dim xs = If(vals.ContainsKey(11), vals(11), If(vals.ContainsKey(10), vals(10), New List(Of Double)))
                                Dim ys = If(vals.ContainsKey(21), vals(21), If(vals.ContainsKey(20), vals(20), New List(Of Double)))
                                Dim pts = Enumerable.Range(0, Math.Min(xs.Count, ys.Count)).Select(Function(i) New Teigha.Geometry.Point2d(xs(i), ys(i))).ToList()
                                If pts.Count > 1 Then
                                    Dim pl As New Polyline()
                                    pl.SetGeometry(pts, pts.Select(Function(x) 0.0).ToList(), False, elev, Teigha.Geometry.Vector3d.ZAxis)
                                    curves.Add(pl)
                                End If
                        End Select
                    Next
                End If
                ' source objects of the loop
                If j < e AndAlso r.Codes(j) = 97 Then
                    Dim ns = CInt(num(j))
                    j += 1 + ns
                End If
                If curves.Count > 0 Then h.Loops.Add(curves)
            Next
            Dim k75 = r.Codes.IndexOf(75, Math.Max(0, Math.Min(j, r.Count)))
            If k75 >= 0 Then h.HatchStyle = CType(CInt(num(k75)), HatchStyle)
            Dim k52 = r.Codes.IndexOf(52, Math.Max(0, Math.Min(j, r.Count)))
            If k52 >= 0 Then h.PatternAngle = Rad(num(k52))
            Dim k41 = r.Codes.IndexOf(41, Math.Max(0, Math.Min(j, r.Count)))
            If k41 >= 0 Then h.PatternScale = num(k41)
            Return h
        End Function

        ''' <summary>A region in the stand-in's own modeler data (well-known text); other modeler data can't be read.</summary>
        Private Function ReadRegion(r As DxfRec) As Region
            Dim sb As New System.Text.StringBuilder()
            For j = 0 To r.DataEnd() - 1
                If r.Codes(j) = 1 OrElse r.Codes(j) = 3 Then sb.Append(r.Values(j))
            Next
            Dim text = sb.ToString().Trim()
            If Not (text.StartsWith("POLYGON", StringComparison.OrdinalIgnoreCase) OrElse text.StartsWith("MULTIPOLYGON", StringComparison.OrdinalIgnoreCase)) Then Return Nothing
            Dim g = New NetTopologySuite.IO.WKTReader().Read(text)
            Dim reg As New Region()
            Dim c = g.Coordinate
            reg._elevation = If(c Is Nothing OrElse Double.IsNaN(c.Z), 0, c.Z)
            reg._shape = g
            Return reg
        End Function

        ' ---------------- objects ----------------

        Private Sub ReadObjects(part As List(Of DxfRec))
            Dim root As DBDictionary = Nothing
            For Each r In part
                Dim handle = r.Hnd(5)
                Dim owner = r.Hnd(330)
                Dim o As DBObject = Nothing
                Select Case r.Type
                    Case "DICTIONARY"
                        Dim d As New DBDictionary()
                        Dim entries As New List(Of Tuple(Of String, Long))
                        Dim key As String = Nothing
                        For j = 0 To r.DataEnd() - 1
                            If r.Codes(j) = 3 Then key = r.Values(j)
                            If (r.Codes(j) = 350 OrElse r.Codes(j) = 360) AndAlso key IsNot Nothing Then
                                entries.Add(Tuple.Create(key, DxfRec.ParseHandle(r.Values(j))))
                                key = Nothing
                            End If
                        Next
                        _fixups.Insert(0, Sub()
                                              For Each en In entries
                                                  Dim target = Known(en.Item2)
                                                  If target IsNot Nothing Then d._entries.Add(New KeyValuePair(Of String, ObjectId)(en.Item1, target.ObjectId))
                                              Next
                                          End Sub)
                        If root Is Nothing AndAlso owner = 0 Then root = d
                        o = d
                    Case "XRECORD"
                        Dim x As New Xrecord()
                        Dim startAt = r.Marker("AcDbXrecord") + 1
                        If startAt = 0 Then startAt = Math.Max(0, r.Codes.IndexOf(330) + 1)
                        If startAt < r.Count AndAlso r.Codes(startAt) = 280 Then startAt += 1
                        Dim data = ReadData(r, startAt)
                        _fixups.Add(Sub() x.DataInternal = data.Select(Function(tv) ResolveIds(tv)).ToList())
                        o = x
                    Case "LAYOUT"
                        Dim l As New Layout()
                        Dim ps = r.Marker("AcDbPlotSettings")
                        If ps >= 0 Then l._plotConfigurationName = If(r.Str(2, ps), "None")
                        Dim lm = r.Marker("AcDbLayout")
                        l.LayoutName = If(r.Str(1, Math.Max(0, lm)), "")
                        Dim btrHandle = If(lm >= 0, r.Hnd(330, lm), 0)
                        _fixups.Insert(0, Sub()
                                              Dim b = TryCast(Known(btrHandle), BlockTableRecord)
                                              If b IsNot Nothing Then
                                                  l.BlockTableRecordId = b.ObjectId
                                                  b._layoutId = l.ObjectId
                                              End If
                                          End Sub)
                        o = l
                    Case "SORTENTSTABLE"
                        Dim m = Math.Max(0, r.Marker("AcDbSortentsTable"))
                        Dim blockHandle = r.Hnd(330, m)
                        Dim pairs As New List(Of Tuple(Of Long, Long))
                        For j = m To r.DataEnd() - 2
                            If r.Codes(j) = 331 AndAlso r.Codes(j + 1) = 5 Then pairs.Add(Tuple.Create(DxfRec.ParseHandle(r.Values(j)), DxfRec.ParseHandle(r.Values(j + 1))))
                        Next
                        Dim blk = TryCast(Known(blockHandle), BlockTableRecord)
                        If blk Is Nothing Then Continue For
                        Dim t As New DrawOrderTable(blk.ObjectId)
                        _fixups.Add(Sub()
                                        t._order = pairs.OrderBy(Function(p) p.Item2).Select(Function(p) IdOf(p.Item1)).Where(Function(id) Not id.IsNull).ToList()
                                        blk._drawOrderTableId = t.ObjectId
                                    End Sub)
                        o = t
                    Case Else
                        Continue For
                End Select
                Add(o, handle)
                Dim oo = o
                _fixups.Add(Sub()
                                Dim ow = Known(owner)
                                If ow IsNot Nothing Then oo._ownerId = ow.ObjectId
                            End Sub)
                AfterAdd(o, r)
            Next
            If root IsNot Nothing Then
                _db._namedObjectsDictionaryId = root.ObjectId
                _fixups.Add(Sub()
                                If root.Contains("ACAD_LAYOUT") Then _db._layoutDictionaryId = root.GetAt("ACAD_LAYOUT")
                            End Sub)
            End If
        End Sub

        ''' <summary>The data groups of an Xrecord from the index on: points for 10 .. 18, numbers and texts by code range.</summary>
        Private Shared Function ReadData(r As DxfRec, startAt As Integer) As List(Of TypedValue)
            Dim l As New List(Of TypedValue)
            Dim i = startAt
            Dim e = r.DataEnd()
            Do While i < e
                Dim c = r.Codes(i), v = r.Values(i)
                If c >= 10 AndAlso c <= 18 Then
                    Dim y = 0.0, z = 0.0
                    If i + 1 < e AndAlso r.Codes(i + 1) = c + 10 Then y = DxfRec.ParseDouble(r.Values(i + 1)) : i += 1
                    If i + 1 < e AndAlso r.Codes(i + 1) = c + 20 Then z = DxfRec.ParseDouble(r.Values(i + 1)) : i += 1
                    l.Add(New TypedValue(c, New Teigha.Geometry.Point3d(DxfRec.ParseDouble(v), y, z)))
                Else
                    l.Add(New TypedValue(c, TypedFromText(c, v)))
                End If
                i += 1
            Loop
            Return l
        End Function

        ''' <summary>A value in the type the host keeps for its group code.</summary>
        Friend Shared Function TypedFromText(c As Integer, v As String) As Object
            Select Case c
                Case 10 To 59, 110 To 149, 210 To 239, 460 To 469, 1010 To 1059
                    Return DxfRec.ParseDouble(v)
                Case 60 To 79, 170 To 179, 270 To 289, 370 To 389, 400 To 409, 1060 To 1070
                    Return CShort(DxfRec.ParseDouble(v))
                Case 90 To 99, 420 To 429, 440 To 449, 1071
                    Return CInt(DxfRec.ParseDouble(v))
                Case 160 To 169, 450 To 459
                    Return CLng(DxfRec.ParseDouble(v))
                Case 290 To 299
                    Return DxfRec.ParseDouble(v) <> 0
                Case 320 To 369, 390 To 399, 480, 481, 105
                    Return New Handle(DxfRec.ParseHandle(v))
                Case Else
                    Return v
            End Select
        End Function

        Private Function ResolveIds(tv As TypedValue) As TypedValue
            If TypeOf tv.Value Is Handle Then Return New TypedValue(tv.TypeCode, IdOf(DirectCast(tv.Value, Handle).Value))
            Return tv
        End Function

        ' ---------------- what a drawing needs ----------------

        ''' <summary>Adds what the file did not bring: the tables, layer "0", the standard linetypes and
        ''' text style, application ACAD, model and paper space with their layouts, the named objects
        ''' dictionary; the layers that entities name; the meshes' vertices and faces.</summary>
        Private Sub Complete()
            If _blockTable Is Nothing Then MakeTable("BLOCK_RECORD", 0)
            If _layerTable Is Nothing Then MakeTable("LAYER", 0)
            If _styleTable Is Nothing Then MakeTable("STYLE", 0)
            If _linetypeTable Is Nothing Then MakeTable("LTYPE", 0)
            If _appTable Is Nothing Then MakeTable("APPID", 0)
            _db._blockTableId = _blockTable.ObjectId
            _db._layerTableId = _layerTable.ObjectId
            _db._textStyleTableId = _styleTable.ObjectId
            _db._linetypeTableId = _linetypeTable.ObjectId
            _db._regAppTableId = _appTable.ObjectId
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                If Not _linetypeTable.Has(n) Then AddRecord(_linetypeTable, New LinetypeTableRecord() With {.Name = n}, 0)
            Next
            If Not _layerTable.Has("0") Then AddRecord(_layerTable, New LayerTableRecord() With {.Name = "0"}, 0)
            If Not _styleTable.Has("Standard") Then AddRecord(_styleTable, New TextStyleTableRecord() With {.Name = "Standard"}, 0)
            If Not _appTable.Has("ACAD") Then AddRecord(_appTable, New RegAppTableRecord() With {.Name = "ACAD"}, 0)
            Dim ms = NewBlock(BlockTableRecord.ModelSpace, 0)
            Dim ps = NewBlock(BlockTableRecord.PaperSpace, 0)
            ' meshes: their vertices and faces
            For Each o In _db.AllObjects().OfType(Of PolyFaceMesh)().ToList()
                Dim pending = _meshes.FirstOrDefault(Function(t) t.Item1 Is o)
                If pending Is Nothing Then Continue For
                For Each v In pending.Item2
                    Dim f = v.Int(70, 0)
                    Dim part As Entity
                    If (f And 64) <> 0 Then
                        part = New PolyFaceMeshVertex(v.Pt(10))
                    ElseIf (f And 128) <> 0 Then
                        part = New FaceRecord(CShort(v.Int(71, 0)), CShort(v.Int(72, 0)), CShort(v.Int(73, 0)), CShort(v.Int(74, 0)))
                    Else
                        Continue For
                    End If
                    Common(part, v)
                    Add(part, v.Hnd(5))
                    part._ownerId = o.ObjectId
                    If TypeOf part Is FaceRecord Then o._faces.Add(part.ObjectId) Else o._vertices.Add(part.ObjectId)
                Next
            Next
            ' layers named by entities
            For Each e In _db.AllObjects().OfType(Of Entity)().ToList()
                If Not _layerTable.Has(e.LayerNameInternal) Then AddRecord(_layerTable, New LayerTableRecord() With {.Name = e.LayerNameInternal}, 0)
            Next
            ' the named objects dictionary and the layouts
            _fixups.Add(Sub()
                            If _db._namedObjectsDictionaryId.IsNull Then
                                Dim nod As New DBDictionary()
                                Add(nod, 0)
                                _db._namedObjectsDictionaryId = nod.ObjectId
                            End If
                            Dim root = DirectCast(_db._namedObjectsDictionaryId.Target, DBDictionary)
                            If _db._layoutDictionaryId.IsNull Then
                                Dim layouts As New DBDictionary()
                                Add(layouts, 0)
                                layouts._ownerId = root.ObjectId
                                root._entries.Add(New KeyValuePair(Of String, ObjectId)("ACAD_LAYOUT", layouts.ObjectId))
                                _db._layoutDictionaryId = layouts.ObjectId
                            End If
                            Dim dict = DirectCast(_db._layoutDictionaryId.Target, DBDictionary)
                            For Each pair In {Tuple.Create(ms, "Model"), Tuple.Create(ps, "Layout1")}
                                If Not pair.Item1._layoutId.IsNull Then Continue For
                                Dim l As New Layout() With {.LayoutName = pair.Item2}
                                Add(l, 0)
                                l._ownerId = dict.ObjectId
                                l.BlockTableRecordId = pair.Item1.ObjectId
                                pair.Item1._layoutId = l.ObjectId
                                dict._entries.Add(New KeyValuePair(Of String, ObjectId)(pair.Item2, l.ObjectId))
                            Next
                        End Sub)
        End Sub

        Private ReadOnly _meshes As New List(Of Tuple(Of PolyFaceMesh, List(Of DxfRec)))
    End Class

End Namespace

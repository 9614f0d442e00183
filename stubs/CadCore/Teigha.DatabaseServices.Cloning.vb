' Stand-in for the CAD host's cloning between drawings (Wblock, WblockCloneObjects, Insert of a drawing as a
' block) and for its linetype files (.lin) and file search. Friend helpers of this assembly.
Namespace Teigha.DatabaseServices

    ''' <summary>
    ''' CloneEntities and InsertBlock copy entities between databases inside RunInternal, and route
    ''' each entity through CopyInto. CopyInto clones the entity with CopyEntity, then copies its
    ''' attributes, its mesh vertices and faces, and its extension dictionary. CopyEntity maps
    ''' layer, linetype, text style, block, frozen viewport layers and registered applications to
    ''' records of the same name in the target, which Record finds or makes. With Replace, Record
    ''' overwrites an existing record once per source record, tracked in Context.Done. Every new
    ''' object is collected in Context.Created. CloseNew then rewrites xdata handles of copied
    ''' objects to their copies and closes the new objects, unless a transaction is open.
    ''' </summary>
    Friend Module DbCloner

        ''' <summary>The records and blocks already copied into the target, by source object.</summary>
        Private NotInheritable Class Context
            Friend Src As Database
            Friend Dst As Database
            Friend Cloning As DuplicateRecordCloning
            Friend Mapping As IdMapping
            Friend ReadOnly Done As New Dictionary(Of DBObject, ObjectId)
            Friend ReadOnly Created As New List(Of DBObject)
            ''' <summary>The handle (hex) of each copied object, by the source object's handle.</summary>
            Friend ReadOnly CopiedHandles As New Dictionary(Of String, String)
        End Class

        Friend Sub CloneEntities(src As Database, ids As IEnumerable(Of ObjectId), dst As Database, target As BlockTableRecord,
                                 cloning As DuplicateRecordCloning, mapping As IdMapping, move As Teigha.Geometry.Matrix3d?)
            Dim ctx As New Context With {.Src = src, .Dst = dst, .Cloning = cloning, .Mapping = mapping}
            DBObject.RunInternal(Sub()
                                     For Each id In ids.ToList()
                                         If id.IsNull OrElse id.IsErased Then Continue For
                                         If id.Database IsNot src Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.WrongDatabase)
                                         Dim ent = TryCast(id.Target, Entity)
                                         If ent Is Nothing Then Continue For
                                         CopyInto(ctx, ent, target, move)
                                     Next
                                 End Sub)
            CloseNew(ctx)
        End Sub

        ''' <summary>Defines the block from the other drawing's model space (or, when that is empty, from its
        ''' block of the same name); an existing block of the name gets the new contents.</summary>
        Friend Function InsertBlock(dst As Database, name As String, src As Database) As ObjectId
            Dim ms = src.ModelSpaceRecord()
            Dim ents = ms._entities.Where(Function(id) Not id.IsErased).ToList()
            If ents.Count = 0 Then
                Dim own = TryCast(DirectCast(src._blockTableId.Target, BlockTable).FindRecord(name), BlockTableRecord)
                If own IsNot Nothing Then ents = own._entities.Where(Function(id) Not id.IsErased).ToList()
            End If
            Dim ctx As New Context With {.Src = src, .Dst = dst, .Cloning = DuplicateRecordCloning.Ignore}
            Dim result = ObjectId.Null
            DBObject.RunInternal(Sub()
                                     Dim bt = DirectCast(dst._blockTableId.Target, BlockTable)
                                     Dim btr = TryCast(bt.FindRecord(name), BlockTableRecord)
                                     If btr Is Nothing Then
                                         btr = New BlockTableRecord() With {.Name = name}
                                         bt.Add(btr)
                                         ctx.Created.Add(btr)
                                     Else
                                         For Each old In btr._entities.Where(Function(id) Not id.IsErased).ToList()
                                             old.Target.Erase(True)
                                         Next
                                     End If
                                     For Each id In ents
                                         CopyInto(ctx, DirectCast(id.Target, Entity), btr, Nothing)
                                     Next
                                     result = btr.ObjectId
                                 End Sub)
            CloseNew(ctx)
            Return result
        End Function

        ''' <summary>Closes the new objects; first, handles (1005) in their extended data that name a copied
        ''' object name its copy, as the host translates them when it clones.</summary>
        Private Sub CloseNew(ctx As Context)
            For Each o In ctx.Created.Where(Function(x) x._xdata IsNot Nothing)
                For i = 0 To o._xdata.Count - 1
                    Dim copied As String = Nothing
                    If o._xdata(i).TypeCode = 1005 AndAlso ctx.CopiedHandles.TryGetValue(CStr(o._xdata(i).Value), copied) Then o._xdata(i) = New TypedValue(1005, copied)
                Next
            Next
            If ctx.Dst.TransactionManager.TopTransaction IsNot Nothing Then Return
            For Each o In ctx.Created
                o._state.Close()
            Next
        End Sub

        ''' <summary>Copies the entity (its attributes, mesh parts and extension dictionary too) into the block.</summary>
        Private Function CopyInto(ctx As Context, ent As Entity, target As BlockTableRecord, move As Teigha.Geometry.Matrix3d?) As Entity
            Dim c = CopyEntity(ctx, ent)
            If move.HasValue Then c.TransformBy(move.Value)
            target.AppendEntity(c)
            ctx.Created.Add(c)
            ctx.CopiedHandles(ent.ObjectId.Handle.ToString()) = c.ObjectId.Handle.ToString()
            If ctx.Mapping IsNot Nothing Then ctx.Mapping.Add(ent.ObjectId, c.ObjectId)
            Dim br = TryCast(ent, BlockReference)
            If br IsNot Nothing Then
                Dim nbr = DirectCast(c, BlockReference)
                For Each aid In br._attributes.Where(Function(id) Not id.IsErased)
                    Dim a = CopyEntity(ctx, DirectCast(aid.Target, Entity))
                    If move.HasValue Then a.TransformBy(move.Value)
                    ctx.Dst.AddObject(a, nbr.ObjectId)
                    nbr._attributes.Add(a.ObjectId)
                    ctx.Created.Add(a)
                Next
            End If
            Dim mesh = TryCast(ent, PolyFaceMesh)
            If mesh IsNot Nothing Then
                Dim nm = DirectCast(c, PolyFaceMesh)
                For Each vid In mesh._vertices
                    Dim v = DirectCast(vid.Target.Clone(), PolyFaceMeshVertex)
                    If move.HasValue Then v.TransformBy(move.Value)
                    ctx.Dst.AddObject(v, nm.ObjectId)
                    nm._vertices.Add(v.ObjectId)
                    ctx.Created.Add(v)
                Next
                For Each fid In mesh._faces
                    Dim f = DirectCast(fid.Target.Clone(), FaceRecord)
                    ctx.Dst.AddObject(f, nm.ObjectId)
                    nm._faces.Add(f.ObjectId)
                    ctx.Created.Add(f)
                Next
            End If
            If Not ent._extDict.IsNull AndAlso Not ent._extDict.IsErased Then c._extDict = CopyDictionary(ctx, DirectCast(ent._extDict.Target, DBDictionary), c.ObjectId)
            Return c
        End Function

        ''' <summary>A copy of the entity (not in a database) whose names and ids refer to the target drawing.</summary>
        Private Function CopyEntity(ctx As Context, ent As Entity) As Entity
            Dim c = DirectCast(ent.Clone(), Entity)
            c.LayerNameInternal = Layer(ctx, ent.LayerNameInternal)
            If Not IsBuiltInLinetype(ent.LinetypeInternal) Then c.LinetypeInternal = Linetype(ctx, ent.LinetypeInternal)
            Dim t = TryCast(ent, DBText)
            If t IsNot Nothing AndAlso Not t.TextStyleIdInternal.IsNull Then DirectCast(c, DBText).TextStyleIdInternal = Style(ctx, DirectCast(t.TextStyleIdInternal.Target, TextStyleTableRecord))
            Dim br = TryCast(ent, BlockReference)
            If br IsNot Nothing AndAlso Not br.BlockIdInternal.IsNull Then DirectCast(c, BlockReference).BlockIdInternal = Block(ctx, DirectCast(br.BlockIdInternal.Target, BlockTableRecord))
            Dim vp = TryCast(ent, Viewport)
            If vp IsNot Nothing Then
                Dim frozen = vp.FrozenLayers.Where(Function(l) Not l.IsErased).Select(Function(l) DirectCast(l.Target, LayerTableRecord).Name).ToList()
                Dim nv = DirectCast(c, Viewport)
                nv.FrozenLayers.Clear()
                For Each n In frozen
                    nv.FrozenLayers.Add(DirectCast(ctx.Dst._layerTableId.Target, LayerTable)(Layer(ctx, n)))
                Next
            End If
            If ent._xdata IsNot Nothing Then
                For Each tv In ent._xdata
                    If tv.TypeCode = 1001 Then RegApp(ctx, CStr(tv.Value))
                Next
            End If
            Return c
        End Function

        Private Function IsBuiltInLinetype(name As String) As Boolean
            Return {"ByLayer", "ByBlock", "Continuous"}.Any(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The record of that name in the target table: the target's own (Replace: it takes over
        ''' the source's properties), else a copy of the source's.</summary>
        Private Function Record(Of T As SymbolTableRecord)(ctx As Context, srcTableId As ObjectId, dstTableId As ObjectId, name As String, copy As Func(Of T, T), update As Action(Of T, T)) As T
            Dim dstTable = DirectCast(dstTableId.Target, SymbolTable)
            Dim srcRec = If(srcTableId.IsNull, Nothing, TryCast(DirectCast(srcTableId.Target, SymbolTable).FindRecord(name), T))
            Dim dstRec = TryCast(dstTable.FindRecord(name), T)
            If dstRec IsNot Nothing Then
                If srcRec IsNot Nothing AndAlso srcRec IsNot dstRec AndAlso ctx.Cloning = DuplicateRecordCloning.Replace AndAlso Not ctx.Done.ContainsKey(srcRec) Then
                    update(srcRec, dstRec)
                    ctx.Done(srcRec) = dstRec.ObjectId
                End If
                Return dstRec
            End If
            Dim n = If(srcRec IsNot Nothing, copy(srcRec), Nothing)
            If n Is Nothing Then n = DirectCast(Activator.CreateInstance(GetType(T)), T)
            n.Name = name
            dstTable.Add(n)
            ctx.Created.Add(n)
            Return n
        End Function

        Private Function Layer(ctx As Context, name As String) As String
            Return Record(Of LayerTableRecord)(ctx, ctx.Src._layerTableId, ctx.Dst._layerTableId, name,
                                               Function(s)
                                                   Dim l As New LayerTableRecord()
                                                   CopyLayer(ctx, s, l)
                                                   Return l
                                               End Function,
                                               Sub(s, d) CopyLayer(ctx, s, d)).Name
        End Function

        Private Sub CopyLayer(ctx As Context, s As LayerTableRecord, d As LayerTableRecord)
            d.Color = s.Color
            d.IsFrozen = s.IsFrozen
            d.IsOff = s.IsOff
            d.IsPlottable = s.IsPlottable
            d.LineWeight = s.LineWeight
            d.Transparency = s.Transparency
            If Not s.LinetypeObjectId.IsNull Then
                Dim n = Linetype(ctx, DirectCast(s.LinetypeObjectId.Target, LinetypeTableRecord).Name)
                d.LinetypeObjectId = DirectCast(ctx.Dst._linetypeTableId.Target, LinetypeTable)(n)
            End If
        End Sub

        Private Function Linetype(ctx As Context, name As String) As String
            Return Record(Of LinetypeTableRecord)(ctx, ctx.Src._linetypeTableId, ctx.Dst._linetypeTableId, name,
                                                  Function(s) New LinetypeTableRecord() With {._comments = s._comments, ._pattern = s._pattern},
                                                  Sub(s, d)
                                                      d._comments = s._comments
                                                      d._pattern = s._pattern
                                                  End Sub).Name
        End Function

        Private Function Style(ctx As Context, s As TextStyleTableRecord) As ObjectId
            ' Unlike the host's cloning, which carries a text style's font and other properties
            ' into the target, a new style here gets only its name, and with Replace an existing
            ' style is left unchanged.
            Return Record(Of TextStyleTableRecord)(ctx, ctx.Src._textStyleTableId, ctx.Dst._textStyleTableId, s.Name,
                                                   Function(x) New TextStyleTableRecord(), Sub(x, d)
                                                                                           End Sub).ObjectId
        End Function

        Private Sub RegApp(ctx As Context, name As String)
            Record(Of RegAppTableRecord)(ctx, ctx.Src._regAppTableId, ctx.Dst._regAppTableId, name,
                                         Function(x) New RegAppTableRecord(), Sub(x, d)
                                                                              End Sub)
        End Sub

        ''' <summary>The target's block of the source block's name; a missing one (or, with Replace, the
        ''' target's own) gets the source block's entities.</summary>
        Private Function Block(ctx As Context, src As BlockTableRecord) As ObjectId
            Dim done As ObjectId
            If ctx.Done.TryGetValue(src, done) Then Return done
            If ctx.Src Is ctx.Dst Then Return src.ObjectId
            Dim bt = DirectCast(ctx.Dst._blockTableId.Target, BlockTable)
            Dim dst = TryCast(bt.FindRecord(src.Name), BlockTableRecord)
            Dim fill = dst Is Nothing OrElse (ctx.Cloning = DuplicateRecordCloning.Replace AndAlso Not dst.IsLayout)
            If dst Is Nothing Then
                dst = New BlockTableRecord() With {.Name = src.Name}
                bt.Add(dst)
                ctx.Created.Add(dst)
            ElseIf fill Then
                For Each old In dst._entities.Where(Function(id) Not id.IsErased).ToList()
                    old.Target.Erase(True)
                Next
            End If
            ctx.Done(src) = dst.ObjectId
            If fill Then
                For Each id In src._entities.Where(Function(x) Not x.IsErased).ToList()
                    CopyInto(ctx, DirectCast(id.Target, Entity), dst, Nothing)
                Next
            End If
            Return dst.ObjectId
        End Function

        Private Function CopyDictionary(ctx As Context, src As DBDictionary, ownerId As ObjectId) As ObjectId
            Dim d As New DBDictionary()
            ctx.Dst.AddObject(d, ownerId)
            ctx.Created.Add(d)
            ' Only nested dictionaries and Xrecords are copied. Entries that hold any other kind
            ' of object are dropped, whereas the host's cloning copies them too.
            For Each kv In src._entries.Where(Function(x) Not x.Value.IsErased)
                Dim o = kv.Value.Target
                If TypeOf o Is DBDictionary Then
                    Dim sub_ = CopyDictionary(ctx, DirectCast(o, DBDictionary), d.ObjectId)
                    d._entries.Add(New KeyValuePair(Of String, ObjectId)(kv.Key, sub_))
                ElseIf TypeOf o Is Xrecord Then
                    Dim x = DirectCast(o.Clone(), Xrecord)
                    ctx.Dst.AddObject(x, d.ObjectId)
                    ctx.Created.Add(x)
                    d._entries.Add(New KeyValuePair(Of String, ObjectId)(kv.Key, x.ObjectId))
                End If
            Next
            Return d.ObjectId
        End Function
    End Module

    ''' <summary>Linetype definition files (.lin): "*NAME,description" lines, each followed by its pattern line.</summary>
    Friend Module LinFiles

        ''' <summary>The host's own standard linetype file, used when no ACAD.lin is found on the search paths.</summary>
        Private Const HostLinFile As String =
            "*BORDER,Border __ __ . __ __ . __ __ . __ __ . __ __ ." & vbLf & "A,.5,-.25,.5,-.25,0,-.25" & vbLf &
            "*CENTER,Center ____ _ ____ _ ____ _ ____ _ ____ _ ____" & vbLf & "A,1.25,-.25,.25,-.25" & vbLf &
            "*DASHDOT,Dash dot __ . __ . __ . __ . __ . __ . __ ." & vbLf & "A,.5,-.25,0,-.25" & vbLf &
            "*DASHED,Dashed __ __ __ __ __ __ __ __ __ __ __ __ __ _" & vbLf & "A,.5,-.25" & vbLf &
            "*DIVIDE,Divide ____ . . ____ . . ____ . . ____ . . ____" & vbLf & "A,.5,-.25,0,-.25,0,-.25" & vbLf &
            "*DOT,Dot . . . . . . . . . . . . . . . . . . . . . . . ." & vbLf & "A,0,-.25" & vbLf &
            "*HIDDEN,Hidden __ __ __ __ __ __ __ __ __ __ __ __ __ __" & vbLf & "A,.25,-.125" & vbLf &
            "*PHANTOM,Phantom ______  __  __  ______  __  __  ______" & vbLf & "A,1.25,-.25,.25,-.25,.25,-.25" & vbLf

        ''' <summary>The text of the .lin file, found as HostApplicationServices.FindFile finds it.</summary>
        Friend Function ReadLinFile(fileName As String, db As Database) As String
            Try
                Return IO.File.ReadAllText(HostApplicationServices.Current.FindFile(fileName, db, FindFileHint.Default))
            Catch ex As Teigha.Runtime.Exception When ex.ErrorStatus = Teigha.Runtime.ErrorStatus.FileNotFound
                If String.Equals(IO.Path.GetFileName(fileName), "acad.lin", StringComparison.OrdinalIgnoreCase) Then Return HostLinFile
                Throw
            End Try
        End Function

        ''' <summary>The definitions: name, description, pattern line.</summary>
        Friend Function Parse(text As String) As List(Of Tuple(Of String, String, String))
            Dim r As New List(Of Tuple(Of String, String, String))
            Dim name As String = Nothing, desc = ""
            For Each raw In text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                Dim line = raw.Trim()
                If line.Length = 0 OrElse line.StartsWith(";") Then Continue For
                If line.StartsWith("*") Then
                    Dim comma = line.IndexOf(","c)
                    name = If(comma < 0, line.Substring(1), line.Substring(1, comma - 1)).Trim()
                    desc = If(comma < 0, "", line.Substring(comma + 1).Trim())
                ElseIf name IsNot Nothing Then
                    r.Add(Tuple.Create(name, desc, line))
                    name = Nothing
                End If
            Next
            Return r
        End Function
    End Module

End Namespace

' Stand-in for the CAD host's drawing database: an in-memory set of objects with handles, the symbol
' tables and dictionaries of a new drawing, the transaction manager and the database events; and the
' host application services (product name, working database).
Namespace Teigha.DatabaseServices

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)
    Public Delegate Sub ObjectErasedEventHandler(sender As Object, e As ObjectErasedEventArgs)

    Public Class ObjectEventArgs
        Inherits EventArgs

        Public Sub New(obj As DBObject)
            DBObject = obj
        End Sub

        Public ReadOnly Property DBObject As DBObject
    End Class

    Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs

        Public Sub New(obj As DBObject, erased As Boolean)
            MyBase.New(obj)
            Me.Erased = erased
        End Sub

        ''' <summary>True when the object was erased, False when it was unerased.</summary>
        Public ReadOnly Property Erased As Boolean
    End Class

    Public NotInheritable Class Database
        Implements IDisposable

        Private ReadOnly _objects As New Dictionary(Of Long, DBObject)
        Friend _nextHandle As Long = 1
        Private ReadOnly _tm As TransactionManager

        Friend _blockTableId As ObjectId
        Friend _layerTableId As ObjectId
        Friend _regAppTableId As ObjectId
        Friend _textStyleTableId As ObjectId
        Friend _layoutDictionaryId As ObjectId
        Friend _clayer As ObjectId
        Friend _linetypeTableId As ObjectId
        Friend _namedObjectsDictionaryId As ObjectId

        Public Event ObjectAppended As ObjectEventHandler
        Public Event ObjectModified As ObjectEventHandler
        Public Event ObjectErased As ObjectErasedEventHandler

        ''' <summary>buildDefaultDrawing: create the tables, model and paper space, layer "0", the
        ''' layouts and the named objects dictionary of a new drawing; otherwise the database is empty
        ''' (to be filled by reading a drawing file).</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            _tm = New TransactionManager()
            If buildDefaultDrawing Then BuildDefault()
        End Sub

        Private Sub BuildDefault()
            DBObject.RunInternal(
                Sub()
                    Dim bt As New BlockTable()
                    AddObject(bt, ObjectId.Null)
                    _blockTableId = bt.ObjectId
                    Dim lt As New LayerTable()
                    AddObject(lt, ObjectId.Null)
                    _layerTableId = lt.ObjectId
                    Dim st As New TextStyleTable()
                    AddObject(st, ObjectId.Null)
                    _textStyleTableId = st.ObjectId
                    Dim ltt As New LinetypeTable()
                    AddObject(ltt, ObjectId.Null)
                    _linetypeTableId = ltt.ObjectId
                    Dim rt As New RegAppTable()
                    AddObject(rt, ObjectId.Null)
                    _regAppTableId = rt.ObjectId

                    For Each n In {"ByBlock", "ByLayer", "Continuous"}
                        ltt.Add(New LinetypeTableRecord() With {.Name = n})
                    Next
                    Dim layer0 As New LayerTableRecord() With {.Name = "0"}
                    lt.Add(layer0)
                    _clayer = layer0.ObjectId
                    st.Add(New TextStyleTableRecord() With {.Name = "Standard"})
                    rt.Add(New RegAppTableRecord() With {.Name = "ACAD"})

                    Dim nod As New DBDictionary()
                    AddObject(nod, ObjectId.Null)
                    _namedObjectsDictionaryId = nod.ObjectId
                    Dim layouts As New DBDictionary()
                    nod.SetAt("ACAD_LAYOUT", layouts)
                    _layoutDictionaryId = layouts.ObjectId

                    Dim ms As New BlockTableRecord() With {.Name = BlockTableRecord.ModelSpace}
                    bt.Add(ms)
                    Dim ps As New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace}
                    bt.Add(ps)
                    Dim lm As New Layout() With {.LayoutName = "Model"}
                    layouts.SetAt("Model", lm)
                    lm.BlockTableRecordId = ms.ObjectId
                    ms._layoutId = lm.ObjectId
                    Dim l1 As New Layout() With {.LayoutName = "Layout1"}
                    layouts.SetAt("Layout1", l1)
                    l1.BlockTableRecordId = ps.ObjectId
                    ps._layoutId = l1.ObjectId
                End Sub)
            ' the objects of a new drawing are closed
            For Each o In _objects.Values
                o._state.Close()
            Next
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _blockTableId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return _layerTableId
            End Get
        End Property

        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return _regAppTableId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return _textStyleTableId
            End Get
        End Property

        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return _linetypeTableId
            End Get
        End Property

        ''' <summary>The root dictionary of the drawing's named objects.</summary>
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return _namedObjectsDictionaryId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return _layoutDictionaryId
            End Get
        End Property

        ''' <summary>The dictionary of the drawing's materials ("ACAD_MATERIAL" in the named objects
        ''' dictionary; made when first asked for).</summary>
        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Return NamedDictionaryId("ACAD_MATERIAL", True)
            End Get
        End Property

        ''' <summary>The dictionary of that name in the named objects dictionary: made when missing with
        ''' create, else Null when missing.</summary>
        Friend Function NamedDictionaryId(name As String, create As Boolean) As ObjectId
            If _namedObjectsDictionaryId.IsNull Then Return ObjectId.Null
            Dim nod = DirectCast(_namedObjectsDictionaryId.Target, DBDictionary)
            If Not nod.Contains(name) Then
                If Not create Then Return ObjectId.Null
                DBObject.RunInternal(Sub() nod.SetAt(name, New DBDictionary()))
            End If
            Return nod.GetAt(name)
        End Function

        ''' <summary>The current layer.</summary>
        Public Property Clayer As ObjectId
            Get
                Return _clayer
            End Get
            Set(value As ObjectId)
                If value.IsNull OrElse value.Database IsNot Me OrElse Not TypeOf value.Target Is LayerTableRecord Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput)
                _clayer = value
            End Set
        End Property

        ''' <summary>The file the database was read from or last saved to ("" for a new drawing).</summary>
        Public ReadOnly Property Filename As String = ""

        Public ReadOnly Property IsDisposed As Boolean

        ''' <summary>What the last ReadDwgFile left out ("2 SPLINE, 1 DIMENSION"; "" when nothing).</summary>
        Friend Property SkippedOnRead As String = ""

        ''' <summary>The id of the object with the given handle (erased objects too). The stand-in makes no
        ''' ids without objects, so an unknown handle is an error also with createIfNotFound.</summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim o As DBObject = Nothing
            If _objects.TryGetValue(objHandle.Value, o) Then Return New ObjectId(o)
            Throw DbError.Make(Teigha.Runtime.ErrorStatus.UnknownHandle, objHandle.ToString())
        End Function

        ' ---------------- files (drawings are stored as ASCII DXF, see DrawingFiles) ----------------

        ''' <summary>Reads the drawing file (ASCII DXF, whatever its extension) into this database, which
        ''' gets the file's objects with their handles, tables, blocks, dictionaries and XData.</summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            If String.IsNullOrEmpty(fileName) Then Throw New ArgumentNullException(NameOf(fileName))
            Dim full = IO.Path.GetFullPath(fileName)
            If Not IO.File.Exists(full) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.FileNotFound, full)
            Dim text As String
            Using st As New IO.FileStream(full, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using rd As New IO.StreamReader(st, System.Text.Encoding.UTF8, True)
                    text = rd.ReadToEnd()
                End Using
            End Using
            ClearAll()
            DxfReader.Read(Me, text)
            _Filename = full
        End Sub

        ''' <summary>Writes the drawing to the file as ASCII DXF (whatever the extension and version asked for).</summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            If String.IsNullOrEmpty(fileName) Then Throw New ArgumentNullException(NameOf(fileName))
            Dim full = IO.Path.GetFullPath(fileName)
            IO.File.WriteAllText(full, DxfWriter.Write(Me), New System.Text.UTF8Encoding(False))
            _Filename = full
        End Sub

        ''' <summary>Copies the objects into the model space of the output database (moved so that basePoint
        ''' comes to the origin), with the layers, linetypes, styles, blocks and applications they use;
        ''' records that the output has already are kept or replaced as cloning says.</summary>
        Public Sub Wblock(outputDatabase As Database, outObjIds As ObjectIdCollection, basePoint As Teigha.Geometry.Point3d, cloning As DuplicateRecordCloning)
            If outputDatabase Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            Dim target = outputDatabase.ModelSpaceRecord()
            Dim move = Teigha.Geometry.Matrix3d.Displacement(Teigha.Geometry.Point3d.Origin - basePoint)
            DbCloner.CloneEntities(Me, outObjIds.Cast(Of ObjectId)(), outputDatabase, target, cloning, Nothing, move)
        End Sub

        ''' <summary>Copies the objects into the block (of this or another database) with the records they
        ''' use; mapping gets the pairs of source and copy.</summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            If id.IsNull OrElse Not TypeOf id.Target Is BlockTableRecord Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "owner must be a block")
            DbCloner.CloneEntities(Me, identifiers.Cast(Of ObjectId)(), id.Database, DirectCast(id.Target, BlockTableRecord), cloning, mapping, Nothing)
        End Sub

        ''' <summary>Defines (or redefines) the block of that name from the model space of the other database,
        ''' with the records its entities use. A drawing whose model space is empty but that defines a block
        ''' of that name gives that block's entities.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            If String.IsNullOrEmpty(blockName) OrElse dataBase Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput)
            Return DbCloner.InsertBlock(Me, blockName, dataBase)
        End Function

        ''' <summary>Loads the linetypes of the .lin file whose names match linetypeName (wildcards "*" and
        ''' "?"); the file is looked for as given, in the drawing's folder and in the host's support paths
        ''' (the host's own ACAD.lin is built in). A linetype that is loaded already, or none matching, is an error.</summary>
        Public Sub LoadLineTypeFile(linetypeName As String, filename As String)
            Dim text = LinFiles.ReadLinFile(filename, Me)
            Dim defs = LinFiles.Parse(text)
            Dim pattern = "^" & System.Text.RegularExpressions.Regex.Escape(If(linetypeName, "")).Replace("\*", ".*").Replace("\?", ".") & "$"
            Dim matching = defs.Where(Function(d) System.Text.RegularExpressions.Regex.IsMatch(d.Item1, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)).ToList()
            If matching.Count = 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.KeyNotFound, "linetype " & linetypeName & " in " & filename)
            Dim table = DirectCast(_linetypeTableId.Target, LinetypeTable)
            For Each d In matching
                If table.Has(d.Item1) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.DuplicateRecordName, d.Item1)
            Next
            DBObject.RunInternal(Sub()
                                     For Each d In matching
                                         table.Add(New LinetypeTableRecord() With {.Name = d.Item1, ._comments = d.Item2, ._pattern = d.Item3})
                                     Next
                                 End Sub)
            For Each d In matching
                Dim r = table.FindRecord(d.Item1)
                If _tm.TopTransaction Is Nothing Then r._state.Close()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub

        ' ---------------- internals ----------------

        ''' <summary>Adds an object to the database: gives it the next handle and its owner, notes it in the
        ''' top transaction and raises ObjectAppended.</summary>
        Friend Sub AddObject(obj As DBObject, ownerId As ObjectId)
            If obj._db IsNot Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.AlreadyInDb)
            obj._db = Me
            obj._handle = _nextHandle
            _nextHandle += 1
            obj._ownerId = ownerId
            obj._erased = False
            _objects(obj._handle) = obj
            obj._state.WriteEnabled = True
            Dim top = _tm.TopTransaction
            If top IsNot Nothing Then top.NoteAdded(obj)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
        End Sub

        ''' <summary>Adds an object read from a drawing file: with its handle when that is free (else the
        ''' next one), closed, without owner (set later) and without events.</summary>
        Friend Sub AddObjectAt(obj As DBObject, handle As Long)
            If handle <= 0 OrElse _objects.ContainsKey(handle) Then
                handle = _nextHandle
            End If
            obj._db = Me
            obj._handle = handle
            If handle >= _nextHandle Then _nextHandle = handle + 1
            obj._erased = False
            _objects(handle) = obj
        End Sub

        ''' <summary>Empties the database (before a drawing file is read into it).</summary>
        Friend Sub ClearAll()
            For Each o In _objects.Values
                o._db = Nothing
            Next
            _objects.Clear()
            _nextHandle = 1
            _blockTableId = ObjectId.Null
            _layerTableId = ObjectId.Null
            _regAppTableId = ObjectId.Null
            _textStyleTableId = ObjectId.Null
            _linetypeTableId = ObjectId.Null
            _layoutDictionaryId = ObjectId.Null
            _namedObjectsDictionaryId = ObjectId.Null
            _clayer = ObjectId.Null
        End Sub

        ''' <summary>The objects in the order of their handles.</summary>
        Friend Function AllObjects() As List(Of DBObject)
            Return _objects.OrderBy(Function(kv) kv.Key).Select(Function(kv) kv.Value).ToList()
        End Function

        Friend Function ModelSpaceRecord() As BlockTableRecord
            Return DirectCast(DirectCast(_blockTableId.Target, BlockTable).FindRecord(BlockTableRecord.ModelSpace), BlockTableRecord)
        End Function

        ''' <summary>Takes an object out again (abort of the transaction that added it).</summary>
        Friend Sub RemoveObject(obj As DBObject)
            If obj._db IsNot Me Then Return
            _objects.Remove(obj._handle)
            obj._db = Nothing
            obj._ownerId = ObjectId.Null
            obj._state = New DBObject.OpenState()
        End Sub

        Friend Sub OnObjectErased(obj As DBObject, erased As Boolean)
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(obj, erased))
        End Sub

        Friend Sub OnObjectModified(obj As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(obj))
        End Sub

        Friend Function HasRegApp(name As String) As Boolean
            If _regAppTableId.IsNull Then Return False
            Return DirectCast(_regAppTableId.Target, RegAppTable).Has(name)
        End Function

        ' ---------------- undo (host side: the host's UNDO command) ----------------

        Private ReadOnly _undoGroups As New List(Of UndoGroup)

        ''' <summary>Starts recording the changes that transactions commit, for the command's UNDO; False
        ''' when a recording runs already (a command inside a command records into the outer one).</summary>
        Friend Function BeginUndoGroup(commandName As String) As Boolean
            If _tm.Recording IsNot Nothing Then Return False
            _tm.Recording = New UndoGroup(commandName)
            Return True
        End Function

        ''' <summary>Ends the recording; a command that changed something can be undone.</summary>
        Friend Sub EndUndoGroup()
            Dim g = _tm.Recording
            _tm.Recording = Nothing
            If g IsNot Nothing AndAlso (g.Added.Count > 0 OrElse g.Snapshots.Count > 0) Then _undoGroups.Add(g)
        End Sub

        ''' <summary>Undoes the last recorded command: the objects it added are taken back (erased, as the
        ''' host's unappend does, without ObjectErased), the objects it changed get their state from before
        ''' it, then ObjectErased is raised for those whose erase is undone and ObjectModified for the
        ''' others. Answers the command's name; Nothing when nothing is left to undo.</summary>
        Friend Function UndoLastGroup() As String
            If _undoGroups.Count = 0 Then Return Nothing
            Dim g = _undoGroups(_undoGroups.Count - 1)
            _undoGroups.RemoveAt(_undoGroups.Count - 1)
            For Each o In g.Added
                If o._db Is Me Then o._erased = True
            Next
            Dim restored As New List(Of Tuple(Of DBObject, Boolean))
            For Each kv In g.Snapshots
                If kv.Key._db IsNot Me Then Continue For
                Dim wasErased = kv.Key._erased
                kv.Key.RestoreState(kv.Value)
                restored.Add(Tuple.Create(kv.Key, wasErased <> kv.Key._erased))
            Next
            For Each r In restored
                If r.Item2 Then OnObjectErased(r.Item1, r.Item1._erased) Else OnObjectModified(r.Item1)
            Next
            Return g.CommandName
        End Function

        Friend Function FindLayer(name As String) As LayerTableRecord
            If _layerTableId.IsNull OrElse name Is Nothing Then Return Nothing
            Return DirectCast(DirectCast(_layerTableId.Target, LayerTable).FindRecord(name), LayerTableRecord)
        End Function
    End Class

    ''' <summary>Host side: the changes of one command, for UNDO: the objects it added and the state of
    ''' each object it changed from before its first change.</summary>
    Friend NotInheritable Class UndoGroup
        Friend ReadOnly CommandName As String
        Friend ReadOnly Added As New List(Of DBObject)
        Friend ReadOnly Snapshots As New List(Of KeyValuePair(Of DBObject, DBObject))
        Private ReadOnly _noted As New HashSet(Of DBObject)

        Friend Sub New(commandName As String)
            Me.CommandName = commandName
        End Sub

        Friend Sub NoteAdded(o As DBObject)
            If _noted.Add(o) Then Added.Add(o)
        End Sub

        ''' <summary>Keeps the state before the change, unless the group has the object already.</summary>
        Friend Sub NoteChanged(o As DBObject, before As DBObject)
            If _noted.Add(o) Then Snapshots.Add(New KeyValuePair(Of DBObject, DBObject)(o, before))
        End Sub
    End Class

    ''' <summary>The transactions of one database (a stack; the last started is the top transaction).</summary>
    Public Class TransactionManager
        Private ReadOnly _stack As New List(Of Transaction)

        ''' <summary>Where the committed changes go for UNDO while the host records a command; else Nothing.</summary>
        Friend Recording As UndoGroup

        Friend Sub New()
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            _stack.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                If _stack.Count = 0 Then Return Nothing
                Return _stack(_stack.Count - 1)
            End Get
        End Property

        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return _stack.Count
            End Get
        End Property

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Dim top = TopTransaction
            If top Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NoActiveTransactions)
            top.AddNewlyCreatedDBObject(obj, add)
        End Sub

        Friend Function IsActive(t As Transaction) As Boolean
            Return _stack.Contains(t)
        End Function

        ''' <summary>Ends the top transaction t. commit: its changes pass to the outer transaction (or
        ''' stay, for the outermost); otherwise they are undone. The outermost end closes every object
        ''' and raises ObjectModified for the changed ones.</summary>
        Friend Sub EndTransaction(t As Transaction, commit As Boolean)
            If TopTransaction IsNot t Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotTopTransaction)
            _stack.RemoveAt(_stack.Count - 1)
            Dim parent = TopTransaction
            If commit Then
                If parent IsNot Nothing Then
                    t.MergeInto(parent)
                    Return
                End If
                If Recording IsNot Nothing Then t.NoteUndo(Recording)
                Dim modified As New List(Of DBObject)
                For Each o In t.Opened
                    If o._state.Modified AndAlso Not o._erased AndAlso Not t.Added.Contains(o) AndAlso o._db IsNot Nothing Then modified.Add(o)
                    o._state.Close()
                Next
                For Each o In modified
                    o._db.OnObjectModified(o)
                Next
            Else
                t.Undo()
                For Each o In t.Opened
                    If parent IsNot Nothing AndAlso parent.HasOpened(o) Then Continue For
                    o._state.Close()
                Next
            End If
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly _tm As TransactionManager
        Private _ended As Boolean
        Friend ReadOnly Opened As New List(Of DBObject)
        Private ReadOnly _openedSet As New HashSet(Of DBObject)
        Friend ReadOnly Added As New HashSet(Of DBObject)
        Private ReadOnly _addedOrder As New List(Of DBObject)
        Private ReadOnly _snapshots As New Dictionary(Of DBObject, DBObject)

        Friend Sub New(tm As TransactionManager)
            _tm = tm
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If _IsDisposed OrElse _ended Then Throw New ObjectDisposedException("Transaction")
            If id.IsNull Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectId)
            If Not id.IsValid Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput)
            Dim o = id.Target
            If o._erased AndAlso Not openErased Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.WasErased)
            NoteOpened(o, mode)
            Return o
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If _IsDisposed OrElse _ended Then Throw New ObjectDisposedException("Transaction")
            If obj Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            If add Then
                If _openedSet.Add(obj) Then Opened.Add(obj)
                obj._state.Resident = True
            Else
                If _openedSet.Remove(obj) Then Opened.Remove(obj)
                obj._state.Resident = False
            End If
        End Sub

        Public Sub Commit()
            If _IsDisposed OrElse _ended Then Throw New ObjectDisposedException("Transaction")
            _tm.EndTransaction(Me, True)
            _ended = True
        End Sub

        Public Sub Abort()
            If _IsDisposed OrElse _ended Then Throw New ObjectDisposedException("Transaction")
            _tm.EndTransaction(Me, False)
            _ended = True
        End Sub

        ''' <summary>Ends the transaction; a transaction that was not committed is aborted. A second
        ''' Dispose does nothing.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _IsDisposed Then Return
            If Not _ended AndAlso _tm.IsActive(Me) Then
                ' inner transactions left open end with this one
                Do While _tm.TopTransaction IsNot Me
                    _tm.TopTransaction.Dispose()
                Loop
                Abort()
            End If
            _ended = True
            _IsDisposed = True
        End Sub

        ' ---------------- internals ----------------

        Friend Sub NoteOpened(o As DBObject, mode As OpenMode)
            If _openedSet.Add(o) Then Opened.Add(o)
            o._state.Resident = True
            If mode = OpenMode.ForWrite Then
                If Not _snapshots.ContainsKey(o) AndAlso Not Added.Contains(o) Then
                    _snapshots(o) = o.CaptureState()
                End If
                o._state.WriteEnabled = True
            End If
        End Sub

        Friend Sub NoteAdded(o As DBObject)
            Added.Add(o)
            _addedOrder.Add(o)
            If _openedSet.Add(o) Then Opened.Add(o)
            o._state.Resident = True
        End Sub

        Friend Function HasOpened(o As DBObject) As Boolean
            Return _openedSet.Contains(o)
        End Function

        Friend Sub MergeInto(parent As Transaction)
            For Each o In Opened
                If parent._openedSet.Add(o) Then parent.Opened.Add(o)
            Next
            For Each o In _addedOrder
                parent.Added.Add(o)
                parent._addedOrder.Add(o)
            Next
            For Each kv In _snapshots
                If Not parent._snapshots.ContainsKey(kv.Key) AndAlso Not parent.Added.Contains(kv.Key) Then parent._snapshots(kv.Key) = kv.Value
            Next
        End Sub

        ''' <summary>Hands the objects this (outermost, committed) transaction added and the states before
        ''' the changes of those it changed to the command's undo group.</summary>
        Friend Sub NoteUndo(group As UndoGroup)
            For Each o In _addedOrder
                group.NoteAdded(o)
            Next
            For Each kv In _snapshots
                If kv.Key._state.Modified Then group.NoteChanged(kv.Key, kv.Value)
            Next
        End Sub

        ''' <summary>Undoes the changes of this transaction: restores the objects it opened for write and
        ''' takes out the objects it added.</summary>
        Friend Sub Undo()
            For Each kv In _snapshots
                kv.Key.RestoreState(kv.Value)
            Next
            For i = _addedOrder.Count - 1 To 0 Step -1
                Dim o = _addedOrder(i)
                If o._db IsNot Nothing Then o._db.RemoveObject(o)
            Next
        End Sub
    End Class

    ''' <summary>The host program's services: its product name and the working database.</summary>
    Public Class HostApplicationServices
        Private Shared ReadOnly s_current As New HostApplicationServices()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As HostApplicationServices
            Get
                Return s_current
            End Get
        End Property

        ''' <summary>The product name of the host program.</summary>
        Public ReadOnly Property Product As String
            Get
                Return "CadHost"
            End Get
        End Property

        ''' <summary>The database the host works on (the active document's); set by the host.</summary>
        Public Shared Property WorkingDatabase As Database

        ''' <summary>The host's support paths (";"-separated); set by the host's application part.</summary>
        Friend Shared Property SupportPathProvider As Func(Of String)

        ''' <summary>The full name of a file: as given (absolute, or from the current folder), else in the
        ''' drawing's folder, else in the host's support paths. A file found nowhere is an error.</summary>
        Public Function FindFile(fileName As String, database As Database, hint As FindFileHint) As String
            If String.IsNullOrEmpty(fileName) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.FileNotFound, "")
            If IO.File.Exists(fileName) Then Return IO.Path.GetFullPath(fileName)
            Dim folders As New List(Of String)
            If database IsNot Nothing AndAlso Not String.IsNullOrEmpty(database.Filename) Then folders.Add(IO.Path.GetDirectoryName(database.Filename))
            If SupportPathProvider IsNot Nothing Then folders.AddRange(If(SupportPathProvider(), "").Split(";"c).Select(Function(f) f.Trim()).Where(Function(f) f.Length > 0))
            For Each f In folders
                Dim full = IO.Path.Combine(f, IO.Path.GetFileName(fileName))
                If IO.File.Exists(full) Then Return IO.Path.GetFullPath(full)
            Next
            Throw DbError.Make(Teigha.Runtime.ErrorStatus.FileNotFound, fileName)
        End Function
    End Class

    Public Enum FindFileHint
        [Default] = 0
    End Enum

End Namespace

' Stand-in for the CAD host's symbol tables (blocks, layers, text styles, linetypes, registered
' applications) and their records, the dictionaries (DBDictionary, Xrecord) and the materials kept in one,
' layouts with the layout manager that makes, clones and deletes them, and the draw order table of a block.
Namespace Teigha.DatabaseServices

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend _records As New List(Of ObjectId)

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _records = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_records))
        End Sub

        ''' <summary>The record of that name (names compare case-insensitively), erased records left out.</summary>
        Friend Function FindRecord(name As String) As SymbolTableRecord
            For Each id In _records
                Dim r = DirectCast(id.Target, SymbolTableRecord)
                If Not r._erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Return Nothing
        End Function

        Public Function Has(name As String) As Boolean
            Return FindRecord(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = FindRecord(name)
                If r Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.KeyNotFound, name)
                Return r.ObjectId
            End Get
        End Property

        Public Function Add(value As SymbolTableRecord) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            If value Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            If String.IsNullOrEmpty(value.Name) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "record without name")
            If FindRecord(value.Name) IsNot Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.DuplicateRecordName, value.Name)
            _db.AddObject(value, ObjectId)
            _records.Add(value.ObjectId)
            Return value.ObjectId
        End Function

        ''' <summary>The ids of the records that are not erased.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _records.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private _name As String = ""

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _name = value
            End Set
        End Property
    End Class

    Public NotInheritable Class BlockTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class RegAppTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Private _isFrozen As Boolean
        Private _isOff As Boolean
        Private _isPlottable As Boolean = True
        Private _color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 7)
        Private _linetypeId As ObjectId
        Private _lineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Private _transparency As Teigha.Colors.Transparency

        Public Property Color As Teigha.Colors.Color
            Get
                Return _color
            End Get
            Set(value As Teigha.Colors.Color)
                AssertWriteEnabled()
                _color = value
            End Set
        End Property

        ''' <summary>The layer's linetype (Null: Continuous).</summary>
        Public Property LinetypeObjectId As ObjectId
            Get
                Return _linetypeId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                If Not value.IsNull AndAlso Not TypeOf value.Target Is LinetypeTableRecord Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no linetype")
                _linetypeId = value
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return _lineWeight
            End Get
            Set(value As LineWeight)
                AssertWriteEnabled()
                _lineWeight = value
            End Set
        End Property

        Public Property Transparency As Teigha.Colors.Transparency
            Get
                Return _transparency
            End Get
            Set(value As Teigha.Colors.Transparency)
                AssertWriteEnabled()
                _transparency = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Property IsFrozen As Boolean
            Get
                Return _isFrozen
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _isFrozen = value
            End Set
        End Property

        Public Property IsOff As Boolean
            Get
                Return _isOff
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _isOff = value
            End Set
        End Property

        Public Property IsPlottable As Boolean
            Get
                Return _isPlottable
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _isPlottable = value
            End Set
        End Property
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Public Sub New()
        End Sub
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord

        ''' <summary>The description and the pattern line (as in a .lin file), for drawing files.</summary>
        Friend _comments As String = ""
        Friend _pattern As String = ""

        Public Sub New()
        End Sub
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord

        Public Sub New()
        End Sub
    End Class

    ''' <summary>A block definition: model space, paper space or a named block; holds its entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend _entities As New List(Of ObjectId)
        Friend _layoutId As ObjectId
        Friend _drawOrderTableId As ObjectId
        ' kinds of block a drawing file can bring (none of them is made in memory)
        Friend _isAProxy As Boolean
        Friend _isDynamicBlock As Boolean
        Friend _isFromExternalReference As Boolean

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _entities = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(_entities))
            If forClone Then
                _layoutId = Teigha.DatabaseServices.ObjectId.Null
                _drawOrderTableId = Teigha.DatabaseServices.ObjectId.Null
            End If
        End Sub

        ''' <summary>Adds the entity to the database as an entity of this block.</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            If entity Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            _db.AddObject(entity, ObjectId)
            _entities.Add(entity.ObjectId)
            Return entity.ObjectId
        End Function

        ''' <summary>The ids of the entities that are not erased, in the order they were added.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _entities.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not _layoutId.IsNull
            End Get
        End Property

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return _layoutId
            End Get
        End Property

        ''' <summary>Anonymous blocks ("*U…", "*D…", …); model and paper space are not anonymous.</summary>
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return _isAProxy
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return _isDynamicBlock
            End Get
        End Property

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return _isFromExternalReference
            End Get
        End Property

        ''' <summary>The draw order table of the block (made when first asked for).</summary>
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If _db Is Nothing Then Return Teigha.DatabaseServices.ObjectId.Null
                If _drawOrderTableId.IsNull OrElse Not _drawOrderTableId.IsValid Then
                    Dim t As New DrawOrderTable(ObjectId)
                    Dim db = _db
                    DBObject.RunInternal(Sub() db.AddObject(t, ObjectId))
                    _drawOrderTableId = t.ObjectId
                End If
                Return _drawOrderTableId
            End Get
        End Property
    End Class

    ''' <summary>The draw order of the entities of one block (first = drawn first = bottom).</summary>
    Public Class DrawOrderTable
        Inherits DBObject

        Private ReadOnly _blockId As ObjectId
        Friend _order As New List(Of ObjectId)

        Friend Sub New(blockId As ObjectId)
            _blockId = blockId
        End Sub

        Friend ReadOnly Property BlockIdInternal As ObjectId
            Get
                Return _blockId
            End Get
        End Property

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _order = New List(Of ObjectId)(_order)
        End Sub

        ''' <summary>The block's entities in draw order: moved ones as placed, the others in their order of addition.</summary>
        Private Function FullOrder() As List(Of ObjectId)
            Dim blk = DirectCast(_blockId.Target, BlockTableRecord)
            Dim result As New List(Of ObjectId)(_order.Where(Function(id) blk._entities.Contains(id)))
            For Each id In blk._entities
                If Not result.Contains(id) Then result.Add(id)
            Next
            Return result
        End Function

        ''' <summary>The block's entities (not erased) in draw order, the first drawn first (the mask is not used).</summary>
        Public Function GetFullDrawOrder(honorSortentsMask As Byte) As ObjectIdCollection
            Return New ObjectIdCollection(FullOrder().Where(Function(id) Not id.IsErased).ToArray())
        End Function

        Public Sub MoveToBottom(objectIds As ObjectIdCollection)
            MoveTo(objectIds, True)
        End Sub

        Public Sub MoveToTop(objectIds As ObjectIdCollection)
            MoveTo(objectIds, False)
        End Sub

        ''' <summary>Puts the objects, in their given order, under (bottom) or over all the others of the block.</summary>
        Private Sub MoveTo(objectIds As ObjectIdCollection, bottom As Boolean)
            AssertWriteEnabled()
            Dim full = FullOrder()
            Dim moved As New List(Of ObjectId)
            For Each id As ObjectId In objectIds
                If Not full.Contains(id) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "object not in the block")
                If Not moved.Contains(id) Then moved.Add(id)
            Next
            full.RemoveAll(Function(id) moved.Contains(id))
            _order = If(bottom, moved.Concat(full), full.Concat(moved)).ToList()
        End Sub

    End Class

    Public Structure DBDictionaryEntry
        Private ReadOnly _key As String
        Private ReadOnly _value As ObjectId

        Public Sub New(key As String, value As ObjectId)
            _key = key
            _value = value
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        Public ReadOnly Property Value As ObjectId
            Get
                Return _value
            End Get
        End Property
    End Structure

    ''' <summary>A dictionary of named objects (keys compare case-insensitively).</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend _entries As New List(Of KeyValuePair(Of String, ObjectId))

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            _entries = If(forClone, New List(Of KeyValuePair(Of String, ObjectId)), New List(Of KeyValuePair(Of String, ObjectId))(_entries))
        End Sub

        Private Function IndexOfKey(key As String) As Integer
            Return _entries.FindIndex(Function(kv) String.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not kv.Value.IsErased)
        End Function

        Public Function Contains(entryName As String) As Boolean
            Return IndexOfKey(entryName) >= 0
        End Function

        Public Function GetAt(entryName As String) As ObjectId
            Dim i = IndexOfKey(entryName)
            If i < 0 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.KeyNotFound, entryName)
            Return _entries(i).Value
        End Function

        ''' <summary>Adds the object under the key (to the database when it is not in it yet); an object that
        ''' had the key before is erased.</summary>
        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            If newValue Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            If String.IsNullOrEmpty(searchKey) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "empty key")
            If newValue._db Is Nothing Then
                _db.AddObject(newValue, ObjectId)
            ElseIf newValue._db IsNot _db Then
                Throw DbError.Make(Teigha.Runtime.ErrorStatus.WrongDatabase)
            End If
            Dim i = IndexOfKey(searchKey)
            Dim entry = New KeyValuePair(Of String, ObjectId)(searchKey, newValue.ObjectId)
            If i >= 0 Then
                Dim old = _entries(i).Value.Target
                _entries(i) = entry
                If old IsNot newValue AndAlso Not old._erased Then
                    old._erased = True
                    _db.OnObjectErased(old, True)
                End If
            Else
                _entries.Add(entry)
            End If
            Return newValue.ObjectId
        End Function

        ''' <summary>The entries (key and id) of the objects that are not erased.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _entries.Where(Function(kv) Not kv.Value.IsErased).Select(Function(kv) New DBDictionaryEntry(kv.Key, kv.Value)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject

        Private _data As List(Of TypedValue)

        Public Sub New()
        End Sub

        Friend Overrides Sub CopyOwnedData(forClone As Boolean)
            MyBase.CopyOwnedData(forClone)
            If _data IsNot Nothing Then _data = New List(Of TypedValue)(_data)
        End Sub

        Friend WriteOnly Property DataInternal As List(Of TypedValue)
            Set(value As List(Of TypedValue))
                _data = value
            End Set
        End Property

        Public Property Data As ResultBuffer
            Get
                If _data Is Nothing OrElse _data.Count = 0 Then Return Nothing
                Return New ResultBuffer(_data.ToArray())
            End Get
            Set(value As ResultBuffer)
                AssertWriteEnabled()
                _data = If(value Is Nothing, Nothing, New List(Of TypedValue)(value.AsArray()))
            End Set
        End Property
    End Class

    ''' <summary>A material of the drawing (its name and diffuse colour), kept in the material dictionary.</summary>
    Public Class Material
        Inherits DBObject

        Private _name As String = ""
        Private _diffuseColor As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)

        Public Sub New()
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _name = value
            End Set
        End Property

        ''' <summary>The colour of the lit surface (by layer: the entity's colour).</summary>
        Public Property DiffuseColor As Teigha.Colors.Color
            Get
                Return _diffuseColor
            End Get
            Set(value As Teigha.Colors.Color)
                AssertWriteEnabled()
                _diffuseColor = value
            End Set
        End Property
    End Class

    Public MustInherit Class PlotSettings
        Inherits DBObject

        Friend _plotConfigurationName As String = "None"

        Public ReadOnly Property PlotConfigurationName As String
            Get
                Return _plotConfigurationName
            End Get
        End Property

        ''' <summary>Takes the plot settings of the other layout or plot settings.</summary>
        Public Sub CopyFrom(otherObject As DBObject)
            ' Only the plot device name is taken over here, since it is the one plot value this
            ' stub keeps. The host's CopyFrom takes every plot setting of the other object.
            AssertWriteEnabled()
            _plotConfigurationName = DirectCast(otherObject, PlotSettings)._plotConfigurationName
        End Sub
    End Class

    ''' <summary>A layout (the model tab or a paper space sheet) and the block that holds its entities.</summary>
    Public Class Layout
        Inherits PlotSettings

        Private _layoutName As String = ""
        Private _blockTableRecordId As ObjectId

        Public Sub New()
        End Sub

        Public Property LayoutName As String
            Get
                Return _layoutName
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _layoutName = value
            End Set
        End Property

        Public Property BlockTableRecordId As ObjectId
            Get
                Return _blockTableRecordId
            End Get
            Friend Set(value As ObjectId)
                _blockTableRecordId = value
            End Set
        End Property
    End Class

    ''' <summary>The layouts of the working database: made, cloned and deleted with their paper space blocks.</summary>
    Public NotInheritable Class LayoutManager
        Private Shared ReadOnly s_current As New LayoutManager()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return s_current
            End Get
        End Property

        Private Shared ReadOnly Property Db As Database
            Get
                Dim d = HostApplicationServices.WorkingDatabase
                If d Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase, "no working database")
                Return d
            End Get
        End Property

        ''' <summary>Makes a layout with a paper space block of its own; the layout's id.</summary>
        Public Function CreateLayout(newLayoutName As String) As ObjectId
            Dim d = Db
            Dim layouts = DirectCast(d.LayoutDictionaryId.Target, DBDictionary)
            If String.IsNullOrEmpty(newLayoutName) OrElse layouts.Contains(newLayoutName) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.DuplicateRecordName, newLayoutName)
            Dim bt = DirectCast(d.BlockTableId.Target, BlockTable)
            Dim n = 0
            Do While bt.Has(BlockTableRecord.PaperSpace & n.ToString())
                n += 1
            Loop
            Dim btr As New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace & n.ToString()}
            Dim layout As New Layout() With {.LayoutName = newLayoutName}
            DBObject.RunInternal(
                Sub()
                    bt.Add(btr)
                    layouts.SetAt(newLayoutName, layout)
                End Sub)
            layout.BlockTableRecordId = btr.ObjectId
            btr._layoutId = layout.ObjectId
            Return layout.ObjectId
        End Function

        ''' <summary>Copies the layout with its entities and plot settings as newName.</summary>
        Public Sub CloneLayout(layout As Layout, newName As String, tabOrder As Integer)
            ' The tabOrder argument is never read in this stub, so the new layout gets no tab
            ' position from it. The host's CloneLayout places the new tab at that position.
            Dim newLayout = DirectCast(CreateLayout(newName).Target, Layout)
            DBObject.RunInternal(Sub() newLayout.CopyFrom(layout))
            Dim target = DirectCast(newLayout.BlockTableRecordId.Target, BlockTableRecord)
            ' copied with what they own (a block reference's attributes)
            DbCloner.CloneEntities(layout.Database, DirectCast(layout.BlockTableRecordId.Target, BlockTableRecord).Cast(Of ObjectId)(), layout.Database, target, DuplicateRecordCloning.Ignore, Nothing, Nothing)
        End Sub

        ''' <summary>Erases the layout and its paper space block with its entities.</summary>
        Public Sub DeleteLayout(layoutName As String)
            Dim layouts = DirectCast(Db.LayoutDictionaryId.Target, DBDictionary)
            Dim layout = DirectCast(layouts.GetAt(layoutName).Target, Layout)
            Dim btr = DirectCast(layout.BlockTableRecordId.Target, BlockTableRecord)
            DBObject.RunInternal(
                Sub()
                    For Each id As ObjectId In btr
                        id.Target.Erase()
                    Next
                    btr.Erase()
                    layout.Erase()
                End Sub)
        End Sub
    End Class

End Namespace

' Stand-in for the CAD host's DBObject: the base of every object of a drawing database (identity, owner,
' open state, erase, extended data with the host's rules, extension dictionary, clone).
Namespace Teigha.DatabaseServices

    Public MustInherit Class DBObject
        Implements IDisposable

        ' --- identity and saved state (restored when a transaction is aborted) ---
        Friend _db As Database
        Friend _handle As Long
        Friend _ownerId As ObjectId
        Friend _erased As Boolean
        Friend _xdata As List(Of TypedValue)
        Friend _extDict As ObjectId

        ' --- open state (kept when a transaction is aborted) ---
        Friend _state As New OpenState()

        Friend NotInheritable Class OpenState
            Friend WriteEnabled As Boolean
            Friend Modified As Boolean
            Friend Resident As Boolean
            Friend Disposed As Boolean

            ''' <summary>Closes the object: not open for write, no changes noted, in no transaction.</summary>
            Friend Sub Close()
                WriteEnabled = False
                Modified = False
                Resident = False
            End Sub
        End Class

        ' Work the host does on owned sub-objects (attributes of a block reference, ...) skips the open check.
        <ThreadStatic> Private Shared s_internal As Integer

        Protected Sub New()
        End Sub

        Friend ReadOnly Property DatabaseInternal As Database
            Get
                Return _db
            End Get
        End Property

        Friend ReadOnly Property HandleValue As Long
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If _db Is Nothing Then Return Teigha.DatabaseServices.ObjectId.Null
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(_handle)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return _ownerId
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return _erased
            End Get
        End Property

        ''' <summary>True for an object that is not in a database or that is open for write.</summary>
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return _db Is Nothing OrElse _state.WriteEnabled
            End Get
        End Property

        Public ReadOnly Property IsTransactionResident As Boolean
            Get
                Return _db IsNot Nothing AndAlso _state.Resident
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _state.Disposed
            End Get
        End Property

        ''' <summary>Checks that the object may be changed and notes the change (for ObjectModified).</summary>
        Friend Sub AssertWriteEnabled()
            If _db Is Nothing Then Return
            If s_internal = 0 AndAlso Not _state.WriteEnabled Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotOpenForWrite)
            _state.Modified = True
        End Sub

        ''' <summary>Runs host work on owned sub-objects without the open check.</summary>
        Friend Shared Sub RunInternal(work As Action)
            s_internal += 1
            Try
                work()
            Finally
                s_internal -= 1
            End Try
        End Sub

        Public Sub UpgradeOpen()
            If _db Is Nothing OrElse _state.WriteEnabled Then Return
            Dim top = _db.TransactionManager.TopTransaction
            If top Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NoActiveTransactions)
            top.NoteOpened(Me, OpenMode.ForWrite)
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Overridable Sub [Erase](erasing As Boolean)
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            If _erased = erasing Then Return
            _erased = erasing
            _db.OnObjectErased(Me, erasing)
        End Sub

        ' ---------------- extended data ----------------

        ''' <summary>The extended data, Nothing when the object has none. Setting it replaces only the
        ''' groups of the applications in the buffer; a group of only "1001 app" removes that application.
        ''' Handles (1005) come back as hex strings.</summary>
        Public Property XData As ResultBuffer
            Get
                If _xdata Is Nothing OrElse _xdata.Count = 0 Then Return Nothing
                Return New ResultBuffer(_xdata.ToArray())
            End Get
            Set(value As ResultBuffer)
                AssertWriteEnabled()
                If value Is Nothing Then Return
                Dim items = value.AsArray()
                If items.Length = 0 Then Return
                If items(0).TypeCode <> 1001 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "extended data must start with group 1001")
                ' split the buffer into groups, one per application
                Dim groups As New List(Of List(Of TypedValue))
                For Each tv In items
                    If tv.TypeCode = 1001 Then
                        Dim app = CStr(tv.Value)
                        If _db IsNot Nothing AndAlso Not _db.HasRegApp(app) Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.RegappIdNotFound, app)
                        groups.Add(New List(Of TypedValue) From {New TypedValue(1001, app)})
                    Else
                        If tv.TypeCode < 1000 OrElse tv.TypeCode > 1071 Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "group code " & tv.TypeCode.ToString() & " is no extended data")
                        groups(groups.Count - 1).Add(NormalizeXDataValue(tv))
                    End If
                Next
                Dim current = SplitGroups(_xdata)
                For Each g In groups
                    Dim app = CStr(g(0).Value)
                    Dim idx = current.FindIndex(Function(c) String.Equals(CStr(c(0).Value), app, StringComparison.OrdinalIgnoreCase))
                    If g.Count = 1 Then
                        If idx >= 0 Then current.RemoveAt(idx)
                    ElseIf idx >= 0 Then
                        current(idx) = g
                    Else
                        current.Add(g)
                    End If
                Next
                Dim merged As New List(Of TypedValue)
                For Each g In current
                    merged.AddRange(g)
                Next
                _xdata = merged
            End Set
        End Property

        Private Shared Function SplitGroups(data As List(Of TypedValue)) As List(Of List(Of TypedValue))
            Dim result As New List(Of List(Of TypedValue))
            If data Is Nothing Then Return result
            For Each tv In data
                If tv.TypeCode = 1001 OrElse result.Count = 0 Then result.Add(New List(Of TypedValue))
                result(result.Count - 1).Add(tv)
            Next
            Return result
        End Function

        ''' <summary>Stores a value in the type the host keeps for its group code.</summary>
        Private Shared Function NormalizeXDataValue(tv As TypedValue) As TypedValue
            Dim v = tv.Value
            Select Case tv.TypeCode
                Case 1000, 1002, 1003
                    Return New TypedValue(tv.TypeCode, If(v Is Nothing, "", CStr(v)))
                Case 1005
                    If TypeOf v Is Handle Then Return New TypedValue(1005, DirectCast(v, Handle).ToString())
                    If TypeOf v Is ObjectId Then Return New TypedValue(1005, DirectCast(v, ObjectId).Handle.ToString())
                    If TypeOf v Is String Then Return New TypedValue(1005, Teigha.DatabaseServices.Handle.Parse(CStr(v)).ToString())
                    Return New TypedValue(1005, New Handle(CLng(v)).ToString())
                Case 1040, 1041, 1042
                    Return New TypedValue(tv.TypeCode, CDbl(v))
                Case 1070
                    Return New TypedValue(1070, CShort(v))
                Case 1071
                    Return New TypedValue(1071, CInt(v))
                Case Else
                    Return tv
            End Select
        End Function

        ' ---------------- extension dictionary ----------------

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return _extDict
            End Get
        End Property

        Public Sub CreateExtensionDictionary()
            If _db Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NotInDatabase)
            AssertWriteEnabled()
            If Not _extDict.IsNull AndAlso Not _extDict.IsErased Then Return
            Dim dict As New DBDictionary()
            _db.AddObject(dict, ObjectId)
            _extDict = dict.ObjectId
        End Sub

        ' ---------------- clone, undo state, dispose ----------------

        ''' <summary>A copy that is not in a database (erased objects can be cloned too).</summary>
        Public Overridable Function Clone() As Object
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            c.CopyOwnedData(True)
            c._db = Nothing
            c._handle = 0
            c._ownerId = Teigha.DatabaseServices.ObjectId.Null
            c._erased = False
            c._extDict = Teigha.DatabaseServices.ObjectId.Null
            c._state = New OpenState()
            Return c
        End Function

        ''' <summary>Makes the lists of a memberwise copy its own. forClone: the copy becomes a new object
        ''' (sub-objects in the database are not taken along).</summary>
        Friend Overridable Sub CopyOwnedData(forClone As Boolean)
            If _xdata IsNot Nothing Then _xdata = New List(Of TypedValue)(_xdata)
        End Sub

        Friend Function CaptureState() As DBObject
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            c.CopyOwnedData(False)
            Return c
        End Function

        Friend Sub RestoreState(snapshot As DBObject)
            Dim t = Me.GetType()
            Do While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    If f.Name = "_state" Then Continue For
                    f.SetValue(Me, f.GetValue(snapshot))
                Next
                t = t.BaseType
            Loop
        End Sub

        ''' <summary>The host hands out a wrapper per open: disposing one leaves the others and later opens of
        ''' a database object live, so only an object outside a database is disposed here.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _db Is Nothing Then _state.Disposed = True
        End Sub

        ''' <summary>Makes the COM object of a database object; registered by the host's application part.</summary>
        Public Shared Property AcadObjectFactory As Func(Of DBObject, Object)

        ''' <summary>The COM object of this object (host automation interface).</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                If AcadObjectFactory Is Nothing Then Throw New InvalidOperationException("no COM object factory registered")
                Return AcadObjectFactory(Me)
            End Get
        End Property

        ' ---------------- runtime class ----------------

        Private Shared ReadOnly s_classes As New Dictionary(Of Type, Teigha.Runtime.RXClass)

        ''' <summary>The host's class name and DXF name of a stand-in type (nearest known base type).</summary>
        Friend Shared Function ClassOf(t As Type) As Teigha.Runtime.RXClass
            SyncLock s_classes
                Dim c As Teigha.Runtime.RXClass = Nothing
                If s_classes.TryGetValue(t, c) Then Return c
                Dim names = ClassNames(t)
                Dim b = t
                Do While names Is Nothing AndAlso b.BaseType IsNot Nothing
                    b = b.BaseType
                    names = ClassNames(b)
                Loop
                If names Is Nothing Then names = {"AcDbObject", "OBJECT"}
                c = New Teigha.Runtime.RXClass(names(0), names(1))
                s_classes(t) = c
                Return c
            End SyncLock
        End Function

        Private Shared Function ClassNames(t As Type) As String()
            If t.Namespace <> "Teigha.DatabaseServices" Then Return Nothing
            Select Case t.Name
                Case "Polyline" : Return {"AcDbPolyline", "LWPOLYLINE"}
                Case "Polyline2d" : Return {"AcDb2dPolyline", "POLYLINE"}
                Case "Line" : Return {"AcDbLine", "LINE"}
                Case "Arc" : Return {"AcDbArc", "ARC"}
                Case "Circle" : Return {"AcDbCircle", "CIRCLE"}
                Case "DBPoint" : Return {"AcDbPoint", "POINT"}
                Case "DBText" : Return {"AcDbText", "TEXT"}
                Case "MText" : Return {"AcDbMText", "MTEXT"}
                Case "BlockReference" : Return {"AcDbBlockReference", "INSERT"}
                Case "AttributeReference" : Return {"AcDbAttribute", "ATTRIB"}
                Case "AttributeDefinition" : Return {"AcDbAttributeDefinition", "ATTDEF"}
                Case "Hatch" : Return {"AcDbHatch", "HATCH"}
                Case "Region" : Return {"AcDbRegion", "REGION"}
                Case "PolyFaceMesh" : Return {"AcDbPolyFaceMesh", "POLYLINE"}
                Case "PolyFaceMeshVertex" : Return {"AcDbPolyFaceMeshVertex", "VERTEX"}
                Case "FaceRecord" : Return {"AcDbFaceRecord", "VERTEX"}
                Case "RasterImage" : Return {"AcDbRasterImage", "IMAGE"}
                Case "Viewport" : Return {"AcDbViewport", "VIEWPORT"}
                Case "BlockTable" : Return {"AcDbBlockTable", "TABLE"}
                Case "BlockTableRecord" : Return {"AcDbBlockTableRecord", "BLOCK_RECORD"}
                Case "LayerTable" : Return {"AcDbLayerTable", "TABLE"}
                Case "LayerTableRecord" : Return {"AcDbLayerTableRecord", "LAYER"}
                Case "RegAppTable" : Return {"AcDbRegAppTable", "TABLE"}
                Case "RegAppTableRecord" : Return {"AcDbRegAppTableRecord", "APPID"}
                Case "TextStyleTable" : Return {"AcDbTextStyleTable", "TABLE"}
                Case "TextStyleTableRecord" : Return {"AcDbTextStyleTableRecord", "STYLE"}
                Case "LinetypeTable" : Return {"AcDbLinetypeTable", "TABLE"}
                Case "LinetypeTableRecord" : Return {"AcDbLinetypeTableRecord", "LTYPE"}
                Case "DBDictionary" : Return {"AcDbDictionary", "DICTIONARY"}
                Case "Xrecord" : Return {"AcDbXrecord", "XRECORD"}
                Case "Layout" : Return {"AcDbLayout", "LAYOUT"}
                Case "DrawOrderTable" : Return {"AcDbSortentsTable", "SORTENTSTABLE"}
                Case "Entity" : Return {"AcDbEntity", "ENTITY"}
                Case "Curve" : Return {"AcDbCurve", "CURVE"}
                Case "DBObject" : Return {"AcDbObject", "OBJECT"}
                Case Else : Return Nothing
            End Select
        End Function

    End Class

    ''' <summary>The host's errors (status names as the host reports them, e.g. "eWasErased").</summary>
    Friend Module DbError
        Friend Function Make(status As Teigha.Runtime.ErrorStatus, Optional detail As String = Nothing) As System.Exception
            If detail Is Nothing Then Return New Teigha.Runtime.Exception(status)
            Return New Teigha.Runtime.Exception(status, "e" & status.ToString() & ": " & detail)
        End Function
    End Module

End Namespace

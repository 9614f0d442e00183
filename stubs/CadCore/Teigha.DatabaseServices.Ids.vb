' Stand-in for the CAD host's object identities: Handle (the persistent number of an object, written as
' upper-case hex), ObjectId (the session reference to an object of a database) and the id and object
' collections.
Namespace Teigha.DatabaseServices

    Public Structure Handle
        Private ReadOnly _value As Long

        Public Sub New(value As Long)
            _value = value
        End Sub

        Public ReadOnly Property Value As Long
            Get
                Return _value
            End Get
        End Property

        ''' <summary>The handle as upper-case hex without sign or prefix, as the host writes it.</summary>
        Public Overrides Function ToString() As String
            Return _value.ToString("X")
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Handle AndAlso DirectCast(obj, Handle)._value = _value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _value.GetHashCode()
        End Function

        ''' <summary>Reads a handle written as hex (with or without the "&amp;h" prefix).</summary>
        Friend Shared Function Parse(text As String) As Handle
            Dim s = text.Trim()
            If s.StartsWith("&h", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(2)
            Return New Handle(Long.Parse(s, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture))
        End Function
    End Structure

    ''' <summary>The session reference to one object of a database. Null when it refers to nothing.</summary>
    Public Structure ObjectId
        Private ReadOnly _obj As DBObject

        Friend Sub New(obj As DBObject)
            _obj = obj
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        ''' <summary>The object itself (the database holds each object once, in memory).</summary>
        Friend ReadOnly Property Target As DBObject
            Get
                Return _obj
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return _obj Is Nothing
            End Get
        End Property

        ''' <summary>True when the id refers to an object of a database that is still open (erased objects too).</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _obj IsNot Nothing AndAlso _obj.DatabaseInternal IsNot Nothing AndAlso Not _obj.DatabaseInternal.IsDisposed
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return _obj IsNot Nothing AndAlso _obj.IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                If _obj Is Nothing Then Return New Handle(0)
                Return New Handle(_obj.HandleValue)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                If _obj Is Nothing Then Return Nothing
                Return _obj.DatabaseInternal
            End Get
        End Property

        ''' <summary>The runtime class of the object (Name like "AcDbPolyline", DxfName like "LWPOLYLINE").</summary>
        Public ReadOnly Property ObjectClass As Teigha.Runtime.RXClass
            Get
                If _obj Is Nothing Then Return Nothing
                Return DBObject.ClassOf(_obj.GetType())
            End Get
        End Property

        Public Overrides Function ToString() As String
            If _obj Is Nothing Then Return "(0)"
            Return "(" & _obj.HandleValue.ToString() & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId)._obj Is _obj
        End Function

        Public Overrides Function GetHashCode() As Integer
            If _obj Is Nothing Then Return 0
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(_obj)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a._obj Is b._obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a._obj IsNot b._obj
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _items As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As ObjectId())
            _items.AddRange(ids)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As ObjectId
            Get
                Return _items(index)
            End Get
            Set(value As ObjectId)
                _items(index) = value
            End Set
        End Property

        Public Function Add(value As ObjectId) As Integer
            _items.Add(value)
            Return _items.Count - 1
        End Function

        Public Function Contains(value As ObjectId) As Boolean
            Return _items.Contains(value)
        End Function

        Public Sub Clear()
            _items.Clear()
        End Sub

        Public Sub CopyTo(array As ObjectId(), index As Integer)
            _items.CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        ''' <summary>Ends the collection; it holds nothing but managed ids, so there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _items As New List(Of DBObject)

        Public Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As DBObject
            Get
                Return _items(index)
            End Get
            Set(value As DBObject)
                _items(index) = value
            End Set
        End Property

        Public Function Add(value As DBObject) As Integer
            _items.Add(value)
            Return _items.Count - 1
        End Function

        Public Sub Remove(value As DBObject)
            _items.Remove(value)
        End Sub

        Public Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Function Contains(value As DBObject) As Boolean
            Return _items.Contains(value)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        ''' <summary>Ends the collection (the objects in it stay as they are; there is nothing to release).</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The map from source to clone ids that a deep or wblock clone fills.</summary>
    Public Class IdMapping
        Implements IDisposable

        ''' <summary>The pairs of source and copy, in the order they were made.</summary>
        Friend ReadOnly Pairs As New List(Of KeyValuePair(Of ObjectId, ObjectId))

        Public Sub New()
        End Sub

        Friend Sub Add(source As ObjectId, copy As ObjectId)
            Pairs.Add(New KeyValuePair(Of ObjectId, ObjectId)(source, copy))
        End Sub

        ''' <summary>Ends the mapping; there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

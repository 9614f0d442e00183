' Stand-in for the CAD host's tagged values: TypedValue (a group code and its value) and ResultBuffer
' (an ordered list of them, used for extended data, Xrecord data and selection filters).
Namespace Teigha.DatabaseServices

    Public Structure TypedValue
        Private ReadOnly _typeCode As Short
        Private ReadOnly _value As Object

        Public Sub New(typeCode As Integer, value As Object)
            _typeCode = CShort(typeCode)
            _value = value
        End Sub

        Public ReadOnly Property TypeCode As Short
            Get
                Return _typeCode
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "(" & _typeCode.ToString() & "," & If(_value Is Nothing, "", _value.ToString()) & ")"
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is TypedValue Then Return False
            Dim o = DirectCast(obj, TypedValue)
            Return o._typeCode = _typeCode AndAlso Object.Equals(o._value, _value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _typeCode.GetHashCode() Xor If(_value Is Nothing, 0, _value.GetHashCode())
        End Function
    End Structure

    Public NotInheritable Class ResultBuffer
        Implements IDisposable

        Private ReadOnly _items As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            If values IsNot Nothing Then _items.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            _items.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return _items.ToArray()
        End Function

        ''' <summary>Ends the buffer; it holds only managed values, so there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & String.Join(",", _items) & ")"
        End Function
    End Class

End Namespace

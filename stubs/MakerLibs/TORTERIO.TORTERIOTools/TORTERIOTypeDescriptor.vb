' Stand-in for the maker's type-descriptor library (TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor): a
' described object whose named values are read through its default property.
Namespace TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor

    Public Class TORTERIOTypeDesc

        Private ReadOnly pItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The value stored under Name (the key's case does not matter); Nothing if there is none.
        ''' Setting a value adds or replaces it.
        ''' </summary>
        Default Public Property Item(Name As String) As Object
            Get
                Dim value As Object = Nothing
                If Name IsNot Nothing AndAlso pItems.TryGetValue(Name, value) Then Return value
                Return Nothing
            End Get
            Set(value As Object)
                pItems(Name) = value
            End Set
        End Property

        ''' <summary>The names of the stored values, in the order they were first set.</summary>
        Public ReadOnly Property Keys As ICollection(Of String)
            Get
                Return pItems.Keys
            End Get
        End Property

    End Class

End Namespace

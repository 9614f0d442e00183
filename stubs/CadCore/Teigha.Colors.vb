' Stand-in for the CAD host's Teigha.Colors namespace: the colour of an entity or layer (by layer, by block,
' an index of the host's 256-colour palette, or a true colour).
Namespace Teigha.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>The transparency of an entity or layer: by layer (the default), by block, or an alpha
    ''' value (255 opaque, 0 clear).</summary>
    Public Structure Transparency
        Private ReadOnly _alpha As Byte
        Private ReadOnly _set As Boolean

        Public Sub New(alpha As Byte)
            _alpha = alpha
            _set = True
        End Sub

        Public ReadOnly Property Alpha As Byte
            Get
                Return If(_set, _alpha, CByte(255))
            End Get
        End Property

        ''' <summary>True when an alpha value is set (not by layer).</summary>
        Public ReadOnly Property IsByAlpha As Boolean
            Get
                Return _set
            End Get
        End Property
    End Structure

    Public NotInheritable Class Color
        Private ReadOnly _method As ColorMethod
        Private ReadOnly _index As Short
        Private ReadOnly _red As Byte
        Private ReadOnly _green As Byte
        Private ReadOnly _blue As Byte

        Private Sub New(method As ColorMethod, index As Short, red As Byte, green As Byte, blue As Byte)
            _method = method
            _index = index
            _red = red
            _green = green
            _blue = blue
        End Sub

        ''' <summary>The palette index: 256 by layer, 0 by block, 1 .. 255 an index colour, -1 a true colour.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                Return _index
            End Get
        End Property

        ''' <summary>A colour by layer, by block or by palette index. By layer and by block ignore the index.</summary>
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Select Case colorMethod
                Case ColorMethod.ByLayer
                    Return New Color(colorMethod, 256, 0, 0, 0)
                Case ColorMethod.ByBlock
                    Return New Color(colorMethod, 0, 0, 0, 0)
                Case ColorMethod.ByAci
                    If colorIndex < 0 OrElse colorIndex > 256 Then Throw New ArgumentOutOfRangeException(NameOf(colorIndex))
                    If colorIndex = 256 Then Return New Color(ColorMethod.ByLayer, 256, 0, 0, 0)
                    If colorIndex = 0 Then Return New Color(ColorMethod.ByBlock, 0, 0, 0, 0)
                    Return New Color(colorMethod, colorIndex, 0, 0, 0)
                Case Else
                    Throw New ArgumentException("Farbmethode " & colorMethod.ToString() & " passt nicht zu einem Farbindex.", NameOf(colorMethod))
            End Select
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, -1, red, green, blue)
        End Function

        Friend ReadOnly Property Method As ColorMethod
            Get
                Return _method
            End Get
        End Property

        ''' <summary>The true colour as 0xRRGGBB.</summary>
        Friend ReadOnly Property Rgb As Integer
            Get
                Return (CInt(_red) << 16) Or (CInt(_green) << 8) Or _blue
            End Get
        End Property

        Public Shared Operator =(a As Color, b As Color) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a._method = b._method AndAlso a._index = b._index AndAlso
                   a._red = b._red AndAlso a._green = b._green AndAlso a._blue = b._blue
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso Me = DirectCast(obj, Color)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (CInt(_method) << 24) Xor (CInt(_index) << 16) Xor (CInt(_red) << 16) Xor (CInt(_green) << 8) Xor _blue
        End Function
    End Class

End Namespace

' Stand-in for the CAD host's point and text entities: DBPoint, DBText, MText, and the attributes of
' blocks (AttributeDefinition in a block definition, AttributeReference on a block reference).
Namespace Teigha.DatabaseServices

    Public Class DBPoint
        Inherits Entity

        Private _position As Teigha.Geometry.Point3d

        Public Sub New(position As Teigha.Geometry.Point3d)
            _position = position
        End Sub

        Public Property Position As Teigha.Geometry.Point3d
            Get
                Return _position
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _position = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(_position, _position)
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            stretchPoints.Add(_position)
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            _position = _position.TransformBy(transform)
        End Sub

        Friend Overrides Function PickPoints() As List(Of Teigha.Geometry.Point3d)
            Return New List(Of Teigha.Geometry.Point3d) From {_position}
        End Function
    End Class

    ''' <summary>The box a text takes: its width is estimated from the height and the count of characters
    ''' (the stand-in has no fonts).</summary>
    Friend Module TextBoxes
        ''' <summary>Width of one character in text heights.</summary>
        Friend Const CharWidth As Double = 0.7

        ''' <summary>The four corners (world) of a box of width w and height h whose corner (x0, y0) (in the
        ''' text's frame: along the base line, up) lies at the reference point.</summary>
        Friend Function Corners(reference As Teigha.Geometry.Point3d, normal As Teigha.Geometry.Vector3d, rotation As Double,
                                x0 As Double, y0 As Double, w As Double, h As Double) As List(Of Teigha.Geometry.Point3d)
            Dim o As New Ocs(normal)
            Dim dx = o.VectorToWorld(Math.Cos(rotation), Math.Sin(rotation))
            Dim dy = o.VectorToWorld(-Math.Sin(rotation), Math.Cos(rotation))
            Dim at = Function(x As Double, y As Double) reference + dx.MultiplyBy(x) + dy.MultiplyBy(y)
            Return New List(Of Teigha.Geometry.Point3d) From {at(x0, y0), at(x0 + w, y0), at(x0 + w, y0 + h), at(x0, y0 + h)}
        End Function

        Friend Function BoxOutline(c As List(Of Teigha.Geometry.Point3d)) As List(Of WSeg)
            Dim r As New List(Of WSeg)
            For i = 0 To 3
                r.Add(WSeg.Straight(c(i), c((i + 1) Mod 4), i, i + 1))
            Next
            Return r
        End Function

        Friend Function BoxArea(c As List(Of Teigha.Geometry.Point3d)) As List(Of List(Of Teigha.Geometry.Point2d))
            Return New List(Of List(Of Teigha.Geometry.Point2d)) From {c.Select(Function(p) New Teigha.Geometry.Point2d(p.X, p.Y)).ToList()}
        End Function

        ''' <summary>Turns a text's plane (normal) and base-line angle (rotation) with the transform; a mirror
        ''' turns the plane over, so that the text reads mirrored. Answers the scale in the text's plane.</summary>
        Friend Function TransformFrame(transform As Teigha.Geometry.Matrix3d, ByRef normal As Teigha.Geometry.Vector3d, ByRef rotation As Double) As Double
            Dim oldOcs As New Ocs(normal)
            Dim s = UniformScaleInPlane(transform, oldOcs)
            Dim dir = oldOcs.VectorToWorld(Math.Cos(rotation), Math.Sin(rotation)).TransformBy(transform)
            Dim n = oldOcs.XAxis.TransformBy(transform).Cross(oldOcs.YAxis.TransformBy(transform)).Normalized()
            Dim newOcs As New Ocs(n)
            normal = n
            rotation = Math.Atan2(dir.Dot(newOcs.YAxis), dir.Dot(newOcs.XAxis))
            If rotation < 0 Then rotation += 2 * Math.PI
            Return s
        End Function
    End Module

    ''' <summary>A single-line text.</summary>
    Public Class DBText
        Inherits Entity

        Private _position As Teigha.Geometry.Point3d
        Private _alignmentPoint As Teigha.Geometry.Point3d
        Private _height As Double = 2.5
        Private _rotation As Double
        Private _textString As String = ""
        Private _horizontalMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Private _verticalMode As TextVerticalMode = TextVerticalMode.TextBase
        Private _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis
        Private _textStyleId As ObjectId

        Public Sub New()
        End Sub

        ''' <summary>The text style; until one is set, the "Standard" style of the (working) database.</summary>
        Public Property TextStyleId As ObjectId
            Get
                If Not _textStyleId.IsNull Then Return _textStyleId
                Return StandardStyle()
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                If value.IsNull OrElse Not TypeOf value.Target Is TextStyleTableRecord Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.InvalidInput, "no text style")
                _textStyleId = value
            End Set
        End Property

        Private Function StandardStyle() As ObjectId
            Dim db = LookupDatabase
            If db Is Nothing OrElse db.TextStyleTableId.IsNull Then Return Teigha.DatabaseServices.ObjectId.Null
            Dim r = DirectCast(db.TextStyleTableId.Target, TextStyleTable).FindRecord("Standard")
            If r Is Nothing Then Return Teigha.DatabaseServices.ObjectId.Null
            Return r.ObjectId
        End Function

        Public Overrides Sub SetDatabaseDefaults()
            MyBase.SetDatabaseDefaults()
            _textStyleId = StandardStyle()
        End Sub

        Public Property Position As Teigha.Geometry.Point3d
            Get
                Return _position
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _position = value
            End Set
        End Property

        Public Property AlignmentPoint As Teigha.Geometry.Point3d
            Get
                Return _alignmentPoint
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _alignmentPoint = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _height = value
            End Set
        End Property

        ''' <summary>The angle of the text's base line in its plane (radians).</summary>
        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                _rotation = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return _textString
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _textString = If(value, "")
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return _horizontalMode
            End Get
            Set(value As TextHorizontalMode)
                AssertWriteEnabled()
                _horizontalMode = value
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return _verticalMode
            End Get
            Set(value As TextVerticalMode)
                AssertWriteEnabled()
                _verticalMode = value
            End Set
        End Property

        ''' <summary>Takes over the text, placement, height, rotation, alignment, style and plane of another text.</summary>
        Friend Sub CopyTextFrom(t As DBText)
            _position = t._position
            _alignmentPoint = t._alignmentPoint
            _height = t._height
            _rotation = t._rotation
            _textString = t._textString
            _horizontalMode = t._horizontalMode
            _verticalMode = t._verticalMode
            _normal = t._normal
            _textStyleId = t._textStyleId
        End Sub

        Friend Property NormalSet As Teigha.Geometry.Vector3d
            Get
                Return _normal
            End Get
            Set(value As Teigha.Geometry.Vector3d)
                _normal = value
            End Set
        End Property

        Friend Property TextStyleIdInternal As ObjectId
            Get
                Return _textStyleId
            End Get
            Set(value As ObjectId)
                _textStyleId = value
            End Set
        End Property

        ''' <summary>True for the left/base alignment, where only Position counts.</summary>
        Friend ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return _horizontalMode = TextHorizontalMode.TextLeft AndAlso _verticalMode = TextVerticalMode.TextBase
            End Get
        End Property

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            stretchPoints.Add(If(IsDefaultAlignment, _position, _alignmentPoint))
        End Sub

        ''' <summary>The corners of the text's box (world).</summary>
        Friend Function BoxCorners() As List(Of Teigha.Geometry.Point3d)
            Dim n = If(_textString, "").Length
            ' The width is the character count times 0.7 of the height, whatever the characters
            ' are: "ABC" at height 2.5 gives a box 5.25 wide. The host's DBText takes its extents
            ' from the glyphs of the style's font instead.
            Dim w = _height * CharWidth * n
            Dim reference = If(IsDefaultAlignment, _position, _alignmentPoint)
            Dim x0 = 0.0, y0 = 0.0
            Select Case _horizontalMode
                Case TextHorizontalMode.TextCenter
                    x0 = -w / 2
                Case TextHorizontalMode.TextRight
                    x0 = -w
                Case TextHorizontalMode.TextMid
                    x0 = -w / 2
                    y0 = -_height / 2
                Case TextHorizontalMode.TextAlign, TextHorizontalMode.TextFit
                    ' the text fills the base line from the position to the alignment point
                    reference = _position
                    ' Here only the box width follows the two points, and the box keeps Height for
                    ' both modes. The host draws aligned text with its height scaled in proportion
                    ' to that width, and keeps the height only for fitted text.
                    w = _position.DistanceTo(_alignmentPoint)
            End Select
            If _horizontalMode <> TextHorizontalMode.TextMid Then
                Select Case _verticalMode
                    Case TextVerticalMode.TextVerticalMid
                        y0 = -_height / 2
                    Case TextVerticalMode.TextTop
                        y0 = -_height
                End Select
            End If
            Return Corners(reference, _normal, _rotation, x0, y0, w, _height)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(BoxCorners())
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of WSeg)
            Return BoxOutline(BoxCorners())
        End Function

        Friend Overrides Function Areas() As List(Of List(Of Teigha.Geometry.Point2d))
            Return BoxArea(BoxCorners())
        End Function

        ''' <summary>Moves, turns and scales the text (a mirror: it reads mirrored).</summary>
        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim s = TransformFrame(transform, _normal, _rotation)
            _position = _position.TransformBy(transform)
            _alignmentPoint = _alignmentPoint.TransformBy(transform)
            _height *= s
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText

        Private _tag As String = ""
        Private _invisible As Boolean

        Public Sub New()
        End Sub

        Public Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _invisible = value
            End Set
        End Property

        ''' <summary>Takes over the definition's tag, text, height, alignment, style and the other text
        ''' properties, placed by the transform of the block reference.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            If attDef Is Nothing Then Throw DbError.Make(Teigha.Runtime.ErrorStatus.NullObjectPointer)
            CopyTextFrom(attDef)
            CopyPropertiesFrom(attDef)
            _tag = attDef.Tag
            _invisible = attDef.Invisible
            DBObject.RunInternal(Sub() TransformBy(blockTransform))
        End Sub

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _tag = If(value, "")
            End Set
        End Property
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Private _tag As String = ""
        Private _prompt As String = ""
        Private _constant As Boolean
        Private _invisible As Boolean

        Public Sub New()
        End Sub

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _tag = If(value, "")
            End Set
        End Property

        Public Property Prompt As String
            Get
                Return _prompt
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _prompt = If(value, "")
            End Set
        End Property

        ''' <summary>A constant attribute: its text is part of the block, references get no attribute for it.</summary>
        Public Property Constant As Boolean
            Get
                Return _constant
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _constant = value
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                _invisible = value
            End Set
        End Property
    End Class

    ''' <summary>A multi-line text with formatting codes.</summary>
    Public Class MText
        Inherits Entity

        Private _location As Teigha.Geometry.Point3d
        Private _contents As String = ""
        ' kept for drawing files and the text's box
        Friend _textHeight As Double = 2.5
        Friend _width As Double
        Friend _attachment As Integer = 1
        Friend _rotation As Double
        Friend _normal As Teigha.Geometry.Vector3d = Teigha.Geometry.Vector3d.ZAxis

        ''' <summary>The corners of the text's box (world): lines 5/3 of the height apart; attachment 1 .. 9 =
        ''' top/middle/bottom × left/centre/right.</summary>
        Friend Function BoxCorners() As List(Of Teigha.Geometry.Point3d)
            Dim lines = Text.Replace(vbCrLf, vbLf).Split(ChrW(10))
            ' Lines are never wrapped here: a set width can only widen the box beyond the longest
            ' line. With width 10, height 2.5 and a 20-character line, the box is 35 wide. The
            ' host's MText instead breaks words at the set width and adds lines.
            Dim w = Math.Max(_width, _textHeight * CharWidth * lines.Max(Function(l) l.Length))
            Dim h = _textHeight * (1 + (lines.Length - 1) * 5.0 / 3.0)
            Dim col = (_attachment - 1) Mod 3, row = (_attachment - 1) \ 3
            Return Corners(_location, _normal, _rotation, -w * col / 2, -h * (2 - row) / 2, w, h)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(BoxCorners())
            End Get
        End Property

        Friend Overrides Function Outline() As List(Of WSeg)
            Return BoxOutline(BoxCorners())
        End Function

        Friend Overrides Function Areas() As List(Of List(Of Teigha.Geometry.Point2d))
            Return BoxArea(BoxCorners())
        End Function

        Public Overrides Sub GetStretchPoints(stretchPoints As Teigha.Geometry.Point3dCollection)
            stretchPoints.Add(_location)
        End Sub

        Public Overrides Sub TransformBy(transform As Teigha.Geometry.Matrix3d)
            AssertWriteEnabled()
            Dim s = TransformFrame(transform, _normal, _rotation)
            _location = _location.TransformBy(transform)
            _textHeight *= s
            _width *= s
        End Sub

        Public Sub New()
        End Sub

        Public Property Location As Teigha.Geometry.Point3d
            Get
                Return _location
            End Get
            Set(value As Teigha.Geometry.Point3d)
                AssertWriteEnabled()
                _location = value
            End Set
        End Property

        ''' <summary>The text with its formatting codes.</summary>
        Public Property Contents As String
            Get
                Return _contents
            End Get
            Set(value As String)
                AssertWriteEnabled()
                _contents = If(value, "")
            End Set
        End Property

        ''' <summary>The text without formatting codes (paragraph breaks as line breaks).</summary>
        Public ReadOnly Property Text As String
            Get
                Return StripFormatting(_contents)
            End Get
        End Property

        Friend Shared Function StripFormatting(s As String) As String
            Dim sb As New System.Text.StringBuilder()
            Dim i = 0
            Do While i < s.Length
                Dim c = s(i)
                If c = "{"c OrElse c = "}"c Then
                    i += 1
                ElseIf c = "\"c AndAlso i + 1 < s.Length Then
                    Dim k = s(i + 1)
                    Select Case k
                        Case "P"c, "X"c
                            sb.Append(vbCrLf)
                            i += 2
                        Case "~"c
                            sb.Append(ChrW(160))
                            i += 2
                        Case "\"c, "{"c, "}"c
                            sb.Append(k)
                            i += 2
                        Case "L"c, "l"c, "O"c, "o"c, "K"c, "k"c
                            i += 2
                        Case "S"c
                            ' stacked text "\Sa^b;" → "a/b"
                            Dim e = s.IndexOf(";"c, i + 2)
                            If e < 0 Then e = s.Length
                            sb.Append(s.Substring(i + 2, e - i - 2).Replace("^"c, "/"c).Replace("#"c, "/"c))
                            i = e + 1
                        Case "U"c
                            ' unicode "\U+XXXX"
                            If s.Length >= i + 7 AndAlso s(i + 2) = "+"c Then
                                sb.Append(ChrW(Convert.ToInt32(s.Substring(i + 3, 4), 16)))
                                i += 7
                            Else
                                i += 2
                            End If
                        Case Else
                            ' codes with an argument up to ";" (\f, \F, \H, \C, \c, \T, \Q, \W, \A, \p)
                            Dim e = s.IndexOf(";"c, i + 2)
                            i = If(e < 0, s.Length, e + 1)
                    End Select
                Else
                    sb.Append(c)
                    i += 1
                End If
            Loop
            Return sb.ToString()
        End Function
    End Class

End Namespace

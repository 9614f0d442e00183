' Stand-in for the CAD host's Teigha.Geometry namespace: points, vectors, matrices, scale factors and
' the collections of them. Value types as in the host's API; the math is exact. Members marked Friend are
' helpers for the other parts of this assembly (the database stand-in), not part of the host's API.
Namespace Teigha.Geometry

    Public Structure Point2d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double

        Public Sub New(x As Double, y As Double)
            _x = x
            _y = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public Function GetDistanceTo(point As Point2d) As Double
            Dim dx = point.X - _x, dy = point.Y - _y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point2d AndAlso Me = DirectCast(obj, Point2d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 1)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Fmt(_x) & "," & Fmt(_y) & ")"
        End Function

        Friend Shared Function Fmt(value As Double) As String
            Return value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Structure

    Public Structure Point3d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        ''' <summary>A point from an array of three coordinates (x, y, z).</summary>
        Public Sub New(xyz As Double())
            If xyz Is Nothing Then Throw New ArgumentNullException(NameOf(xyz))
            If xyz.Length <> 3 Then Throw New ArgumentException("Ein Punkt braucht genau drei Koordinaten.", NameOf(xyz))
            _x = xyz(0)
            _y = xyz(1)
            _z = xyz(2)
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function ToArray() As Double()
            Return New Double() {_x, _y, _z}
        End Function

        Public Function GetVectorTo(point As Point3d) As Vector3d
            Return point - Me
        End Function

        Public Function DistanceTo(point As Point3d) As Double
            Return (point - Me).Length
        End Function

        Public Function TransformBy(transform As Matrix3d) As Point3d
            Return transform.Apply(Me)
        End Function

        Public Shared Operator +(point As Point3d, vector As Vector3d) As Point3d
            Return New Point3d(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z)
        End Operator

        Public Shared Operator -(point As Point3d, vector As Vector3d) As Point3d
            Return New Point3d(point.X - vector.X, point.Y - vector.Y, point.Z - vector.Z)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Me = DirectCast(obj, Point3d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 1) Xor (_z.GetHashCode() << 2)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Point2d.Fmt(_x) & "," & Point2d.Fmt(_y) & "," & Point2d.Fmt(_z) & ")"
        End Function

        ''' <summary>The vector from the origin to this point.</summary>
        Friend Function AsVector() As Vector3d
            Return New Vector3d(_x, _y, _z)
        End Function
    End Structure

    Public Structure Vector3d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property

        Public Function MultiplyBy(value As Double) As Vector3d
            Return New Vector3d(_x * value, _y * value, _z * value)
        End Function

        Public Function DivideBy(value As Double) As Vector3d
            Return New Vector3d(_x / value, _y / value, _z / value)
        End Function

        Public Shared Operator -(vector As Vector3d) As Vector3d
            Return New Vector3d(-vector.X, -vector.Y, -vector.Z)
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & Point2d.Fmt(_x) & "," & Point2d.Fmt(_y) & "," & Point2d.Fmt(_z) & ")"
        End Function

        ''' <summary>The unit vector in the same direction; a zero vector stays zero.</summary>
        Friend Function Normalized() As Vector3d
            Dim l = Length
            If l = 0 Then Return Me
            Return New Vector3d(_x / l, _y / l, _z / l)
        End Function

        ''' <summary>
        ''' The host library's public DotProduct and CrossProduct do this work; this stub has only
        ''' Friend Dot and Cross, which plug-in code cannot reach.
        ''' </summary>
        Friend Function Dot(v As Vector3d) As Double
            Return _x * v.X + _y * v.Y + _z * v.Z
        End Function

        Friend Function Cross(v As Vector3d) As Vector3d
            Return New Vector3d(_y * v.Z - _z * v.Y, _z * v.X - _x * v.Z, _x * v.Y - _y * v.X)
        End Function

        ''' <summary>
        ''' Vector3d.TransformBy is public in the host library, but Friend here, so only this
        ''' assembly can transform a vector.
        ''' </summary>
        Friend Function TransformBy(transform As Matrix3d) As Vector3d
            Return transform.Apply(Me)
        End Function
    End Structure

    ''' <summary>A coordinate system: an origin and three axes.</summary>
    Public Structure CoordinateSystem3d
        Private ReadOnly _origin As Point3d
        Private ReadOnly _xAxis As Vector3d
        Private ReadOnly _yAxis As Vector3d
        Private ReadOnly _zAxis As Vector3d

        Friend Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            _origin = origin
            _xAxis = xAxis
            _yAxis = yAxis
            _zAxis = zAxis
        End Sub

        ''' <summary>The system with the origin and the X and Y axes (Z is their cross product).</summary>
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.New(origin, xAxis, yAxis, xAxis.Cross(yAxis))
        End Sub

        Public ReadOnly Property Origin As Point3d
            Get
                Return _origin
            End Get
        End Property

        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return _xAxis
            End Get
        End Property

        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return _yAxis
            End Get
        End Property

        Public ReadOnly Property Zaxis As Vector3d
            Get
                Return _zAxis
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' An affine 3D transform as a 4x4 matrix in rows; points are column vectors (p' = M p).
    ''' The default value (New Matrix3d / Nothing) is the identity, as in the host.
    ''' </summary>
    Public Structure Matrix3d
        ' Null stands for the identity, so that the structure's default value is the identity.
        Private ReadOnly _m As Double()

        Private Sub New(m As Double())
            _m = m
        End Sub

        Private ReadOnly Property M As Double()
            Get
                If _m Is Nothing Then Return IdentityArray()
                Return _m
            End Get
        End Property

        Private Shared Function IdentityArray() As Double()
            Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
        End Function

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, vector.X, 0, 1, 0, vector.Y, 0, 0, 1, vector.Z, 0, 0, 0, 1})
        End Function

        ''' <summary>Rotation by angle (radians, counterclockwise looking down the axis) about the axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u = axis.Normalized()
            If u.Length = 0 Then Throw New ArgumentException("Die Drehachse hat die Länge 0.", NameOf(axis))
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim x = u.X, y = u.Y, z = u.Z
            Dim r = New Matrix3d(New Double() {
                t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0,
                t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0,
                t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0,
                0, 0, 0, 1})
            Return AboutPoint(r, center)
        End Function

        ''' <summary>Uniform scaling by scaleAll about center.</summary>
        Public Shared Function Scaling(scaleAll As Double, center As Point3d) As Matrix3d
            Dim s = New Matrix3d(New Double() {scaleAll, 0, 0, 0, 0, scaleAll, 0, 0, 0, 0, scaleAll, 0, 0, 0, 0, 1})
            Return AboutPoint(s, center)
        End Function

        ''' <summary>The transform that carries the "from" coordinate system onto the "to" coordinate system.</summary>
        Public Shared Function AlignCoordinateSystem(fromOrigin As Point3d, fromXAxis As Vector3d, fromYAxis As Vector3d, fromZAxis As Vector3d,
                                                     toOrigin As Point3d, toXAxis As Vector3d, toYAxis As Vector3d, toZAxis As Vector3d) As Matrix3d
            Return FromAxes(toOrigin, toXAxis, toYAxis, toZAxis).Multiply(FromAxes(fromOrigin, fromXAxis, fromYAxis, fromZAxis).Inverse())
        End Function

        ''' <summary>The coordinate system this matrix makes of the world's: the images of the origin and the axes.</summary>
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Dim a = M
                Return New CoordinateSystem3d(New Point3d(a(3), a(7), a(11)),
                                              New Vector3d(a(0), a(4), a(8)),
                                              New Vector3d(a(1), a(5), a(9)),
                                              New Vector3d(a(2), a(6), a(10)))
            End Get
        End Property

        ''' <summary>The matrix whose columns are the axes and the origin.</summary>
        Friend Shared Function FromAxes(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {
                xAxis.X, yAxis.X, zAxis.X, origin.X,
                xAxis.Y, yAxis.Y, zAxis.Y, origin.Y,
                xAxis.Z, yAxis.Z, zAxis.Z, origin.Z,
                0, 0, 0, 1})
        End Function

        ''' <summary>Scaling by separate factors along the axes about center.</summary>
        Friend Shared Function Scaling(factors As Scale3d, center As Point3d) As Matrix3d
            Dim s = New Matrix3d(New Double() {factors.X, 0, 0, 0, 0, factors.Y, 0, 0, 0, 0, factors.Z, 0, 0, 0, 0, 1})
            Return AboutPoint(s, center)
        End Function

        Private Shared Function AboutPoint(linear As Matrix3d, center As Point3d) As Matrix3d
            Dim cv = center.AsVector()
            Return Displacement(cv).Multiply(linear).Multiply(Displacement(-cv))
        End Function

        ''' <summary>Me * rightSide: rightSide is applied first.</summary>
        Friend Function Multiply(rightSide As Matrix3d) As Matrix3d
            Dim x = M, y = rightSide.M
            Dim r(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    Dim s As Double = 0
                    For k = 0 To 3
                        s += x(i * 4 + k) * y(k * 4 + j)
                    Next
                    r(i * 4 + j) = s
                Next
            Next
            Return New Matrix3d(r)
        End Function

        ''' <summary>The inverse (Gauss-Jordan elimination with partial pivoting).</summary>
        Friend Function Inverse() As Matrix3d
            Dim a = CType(M.Clone(), Double())
            Dim inv = IdentityArray()
            For col = 0 To 3
                Dim pivot = col
                For r = col + 1 To 3
                    If Math.Abs(a(r * 4 + col)) > Math.Abs(a(pivot * 4 + col)) Then pivot = r
                Next
                If a(pivot * 4 + col) = 0 Then Throw New InvalidOperationException("Die Matrix ist nicht invertierbar.")
                If pivot <> col Then
                    For k = 0 To 3
                        Dim t = a(col * 4 + k) : a(col * 4 + k) = a(pivot * 4 + k) : a(pivot * 4 + k) = t
                        t = inv(col * 4 + k) : inv(col * 4 + k) = inv(pivot * 4 + k) : inv(pivot * 4 + k) = t
                    Next
                End If
                Dim d = a(col * 4 + col)
                For k = 0 To 3
                    a(col * 4 + k) /= d
                    inv(col * 4 + k) /= d
                Next
                For r = 0 To 3
                    If r <> col Then
                        Dim f = a(r * 4 + col)
                        If f <> 0 Then
                            For k = 0 To 3
                                a(r * 4 + k) -= f * a(col * 4 + k)
                                inv(r * 4 + k) -= f * inv(col * 4 + k)
                            Next
                        End If
                    End If
                Next
            Next
            Return New Matrix3d(inv)
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim a = M
            Return New Point3d(a(0) * p.X + a(1) * p.Y + a(2) * p.Z + a(3),
                               a(4) * p.X + a(5) * p.Y + a(6) * p.Z + a(7),
                               a(8) * p.X + a(9) * p.Y + a(10) * p.Z + a(11))
        End Function

        Friend Function Apply(v As Vector3d) As Vector3d
            Dim a = M
            Return New Vector3d(a(0) * v.X + a(1) * v.Y + a(2) * v.Z,
                                a(4) * v.X + a(5) * v.Y + a(6) * v.Z,
                                a(8) * v.X + a(9) * v.Y + a(10) * v.Z)
        End Function
    End Structure

    Public Structure Scale3d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Shared Operator *(scale As Scale3d, factor As Double) As Scale3d
            Return New Scale3d(scale.X * factor, scale.Y * factor, scale.Z * factor)
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & Point2d.Fmt(_x) & "," & Point2d.Fmt(_y) & "," & Point2d.Fmt(_z) & ")"
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits Collections.ObjectModel.Collection(Of Point3d)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
    End Class

    Public Class Point2dCollection
        Inherits Collections.ObjectModel.Collection(Of Point2d)
    End Class

    Public Class DoubleCollection
        Inherits Collections.ObjectModel.Collection(Of Double)
    End Class

End Namespace

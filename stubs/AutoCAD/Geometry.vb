' Stands in for AutoCAD's Autodesk.AutoCAD.Geometry namespace (part of the AutoCAD stand-in): value types with real math.
Imports System.Collections
Imports System.Collections.Generic

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>
    ''' Geometry value types do their math directly on doubles: points and vectors combine through
    ''' operators, and Matrix3d holds a row-major array of 16 values that Point3d and Vector3d read
    ''' by index to transform themselves, with a vector dropping the translation column. Rotation
    ''' and Mirroring build a linear block and wrap it between two Displacement matrices so that it
    ''' acts about a point. Plane.GetAxes derives in-plane axes from the normal, and both
    ''' PlaneToWorld and Vector3d.AngleOnPlane use those axes. CircularArc3d computes its center,
    ''' radius and sweep once, in its constructor, from three points. Extents3d grows or transforms
    ''' its min and max corners in place.
    ''' </summary>
    Public Class Tolerance
        Private ReadOnly _equalVector As Double
        Private ReadOnly _equalPoint As Double
        Private Shared ReadOnly _global As New Tolerance(0.000000000001, 0.0000000001)

        Public Sub New(equalVector As Double, equalPoint As Double)
            _equalVector = equalVector
            _equalPoint = equalPoint
        End Sub

        Public ReadOnly Property EqualVector As Double
            Get
                Return _equalVector
            End Get
        End Property

        Public ReadOnly Property EqualPoint As Double
            Get
                Return _equalPoint
            End Get
        End Property

        Public Shared ReadOnly Property [Global] As Tolerance
            Get
                Return _global
            End Get
        End Property
    End Class

    Public Structure Point3d
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p._x - _x, p._y - _y, p._z - _z)
        End Function

        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function

        Public Function IsEqualTo(p As Point3d) As Boolean
            Return IsEqualTo(p, Tolerance.Global)
        End Function

        Public Function IsEqualTo(p As Point3d, tol As Tolerance) As Boolean
            Return DistanceTo(p) <= tol.EqualPoint
        End Function

        Public Function Add(v As Vector3d) As Point3d
            Return New Point3d(_x + v.X, _y + v.Y, _z + v.Z)
        End Function

        Public Function Subtract(v As Vector3d) As Point3d
            Return New Point3d(_x - v.X, _y - v.Y, _z - v.Z)
        End Function

        Public Function GetAsVector() As Vector3d
            Return New Vector3d(_x, _y, _z)
        End Function

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m(0, 0) * _x + m(0, 1) * _y + m(0, 2) * _z + m(0, 3),
                               m(1, 0) * _x + m(1, 1) * _y + m(1, 2) * _z + m(1, 3),
                               m(2, 0) * _x + m(2, 1) * _y + m(2, 2) * _z + m(2, 3))
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return p.Subtract(v)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator

        ' = and <> use the global tolerance; Equals/GetHashCode stay exact (dictionary keys).
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point3d Then Return False
            Dim p As Point3d = DirectCast(obj, Point3d)
            Return _x.Equals(p._x) AndAlso _y.Equals(p._y) AndAlso _z.Equals(p._z)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_x, _y, _z)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", _x, _y, _z)
        End Function
    End Structure

    Public Structure Point2d
        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p._x - _x, p._y - _y)
        End Function

        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p._x + v.X, p._y + v.Y)
        End Operator
        Public Shared Operator -(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p._x - v.X, p._y - v.Y)
        End Operator

        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.GetVectorTo(b).Length <= Tolerance.Global.EqualPoint
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point2d Then Return False
            Dim p As Point2d = DirectCast(obj, Point2d)
            Return _x.Equals(p._x) AndAlso _y.Equals(p._y)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_x, _y)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1})", _x, _y)
        End Function
    End Structure

    Public Structure Vector3d
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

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

        ' A zero vector is returned unchanged.
        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return New Vector3d(_x / l, _y / l, _z / l)
        End Function

        Public Function Negate() As Vector3d
            Return New Vector3d(-_x, -_y, -_z)
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(_y * v._z - _z * v._y, _z * v._x - _x * v._z, _x * v._y - _y * v._x)
        End Function

        Public Function DotProduct(v As Vector3d) As Double
            Return _x * v._x + _y * v._y + _z * v._z
        End Function

        ' Zero-length vectors are neither parallel nor codirectional to anything.
        Public Function IsParallelTo(v As Vector3d) As Boolean
            If Length = 0 OrElse v.Length = 0 Then Return False
            Return GetNormal().CrossProduct(v.GetNormal()).Length <= Tolerance.Global.EqualVector
        End Function

        Public Function IsCodirectionalTo(v As Vector3d) As Boolean
            Return IsParallelTo(v) AndAlso DotProduct(v) > 0
        End Function

        ' Unsigned angle in [0, pi].
        Public Function GetAngleTo(v As Vector3d) As Double
            Return Math.Atan2(CrossProduct(v).Length, DotProduct(v))
        End Function

        ' Angle from Me to v counterclockwise about reference, in [0, 2pi).
        Public Function GetAngleTo(v As Vector3d, reference As Vector3d) As Double
            Dim a As Double = GetAngleTo(v)
            If CrossProduct(v).DotProduct(reference) < 0 Then a = 2 * Math.PI - a
            If a >= 2 * Math.PI Then a = 0
            Return a
        End Function

        ' Angle in [0, 2pi) of the projection on the plane, from the plane's arbitrary-axis X axis.
        Public Function AngleOnPlane(p As Plane) As Double
            Dim ax, ay As Vector3d
            p.GetAxes(ax, ay)
            Dim a As Double = Math.Atan2(DotProduct(ay), DotProduct(ax))
            If a < 0 Then a += 2 * Math.PI
            If a >= 2 * Math.PI Then a = 0
            Return a
        End Function

        ' Translation is ignored.
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return New Vector3d(m(0, 0) * _x + m(0, 1) * _y + m(0, 2) * _z,
                                m(1, 0) * _x + m(1, 1) * _y + m(1, 2) * _z,
                                m(2, 0) * _x + m(2, 1) * _y + m(2, 2) * _z)
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a._x + b._x, a._y + b._y, a._z + b._z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a._x - b._x, a._y - b._y, a._z - b._z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a.Negate()
        End Operator
        Public Shared Operator *(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a._x * s, a._y * s, a._z * s)
        End Operator
        Public Shared Operator *(s As Double, a As Vector3d) As Vector3d
            Return a * s
        End Operator
        Public Shared Operator /(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a._x / s, a._y / s, a._z / s)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", _x, _y, _z)
        End Function
    End Structure

    Public Structure Vector2d
        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y)
            End Get
        End Property

        Public Shared Operator +(a As Vector2d, b As Vector2d) As Vector2d
            Return New Vector2d(a._x + b._x, a._y + b._y)
        End Operator
        Public Shared Operator -(a As Vector2d, b As Vector2d) As Vector2d
            Return New Vector2d(a._x - b._x, a._y - b._y)
        End Operator
        Public Shared Operator *(a As Vector2d, s As Double) As Vector2d
            Return New Vector2d(a._x * s, a._y * s)
        End Operator
        Public Shared Operator *(s As Double, a As Vector2d) As Vector2d
            Return a * s
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1})", _x, _y)
        End Function
    End Structure

    ' 4x4 matrix acting on column vectors: (A*B) applied to p = A applied to (B applied to p).
    Public Structure Matrix3d
        Private _m As Double() ' row-major, 16 values; Nothing means the zero matrix (default value)

        Private Sub New(m As Double())
            _m = m
        End Sub

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Double
            Get
                If _m Is Nothing Then Return 0
                Return _m(row * 4 + column)
            End Get
        End Property

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property

        ' Columns: x axis, y axis, z axis, origin.
        Private Shared Function FromAxes(x As Vector3d, y As Vector3d, z As Vector3d, o As Point3d) As Matrix3d
            Return New Matrix3d(New Double() {x.X, y.X, z.X, o.X,
                                              x.Y, y.Y, z.Y, o.Y,
                                              x.Z, y.Z, z.Z, o.Z,
                                              0, 0, 0, 1})
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return FromAxes(Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, Point3d.Origin + v)
        End Function

        ' Right-hand rule about axis through center.
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim x As Double = u.X, y As Double = u.Y, z As Double = u.Z
            Dim r As New Matrix3d(New Double() {
                t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0,
                t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0,
                t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0,
                0, 0, 0, 1})
            Return AboutPoint(r, center)
        End Function

        ' Half turn (180 degree rotation) about the line.
        Public Shared Function Mirroring(line As Line3d) As Matrix3d
            Dim d As Vector3d = line.Direction.GetNormal()
            Dim x As Double = d.X, y As Double = d.Y, z As Double = d.Z
            Dim r As New Matrix3d(New Double() {
                2 * x * x - 1, 2 * x * y, 2 * x * z, 0,
                2 * x * y, 2 * y * y - 1, 2 * y * z, 0,
                2 * x * z, 2 * y * z, 2 * z * z - 1, 0,
                0, 0, 0, 1})
            Return AboutPoint(r, line.PointOnLine)
        End Function

        ' Linear part r applied about point c: p -> c + r(p - c).
        Private Shared Function AboutPoint(r As Matrix3d, c As Point3d) As Matrix3d
            Return Displacement(c.GetAsVector()) * r * Displacement(c.GetAsVector().Negate())
        End Function

        Public Shared Function PlaneToWorld(p As Plane) As Matrix3d
            Dim ax, ay As Vector3d
            p.GetAxes(ax, ay)
            Return FromAxes(ax, ay, p.Normal, p.PointOnPlane)
        End Function

        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Return PlaneToWorld(New Plane(Point3d.Origin, normal))
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim m(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim s As Double = 0
                    For k As Integer = 0 To 3
                        s += a(i, k) * b(k, j)
                    Next
                    m(i * 4 + j) = s
                Next
            Next
            Return New Matrix3d(m)
        End Operator

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(Me(0, 3), Me(1, 3), Me(2, 3)),
                                              New Vector3d(Me(0, 0), Me(1, 0), Me(2, 0)),
                                              New Vector3d(Me(0, 1), Me(1, 1), Me(2, 1)))
            End Get
        End Property

        ' Gauss-Jordan with partial pivoting; a singular matrix throws.
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    a(i, j) = Me(i, j)
                Next
                a(i, 4 + i) = 1
            Next
            For col As Integer = 0 To 3
                Dim piv As Integer = col
                For r As Integer = col + 1 To 3
                    If Math.Abs(a(r, col)) > Math.Abs(a(piv, col)) Then piv = r
                Next
                If a(piv, col) = 0 Then Throw New InvalidOperationException("Matrix3d is singular.")
                If piv <> col Then
                    For j As Integer = 0 To 7
                        Dim tmp As Double = a(col, j) : a(col, j) = a(piv, j) : a(piv, j) = tmp
                    Next
                End If
                Dim d As Double = a(col, col)
                For j As Integer = 0 To 7
                    a(col, j) /= d
                Next
                For r As Integer = 0 To 3
                    If r <> col AndAlso a(r, col) <> 0 Then
                        Dim f As Double = a(r, col)
                        For j As Integer = 0 To 7
                            a(r, j) -= f * a(col, j)
                        Next
                    End If
                Next
            Next
            Dim m(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    m(i * 4 + j) = a(i, 4 + j)
                Next
            Next
            Return New Matrix3d(m)
        End Function
    End Structure

    Public Structure CoordinateSystem3d
        Private ReadOnly _origin As Point3d
        Private ReadOnly _xAxis, _yAxis As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            _origin = origin : _xAxis = xAxis : _yAxis = yAxis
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
                Return _xAxis.CrossProduct(_yAxis).GetNormal()
            End Get
        End Property
    End Structure

    Public Class Plane
        Private ReadOnly _origin As Point3d
        Private ReadOnly _normal As Vector3d

        Public Sub New(origin As Point3d, normal As Vector3d)
            _origin = origin
            _normal = normal.GetNormal()
        End Sub

        Public ReadOnly Property Normal As Vector3d
            Get
                Return _normal
            End Get
        End Property

        Public ReadOnly Property PointOnPlane As Point3d
            Get
                Return _origin
            End Get
        End Property

        ' AutoCAD's arbitrary axis algorithm: normal +Z gives world X and Y.
        Friend Sub GetAxes(ByRef xAxis As Vector3d, ByRef yAxis As Vector3d)
            Dim n As Vector3d = _normal
            Const limit As Double = 1.0 / 64.0
            If Math.Abs(n.X) < limit AndAlso Math.Abs(n.Y) < limit Then
                xAxis = Vector3d.YAxis.CrossProduct(n).GetNormal()
            Else
                xAxis = Vector3d.ZAxis.CrossProduct(n).GetNormal()
            End If
            yAxis = n.CrossProduct(xAxis).GetNormal()
        End Sub
    End Class

    Public Class Line3d
        Private ReadOnly _p1, _p2 As Point3d

        Public Sub New(p1 As Point3d, p2 As Point3d)
            _p1 = p1 : _p2 = p2
        End Sub

        Public ReadOnly Property PointOnLine As Point3d
            Get
                Return _p1
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3d
            Get
                Return _p1.GetVectorTo(_p2)
            End Get
        End Property
    End Class

    ' Arc from p1 via p2 to p3, counterclockwise about Normal, angles from ReferenceVector.
    Public Class CircularArc3d
        Private ReadOnly _center, _start, _end As Point3d
        Private ReadOnly _radius, _endAngle As Double
        Private ReadOnly _normal, _ref As Vector3d

        Public Sub New(p1 As Point3d, p2 As Point3d, p3 As Point3d)
            Dim a As Vector3d = p1 - p3, b As Vector3d = p2 - p3
            Dim axb As Vector3d = a.CrossProduct(b)
            Dim l2 As Double = axb.DotProduct(axb)
            If l2 <= 0 OrElse axb.Length <= Tolerance.Global.EqualVector * a.Length * b.Length Then
                Throw New ArgumentException("CircularArc3d: the three points are collinear.")
            End If
            Dim w As Vector3d = (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(axb) / (2 * l2)
            _center = p3 + w
            _radius = _center.DistanceTo(p1)
            _normal = (p2 - p1).CrossProduct(p3 - p2).GetNormal()
            _ref = (p1 - _center).GetNormal()
            _endAngle = _ref.GetAngleTo(p3 - _center, _normal)
            _start = p1 : _end = p3
        End Sub

        Public ReadOnly Property Center As Point3d
            Get
                Return _center
            End Get
        End Property
        Public ReadOnly Property Radius As Double
            Get
                Return _radius
            End Get
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return _normal
            End Get
        End Property
        Public ReadOnly Property ReferenceVector As Vector3d
            Get
                Return _ref
            End Get
        End Property
        Public ReadOnly Property StartAngle As Double
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property EndAngle As Double
            Get
                Return _endAngle
            End Get
        End Property
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return _start
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return _end
            End Get
        End Property
    End Class

    Public Class LineSegment2d
        Private ReadOnly _p1, _p2 As Point2d

        Public Sub New(p1 As Point2d, p2 As Point2d)
            _p1 = p1 : _p2 = p2
        End Sub

        Public ReadOnly Property StartPoint As Point2d
            Get
                Return _p1
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point2d
            Get
                Return _p2
            End Get
        End Property
    End Class

    Public Class Point3dCollection
        Inherits ObjectModel.Collection(Of Point3d)

        Public Sub New()
        End Sub

        Public Sub New(points() As Point3d)
            MyBase.New(points.ToList())
        End Sub

        ' Reference equality, so `col <> Nothing` compiles as with AutoCAD's DisposableWrapper.
        Public Shared Operator =(a As Point3dCollection, b As Point3dCollection) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As Point3dCollection, b As Point3dCollection) As Boolean
            Return a IsNot b
        End Operator
    End Class

End Namespace

' Extents3d lives in DatabaseServices in AutoCAD (the plug-in names Autodesk.AutoCAD.DatabaseServices.Extents3d).
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure Extents3d
        Private _min, _max As Geometry.Point3d

        Public Sub New(min As Geometry.Point3d, max As Geometry.Point3d)
            _min = min : _max = max
        End Sub

        Public ReadOnly Property MinPoint As Geometry.Point3d
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Geometry.Point3d
            Get
                Return _max
            End Get
        End Property

        Public Sub AddPoint(p As Geometry.Point3d)
            _min = New Geometry.Point3d(Math.Min(_min.X, p.X), Math.Min(_min.Y, p.Y), Math.Min(_min.Z, p.Z))
            _max = New Geometry.Point3d(Math.Max(_max.X, p.X), Math.Max(_max.Y, p.Y), Math.Max(_max.Z, p.Z))
        End Sub

        Public Sub AddExtents(e As Extents3d)
            AddPoint(e._min)
            AddPoint(e._max)
        End Sub

        ' In place: the box around the 8 transformed corners.
        Public Sub TransformBy(m As Geometry.Matrix3d)
            Dim first As Boolean = True
            Dim lo, hi As Geometry.Point3d
            For Each x As Double In {_min.X, _max.X}
                For Each y As Double In {_min.Y, _max.Y}
                    For Each z As Double In {_min.Z, _max.Z}
                        Dim p As Geometry.Point3d = New Geometry.Point3d(x, y, z).TransformBy(m)
                        If first Then
                            lo = p : hi = p : first = False
                        Else
                            lo = New Geometry.Point3d(Math.Min(lo.X, p.X), Math.Min(lo.Y, p.Y), Math.Min(lo.Z, p.Z))
                            hi = New Geometry.Point3d(Math.Max(hi.X, p.X), Math.Max(hi.Y, p.Y), Math.Max(hi.Z, p.Z))
                        End If
                    Next
                Next
            Next
            _min = lo : _max = hi
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & _min.ToString() & "," & _max.ToString() & ")"
        End Function
    End Structure

End Namespace

' Plain stand-in for the BricsCAD .NET API: geometry (Teigha.Geometry), written from the project's callers.
Imports System.Globalization

Namespace Teigha.Geometry

    ''' <summary>A point in the plane. Equal within Tol.</summary>
    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Friend Const Tol As Double = 0.000000001
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((X - p.X) ^ 2 + (Y - p.Y) ^ 2)
        End Function
        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            ' Points count as equal when their distance is at most the fixed Tol. The library
            ' compares against its global tolerance setting instead, so changing that setting has
            ' no effect on this stub.
            Return a.GetDistanceTo(b) <= Tol
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is Point2d AndAlso Me = CType(o, Point2d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Every point hashes to 0 here, so hashed collections keyed by points stay consistent
            ' with the tolerant equality but search linearly. The library computes the hash from
            ' the coordinates.
            Return 0
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function
    End Structure

    ''' <summary>A vector in the plane.</summary>
    Public Structure Vector2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    ''' <summary>A point in space. Equal within a small tolerance; Nothing is the origin.</summary>
    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d
            End Get
        End Property
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m(0, 0) * X + m(0, 1) * Y + m(0, 2) * Z + m(0, 3), m(1, 0) * X + m(1, 1) * Y + m(1, 2) * Z + m(1, 3),
                               m(2, 0) * X + m(2, 1) * Y + m(2, 2) * Z + m(2, 3))
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return p - Me
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return (p - Me).Length
        End Function
        ''' <summary>The point's coordinates in the plane's own axes.</summary>
        Public Function Convert2d(pl As Plane) As Point2d
            Dim d As Vector3d = Me - pl.O
            Return New Point2d(d.DotProduct(pl.U), d.DotProduct(pl.V))
        End Function
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator +(a As Point3d, v As Vector3d) As Point3d
            Return New Point3d(a.X + v.X, a.Y + v.Y, a.Z + v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, v As Vector3d) As Point3d
            Return New Point3d(a.X - v.X, a.Y - v.Y, a.Z - v.Z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            ' Like Point2d, this uses the fixed Tol rather than the library's global tolerance.
            Return (a - b).Length <= Point2d.Tol
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is Point3d AndAlso Me = CType(o, Point3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Always 0 in this stub, unlike the library's coordinate-based hash.
            Return 0
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>A vector in space.</summary>
    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            Return If(l = 0, Me, Me / l)
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        ''' <summary>Applies the matrix without its translation.</summary>
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return New Vector3d(m(0, 0) * X + m(0, 1) * Y + m(0, 2) * Z, m(1, 0) * X + m(1, 1) * Y + m(1, 2) * Z, m(2, 0) * X + m(2, 1) * Y + m(2, 2) * Z)
        End Function
        ''' <summary>Angle of the vector projected on the plane, from the plane's X axis counterclockwise about its normal, 0 to 2π.</summary>
        Public Function AngleOnPlane(pl As Plane) As Double
            Dim a As Double = Math.Atan2(DotProduct(pl.V), DotProduct(pl.U))
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(s As Double, a As Vector3d) As Vector3d
            Return New Vector3d(s * a.X, s * a.Y, s * a.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, s As Double) As Vector3d
            Return s * a
        End Operator
        Public Shared Operator /(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return (a - b).Length <= Point2d.Tol
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>Origin and axes of a coordinate system.</summary>
    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d, Xaxis As Vector3d, Yaxis As Vector3d, Zaxis As Vector3d
        Friend Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis : Me.Zaxis = zAxis
        End Sub
    End Structure

    ''' <summary>
    ''' A 4x4 matrix on column vectors: a * b applies b first. Nothing is the all-zero matrix, not Identity.
    ''' </summary>
    Public Structure Matrix3d
        Private ReadOnly e As Double()
        Private Sub New(a As Double())
            e = a
        End Sub
        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                Return If(e Is Nothing, 0, e(row * 4 + col))
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        ''' <summary>The matrix whose columns are the axes and the origin.</summary>
        Private Shared Function FromAxes(o As Point3d, x As Vector3d, y As Vector3d, z As Vector3d) As Matrix3d
            Return New Matrix3d({x.X, y.X, z.X, o.X, x.Y, y.Y, z.Y, o.Y, x.Z, y.Z, z.Z, o.Z, 0, 0, 0, 1})
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i * 4 + j) += a(i, k) * b(k, j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        ''' <summary>left * Me: Me is applied first.</summary>
        Public Function PreMultiplyBy(left As Matrix3d) As Matrix3d
            Return left * Me
        End Function
        ''' <summary>Gauss-Jordan inverse; throws for a singular matrix.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    a(i, j) = Me(i, j)
                Next
                a(i, i + 4) = 1
            Next
            For c As Integer = 0 To 3
                Dim p As Integer = c
                For r As Integer = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 1.0E-300 Then Throw New InvalidOperationException("Matrix3d is singular")
                For j As Integer = 0 To 7
                    Dim t As Double = a(c, j) : a(c, j) = a(p, j) : a(p, j) = t
                Next
                Dim d As Double = a(c, c)
                For j As Integer = 0 To 7
                    a(c, j) /= d
                Next
                For r As Integer = 0 To 3
                    If r <> c AndAlso a(r, c) <> 0 Then
                        Dim f As Double = a(r, c)
                        For j As Integer = 0 To 7
                            a(r, j) -= f * a(c, j)
                        Next
                    End If
                Next
            Next
            Dim res(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    res(i * 4 + j) = a(i, j + 4)
                Next
            Next
            Return New Matrix3d(res)
        End Function
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return FromAxes(New Point3d(v.X, v.Y, v.Z), Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis)
        End Function
        ''' <summary>Rotation by angle (radians, counterclockwise) about axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim k As Vector3d = axis.GetNormal(), c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Dim rx As Vector3d = c * Vector3d.XAxis + s * k.CrossProduct(Vector3d.XAxis) + (1 - c) * k.X * k
            Dim ry As Vector3d = c * Vector3d.YAxis + s * k.CrossProduct(Vector3d.YAxis) + (1 - c) * k.Y * k
            Dim rz As Vector3d = c * Vector3d.ZAxis + s * k.CrossProduct(Vector3d.ZAxis) + (1 - c) * k.Z * k
            Dim m As Matrix3d = FromAxes(Point3d.Origin, rx, ry, rz)
            Dim cv As Vector3d = center - Point3d.Origin
            Return Displacement(cv) * m * Displacement(-cv)
        End Function
        ''' <summary>Maps the from-system onto the to-system: a point with coordinates (a,b,c) in the first goes to (a,b,c) in the second.</summary>
        Public Shared Function AlignCoordinateSystem(fromOrigin As Point3d, fromX As Vector3d, fromY As Vector3d, fromZ As Vector3d,
                                                     toOrigin As Point3d, toX As Vector3d, toY As Vector3d, toZ As Vector3d) As Matrix3d
            Return FromAxes(toOrigin, toX, toY, toZ) * FromAxes(fromOrigin, fromX, fromY, fromZ).Inverse()
        End Function
        ''' <summary>Plane coordinates to world for a plane through the origin with this normal (arbitrary-axis rule; Z gives Identity).</summary>
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Return PlaneToWorld(New Plane(Point3d.Origin, normal))
        End Function
        Public Shared Function PlaneToWorld(pl As Plane) As Matrix3d
            Return FromAxes(pl.O, pl.U, pl.V, pl.N)
        End Function
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(Me(0, 3), Me(1, 3), Me(2, 3)), New Vector3d(Me(0, 0), Me(1, 0), Me(2, 0)),
                                              New Vector3d(Me(0, 1), Me(1, 1), Me(2, 1)), New Vector3d(Me(0, 2), Me(1, 2), Me(2, 2)))
            End Get
        End Property
        Public Shared Operator =(a As Matrix3d, b As Matrix3d) As Boolean
            For i As Integer = 0 To 15
                If Math.Abs(a(i \ 4, i Mod 4) - b(i \ 4, i Mod 4)) > 0.0000000001 Then Return False
            Next
            Return True
        End Operator
        Public Shared Operator <>(a As Matrix3d, b As Matrix3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is Matrix3d AndAlso Me = CType(o, Matrix3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return 0
        End Function
        Public Overrides Function ToString() As String
            Dim m As Matrix3d = Me
            Return "(" & String.Join(",", Enumerable.Range(0, 16).Select(Function(i) m(i \ 4, i Mod 4).ToString(CultureInfo.InvariantCulture))) & ")"
        End Function
    End Structure

    ''' <summary>A plane with origin O, unit axes U and V and normal N.</summary>
    Public Class Plane
        Implements IDisposable
        Friend O As Point3d, U As Vector3d, V As Vector3d, N As Vector3d
        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub
        ''' <summary>Axes by the arbitrary-axis rule, so normal Z gives the world axes.</summary>
        Public Sub New(origin As Point3d, normal As Vector3d)
            O = origin : N = normal.GetNormal()
            U = If(Math.Abs(N.X) < 1 / 64 AndAlso Math.Abs(N.Y) < 1 / 64, Vector3d.YAxis, Vector3d.ZAxis).CrossProduct(N).GetNormal()
            V = N.CrossProduct(U)
        End Sub
        Public Sub New(origin As Point3d, uAxis As Vector3d, vAxis As Vector3d)
            O = origin : U = uAxis.GetNormal() : N = uAxis.CrossProduct(vAxis).GetNormal() : V = N.CrossProduct(U)
        End Sub
        Public ReadOnly Property Normal As Vector3d
            Get
                Return N
            End Get
        End Property
        ''' <summary>
        ''' Releases nothing in this stub. The library's Plane wraps a native object that Dispose
        ''' frees.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A list of points.</summary>
    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class

    ''' <summary>Bounding box.</summary>
    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d, MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
        ''' <summary>Box of the points; Nothing (all zeros) for none.</summary>
        Friend Shared Function Of_(pts As IEnumerable(Of Point3d)) As Extents3d
            If Not pts.Any() Then Return New Extents3d
            Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                 New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
        End Function
        Public Overrides Function ToString() As String
            Return "(" & MinPoint.ToString & "," & MaxPoint.ToString & ")"
        End Function
    End Structure

    ''' <summary>Scale factors per axis.</summary>
    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure
End Namespace

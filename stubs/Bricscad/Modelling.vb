' Plain stand-in for the BricsCAD .NET API: solids, surfaces, regions and meshing as sets of planar faces.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    Public Class SweepOptions
    End Class

    Public Structure Solid3dMassProperties
        Public ReadOnly Volume As Double, Centroid As Point3d
        Friend Sub New(v As Double, c As Point3d)
            Volume = v : Centroid = c
        End Sub
    End Structure

    ''' <summary>Math on planar point loops.</summary>
    Friend Module LoopMath
        ''' <summary>Unit normal by Newell's rule: counterclockwise about it.</summary>
        Function Normal(p As IList(Of Point3d)) As Vector3d
            Dim x, y, z As Double
            For i As Integer = 0 To p.Count - 1
                Dim a As Point3d = p(i), b As Point3d = p((i + 1) Mod p.Count)
                x += (a.Y - b.Y) * (a.Z + b.Z) : y += (a.Z - b.Z) * (a.X + b.X) : z += (a.X - b.X) * (a.Y + b.Y)
            Next
            Return New Vector3d(x, y, z).GetNormal()
        End Function
        ''' <summary>The outer loop of a curve, region or surface, without repeated points.</summary>
        Function Outer(e As Entity) As List(Of Point3d)
            Dim p As List(Of Point3d) = If(TypeOf e Is Curve, CType(e, Curve).Outline(), If(e.Loops?.FirstOrDefault()?.ToList(), New List(Of Point3d)))
            Dim r As New List(Of Point3d)
            For Each x As Point3d In p
                If r.Count = 0 OrElse r.Last() <> x Then r.Add(x)
            Next
            If r.Count > 1 AndAlso r(0) = r.Last() Then r.RemoveAt(r.Count - 1)
            Return r
        End Function
        Function Key(p As Point3d) As String
            Return Math.Round(p.X, 5) & ";" & Math.Round(p.Y, 5) & ";" & Math.Round(p.Z, 5)
        End Function
        ''' <summary>Six times the signed volume over the faces, and its first moments.</summary>
        Function Volume(faces As List(Of Point3d()), ByRef moment As Vector3d) As Double
            Dim v As Double = 0 : moment = New Vector3d
            For Each f As Point3d() In faces
                For i As Integer = 1 To f.Length - 2
                    Dim a As Vector3d = f(0) - Point3d.Origin, b As Vector3d = f(i) - Point3d.Origin, c As Vector3d = f(i + 1) - Point3d.Origin
                    Dim t As Double = a.DotProduct(b.CrossProduct(c))
                    v += t : moment += t / 4 * (a + b + c)
                Next
            Next
            Return v
        End Function
        ''' <summary>Lines along each loop, with the entity's properties.</summary>
        Sub ToLines(e As Entity, set_ As DBObjectCollection)
            For Each l As Point3d() In e.Loops
                For i As Integer = 0 To l.Length - 1
                    Dim ln As New Line(l(i), l((i + 1) Mod l.Length))
                    ln.SetPropertiesFrom(e) : set_.Add(ln)
                Next
            Next
        End Sub
        ''' <summary>Triangles (a convex quadrangle stays whole) covering the polygon; ear clipping in its plane.</summary>
        Function Triangulate(f As Point3d()) As List(Of Point3d())
            Dim res As New List(Of Point3d())
            If f.Length < 3 Then Return res
            Dim pl As New Plane(f(0), Normal(f))
            Dim q As Point2d() = f.Select(Function(p) p.Convert2d(pl)).ToArray()
            Dim cr As Func(Of Point2d, Point2d, Point2d, Double) = Function(a, b, c) (b.X - a.X) * (c.Y - b.Y) - (b.Y - a.Y) * (c.X - b.X)
            Dim idx As List(Of Integer) = Enumerable.Range(0, f.Length).ToList()
            If f.Length = 4 AndAlso idx.All(Function(i) cr(q(i), q((i + 1) Mod 4), q((i + 2) Mod 4)) > 0) Then Return New List(Of Point3d()) From {f}
            While idx.Count > 3
                Dim n As Integer = idx.Count, ear As Integer = 0
                For i As Integer = 0 To n - 1
                    Dim a As Point2d = q(idx((i + n - 1) Mod n)), b As Point2d = q(idx(i)), c As Point2d = q(idx((i + 1) Mod n))
                    ' No other corner inside the ear or on its border.
                    If cr(a, b, c) > 0.000000000001 AndAlso Not idx.Any(Function(j) q(j) <> a AndAlso q(j) <> b AndAlso q(j) <> c AndAlso
                        cr(a, b, q(j)) >= -0.000000000001 AndAlso cr(b, c, q(j)) >= -0.000000000001 AndAlso cr(c, a, q(j)) >= -0.000000000001) Then
                        ear = i : Exit For
                    End If
                Next
                res.Add({f(idx((ear + n - 1) Mod n)), f(idx(ear)), f(idx((ear + 1) Mod n))})
                idx.RemoveAt(ear)
            End While
            res.Add(idx.Select(Function(i) f(i)).ToArray())
            Return res
        End Function
    End Module

    ''' <summary>
    ''' A solid as a set of planar faces (Loops), oriented outwards. Booleans compute no cut: see BooleanOperation.
    ''' </summary>
    Public Class Solid3d
        Inherits Entity
        Private m_Sub As New List(Of Solid3d)
        Public Sub New()
            Loops = New List(Of Point3d())
        End Sub
        ''' <summary>Copies of the tool solids that BooleanOperation took.</summary>
        Public ReadOnly Property Subtracted As List(Of Solid3d)
            Get
                Return m_Sub
            End Get
        End Property
        ''' <summary>The prism over the closed profile's points (a circle as a polygon) along the direction.</summary>
        Public Sub CreateExtrudedSolid(profile As Entity, direction As Vector3d, sweepOptions As SweepOptions)
            Dim p As List(Of Point3d) = Outer(profile)
            If p.Count < 3 OrElse direction.Length = 0 Then Throw New ArgumentException("eInvalidInput: profile or direction")
            If Normal(p).DotProduct(direction) > 0 Then p.Reverse()
            Loops = New List(Of Point3d()) From {p.ToArray(), p.AsEnumerable().Reverse().Select(Function(x) x + direction).ToArray()}
            For i As Integer = 0 To p.Count - 1
                Dim a As Point3d = p(i), b As Point3d = p((i + 1) Mod p.Count)
                Loops.Add({a, a + direction, b + direction, b})
            Next
        End Sub
        ''' <summary>
        ''' The solid enclosed by the planar surfaces' outer loops; throws when fewer than 4 or an edge is not shared by exactly two.
        ''' </summary>
        Public Sub CreateSculptedSolid(limitingBodies As DBObjectCollection)
            Dim f As List(Of Point3d()) = limitingBodies.OfType(Of Entity).Where(Function(e) TypeOf e Is Surface OrElse TypeOf e Is Region).
                Select(Function(e) Outer(e).ToArray()).Where(Function(l) l.Length >= 3).ToList()
            If f.Count < 4 Then Throw New InvalidOperationException("eNoVolume: fewer than 4 surfaces")
            Dim edges As New Dictionary(Of String, List(Of Integer))
            Dim ek As Func(Of Point3d, Point3d, String) = Function(a, b) If(String.CompareOrdinal(Key(a), Key(b)) < 0, Key(a) & "|" & Key(b), Key(b) & "|" & Key(a))
            For i As Integer = 0 To f.Count - 1
                For k As Integer = 0 To f(i).Length - 1
                    Dim s As String = ek(f(i)(k), f(i)((k + 1) Mod f(i).Length))
                    If Not edges.ContainsKey(s) Then edges(s) = New List(Of Integer)
                    edges(s).Add(i)
                Next
            Next
            If edges.Values.Any(Function(l) l.Count <> 2) Then Throw New InvalidOperationException("eNoVolume: the surfaces do not enclose a volume")
            ' Orient neighbours alike: a shared edge runs in opposite directions in the two faces.
            Dim done(f.Count - 1) As Boolean, todo As New Queue(Of Integer)
            For st As Integer = 0 To f.Count - 1
                If done(st) Then Continue For
                done(st) = True : todo.Enqueue(st)
                While todo.Count > 0
                    Dim i As Integer = todo.Dequeue()
                    For k As Integer = 0 To f(i).Length - 1
                        Dim a As String = Key(f(i)(k)), b As String = Key(f(i)((k + 1) Mod f(i).Length))
                        Dim j As Integer = edges(ek(f(i)(k), f(i)((k + 1) Mod f(i).Length))).First(Function(x) x <> i)
                        If done(j) Then Continue For
                        Dim fj As Point3d() = f(j)
                        If Enumerable.Range(0, fj.Length).Any(Function(m) Key(fj(m)) = a AndAlso Key(fj((m + 1) Mod fj.Length)) = b) Then f(j) = fj.Reverse().ToArray()
                        done(j) = True : todo.Enqueue(j)
                    Next
                End While
            Next
            Dim mo As Vector3d
            If Volume(f, mo) < 0 Then f = f.Select(Function(x) x.Reverse().ToArray()).ToList()
            Loops = f
        End Sub
        ''' <summary>Computes no cut: records a copy of the tool in Subtracted and leaves the tool empty.</summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, solid As Solid3d)
            m_Sub.Add(CType(solid.Clone(), Solid3d))
            solid.Loops.Clear()
        End Sub
        ''' <summary>Volume and centroid; for no volume the mean of the corners.</summary>
        Public ReadOnly Property MassProperties As Solid3dMassProperties
            Get
                Dim mo As Vector3d, v As Double = Volume(Loops, mo)
                If Math.Abs(v) < 1.0E-20 Then
                    Dim p As List(Of Point3d) = Pts().ToList()
                    If p.Count = 0 Then Return New Solid3dMassProperties
                    Return New Solid3dMassProperties(0, New Point3d(p.Average(Function(x) x.X), p.Average(Function(x) x.Y), p.Average(Function(x) x.Z)))
                End If
                Return New Solid3dMassProperties(v / 6, Point3d.Origin + mo / v)
            End Get
        End Property
        ''' <summary>One region per face.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each l As Point3d() In Loops
                Dim r As New Region With {.Loops = New List(Of Point3d()) From {l}}
                r.SetPropertiesFrom(Me) : entitySet.Add(r)
            Next
        End Sub
        Friend Overrides Sub CopyDeep()
            MyBase.CopyDeep() : m_Sub = New List(Of Solid3d)
        End Sub
    End Class

    ''' <summary>A planar region: outer loop first, then holes.</summary>
    Public Class Region
        Inherits Entity
        Public Sub New()
            Loops = New List(Of Point3d())
        End Sub
        Public ReadOnly Property Normal As Vector3d
            Get
                Return If(Loops.Count = 0, Vector3d.ZAxis, LoopMath.Normal(Loops(0)))
            End Get
        End Property
        ''' <summary>Its edges as lines.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            ToLines(Me, entitySet)
        End Sub
    End Class

    ''' <summary>A planar surface: outer loop first, then holes.</summary>
    Public Class Surface
        Inherits Entity
        Public Property UIsoLineDensity As Integer
        Public Property VIsoLineDensity As Integer
        Public Sub New()
            Loops = New List(Of Point3d())
        End Sub
        ''' <summary>A plane surface bounded by the closed curve.</summary>
        Public Shared Function CreateFrom(fromEntity As Entity) As Surface
            Dim p As List(Of Point3d) = Outer(fromEntity)
            If p.Count < 3 Then Throw New ArgumentException("eInvalidInput: no closed planar curve")
            Return New PlaneSurface With {.Loops = New List(Of Point3d()) From {p.ToArray()}}
        End Function
        ''' <summary>
        ''' A new surface like this one with the cutter's outline as a hole (when in its plane), appended to this one's block.
        ''' </summary>
        Public Function BooleanSubtract(cutter As Surface) As Surface
            Dim s As Surface = CType(Clone(), Surface), o As Point3d() = Loops(0), n As Vector3d = LoopMath.Normal(o)
            Dim h As List(Of Point3d) = Outer(cutter)
            If h.Count >= 3 AndAlso h.All(Function(p) Math.Abs((p - o(0)).DotProduct(n)) < 0.000001) Then s.Loops.Add(h.ToArray())
            If TypeOf Owner Is BlockTableRecord Then CType(Owner, BlockTableRecord).AppendEntity(s)
            Return s
        End Function
        ''' <summary>One region with the same loops.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            Dim r As New Region With {.Loops = New List(Of Point3d())(Loops)}
            r.SetPropertiesFrom(Me) : entitySet.Add(r)
        End Sub
    End Class

    Public Class PlaneSurface
        Inherits Surface
    End Class
End Namespace

Namespace Teigha.BoundaryRepresentation
    ''' <summary>The faces of a solid (or the outline of a surface or region).</summary>
    Public Class Brep
        Implements IDisposable
        Friend ReadOnly Faces As List(Of Point3d())
        Public Sub New(entity As Entity)
            Faces = If(entity.Loops Is Nothing, New List(Of Point3d()), If(TypeOf entity Is Solid3d, entity.Loops, entity.Loops.Take(1).ToList()))
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Mesh settings; the plain mesher makes no finer elements than the faces need.</summary>
    Public Class Mesh2dControl
        Implements IDisposable
        Public Property MaxNodeSpacing As Double
        Public Property MaxSubdivisions As UInteger
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Mesh2dFilter
        Implements IDisposable
        Friend ReadOnly Breps As New List(Of Brep)
        Public Sub Insert(brep As Brep, control As Mesh2dControl)
            Breps.Add(brep)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Elements of three or four nodes covering every face exactly.</summary>
    Public Class Mesh2d
        Implements IDisposable
        Public ReadOnly Property Element2ds As New List(Of Element2d)
        Public Sub New(filter As Mesh2dFilter)
            For Each f As Point3d() In filter.Breps.SelectMany(Function(b) b.Faces)
                For Each t As Point3d() In Triangulate(f)
                    Element2ds.Add(New Element2d(t.Select(Function(p) New Node(p)).ToList()))
                Next
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Element2d
        Implements IDisposable
        Public ReadOnly Property Nodes As List(Of Node)
        Friend Sub New(nodes As List(Of Node))
            Me.Nodes = nodes
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Node
        Implements IDisposable
        Public ReadOnly Property Point As Point3d
        Friend Sub New(p As Point3d)
            Point = p
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

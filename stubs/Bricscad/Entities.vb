' Plain stand-in for the BricsCAD .NET API: entities, curves, texts and blocks (Teigha.DatabaseServices).
Imports System.Collections
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
    End Enum

    Public Enum AnnotativeStates
        NotApplicable = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
    End Enum

    Public Class HyperLink
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public ReadOnly Property DisplayString As String
            Get
                Return If(Description = "", Name, Description)
            End Get
        End Property
    End Class

    Public Class HyperLinkCollection
        Inherits List(Of HyperLink)
    End Class

    ''' <summary>
    ''' Base of the drawable objects. Loops (planar point loops) carry the geometry of solids, surfaces and regions.
    ''' </summary>
    Public MustInherit Class Entity
        Inherits DBObject
        Private m_Layer As ObjectId, m_LayerName As String
        Friend Loops As List(Of Point3d())
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property Linetype As String = "ByLayer"
        Public Property LinetypeScale As Double = 1
        Public Property PlotStyleName As String = "ByLayer"
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property Transparency As Transparency
        Public Property Material As String = "ByLayer"
        Public Property Visible As Boolean = True
        Public ReadOnly Property Hyperlinks As New HyperLinkCollection
        Public Property ColorIndex As Integer
            Get
                Return Color.ColorIndex
            End Get
            Set(value As Integer)
                Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Return m_Layer
            End Get
            Set(value As ObjectId)
                m_Layer = value : m_LayerName = Nothing
            End Set
        End Property
        ''' <summary>Name of the layer of LayerId, "0" when none is set.</summary>
        Public Property Layer As String
            Get
                If m_Layer.IsNull Then Return If(m_LayerName, "0")
                Return CType(m_Layer.O, LayerTableRecord).Name
            End Get
            Set(value As String)
                If Db Is Nothing Then m_LayerName = value Else m_Layer = CType(Db.LayerTableId.O, LayerTable)(value)
            End Set
        End Property
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of_(Pts().ToList())
            End Get
        End Property
        Friend Overrides Sub OnRegister()
            If m_LayerName IsNot Nothing Then Layer = m_LayerName
            If m_Layer.IsNull Then m_Layer = Db.LayerZero
        End Sub
        Public Sub SetPropertiesFrom(e As Entity)
            Color = e.Color : m_Layer = e.m_Layer : m_LayerName = e.m_LayerName : Linetype = e.Linetype : LinetypeScale = e.LinetypeScale
            PlotStyleName = e.PlotStyleName : LineWeight = e.LineWeight : Transparency = e.Transparency : Material = e.Material : Visible = e.Visible
        End Sub
        ''' <summary>Moves every point of the entity.</summary>
        Public Sub TransformBy(m As Matrix3d)
            Xf(m)
        End Sub
        ''' <summary>
        ''' Any entity that does not override this throws eNotApplicable, and in this stub that
        ''' includes Polyline and BlockReference, whereas in BricsCAD exploding them yields their
        ''' segments or the block's entities.
        ''' </summary>
        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New InvalidOperationException("eNotApplicable")
        End Sub
        Friend Overridable Function Pts() As IEnumerable(Of Point3d)
            Return If(Loops Is Nothing, {}, Loops.SelectMany(Function(l) l))
        End Function
        Friend Overridable Sub Xf(m As Matrix3d)
            If Loops IsNot Nothing Then Loops = Loops.Select(Function(l) l.Select(Function(p) p.TransformBy(m)).ToArray()).ToList()
        End Sub
        Friend Overrides Sub CopyDeep()
            If Loops IsNot Nothing Then Loops = New List(Of Point3d())(Loops)
        End Sub
    End Class

    ''' <summary>Curves give their points in order (arcs as short chords) through Outline.</summary>
    Public MustInherit Class Curve
        Inherits Entity
        Public Overridable Property StartPoint As Point3d
            Get
                Return Outline().First()
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Public Overridable Property EndPoint As Point3d
            Get
                Return Outline().Last()
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Public Overridable Property Closed As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Overridable Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.Add(StartPoint) : stretchPoints.Add(EndPoint)
        End Sub
        Friend MustOverride Function Outline() As List(Of Point3d)
        Friend Overrides Function Pts() As IEnumerable(Of Point3d)
            Return Outline()
        End Function
        ''' <summary>Point at angle a on the circle (center, normal, radius); angle from the arbitrary X axis.</summary>
        Friend Shared Function OnCircle(c As Point3d, n As Vector3d, r As Double, a As Double) As Point3d
            Dim pl As New Plane(c, n)
            Return c + r * Math.Cos(a) * pl.U + r * Math.Sin(a) * pl.V
        End Function
        ''' <summary>Chord points from angle a0 through the sweep (without the last when open is False).</summary>
        Friend Shared Function Chords(c As Point3d, n As Vector3d, r As Double, a0 As Double, sweep As Double, withLast As Boolean) As List(Of Point3d)
            Dim k As Integer = Math.Max(2, CInt(Math.Ceiling(Math.Abs(sweep) / (Math.PI / 16))))
            Return Enumerable.Range(0, If(withLast, k + 1, k)).Select(Function(i) OnCircle(c, n, r, a0 + sweep * i / k)).ToList()
        End Function
        ''' <summary>Moves center, radius and normal of a circle or arc; returns the transformed plane for the angles.</summary>
        Friend Shared Function XfCircle(m As Matrix3d, ByRef c As Point3d, ByRef n As Vector3d, ByRef r As Double) As Plane
            Dim pl As New Plane(c, n)
            Dim u As Vector3d = pl.U.TransformBy(m), v As Vector3d = pl.V.TransformBy(m)
            c = c.TransformBy(m) : r *= u.Length : n = u.CrossProduct(v).GetNormal()
            Return New Plane(c, n)
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Private p1 As Point3d, p2 As Point3d
        Public Sub New()
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            p1 = pointer1 : p2 = pointer2
        End Sub
        Public Overrides Property StartPoint As Point3d
            Get
                Return p1
            End Get
            Set(value As Point3d)
                p1 = value
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return p2
            End Get
            Set(value As Point3d)
                p2 = value
            End Set
        End Property
        Friend Overrides Function Outline() As List(Of Point3d)
            Return New List(Of Point3d) From {p1, p2}
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            p1 = p1.TransformBy(m) : p2 = p2.TransformBy(m)
        End Sub
    End Class

    ''' <summary>Arc counterclockwise about Normal from StartAngle to EndAngle.</summary>
    Public Class Arc
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Overrides Property StartPoint As Point3d
            Get
                Return OnCircle(Center, Normal, Radius, StartAngle)
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return OnCircle(Center, Normal, Radius, EndAngle)
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim sw As Double = EndAngle - StartAngle
            While sw <= 0 : sw += 2 * Math.PI : End While
            While sw > 2 * Math.PI : sw -= 2 * Math.PI : End While
            Return Chords(Center, Normal, Radius, StartAngle, sw, True)
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Dim s As Point3d = StartPoint.TransformBy(m), e As Point3d = EndPoint.TransformBy(m), c As Point3d = Center, n As Vector3d = Normal, r As Double = Radius
            Dim pl As Plane = XfCircle(m, c, n, r)
            Center = c : Normal = n : Radius = r : StartAngle = (s - c).AngleOnPlane(pl) : EndAngle = (e - c).AngleOnPlane(pl)
        End Sub
    End Class

    ''' <summary>A circle; as an outline a polygon of 32 corners.</summary>
    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.Add(Center)
        End Sub
        Friend Overrides Function Outline() As List(Of Point3d)
            Return Enumerable.Range(0, 32).Select(Function(i) OnCircle(Center, Normal, Radius, i * Math.PI / 16)).ToList()
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Dim c As Point3d = Center, n As Vector3d = Normal, r As Double = Radius
            XfCircle(m, c, n, r)
            Center = c : Normal = n : Radius = r
        End Sub
    End Class

    ''' <summary>
    ''' Lightweight polyline: 2D vertices with bulges in its own plane, placed in space by a matrix, so TransformBy takes any matrix.
    ''' </summary>
    Public Class Polyline
        Inherits Curve
        Private V As New List(Of Point2d), B As New List(Of Double), Ecs As Matrix3d = Matrix3d.Identity, m_Closed As Boolean
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The startWidth and endWidth arguments are ignored and no widths are kept in this stub,
        ''' whereas in BricsCAD a lightweight polyline stores a start and end width for each vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            V.Insert(index, pt) : B.Insert(index, bulge)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return V.Count
            End Get
        End Property
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(V(index).X, V(index).Y, 0).TransformBy(Ecs)
        End Function
        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            B(index) = bulge
        End Sub
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Vector3d.ZAxis.TransformBy(Ecs).GetNormal()
            End Get
        End Property
        Public Overrides Property Closed As Boolean
            Get
                Return m_Closed
            End Get
            Set(value As Boolean)
                m_Closed = value
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return GetPoint3dAt(V.Count - 1)
            End Get
            Set(value As Point3d)
            End Set
        End Property
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.AddRange(Enumerable.Range(0, V.Count).Select(Function(i) GetPoint3dAt(i)))
        End Sub
        ''' <summary>Vertices with the arcs of the bulges as chords (bulge = tan of a quarter of the included angle, positive counterclockwise).</summary>
        Friend Overrides Function Outline() As List(Of Point3d)
            Dim res As New List(Of Point3d)
            For i As Integer = 0 To V.Count - 1
                res.Add(GetPoint3dAt(i))
                Dim j As Integer = (i + 1) Mod V.Count
                If Math.Abs(B(i)) > 0.000000000001 AndAlso (i < V.Count - 1 OrElse m_Closed) AndAlso V.Count > 1 Then
                    Dim p As Point2d = V(i), q As Point2d = V(j), b0 As Double = B(i)
                    Dim l As Double = p.GetDistanceTo(q), h As Double = l / 2 * (1 - b0 * b0) / (2 * b0)
                    Dim c As New Point3d((p.X + q.X) / 2 - h * (q.Y - p.Y) / l, (p.Y + q.Y) / 2 + h * (q.X - p.X) / l, 0)
                    Dim a0 As Double = Math.Atan2(p.Y - c.Y, p.X - c.X)
                    Dim arc As List(Of Point3d) = Chords(c, Vector3d.ZAxis, New Point3d(p.X, p.Y, 0).DistanceTo(c), a0, 4 * Math.Atan(b0), True)
                    res.AddRange(arc.Skip(1).Take(arc.Count - 2).Select(Function(x) x.TransformBy(Ecs)))
                End If
            Next
            Return res
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Ecs = m * Ecs
        End Sub
        Friend Overrides Sub CopyDeep()
            V = New List(Of Point2d)(V) : B = New List(Of Double)(B)
        End Sub
    End Class

    ''' <summary>3D polyline whose vertices are objects of their own; For Each gives the ids of the live vertices.</summary>
    Public Class Polyline3d
        Inherits Curve
        Implements IEnumerable
        Friend Verts As New List(Of PolylineVertex3d)
        Private m_Closed As Boolean
        Public Sub New()
        End Sub
        Public Function AppendVertex(vertexToAppend As PolylineVertex3d) As ObjectId
            Verts.Add(vertexToAppend)
            vertexToAppend.Register(Db, Me)
            Return vertexToAppend.Id
        End Function
        Public Overrides Property Closed As Boolean
            Get
                Return m_Closed
            End Get
            Set(value As Boolean)
                m_Closed = value
            End Set
        End Property
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.AddRange(Outline())
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Live(Verts)
        End Function
        Friend Overrides Function Outline() As List(Of Point3d)
            Return Verts.Where(Function(x) Not x.Erased).Select(Function(x) x.Position).ToList()
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Verts.ForEach(Sub(x) x.TransformBy(m))
        End Sub
        Friend Overrides Function Kids() As IEnumerable(Of DBObject)
            Return Verts
        End Function
        Friend Overrides Sub CopyDeep()
            Verts = Verts.Where(Function(x) Not x.Erased).Select(Function(x) CType(x.Clone(), PolylineVertex3d)).ToList()
        End Sub
    End Class

    ''' <summary>Old-style 2D polyline; only its type is used here.</summary>
    Public Class Polyline2d
        Inherits Curve
        ''' <summary>
        ''' The outline is always empty in this stub, so StartPoint and EndPoint fail on an empty
        ''' list and GeometricExtents gets no points, whereas in BricsCAD a 2D polyline reports its
        ''' real start point, end point and extents.
        ''' </summary>
        Friend Overrides Function Outline() As List(Of Point3d)
            Return New List(Of Point3d)
        End Function
    End Class

    ''' <summary>Spline; only its type is used here.</summary>
    Public Class Spline
        Inherits Curve
        ''' <summary>
        ''' The outline is always empty in this stub, so StartPoint and EndPoint fail on an empty
        ''' list and GeometricExtents gets no points, whereas in BricsCAD a spline reports its real
        ''' start point, end point and extents.
        ''' </summary>
        Friend Overrides Function Outline() As List(Of Point3d)
            Return New List(Of Point3d)
        End Function
    End Class

    Public Class PolylineVertex3d
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New()
        End Sub
        Public Sub New(point As Point3d)
            Position = point
        End Sub
        Friend Overrides Function Pts() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Friend Overrides Function Pts() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    ''' <summary>A 3D face of four corners with edge flags; a triangle repeats its third corner.</summary>
    Public Class Face
        Inherits Entity
        Private P As Point3d(), Vis As Boolean()
        Public Sub New(p0 As Point3d, p1 As Point3d, p2 As Point3d, e0 As Boolean, e1 As Boolean, e2 As Boolean, e3 As Boolean)
            Me.New(p0, p1, p2, p2, e0, e1, e2, e3)
        End Sub
        Public Sub New(p0 As Point3d, p1 As Point3d, p2 As Point3d, p3 As Point3d, e0 As Boolean, e1 As Boolean, e2 As Boolean, e3 As Boolean)
            P = {p0, p1, p2, p3} : Vis = {e0, e1, e2, e3}
        End Sub
        Public Function GetVertexAt(vertexIndex As Short) As Point3d
            Return P(vertexIndex)
        End Function
        Friend Overrides Function Pts() As IEnumerable(Of Point3d)
            Return P
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            P = P.Select(Function(x) x.TransformBy(m)).ToArray()
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double = 1
        Public Property Rotation As Double
        Public Property Justify As AttachmentPoint = AttachmentPoint.BaseLeft
        Friend Overrides Function Pts() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Public Property Verifiable As Boolean
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        ''' <summary>Takes tag, text, height, justification and layer of the definition; its position moved by the block transform.</summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            SetPropertiesFrom(definition)
            Tag = definition.Tag : TextString = definition.TextString : Height = definition.Height : Justify = definition.Justify
            Rotation = definition.Rotation : Position = definition.Position.TransformBy(blockTransform)
        End Sub
    End Class

    ''' <summary>The attributes of a block reference; For Each gives the ids of the live ones.</summary>
    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly r As BlockReference
        Friend Sub New(r As BlockReference)
            Me.r = r
        End Sub
        Public Function AppendAttribute(attributeToAppend As AttributeReference) As ObjectId
            r.Atts.Add(attributeToAppend)
            attributeToAppend.Register(r.Db, r)
            Return attributeToAppend.Id
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return r.Atts.Where(Function(a) Not a.Erased).Count()
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return DBObject.Live(r.Atts)
        End Function
    End Class

    ''' <summary>An insert of a block definition: BlockTransform = move * normal plane * rotation * scale * (-block origin).</summary>
    Public Class BlockReference
        Inherits Entity
        Private m_Btr As ObjectId
        Friend Atts As New List(Of AttributeReference)
        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1)
        Public Property Rotation As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property Annotative As AnnotativeStates = AnnotativeStates.NotApplicable
        ''' <summary>
        ''' BlockUnit and UnitFactor are fixed at Undefined and 1 in this stub, whereas in BricsCAD
        ''' they follow the insertion units of the block and the drawing.
        ''' </summary>
        Public ReadOnly Property BlockUnit As UnitsValue = UnitsValue.Undefined
        Public ReadOnly Property UnitFactor As Double = 1
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : m_Btr = blockTableRecord
        End Sub
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return m_Btr
            End Get
        End Property
        Private ReadOnly Property Btr As BlockTableRecord
            Get
                Return CType(m_Btr.O, BlockTableRecord)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Btr.Name
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim o As Point3d = Btr.Origin, s As Scale3d = ScaleFactors
                Dim sc As Matrix3d = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis,
                    Point3d.Origin, s.X * Vector3d.XAxis, s.Y * Vector3d.YAxis, s.Z * Vector3d.ZAxis)
                Return Matrix3d.Displacement(Position - Point3d.Origin) * Matrix3d.PlaneToWorld(Normal) *
                    Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) * sc * Matrix3d.Displacement(Point3d.Origin - o)
            End Get
        End Property
        ''' <summary>The points of the block's live entities, placed by BlockTransform.</summary>
        Friend Overrides Function Pts() As IEnumerable(Of Point3d)
            Dim m As Matrix3d = BlockTransform
            Return Btr.Ents.Where(Function(e) Not e.Erased).SelectMany(Function(e) e.Pts()).Select(Function(p) p.TransformBy(m)).ToList()
        End Function
        Friend Overrides Sub Xf(m As Matrix3d)
            Dim cs As CoordinateSystem3d = (m * BlockTransform).CoordinateSystem3d
            Position = Position.TransformBy(m) : ScaleFactors = New Scale3d(cs.Xaxis.Length, cs.Yaxis.Length, cs.Zaxis.Length)
            Normal = cs.Zaxis.GetNormal() : Rotation = cs.Xaxis.AngleOnPlane(New Plane(Point3d.Origin, Normal))
            Atts.ForEach(Sub(a) a.TransformBy(m))
        End Sub
        Friend Overrides Function Kids() As IEnumerable(Of DBObject)
            Return Atts
        End Function
        Friend Overrides Sub CopyDeep()
            Atts = Atts.Where(Function(a) Not a.Erased).Select(Function(a) CType(a.Clone(), AttributeReference)).ToList()
        End Sub
    End Class
End Namespace

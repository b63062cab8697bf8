' Small replacement for the xBIM IFC toolkit: IFC2X3 geometry, profiles, topology and representations.
Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.ProfileResource
Imports Xbim.Ifc2x3.TopologyResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc4.Interfaces

Namespace Xbim.Ifc2x3.GeometryResource
    ''' <summary>
    ''' The hierarchy here leaves out IFC2x3 supertypes between this class and its subclasses, such
    ''' as IfcGeometricRepresentationItem, IfcPoint and IfcSolidModel, so type tests against them
    ''' are impossible. It also gives none of the inverse attributes, such as LayerAssignments and
    ''' StyledByItem, that xBIM's IfcRepresentationItem exposes.
    ''' </summary>
    Public MustInherit Class IfcRepresentationItem : Inherits StepEntity
    End Class

    ''' <summary>X, Y, Z read NaN when the point has fewer coordinates; setting one adds the missing ones.</summary>
    Public Class IfcCartesianPoint : Inherits IfcRepresentationItem
        ''' <summary>
        ''' This collection, like the other collections in this stub, is a plain List(Of T), or
        ''' List(Of Object) where IFC uses a select type. xBIM instead uses ItemSet collections that
        ''' belong to a model.
        ''' </summary>
        <Attr(1)> Public Property Coordinates As New List(Of Double)
        Private Function C(i As Integer) As Double
            Return If(Coordinates.Count > i, Coordinates(i), Double.NaN)
        End Function
        Private Sub SetC(i As Integer, v As Double)
            Do While Coordinates.Count <= i : Coordinates.Add(0) : Loop
            Coordinates(i) = v
        End Sub
        Public Property X As Double
            Get
                Return C(0)
            End Get
            Set(v As Double)
                SetC(0, v)
            End Set
        End Property
        Public Property Y As Double
            Get
                Return C(1)
            End Get
            Set(v As Double)
                SetC(1, v)
            End Set
        End Property
        Public Property Z As Double
            Get
                Return C(2)
            End Get
            Set(v As Double)
                SetC(2, v)
            End Set
        End Property
        Friend Function Point() As XbimPoint3D
            Return New XbimPoint3D(If(Double.IsNaN(X), 0, X), If(Double.IsNaN(Y), 0, Y), If(Double.IsNaN(Z), 0, Z))
        End Function
    End Class

    ''' <summary>X, Y, Z of the ratios; a missing one reads 0.</summary>
    Public Class IfcDirection : Inherits IfcRepresentationItem
        <Attr(1)> Public Property DirectionRatios As New List(Of Double)
        Public ReadOnly Property X As Double
            Get
                Return If(DirectionRatios.Count > 0, DirectionRatios(0), 0)
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return If(DirectionRatios.Count > 1, DirectionRatios(1), 0)
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return If(DirectionRatios.Count > 2, DirectionRatios(2), 0)
            End Get
        End Property
        ''' <summary>The direction as unit vector, or the default when d is Nothing.</summary>
        Friend Shared Function Vec(d As IfcDirection, def As XbimVector3D) As XbimVector3D
            Return If(d Is Nothing, def, New XbimVector3D(d.X, d.Y, d.Z).Normalized())
        End Function
    End Class

    Public MustInherit Class IfcPlacement : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Location As IfcCartesianPoint
        ''' <summary>The placement as a matrix: its axes and its location.</summary>
        Friend Overridable Function Matrix() As XbimMatrix3D
            Dim m = XbimMatrix3D.Identity, o = If(Location Is Nothing, New XbimPoint3D(), Location.Point())
            m.OffsetX = o.X : m.OffsetY = o.Y : m.OffsetZ = o.Z
            Return m
        End Function
        ''' <summary>IfcFirstProjAxis: v made normal to z and unit; default X (or Y when z is X).</summary>
        Friend Shared Function FirstProj(z As XbimVector3D, d As IfcDirection) As XbimVector3D
            Dim v = If(d IsNot Nothing, IfcDirection.Vec(d, Nothing), If(z.X = 1 AndAlso z.Y = 0 AndAlso z.Z = 0, New XbimVector3D(0, 1, 0), New XbimVector3D(1, 0, 0)))
            Return (v - XbimVector3D.Multiply(v.DotProduct(z), z)).Normalized()
        End Function
    End Class

    Public Class IfcAxis2Placement2D : Inherits IfcPlacement
        <Attr(2)> Public Property RefDirection As IfcDirection
        Friend Overrides Function Matrix() As XbimMatrix3D
            Dim x = IfcDirection.Vec(RefDirection, New XbimVector3D(1, 0, 0)), b = MyBase.Matrix()
            Return New XbimMatrix3D(x, New XbimVector3D(-x.Y, x.X, 0), New XbimVector3D(0, 0, 1), New XbimPoint3D(b.OffsetX, b.OffsetY, b.OffsetZ))
        End Function
    End Class

    Public Class IfcAxis2Placement3D : Inherits IfcPlacement
        <Attr(2)> Public Property Axis As IfcDirection
        <Attr(3)> Public Property RefDirection As IfcDirection
        ''' <summary>The three unit axes X, Y, Z from Axis and RefDirection (defaults Z and X), orthonormal.</summary>
        Public ReadOnly Property P As List(Of XbimVector3D)
            Get
                Dim z = IfcDirection.Vec(Axis, New XbimVector3D(0, 0, 1)), x = FirstProj(z, RefDirection)
                Return New List(Of XbimVector3D) From {x, z.CrossProduct(x), z}
            End Get
        End Property
        Friend Overrides Function Matrix() As XbimMatrix3D
            Dim a = P, b = MyBase.Matrix()
            Return New XbimMatrix3D(a(0), a(1), a(2), New XbimPoint3D(b.OffsetX, b.OffsetY, b.OffsetZ))
        End Function
    End Class

    Public MustInherit Class IfcCurve : Inherits IfcRepresentationItem
    End Class
    Public Class IfcPolyline : Inherits IfcCurve
        Implements IIfcPolyline
        <Attr(1)> Public Property Points As New List(Of IfcCartesianPoint) Implements IIfcPolyline.Points
    End Class

    Public Enum IfcTransitionCode
        DISCONTINUOUS
        CONTINUOUS
        CONTSAMEGRADIENT
        CONTSAMEGRADIENTSAMECURVATURE
    End Enum
    Public Enum IfcTrimmingPreference
        CARTESIAN
        PARAMETER
        UNSPECIFIED
    End Enum

    Public Class IfcCompositeCurveSegment : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Transition As IfcTransitionCode
        <Attr(2)> Public Property SameSense As Boolean
        <Attr(3)> Public Property ParentCurve As IfcCurve
    End Class
    Public Class IfcCompositeCurve : Inherits IfcCurve
        <Attr(1)> Public Property Segments As New List(Of IfcCompositeCurveSegment)
        <Attr(2)> Public Property SelfIntersect As Boolean?
        ''' <summary>Derived: the last segment's Transition is not DISCONTINUOUS.</summary>
        Public ReadOnly Property ClosedCurve As Boolean
            Get
                Return Segments.Count > 0 AndAlso Segments.Last().Transition <> IfcTransitionCode.DISCONTINUOUS
            End Get
        End Property
    End Class

    ''' <summary>Trim1/Trim2 hold IfcCartesianPoint entities and/or IfcParameterValue values.</summary>
    Public Class IfcTrimmedCurve : Inherits IfcCurve
        <Attr(1)> Public Property BasisCurve As IfcCurve
        <Attr(2)> Public Property Trim1 As New List(Of Object)
        <Attr(3)> Public Property Trim2 As New List(Of Object)
        <Attr(4)> Public Property SenseAgreement As Boolean
        <Attr(5)> Public Property MasterRepresentation As IfcTrimmingPreference
    End Class

    Public MustInherit Class IfcConic : Inherits IfcCurve
        <Attr(1)> Public Property Position As IfcPlacement
    End Class
    Public Class IfcCircle : Inherits IfcConic
        <Attr(2)> Public Property Radius As IfcPositiveLengthMeasure
    End Class

    Public MustInherit Class IfcCartesianTransformationOperator : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Axis1 As IfcDirection
        <Attr(2)> Public Property Axis2 As IfcDirection
        <Attr(3)> Public Property LocalOrigin As IfcCartesianPoint
        <Attr(4)> Public Property Scale As Double?
        ''' <summary>IfcBaseAxis: U3 from Axis3 (default Z), U1 from Axis1, U2 from Axis2; axes scaled, origin moved.</summary>
        Friend Function Matrix() As XbimMatrix3D
            Dim d3 = TryCast(Me, IfcCartesianTransformationOperator3D)
            Dim z = IfcDirection.Vec(d3?.Axis3, New XbimVector3D(0, 0, 1)), x = IfcPlacement.FirstProj(z, Axis1)
            Dim v = If(Axis2 Is Nothing, z.CrossProduct(x), IfcDirection.Vec(Axis2, Nothing))
            v = v - XbimVector3D.Multiply(v.DotProduct(z), z)
            Dim y = (v - XbimVector3D.Multiply(v.DotProduct(x), x)).Normalized(), s = If(Scale, 1.0)
            Return New XbimMatrix3D(XbimVector3D.Multiply(s, x), XbimVector3D.Multiply(s, y), XbimVector3D.Multiply(s, z),
                                    If(LocalOrigin Is Nothing, New XbimPoint3D(), LocalOrigin.Point()))
        End Function
    End Class
    Public Class IfcCartesianTransformationOperator3D : Inherits IfcCartesianTransformationOperator
        <Attr(5)> Public Property Axis3 As IfcDirection
    End Class

    Public Class IfcRepresentationMap : Inherits StepEntity
        <Attr(1)> Public Property MappingOrigin As IfcPlacement
        <Attr(2)> Public Property MappedRepresentation As IfcRepresentation
    End Class
    Public Class IfcMappedItem : Inherits IfcRepresentationItem
        Implements IIfcMappedItem
        <Attr(1)> Public Property MappingSource As IfcRepresentationMap
        <Attr(2)> Public Property MappingTarget As IfcCartesianTransformationOperator
    End Class
End Namespace

Namespace Xbim.Ifc2x3.GeometricConstraintResource
    Public MustInherit Class IfcObjectPlacement : Inherits StepEntity
    End Class
    Public Class IfcLocalPlacement : Inherits IfcObjectPlacement
        <Attr(1)> Public Property PlacementRelTo As IfcObjectPlacement
        <Attr(2)> Public Property RelativePlacement As IfcPlacement
        ''' <summary>The world matrix: the chain of PlacementRelTo composed, the parent applied last.</summary>
        Friend Function World() As XbimMatrix3D
            Dim m = If(RelativePlacement Is Nothing, XbimMatrix3D.Identity, RelativePlacement.Matrix())
            Dim p = TryCast(PlacementRelTo, IfcLocalPlacement)
            Return If(p Is Nothing, m, p.World() * m)
        End Function
    End Class
End Namespace

Namespace Xbim.Ifc2x3.ProfileResource
    Public Enum IfcProfileTypeEnum
        CURVE
        AREA
    End Enum
    Public MustInherit Class IfcProfileDef : Inherits StepEntity
        <Attr(1)> Public Property ProfileType As IfcProfileTypeEnum
        <Attr(2)> Public Property ProfileName As IfcLabel
    End Class
    Public Class IfcArbitraryClosedProfileDef : Inherits IfcProfileDef
        <Attr(3)> Public Property OuterCurve As IfcCurve
    End Class
    Public MustInherit Class IfcParameterizedProfileDef : Inherits IfcProfileDef
        <Attr(3)> Public Property Position As IfcAxis2Placement2D
    End Class
    Public Class IfcRectangleProfileDef : Inherits IfcParameterizedProfileDef
        <Attr(4)> Public Property XDim As IfcPositiveLengthMeasure
        <Attr(5)> Public Property YDim As IfcPositiveLengthMeasure
    End Class
    Public Class IfcCircleProfileDef : Inherits IfcParameterizedProfileDef
        <Attr(4)> Public Property Radius As IfcPositiveLengthMeasure
    End Class
    Public Class IfcIShapeProfileDef : Inherits IfcParameterizedProfileDef
        <Attr(4)> Public Property OverallWidth As IfcPositiveLengthMeasure
        <Attr(5)> Public Property OverallDepth As IfcPositiveLengthMeasure
        <Attr(6)> Public Property WebThickness As IfcPositiveLengthMeasure
        <Attr(7)> Public Property FlangeThickness As IfcPositiveLengthMeasure
        <Attr(8)> Public Property FilletRadius As IfcPositiveLengthMeasure?
    End Class
    ''' <summary>
    ''' Unlike the IFC2x3 entity, this stub has no InnerCurves attribute, so a profile's voids can
    ''' be neither set nor read, and it carries only the outer curve.
    ''' </summary>
    Public Class IfcArbitraryProfileDefWithVoids : Inherits IfcArbitraryClosedProfileDef
    End Class
    ''' <summary>
    ''' The IFC2x3 entity adds WallThickness and optional inner and outer fillet radii; this stub
    ''' adds none of them, so it holds only what a plain rectangle profile holds.
    ''' </summary>
    Public Class IfcRectangleHollowProfileDef : Inherits IfcRectangleProfileDef
    End Class
    ''' <summary>
    ''' The IFC2x3 entity adds a RoundingRadius attribute, which this stub lacks, so the rounding
    ''' cannot be set or read here.
    ''' </summary>
    Public Class IfcRoundedRectangleProfileDef : Inherits IfcRectangleProfileDef
    End Class
    ''' <summary>
    ''' The IFC2x3 entity adds a WallThickness attribute, which this stub lacks, so it holds only
    ''' the outer radius and position.
    ''' </summary>
    Public Class IfcCircleHollowProfileDef : Inherits IfcCircleProfileDef
    End Class
    ''' <summary>
    ''' The IFC2x3 entity adds attributes for the top flange's width, thickness and fillet radius
    ''' and for the centre of gravity in Y. This stub has none of them, so it holds only the
    ''' symmetric I-shape's dimensions.
    ''' </summary>
    Public Class IfcAsymmetricIShapeProfileDef : Inherits IfcIShapeProfileDef
    End Class
End Namespace

Namespace Xbim.Ifc2x3.TopologyResource
    ''' <summary>The IfcShell select: IfcClosedShell or IfcOpenShell.</summary>
    Public Interface IfcShell
    End Interface
    Public Class IfcConnectedFaceSet : Inherits IfcRepresentationItem
        <Attr(1)> Public Property CfsFaces As New List(Of IfcFace)
    End Class
    Public Class IfcClosedShell : Inherits IfcConnectedFaceSet
        Implements IfcShell
    End Class
    Public Class IfcOpenShell : Inherits IfcConnectedFaceSet
        Implements IfcShell
    End Class
    Public Class IfcFace : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Bounds As New List(Of IfcFaceBound)
    End Class
    Public Class IfcFaceBound : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Bound As IfcLoop
        <Attr(2)> Public Property Orientation As Boolean
    End Class
    Public Class IfcFaceOuterBound : Inherits IfcFaceBound
    End Class
    Public MustInherit Class IfcLoop : Inherits IfcRepresentationItem
    End Class
    Public Class IfcPolyLoop : Inherits IfcLoop
        <Attr(1)> Public Property Polygon As New List(Of IfcCartesianPoint)
    End Class
End Namespace

Namespace Xbim.Ifc2x3.GeometricModelResource
    Public Class IfcExtrudedAreaSolid : Inherits IfcRepresentationItem
        Implements IIfcExtrudedAreaSolid
        <Attr(1)> Public Property SweptArea As IfcProfileDef Implements IIfcExtrudedAreaSolid.SweptArea
        <Attr(2)> Public Property Position As IfcAxis2Placement3D Implements IIfcExtrudedAreaSolid.Position
        <Attr(3)> Public Property ExtrudedDirection As IfcDirection Implements IIfcExtrudedAreaSolid.ExtrudedDirection
        <Attr(4)> Public Property Depth As IfcPositiveLengthMeasure Implements IIfcExtrudedAreaSolid.Depth
    End Class
    Public MustInherit Class IfcManifoldSolidBrep : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Outer As IfcClosedShell
    End Class
    Public Class IfcFacetedBrep : Inherits IfcManifoldSolidBrep
        Implements IIfcFacetedBrep
    End Class
    Public Class IfcShellBasedSurfaceModel : Inherits IfcRepresentationItem
        <Attr(1)> Public Property SbsmBoundary As New List(Of IfcShell)
    End Class
    Public Class IfcFaceBasedSurfaceModel : Inherits IfcRepresentationItem
        <Attr(1)> Public Property FbsmFaces As New List(Of IfcConnectedFaceSet)
    End Class
    Public Enum IfcBooleanOperator
        UNION
        INTERSECTION
        DIFFERENCE
    End Enum
    Public Class IfcBooleanClippingResult : Inherits IfcRepresentationItem
        <Attr(1)> Public Property [Operator] As IfcBooleanOperator
        <Attr(2)> Public Property FirstOperand As IfcRepresentationItem
        <Attr(3)> Public Property SecondOperand As IfcRepresentationItem
    End Class
    Public Class IfcGeometricSet : Inherits IfcRepresentationItem
        <Attr(1)> Public Property Elements As New List(Of Object)
    End Class
End Namespace

Namespace Xbim.Ifc2x3.RepresentationResource
    Public Class IfcRepresentationContext : Inherits StepEntity
        <Attr(1)> Public Property ContextIdentifier As IfcLabel
        <Attr(2)> Public Property ContextType As IfcLabel
    End Class
    Public Class IfcGeometricRepresentationContext : Inherits IfcRepresentationContext
        <Attr(3)> Public Property CoordinateSpaceDimension As Integer
        <Attr(4)> Public Property Precision As Double?
        <Attr(5)> Public Property WorldCoordinateSystem As IfcAxis2Placement3D
        <Attr(6)> Public Property TrueNorth As IfcDirection
    End Class
    Public Class IfcRepresentation : Inherits StepEntity
        <Attr(1)> Public Property ContextOfItems As IfcRepresentationContext
        <Attr(2)> Public Property RepresentationIdentifier As IfcLabel
        <Attr(3)> Public Property RepresentationType As IfcLabel
        <Attr(4)> Public Property Items As New List(Of IfcRepresentationItem)
    End Class
    Public Class IfcShapeRepresentation : Inherits IfcRepresentation
    End Class
    Public Class IfcProductRepresentation : Inherits StepEntity
        <Attr(1)> Public Property Name As IfcLabel
        <Attr(2)> Public Property Description As String
        <Attr(3)> Public Property Representations As New List(Of IfcRepresentation)
    End Class
    Public Class IfcProductDefinitionShape : Inherits IfcProductRepresentation
    End Class
End Namespace

Namespace Xbim.Ifc2x3.PresentationOrganizationResource
    ''' <summary>AssignedItems holds representations and representation items.</summary>
    Public Class IfcPresentationLayerAssignment : Inherits StepEntity
        <Attr(1)> Public Property Name As IfcLabel
        <Attr(2)> Public Property Description As String
        <Attr(3)> Public Property AssignedItems As New List(Of Object)
        <Attr(4)> Public Property Identifier As IfcIdentifier
    End Class
End Namespace

' Small replacement for the xBIM IFC toolkit: IFC2X3 kernel, products, relations, properties and interfaces.
Imports System.Runtime.CompilerServices
Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc2x3.UtilityResource
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.PropertyResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.Kernel

Namespace Xbim.Ifc2x3.Kernel
    Public MustInherit Class IfcRoot : Inherits StepEntity
        <Attr(1)> Public Property GlobalId As IfcGloballyUniqueId
        <Attr(2)> Public Property OwnerHistory As Object
        <Attr(3)> Public Property Name As IfcLabel
        <Attr(4)> Public Property Description As String
    End Class

    Public MustInherit Class IfcObjectDefinition : Inherits IfcRoot
        ''' <summary>Inverse: the decomposition relations whose RelatedObjects hold this object.</summary>
        Public ReadOnly Property Decomposes As List(Of IfcRelDecomposes)
            Get
                Return Model.Instances.OfType(Of IfcRelDecomposes).Where(Function(r) r.RelatedObjects.Contains(Me)).ToList()
            End Get
        End Property
    End Class

    Public MustInherit Class IfcObject : Inherits IfcObjectDefinition
        <Attr(5)> Public Property ObjectType As IfcLabel
        ''' <summary>Inverse: the property relations whose RelatedObjects hold this object.</summary>
        Public ReadOnly Property IsDefinedBy As IEnumerable(Of IfcRelDefinesByProperties)
            Get
                Return Model.Instances.OfType(Of IfcRelDefinesByProperties).Where(Function(r) r.RelatedObjects.Contains(Me)).ToList()
            End Get
        End Property
    End Class

    Public MustInherit Class IfcProduct : Inherits IfcObject
        Implements Xbim.Ifc2x3.Interfaces.IIfcProduct, Xbim.Ifc4.Interfaces.IIfcProduct
        <Attr(6)> Public Property ObjectPlacement As IfcObjectPlacement
        <Attr(7)> Public Property Representation As IfcProductRepresentation
        Private ReadOnly Property Label As Integer Implements Xbim.Ifc2x3.Interfaces.IIfcProduct.EntityLabel, Xbim.Ifc4.Interfaces.IIfcProduct.EntityLabel
            Get
                Return EntityLabel
            End Get
        End Property
        ''' <summary>The Name, else the type name.</summary>
        Public ReadOnly Property FriendlyName As String
            Get
                Return If(String.IsNullOrEmpty(Name.Value), [GetType]().Name, Name.Value)
            End Get
        End Property
    End Class

    Public Class IfcProject : Inherits IfcObject
        <Attr(6)> Public Property LongName As IfcLabel
        <Attr(7)> Public Property Phase As IfcLabel
        <Attr(8)> Public Property RepresentationContexts As New List(Of IfcRepresentationContext)
        <Attr(9)> Public Property UnitsInContext As IfcUnitAssignment
    End Class

    Public MustInherit Class IfcRelDecomposes : Inherits IfcRoot
        <Attr(5)> Public Property RelatingObject As IfcObjectDefinition
        <Attr(6)> Public Property RelatedObjects As New List(Of IfcObjectDefinition)
    End Class
    Public Class IfcRelAggregates : Inherits IfcRelDecomposes
    End Class

    Public Class IfcRelDefinesByProperties : Inherits IfcRoot
        <Attr(5)> Public Property RelatedObjects As New List(Of IfcObject)
        <Attr(6)> Public Property RelatingPropertyDefinition As IfcPropertySetDefinition
    End Class

    Public MustInherit Class IfcPropertySetDefinition : Inherits IfcRoot
    End Class
    Public Class IfcPropertySet : Inherits IfcPropertySetDefinition
        Implements Xbim.Ifc2x3.Interfaces.IIfcPropertySet
        <Attr(5)> Public Property HasProperties As New List(Of IfcProperty)
    End Class
End Namespace

Namespace Xbim.Ifc2x3.PropertyResource
    Public MustInherit Class IfcProperty : Inherits StepEntity
        <Attr(1)> Public Property Name As IfcIdentifier
        <Attr(2)> Public Property Description As String
    End Class
    ''' <summary>NominalValue holds a defined type value (IfcLabel ...), or the raw value of a type not held here.</summary>
    Public Class IfcPropertySingleValue : Inherits IfcProperty
        <Attr(3)> Public Property NominalValue As Object
        <Attr(4)> Public Property Unit As Object
    End Class
End Namespace

Namespace Xbim.Ifc2x3.ProductExtension
    Public Enum IfcElementCompositionEnum
        COMPLEX
        ELEMENT
        [PARTIAL]
    End Enum
    Public Enum IfcInternalOrExternalEnum
        INTERNAL
        EXTERNAL
        NOTDEFINED
    End Enum

    Public MustInherit Class IfcElement : Inherits IfcProduct
        <Attr(8)> Public Property Tag As IfcIdentifier
    End Class
    Public Class IfcBuildingElementProxy : Inherits IfcElement
        <Attr(9)> Public Property CompositionType As IfcElementCompositionEnum?
    End Class
    Public Class IfcOpeningElement : Inherits IfcElement
        Implements Xbim.Ifc4.Interfaces.IIfcOpeningElement
        ''' <summary>Inverse: the relation that voids an element with this opening.</summary>
        Public ReadOnly Property VoidsElements As IfcRelVoidsElement
            Get
                Return Model.Instances.OfType(Of IfcRelVoidsElement).FirstOrDefault(Function(r) r.RelatedOpeningElement Is Me)
            End Get
        End Property
    End Class

    Public MustInherit Class IfcSpatialStructureElement : Inherits IfcProduct
        <Attr(8)> Public Property LongName As IfcLabel
        <Attr(9)> Public Property CompositionType As IfcElementCompositionEnum
    End Class
    Public Class IfcBuilding : Inherits IfcSpatialStructureElement
        <Attr(10)> Public Property ElevationOfRefHeight As Double?
        <Attr(11)> Public Property ElevationOfTerrain As Double?
        <Attr(12)> Public Property BuildingAddress As Object
    End Class
    Public Class IfcSpace : Inherits IfcSpatialStructureElement
        Implements Xbim.Ifc2x3.Interfaces.IIfcSpace
        <Attr(10)> Public Property InteriorOrExteriorSpace As IfcInternalOrExternalEnum
        <Attr(11)> Public Property ElevationWithFlooring As Double?
    End Class
    Public Class IfcSite : Inherits IfcSpatialStructureElement
    End Class
    Public Class IfcBuildingStorey : Inherits IfcSpatialStructureElement
    End Class

    Public Class IfcFurnishingElement : Inherits IfcElement
    End Class
    Public Class IfcElementAssembly : Inherits IfcElement
    End Class
    Public Class IfcTransportElement : Inherits IfcElement
    End Class
    Public Class IfcEquipmentElement : Inherits IfcElement
    End Class
    Public Class IfcElectricalElement : Inherits IfcElement
    End Class
    Public Class IfcVirtualElement : Inherits IfcElement
    End Class
    Public Class IfcProjectionElement : Inherits IfcElement
    End Class
    Public Class IfcDistributionElement : Inherits IfcElement
    End Class
    Public Class IfcDistributionControlElement : Inherits IfcDistributionElement
    End Class
    Public Class IfcDistributionFlowElement : Inherits IfcDistributionElement
    End Class
    Public Class IfcDistributionChamberElement : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcEnergyConversionDevice : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowController : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowFitting : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowMovingDevice : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowSegment : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowStorageDevice : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowTerminal : Inherits IfcDistributionFlowElement
    End Class
    Public Class IfcFlowTreatmentDevice : Inherits IfcDistributionFlowElement
    End Class

    Public Class IfcRelVoidsElement : Inherits IfcRoot
        <Attr(5)> Public Property RelatingBuildingElement As IfcElement
        <Attr(6)> Public Property RelatedOpeningElement As IfcOpeningElement
    End Class
    Public Class IfcRelContainedInSpatialStructure : Inherits IfcRoot
        <Attr(5)> Public Property RelatedElements As New List(Of IfcProduct)
        <Attr(6)> Public Property RelatingStructure As IfcSpatialStructureElement
    End Class
End Namespace

Namespace Xbim.Ifc2x3.SharedBldgElements
    Public Class IfcWall : Inherits IfcElement
    End Class
    Public Class IfcWallStandardCase : Inherits IfcWall
    End Class
    Public Enum IfcSlabTypeEnum
        FLOOR
        ROOF
        LANDING
        BASESLAB
        USERDEFINED
        NOTDEFINED
    End Enum
    Public Class IfcSlab : Inherits IfcElement
        <Attr(9)> Public Property PredefinedType As IfcSlabTypeEnum?
    End Class
    Public Class IfcDoor : Inherits IfcElement
        <Attr(9)> Public Property OverallHeight As IfcPositiveLengthMeasure
        <Attr(10)> Public Property OverallWidth As IfcPositiveLengthMeasure
    End Class
    Public Class IfcWindow : Inherits IfcElement
        <Attr(9)> Public Property OverallHeight As IfcPositiveLengthMeasure
        <Attr(10)> Public Property OverallWidth As IfcPositiveLengthMeasure
    End Class
    Public Class IfcBeam : Inherits IfcElement
    End Class
    Public Class IfcColumn : Inherits IfcElement
    End Class
    Public Class IfcMember : Inherits IfcElement
    End Class
    Public Class IfcPlate : Inherits IfcElement
    End Class
    Public Class IfcCovering : Inherits IfcElement
    End Class
    Public Class IfcCurtainWall : Inherits IfcElement
    End Class
    Public Class IfcRailing : Inherits IfcElement
    End Class
    Public Class IfcRamp : Inherits IfcElement
    End Class
    Public Class IfcRampFlight : Inherits IfcElement
    End Class
    Public Class IfcRoof : Inherits IfcElement
    End Class
    Public Class IfcStair : Inherits IfcElement
    End Class
    Public Class IfcStairFlight : Inherits IfcElement
    End Class
End Namespace

Namespace Xbim.Ifc2x3.StructuralElementsDomain
    Public Class IfcFooting : Inherits IfcElement
    End Class
    Public Class IfcPile : Inherits IfcElement
    End Class
    Public Class IfcBuildingElementPart : Inherits IfcElement
    End Class
    Public Class IfcReinforcingBar : Inherits IfcElement
    End Class
    Public Class IfcReinforcingMesh : Inherits IfcElement
    End Class
    Public Class IfcTendon : Inherits IfcElement
    End Class
End Namespace

Namespace Xbim.Ifc2x3.SharedComponentElements
    Public Class IfcDiscreteAccessory : Inherits IfcElement
    End Class
    Public Class IfcFastener : Inherits IfcElement
    End Class
    Public Class IfcMechanicalFastener : Inherits IfcFastener
    End Class
End Namespace

Namespace Xbim.Ifc2x3.Extensions
    Public Module IfcExtensions
        ''' <summary>Contains the product in the structure through an IfcRelContainedInSpatialStructure.</summary>
        <Extension> Public Sub AddElement(s As IfcSpatialStructureElement, p As IfcProduct)
            Dim r = s.Model.Instances.OfType(Of IfcRelContainedInSpatialStructure).FirstOrDefault(Function(x) x.RelatingStructure Is s)
            If r Is Nothing Then
                r = s.Model.Instances.New(Of IfcRelContainedInSpatialStructure)()
                r.RelatingStructure = s
            End If
            If Not r.RelatedElements.Contains(p) Then r.RelatedElements.Add(p)
        End Sub
        ''' <summary>The operator as a matrix: scaled axes and the local origin.</summary>
        <Extension> Public Function ToMatrix3D(t As IfcCartesianTransformationOperator) As XbimMatrix3D
            Return t.Matrix()
        End Function
    End Module
End Namespace

Namespace Xbim.Ifc2x3.Interfaces
    Public Interface IIfcProduct
        ReadOnly Property EntityLabel As Integer
    End Interface
    Public Interface IIfcSpace : Inherits IIfcProduct
    End Interface
    Public Interface IIfcPropertySet
    End Interface
End Namespace

Namespace Xbim.Ifc4.Interfaces
    ''' <summary>
    ''' Only EntityLabel is declared here. xBIM's IIfcProduct also exposes the product's attributes,
    ''' such as ObjectPlacement and Representation.
    ''' </summary>
    Public Interface IIfcProduct
        ReadOnly Property EntityLabel As Integer
    End Interface
    Public Interface IIfcOpeningElement : Inherits IIfcProduct
    End Interface
    ''' <summary>
    ''' These members are typed with concrete IFC2X3 classes. xBIM's IFC4 interface types them with
    ''' its interface types, such as IIfcProfileDef for SweptArea.
    ''' </summary>
    Public Interface IIfcExtrudedAreaSolid
        Property SweptArea As Xbim.Ifc2x3.ProfileResource.IfcProfileDef
        Property Position As IfcAxis2Placement3D
        Property ExtrudedDirection As IfcDirection
        Property Depth As IfcPositiveLengthMeasure
    End Interface
    Public Interface IIfcMappedItem
    End Interface
    Public Interface IIfcPolyline
        Property Points As List(Of IfcCartesianPoint)
    End Interface
    Public Interface IIfcFacetedBrep
    End Interface
End Namespace

Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc
Imports Xbim.Ifc2x3.Extensions
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.GeometricModelResource
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.ProfileResource
Imports Xbim.Ifc2x3.PropertyResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.SharedBldgElements
Imports Xbim.Ifc2x3.TopologyResource

Namespace TORTERIO

    ''' <summary>
    ''' Helpers on an IFC model (IFC2X3): queries, entity creation, transactions, conversions.
    ''' </summary>
    Public Class IFCHelper

        Public Enum ElementType
            IfcBuildingElementProxy = 0
        End Enum

        ''' <summary>
        ''' Transactions of a model: IFCHelper.Transaction.Create(store, name), Submit, RollBack.
        ''' </summary>
        Public Shared ReadOnly Transaction As New TransactionHelper

        Public Class TransactionHelper
            Public Function Create(ByVal store As IfcStore, ByVal name As String) As ITransaction
                Return store.BeginTransaction(name)
            End Function

            Public Sub Submit(ByVal txn As ITransaction)
                txn.Commit()
            End Sub

            ''' <summary>
            ''' Undoes every change of the model since the transaction began.
            ''' </summary>
            Public Sub RollBack(ByVal txn As ITransaction)
                txn.RollBack()
            End Sub
        End Class

        Public Shared Function GetInstances(Of T)(ByVal store As IfcStore) As List(Of T)
            Return store.Instances.OfType(Of T)().ToList
        End Function

        ''' <summary>
        ''' Values of the product's single-value properties by name, over all its property sets; the
        ''' first value of a repeated name wins.
        ''' </summary>
        Public Shared Function GetProductProperties(ByVal product As IfcProduct) As Dictionary(Of String, String)
            Dim props As New Dictionary(Of String, String)
            For Each rel As IfcRelDefinesByProperties In product.IsDefinedBy
                Dim pSet As IfcPropertySet = TryCast(rel.RelatingPropertyDefinition, IfcPropertySet)
                If pSet Is Nothing Then Continue For
                For Each prop In pSet.HasProperties.OfType(Of IfcPropertySingleValue)
                    Dim key As String = prop.Name.ToString
                    If Not props.ContainsKey(key) Then props.Add(key, If(prop.NominalValue Is Nothing, "", prop.NominalValue.ToString))
                Next
            Next
            Return props
        End Function

        ''' <summary>
        ''' Makes entities in a model. Products are placed at the location and have the representation.
        ''' </summary>
        Public Class Create

            ''' <summary>
            ''' A new model with its project named name, the length unit and a 3D model context.
            ''' </summary>
            Public Shared Function IfcStore(ByVal name As String, ByVal unit As IfcSIUnitName) As IfcStore
                Dim store As New IfcStore()
                Dim project = store.Instances.New(Of IfcProject)()
                project.Name = New IfcLabel(name)
                Dim lengthUnit = store.Instances.New(Of IfcSIUnit)()
                lengthUnit.UnitType = IfcUnitEnum.LENGTHUNIT
                lengthUnit.Name = unit
                project.UnitsInContext = store.Instances.New(Of IfcUnitAssignment)()
                project.UnitsInContext.Units.Add(lengthUnit)
                Dim context = store.Instances.New(Of IfcGeometricRepresentationContext)()
                context.ContextType = New IfcLabel("Model")
                context.CoordinateSpaceDimension = 3
                context.Precision = 0.00001
                context.WorldCoordinateSystem = Axis2Placement3D(store, IfcCartesianPoint(store, 0, 0, 0))
                project.RepresentationContexts.Add(context)
                Return store
            End Function

            ''' <summary>
            ''' A building at the origin, part of the model's project.
            ''' </summary>
            Public Shared Function IfcBuilding(ByVal store As IfcStore, ByVal name As String) As IfcBuilding
                Dim building = store.Instances.New(Of IfcBuilding)()
                building.Name = New IfcLabel(name)
                building.ObjectPlacement = LocalPlacement(store, IfcCartesianPoint(store, 0, 0, 0))
                building.CompositionType = IfcElementCompositionEnum.ELEMENT
                Dim project = store.Instances.OfType(Of IfcProject)().FirstOrDefault
                If project IsNot Nothing Then
                    Dim rel = store.Instances.New(Of IfcRelAggregates)()
                    rel.RelatingObject = project
                    rel.RelatedObjects.Add(building)
                End If
                Return building
            End Function

            Public Shared Function IfcCartesianPoint(ByVal store As IfcStore, ByVal x As Double, ByVal y As Double, ByVal z As Double) As IfcCartesianPoint
                Dim pt = store.Instances.New(Of IfcCartesianPoint)()
                pt.Coordinates.AddRange({x, y, z})
                Return pt
            End Function

            ''' <summary>
            ''' A point in a plane (two coordinates), as profiles need them.
            ''' </summary>
            Friend Shared Function IfcCartesianPoint(ByVal store As IfcStore, ByVal x As Double, ByVal y As Double) As IfcCartesianPoint
                Dim pt = store.Instances.New(Of IfcCartesianPoint)()
                pt.Coordinates.AddRange({x, y})
                Return pt
            End Function

            Public Shared Function IfcProductDefinitionShape(ByVal store As IfcStore) As IfcProductDefinitionShape
                Return store.Instances.New(Of IfcProductDefinitionShape)()
            End Function

            ''' <summary>
            ''' A shape whose body extrudes the closed outline through points upwards by height.
            ''' </summary>
            Public Shared Function IfcProductDefinitionShape(ByVal store As IfcStore, ByVal height As Double, ByVal points As List(Of IfcCartesianPoint)) As IfcProductDefinitionShape
                Return IfcProductDefinitionShape(store, height, points, 0)
            End Function

            ''' <summary>
            ''' As above, the outline lying at baseZ.
            ''' </summary>
            Friend Shared Function IfcProductDefinitionShape(ByVal store As IfcStore, ByVal height As Double, ByVal points As List(Of IfcCartesianPoint), ByVal baseZ As Double) As IfcProductDefinitionShape
                Dim outline = store.Instances.New(Of IfcPolyline)()
                outline.Points.AddRange(points)
                ' A closed polyline ends at its first point.
                If points.Count > 0 AndAlso points.Last IsNot points(0) Then outline.Points.Add(points(0))
                Dim profile = store.Instances.New(Of IfcArbitraryClosedProfileDef)()
                profile.ProfileType = IfcProfileTypeEnum.AREA
                profile.OuterCurve = outline
                Dim body = store.Instances.New(Of IfcExtrudedAreaSolid)()
                body.SweptArea = profile
                body.Position = Axis2Placement3D(store, IfcCartesianPoint(store, 0, 0, baseZ))
                body.ExtrudedDirection = Direction(store, 0, 0, 1)
                body.Depth = New IfcPositiveLengthMeasure(height)
                Dim rep = IfcShapeRepresentation(store, "SweptSolid", "Body")
                rep.Items.Add(body)
                Dim shape = IfcProductDefinitionShape(store)
                shape.Representations.Add(rep)
                Return shape
            End Function

            ''' <summary>
            ''' An empty representation of the given type ("SurfaceModel") and identifier ("Body") in
            ''' the model's context.
            ''' </summary>
            Public Shared Function IfcShapeRepresentation(ByVal store As IfcStore, ByVal type As String, ByVal identifier As String) As IfcShapeRepresentation
                Dim rep = store.Instances.New(Of IfcShapeRepresentation)()
                rep.ContextOfItems = store.Instances.OfType(Of IfcGeometricRepresentationContext)().FirstOrDefault
                rep.RepresentationType = New IfcLabel(type)
                rep.RepresentationIdentifier = New IfcLabel(identifier)
                Return rep
            End Function

            ''' <summary>
            ''' A building element proxy; elementType names the kind of element (only the proxy so far).
            ''' </summary>
            Public Shared Function ElementProxy(ByVal store As IfcStore, ByVal representation As IfcProductRepresentation, ByVal location As IfcCartesianPoint, ByVal name As String,
                                                Optional ByVal elementType As IFCHelper.ElementType = IFCHelper.ElementType.IfcBuildingElementProxy) As IfcBuildingElementProxy
                Return Place(Of IfcBuildingElementProxy)(store, representation, location, name)
            End Function

            Public Shared Function Door(ByVal store As IfcStore, ByVal representation As IfcProductRepresentation, ByVal location As IfcCartesianPoint, ByVal name As String) As IfcDoor
                Return Place(Of IfcDoor)(store, representation, location, name)
            End Function

            Public Shared Function Wall(ByVal store As IfcStore, ByVal representation As IfcProductRepresentation, ByVal location As IfcCartesianPoint, ByVal name As String) As IfcWall
                Return Place(Of IfcWall)(store, representation, location, name)
            End Function

            Public Shared Function Window(ByVal store As IfcStore, ByVal representation As IfcProductRepresentation, ByVal location As IfcCartesianPoint, ByVal name As String) As IfcWindow
                Return Place(Of IfcWindow)(store, representation, location, name)
            End Function

            ''' <summary>
            ''' An internal space with the long name.
            ''' </summary>
            Public Shared Function Space(ByVal store As IfcStore, ByVal representation As IfcProductRepresentation, ByVal location As IfcCartesianPoint, ByVal name As String, ByVal longName As String) As IfcSpace
                Dim sp = Place(Of IfcSpace)(store, representation, location, name)
                sp.LongName = New IfcLabel(longName)
                sp.CompositionType = IfcElementCompositionEnum.ELEMENT
                sp.InteriorOrExteriorSpace = IfcInternalOrExternalEnum.INTERNAL
                Return sp
            End Function

            ''' <summary>
            ''' A new product of type T named name, with the representation, placed at location.
            ''' </summary>
            Friend Shared Function Place(Of T As {IfcProduct, New})(ByVal store As IfcStore, ByVal representation As IfcProductRepresentation, ByVal location As IfcCartesianPoint, ByVal name As String) As T
                Dim product = store.Instances.New(Of T)()
                product.Name = New IfcLabel(name)
                product.Representation = representation
                product.ObjectPlacement = LocalPlacement(store, location)
                Return product
            End Function

            ''' <summary>
            ''' The product's property set of that name, made and related to the product when missing.
            ''' </summary>
            Public Shared Function CreateAndAddPropertySet(ByVal store As IfcStore, ByVal product As IfcProduct, ByVal name As String) As Xbim.Ifc2x3.Interfaces.IIfcPropertySet
                Dim pSet As IfcPropertySet = product.IsDefinedBy.Select(Function(r) TryCast(r.RelatingPropertyDefinition, IfcPropertySet)).
                                             FirstOrDefault(Function(ps) ps IsNot Nothing AndAlso ps.Name.ToString = name)
                If pSet IsNot Nothing Then Return pSet
                pSet = store.Instances.New(Of IfcPropertySet)()
                pSet.Name = New IfcLabel(name)
                Dim rel = store.Instances.New(Of IfcRelDefinesByProperties)()
                rel.RelatingPropertyDefinition = pSet
                rel.RelatedObjects.Add(product)
                Return pSet
            End Function

            ''' <summary>
            ''' Adds each entry as a text property to the product's set pSet; names the set already
            ''' holds are kept.
            ''' </summary>
            Public Shared Sub AddProductProperties(ByVal store As IfcStore, ByVal product As IfcProduct, ByVal pSet As Xbim.Ifc2x3.Interfaces.IIfcPropertySet, ByVal properties As Dictionary(Of String, String))
                Dim ps As IfcPropertySet = CType(pSet, IfcPropertySet)
                For Each kv In properties
                    If ps.HasProperties.Any(Function(p) p.Name.ToString = kv.Key) Then Continue For
                    Dim prop = store.Instances.New(Of IfcPropertySingleValue)()
                    prop.Name = New IfcIdentifier(kv.Key)
                    prop.NominalValue = New IfcLabel(If(kv.Value, ""))
                    ps.HasProperties.Add(prop)
                Next
            End Sub

            ''' <summary>
            ''' A faceted brep with outer as its shell, or a new empty closed shell for Nothing.
            ''' </summary>
            Public Shared Function IfcFacetedBrep(ByVal store As IfcStore, ByVal outer As IfcClosedShell) As IfcFacetedBrep
                Dim brep = store.Instances.New(Of IfcFacetedBrep)()
                brep.Outer = If(outer, store.Instances.New(Of IfcClosedShell)())
                Return brep
            End Function

            ''' <summary>
            ''' A loop through the points; Nothing gives an empty loop.
            ''' </summary>
            Public Shared Function IfcPolyLoop(ByVal store As IfcStore, ByVal points As List(Of IfcCartesianPoint)) As IfcPolyLoop
                Dim polyLoop = store.Instances.New(Of IfcPolyLoop)()
                If points IsNot Nothing Then polyLoop.Polygon.AddRange(points)
                Return polyLoop
            End Function

            Public Shared Function IfcFaceOuterBound(ByVal store As IfcStore, ByVal bound As IfcLoop) As IfcFaceOuterBound
                Dim faceBound = store.Instances.New(Of IfcFaceOuterBound)()
                faceBound.Bound = bound
                faceBound.Orientation = True
                Return faceBound
            End Function

            Public Shared Function IfcFace(ByVal store As IfcStore, ByVal bound As IfcFaceBound) As IfcFace
                Dim face = store.Instances.New(Of IfcFace)()
                face.Bounds.Add(bound)
                Return face
            End Function

            Private Shared Function Direction(ByVal store As IfcStore, ByVal x As Double, ByVal y As Double, ByVal z As Double) As IfcDirection
                Dim dir = store.Instances.New(Of IfcDirection)()
                dir.DirectionRatios.AddRange({x, y, z})
                Return dir
            End Function

            Private Shared Function Axis2Placement3D(ByVal store As IfcStore, ByVal location As IfcCartesianPoint) As IfcAxis2Placement3D
                Dim placement = store.Instances.New(Of IfcAxis2Placement3D)()
                placement.Location = location
                Return placement
            End Function

            Private Shared Function LocalPlacement(ByVal store As IfcStore, ByVal location As IfcCartesianPoint) As IfcLocalPlacement
                Dim placement = store.Instances.New(Of IfcLocalPlacement)()
                placement.RelativePlacement = Axis2Placement3D(store, location)
                Return placement
            End Function
        End Class

        Public Class Convert
            ''' <summary>
            ''' The point's coordinates; a point with two coordinates lies at Z = 0.
            ''' </summary>
            Public Shared Function IFCCartPointToIfcPoint3d(ByVal point As IfcCartesianPoint) As XbimPoint3D
                Dim c = point.Coordinates
                Return New XbimPoint3D(CDbl(c(0)), If(c.Count > 1, CDbl(c(1)), 0.0), If(c.Count > 2, CDbl(c(2)), 0.0))
            End Function

            ''' <summary>
            ''' The direction as a unit vector; a direction with two ratios lies in the XY plane.
            ''' </summary>
            Public Shared Function IFCDirectionToVector3d(ByVal direction As IfcDirection) As XbimVector3D
                Dim r = direction.DirectionRatios
                Dim x As Double = CDbl(r(0)), y As Double = If(r.Count > 1, CDbl(r(1)), 0.0), z As Double = If(r.Count > 2, CDbl(r(2)), 0.0)
                Dim length As Double = Math.Sqrt(x * x + y * y + z * z)
                If length = 0 Then Return New XbimVector3D(x, y, z)
                Return New XbimVector3D(x / length, y / length, z / length)
            End Function
        End Class

    End Class

End Namespace

' Exports the model space of a drawing into an IFC 2x3 store, which is saved as an IFC XML file.
' Export creates the store and a building, opens a store transaction and calls ReadDwg. Export
' then submits the transaction, saves the file and disposes the store. One Export overload uses
' the caller's CAD transaction. The other locks the document and runs its own transaction. ReadDwg
' sends each block reference through BlkToIFCRepresentation, BlkToIfcShapeRepresentation and
' BlkToIfcFacetedBreps, which recurses into nested blocks and composes their transforms. ReadDwg
' turns each 3D solid into a proxy element. MaxSubdivisions is shared by every solid tessellation.
Imports Xbim.Ifc
Imports Xbim.Ifc2x3.ExternalReferenceResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.Extensions
Imports Xbim.IO

Imports Bricscad.ApplicationServices
Imports BrxMgd = Bricscad.Runtime
Imports TD_Mgd = Teigha.Runtime

Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Imports Xbim.Common
Imports Xbim.Ifc2x3.ActorResource
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.GeometricModelResource
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.MaterialResource
Imports Xbim.Ifc2x3.ProfileResource
Imports Xbim.Ifc2x3.QuantityResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.SharedBldgElements
Imports Xbim.Ifc2x3.SharedComponentElements
Imports Xbim.Ifc2x3.StructuralElementsDomain
Imports Xbim.ModelGeometry

Imports System.IO
Imports System.Linq

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
''' <summary>
''' Holds only shared members, so each export builds its own store and building and keeps no state
''' between calls except MaxSubdivisions.
''' </summary>
Public Class IFCExport

    ''' <summary>
    ''' Passed unchanged to every CadHelper.CadSolid3DToIfcFacetedBrep call. Because it is shared, a
    ''' change affects every later export in the process.
    ''' </summary>
    Public Shared Property MaxSubdivisions As Integer = 1000

#Region "Export"


    ''' <summary>
    ''' The caller owns the CAD transaction and any document lock. ReadDwg opens model space and
    ''' block definitions ForWrite through this transaction, so it must be write-capable.
    ''' </summary>
    Public Shared Function Export(ByVal doc As Document, ByRef ta As Teigha.DatabaseServices.Transaction, ByVal filename As String) As Boolean
        Dim result = False
        Dim store As IfcStore = Nothing
        Try

            '' Begin transaction
            store = TORTERIO.IFCHelper.Create.IfcStore("TestStore", IfcSIUnitName.METRE)
            ' The building is the container that ReadDwg and CadHelper.BlkToIFC add the exported
            ' elements to.
            Dim building = TORTERIO.IFCHelper.Create.IfcBuilding(store, "TestBuilding")
            ' The Using block disposes the store transaction whether or not it was submitted.
            Using txn = TORTERIO.IFCHelper.Transaction.Create(store, "Main")
                Try

                    '' do modifications
                    ReadDwg(doc, ta, store, building)

                    ' Submit runs only if ReadDwg returns normally. If ReadDwg throws, the catch
                    ' below handles it and the transaction is disposed without being submitted.
                    TORTERIO.IFCHelper.Transaction.Submit(txn)
                Catch ex As Exception
                    ' The read error is reported and not rethrown, so control still reaches SaveAs
                    ' below.
                    Call TORTERIOMessaging.MessageAdd("Fehler beim Auslesen der Cad-Zeichnung!", "Export",
                                          ex, TORTERIOMessaging.MsgTypes.Err, False)
                End Try
            End Using

            '' End transaction

            '' save as file
            store.SaveAs(filename, IfcStorageType.IfcXml)
            ' Set only after SaveAs returns. A failure in creating the store or saving the file
            ' skips it and the function returns False. A read error caught by the inner handler
            ' does not change it.
            result = True

        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd("Fehler beim Erstellen der IFC-Datei!", "Export",
                                               ex, TORTERIOMessaging.MsgTypes.Err, False)
        Finally
            ' The store is disposed on success and failure. The Nothing check covers the case
            ' where creating the store itself threw.
            If store IsNot Nothing Then store.Dispose()
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Self-contained overload. It locks the document, starts its own CAD transaction, reads the
    ''' drawing through it and disposes it without calling Commit. Only the IFC store transaction is
    ''' submitted.
    ''' </summary>
    Public Shared Function Export(ByVal doc As Document, ByVal filename As String) As Boolean
        Dim result = False
        Dim store As IfcStore = Nothing
        Try

            '' Begin transaction
            store = TORTERIO.IFCHelper.Create.IfcStore("TestStore", IfcSIUnitName.METRE)
            Dim building = TORTERIO.IFCHelper.Create.IfcBuilding(store, "TestBuilding")
            Using txn = TORTERIO.IFCHelper.Transaction.Create(store, "Main")
                Dim cadTrans As Teigha.DatabaseServices.Transaction = Nothing
                Dim lock As DocumentLock = Nothing
                Try
                    ' The lock is taken before the transaction starts because ReadDwg opens model
                    ' space and block table records ForWrite.
                    lock = doc.LockDocument()
                    cadTrans = doc.TransactionManager.StartTransaction()

                    '' do modifications
                    ReadDwg(doc, cadTrans, store, building)

                    ' The store transaction is submitted before the CAD transaction is released,
                    ' so everything read from the drawing is already in the store.
                    TORTERIO.IFCHelper.Transaction.Submit(txn)
                    ' Setting cadTrans to Nothing keeps the Finally block from disposing it a
                    ' second time.
                    cadTrans.Dispose()
                    cadTrans = Nothing
                Catch ex As Exception
                    Call TORTERIOMessaging.MessageAdd("Fehler beim Auslesen der Cad-Zeichnung!", "Export",
                                          ex, TORTERIOMessaging.MsgTypes.Err, False)
                Finally
                    ' Cleanup releases the transaction before the lock, the reverse of the order
                    ' they were acquired. This runs on both the success path and the error path.
                    If Not cadTrans Is Nothing Then
                        cadTrans.Dispose()
                        cadTrans = Nothing
                    End If
                    If Not lock Is Nothing Then
                        lock.Dispose()
                    End If
                End Try


            End Using
            '' End transaction

            '' save as file
            store.SaveAs(filename, IfcStorageType.IfcXml)
            result = True
        Catch ex As Exception
            ' This handler catches failures in creating the store or building and failures in
            ' SaveAs. Read errors are already handled by the inner catch.
            Call TORTERIOMessaging.MessageAdd("Fehler beim Erstellen der IFC-Datei!", "Export",
                                               ex, TORTERIOMessaging.MsgTypes.Err, False)
        Finally
            If store IsNot Nothing Then store.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Walks every object in model space and dispatches on its type. Block references become
    ''' product representations handed to CadHelper.BlkToIFC. Solid3d entities become proxy elements
    ''' in the building. All other types are ignored. The function returns True whenever it finishes
    ''' without throwing.
    ''' </summary>
    Public Shared Function ReadDwg(ByVal doc As Document, ByRef ta As Teigha.DatabaseServices.Transaction,
                                   ByVal ifcStore As Xbim.Ifc.IfcStore,
                                   ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement) As Boolean
        Dim modsp As Teigha.DatabaseServices.BlockTableRecord
        ' Model space is opened ForWrite, so the transaction must allow writing. It is also passed
        ' down so that nested solids can be tessellated against it.
        modsp = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
        ' Keyed by the lower-cased block name. Each reference overwrites the entry, so two
        ' references to the same block each build a fresh representation, and the dictionary holds
        ' only the latest one per name.
        Dim ifcProductRepresentations As New Dictionary(Of String, IfcProductRepresentation)
        For Each id As ObjectId In modsp
            ' Entities are only read. Their data is copied into new IFC objects and the drawing is
            ' not changed.
            Dim dbo As Teigha.DatabaseServices.DBObject = ta.GetObject(id, OpenMode.ForRead)
            If dbo Is Nothing Then
            Else
                ' Select Case True runs the first Case whose TypeOf test is true. A block
                ' reference never reaches the Solid3d branch.
                Select Case True
                    Case TypeOf dbo Is BlockReference
                        Dim ent As BlockReference = dbo
                        If Not ent Is Nothing Then
                            ' The representation is stored and then read back under the same key,
                            ' so BlkToIFC receives exactly the shape built for this reference.
                            ifcProductRepresentations.Item(ent.Name.ToLower) = BlkToIFCRepresentation(ta, ent, ifcStore, building, modsp)
                            CadHelper.BlkToIFC(ta, ent, ifcStore, building,
                                                        ifcProductRepresentations.Item(ent.Name.ToLower))
                        End If
                    Case TypeOf dbo Is Solid3d
                        Dim ent As Solid3d = dbo
                        ' Model-space solids are tessellated without a transform argument, unlike
                        ' solids inside blocks. The solid may yield Nothing, in which case nothing
                        ' is added.
                        Dim facetedBrep = CadHelper.CadSolid3DToIfcFacetedBrep(ta, modsp, ent, ifcStore, MaxSubdivisions)
                        If Not facetedBrep Is Nothing Then
                            ' The placement is the origin, so the brep's coordinates are used as
                            ' produced by the tessellation.
                            Dim placement = TORTERIO.IFCHelper.Create.IfcCartesianPoint(ifcStore, 0, 0, 0)
                            Dim productShape As IfcProductDefinitionShape = TORTERIO.IFCHelper.Create.IfcProductDefinitionShape(ifcStore)
                            ' A "SurfaceModel"/"Body" representation, the same kind the block path
                            ' builds for faceted breps.
                            Dim shapeRep = TORTERIO.IFCHelper.Create.IfcShapeRepresentation(ifcStore, "SurfaceModel", "Body")
                            shapeRep.Items.Add(facetedBrep)
                            productShape.Representations.Add(shapeRep)
                            Dim ifcProxy = TORTERIO.IFCHelper.Create.ElementProxy(ifcStore, productShape,
                                                                                     placement, "Solid3D")
                            building.AddElement(ifcProxy)
                        End If
                    ' Every other entity type in model space is skipped without any message.
                    Case Else

                End Select


            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Always returns a new IfcProductDefinitionShape. When the block yields no solids the shape
    ''' has no representations, because both branches return the same object. When matrix3D is
    ''' omitted it holds the structure's default value, and the block's own BlockTransform is used
    ''' further down.
    ''' </summary>
    Public Shared Function BlkToIFCRepresentation(ByRef ta As Teigha.DatabaseServices.Transaction,
                                                  ByVal blk As BlockReference, ByVal ifcStore As Xbim.Ifc.IfcStore,
                                                  ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement,
                                                  ByVal modsp As BlockTableRecord,
                                                  Optional ByVal matrix3D As Matrix3d = Nothing) As IfcProductRepresentation


        Dim productShape As IfcProductDefinitionShape = TORTERIO.IFCHelper.Create.IfcProductDefinitionShape(ifcStore)
        Dim ifcShapeRepresentations = BlkToIfcShapeRepresentation(ta, blk, ifcStore, building, modsp, matrix3D)
        ' The null-conditional gives Nothing when the list is Nothing, and If treats that as
        ' False. A Nothing list and an empty list therefore both skip AddRange.
        If ifcShapeRepresentations?.Count > 0 Then
            productShape.Representations.AddRange(ifcShapeRepresentations)
        Else
            Return productShape
        End If
        Return productShape
    End Function
    ''' <summary>
    ''' Gathers every faceted brep of the block, including nested blocks, into a single
    ''' "SurfaceModel"/"Body" representation. The result list is empty when there are no breps, so
    ''' the caller never receives an empty representation.
    ''' </summary>
    Private Shared Function BlkToIfcShapeRepresentation(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As BlockReference, ByVal ifcStore As Xbim.Ifc.IfcStore, ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement, ByVal modsp As BlockTableRecord, Optional ByVal matrix3D As Matrix3d = Nothing) As List(Of Xbim.Ifc2x3.RepresentationResource.IfcShapeRepresentation)
        Dim result As New List(Of Xbim.Ifc2x3.RepresentationResource.IfcShapeRepresentation)
        Dim ifcFacetedBreps = BlkToIfcFacetedBreps(ta, blk, ifcStore, building, modsp, matrix3D)
        If ifcFacetedBreps?.Count > 0 Then
            Dim shapeRep = TORTERIO.IFCHelper.Create.IfcShapeRepresentation(ifcStore, "SurfaceModel", "Body")
            shapeRep.Items.AddRange(ifcFacetedBreps)
            result.Add(shapeRep)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Recursively tessellates the solids of a block definition, placing each one with the
    ''' transform accumulated down the nesting. Returns a flat list, which is empty for a Nothing
    ''' reference, a missing definition or a block with no solids.
    ''' </summary>
    Private Shared Function BlkToIfcFacetedBreps(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As BlockReference, ByVal ifcStore As Xbim.Ifc.IfcStore, ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement, ByVal modsp As BlockTableRecord, Optional ByVal matrix3D As Matrix3d = Nothing) As List(Of Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep)
        Dim result As New List(Of Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep)
        If blk Is Nothing Then Return result
        Dim blkTableRecord As BlockTableRecord = ta.GetObject(blk.BlockTableRecord, OpenMode.ForWrite)
        If blkTableRecord Is Nothing Then Return result
        ' Transform choice: the reference's own BlockTransform is used unless a non-default,
        ' non-identity matrix was passed in. Top-level calls omit the matrix, so they get the
        ' insertion transform. Nested calls pass the composed parent transform, which replaces the
        ' child's own.
        Dim transform As Matrix3d = blk.BlockTransform
        If Not matrix3D = Nothing AndAlso Not matrix3D = Matrix3d.Identity Then
            transform = matrix3D
        End If
        For Each elementId As ObjectId In blkTableRecord
            Dim dbObj As DBObject = ta.GetObject(elementId, OpenMode.ForRead)
            ' The Select matches the exact runtime type name, not TypeOf. A class derived from
            ' Solid3d or BlockReference would fall to Case Else and be skipped.
            If TypeOf (dbObj) Is Entity Then
                Select Case dbObj.GetType.FullName
                    Case GetType(Solid3d).FullName
                        Dim solid As Teigha.DatabaseServices.Solid3d = dbObj
                        ' The accumulated transform is applied to this solid. The solid itself is
                        ' read from the block definition in block coordinates.
                        Dim brep = CadHelper.CadSolid3DToIfcFacetedBrep(ta, modsp, solid, ifcStore, MaxSubdivisions, transform)
                        If Not brep Is Nothing Then
                            result.Add(brep)
                        End If
                    Case GetType(Teigha.DatabaseServices.BlockReference).FullName
                        Dim srcBlk As Teigha.DatabaseServices.BlockReference = dbObj
                        ' Composition example: a parent inserted at (10,0,0) containing a child
                        ' inserted at (0,5,0) gives a pure translation of (10,5,0) for the child's
                        ' solids. An identity child transform leaves the parent transform
                        ' unchanged, which equals the product anyway.
                        Dim newTransform As Matrix3d = transform
                        If Not srcBlk.BlockTransform = Matrix3d.Identity Then
                            newTransform = transform * srcBlk.BlockTransform
                        End If
                        ' The recursion depth follows the block nesting. Results from deeper
                        ' levels are flattened into this list.
                        Dim facetedBreps = BlkToIfcFacetedBreps(ta, srcBlk, ifcStore, building, modsp, newTransform)
                        If Not facetedBreps Is Nothing AndAlso facetedBreps.Count > 0 Then
                            result.AddRange(facetedBreps)
                        End If
                    ' Plane surfaces are skipped explicitly, which has the same effect as Case
                    ' Else here.
                    Case GetType(Teigha.DatabaseServices.PlaneSurface).FullName
                        Continue For

                    Case Else

                End Select
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Same traversal and transform rules as BlkToIfcFacetedBreps, but grouped differently. Solids
    ''' directly in this block share one representation. Each nested reference contributes its own
    ''' representation, built by BlkToIfcShapeRepresentation with all deeper levels flattened into
    ''' it.
    ''' </summary>
    Public Shared Function BlkToIfcShapeRepresentation_Mit_Mehreren_Representations(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As BlockReference, ByVal ifcStore As Xbim.Ifc.IfcStore, ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement, ByVal modsp As BlockTableRecord, Optional ByVal matrix3D As Matrix3d = Nothing) As List(Of Xbim.Ifc2x3.RepresentationResource.IfcShapeRepresentation)
        Dim result As New List(Of Xbim.Ifc2x3.RepresentationResource.IfcShapeRepresentation)
        If blk Is Nothing Then Return result
        Dim blkTableRecord As BlockTableRecord = ta.GetObject(blk.BlockTableRecord, OpenMode.ForWrite)
        If blkTableRecord Is Nothing Then Return result
        Dim shapeRep As IfcShapeRepresentation = Nothing
        Dim transform As Matrix3d = blk.BlockTransform
        If Not matrix3D = Nothing AndAlso Not matrix3D = Matrix3d.Identity Then
            transform = matrix3D
        End If
        For Each elementId As ObjectId In blkTableRecord
            Dim dbObj As DBObject = ta.GetObject(elementId, OpenMode.ForRead)
            If TypeOf (dbObj) Is Entity Then
                Select Case dbObj.GetType.FullName
                    Case GetType(Solid3d).FullName
                        Dim solid As Teigha.DatabaseServices.Solid3d = dbObj
                        Dim brep = CadHelper.CadSolid3DToIfcFacetedBrep(ta, modsp, solid, ifcStore, MaxSubdivisions, transform)
                        If Not brep Is Nothing Then
                            ' The representation is created lazily on the first successful brep. A
                            ' block whose solids all fail, or which has only nested blocks, adds
                            ' no empty representation of its own.
                            If shapeRep Is Nothing Then
                                shapeRep = TORTERIO.IFCHelper.Create.IfcShapeRepresentation(ifcStore, "SurfaceModel", "Body")
                                result.Add(shapeRep)
                            End If
                            shapeRep.Items.Add(brep)
                        End If
                    Case GetType(Teigha.DatabaseServices.BlockReference).FullName
                        Dim srcBlk As Teigha.DatabaseServices.BlockReference = dbObj
                        Dim newTransform As Matrix3d = transform
                        If Not srcBlk.BlockTransform = Matrix3d.Identity Then
                            newTransform = transform * srcBlk.BlockTransform
                        End If
                        ' The nested block is handled by the single-representation function, so
                        ' the per-block grouping applies only one level deep.
                        Dim shapeRepresentations = BlkToIfcShapeRepresentation(ta, srcBlk, ifcStore, building, modsp, newTransform)
                        If Not shapeRepresentations Is Nothing AndAlso shapeRepresentations.Count > 0 Then
                            result.AddRange(shapeRepresentations)
                        End If
                    Case GetType(Teigha.DatabaseServices.PlaneSurface).FullName
                        Continue For
                    Case Else

                End Select
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Builds an extruded-profile shape instead of faceted breps. Each Solid3d is exploded into
    ''' regions, the lowest region becomes the profile and the vertical span gives the height. A
    ''' PlaneSurface is handled the same way only on blocks marked as spaces. Each matching entity
    ''' overwrites productShape, so only the last one survives. The function returns Nothing when no
    ''' entity matches.
    ''' </summary>
    Private Shared Function BlkToIFCRepresentation_TORTERIO_Import(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As BlockReference, ByVal ifcStore As Xbim.Ifc.IfcStore, ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement) As Xbim.Ifc2x3.RepresentationResource.IfcProductDefinitionShape
        Dim productShape As IfcProductDefinitionShape = Nothing
        If blk Is Nothing Then Return productShape
        Dim blkTableRecord As BlockTableRecord = ta.GetObject(blk.BlockTableRecord, OpenMode.ForRead)
        If blkTableRecord Is Nothing Then Return productShape

        For Each elementId As ObjectId In blkTableRecord
            Dim dbObj As DBObject = ta.GetObject(elementId, OpenMode.ForRead)
            If TypeOf (dbObj) Is Entity Then
                Select Case dbObj.GetType.FullName
                    Case GetType(Solid3d).FullName
                        Dim solid As Teigha.DatabaseServices.Solid3d = dbObj
                        Dim explodeObjects As New DBObjectCollection()
                        solid.Explode(explodeObjects)
                        If Not explodeObjects Is Nothing AndAlso explodeObjects.Count > 0 Then
                            Dim regions As New List(Of Region)
                            For Each obj As DBObject In explodeObjects
                                If TypeOf obj Is Region Then
                                    regions.Add(obj)
                                End If
                            Next
                            If regions.Count > 0 Then
                                Dim bottom As Region = Nothing
                                Dim top As Region = Nothing
                                For Each reg In regions
                                    If bottom Is Nothing Then
                                        bottom = reg
                                    Else
                                        ' Regions are ranked by their MaxPoint.Z. Example: regions
                                        ' with maximum Z 0 and 3 give bottom = the first and top =
                                        ' the second. If the bottom's minimum Z is 0, the height
                                        ' is 3 - 0 = 3.
                                        If reg.GeometricExtents.MaxPoint.Z < bottom.GeometricExtents.MaxPoint.Z Then
                                            bottom = reg
                                        End If
                                    End If

                                    If top Is Nothing Then
                                        top = reg
                                    Else
                                        If reg.GeometricExtents.MaxPoint.Z > top.GeometricExtents.MaxPoint.Z Then
                                            top = reg
                                        End If
                                    End If
                                Next

                                If Not bottom Is Nothing Then
                                    '' Höhe des obersten Regions
                                    Dim height As Double = 3
                                    If Not top Is Nothing Then
                                        ' The height runs from the top region's highest point down
                                        ' to the bottom region's lowest point.
                                        height = top.GeometricExtents.MaxPoint.Z - bottom.GeometricExtents.MinPoint.Z
                                    End If
                                    Dim extObjects As New DBObjectCollection()
                                    bottom.Explode(extObjects)

                                    If Not extObjects Is Nothing AndAlso extObjects.Count > 0 Then
                                        Dim points As New List(Of IfcCartesianPoint)
                                        ' Only Line segments contribute, one start point each, in
                                        ' explode order. A closed profile of four lines gives four
                                        ' points without repeating the first. Arcs and other
                                        ' curves are dropped.
                                        For Each obj In extObjects
                                            Dim lineEnt = TryCast(obj, Line)
                                            If Not lineEnt Is Nothing Then
                                                points.Add(TORTERIO.IFCHelper.Create.IfcCartesianPoint(ifcStore,
                                                                                                  lineEnt.StartPoint.X,
                                                                                                  lineEnt.StartPoint.Y,
                                                                                                  lineEnt.StartPoint.Z))
                                            End If
                                        Next
                                        ' The helper receives the extrusion height and the profile
                                        ' points. A later matching entity replaces this shape.
                                        productShape = TORTERIO.IFCHelper.Create.IfcProductDefinitionShape(ifcStore, height,
                                                                                                                  points)
                                    End If
                                End If

                            End If
                        End If
                    Case GetType(PlaneSurface).FullName
                        ' A plane surface is used only when the block's "IFCType" attribute equals
                        ' the IfcSpace type name, compared case-insensitively. A missing attribute
                        ' gives Nothing through ?., the comparison fails and the surface is
                        ' skipped.
                        Dim blkAttribut = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "IFCType")
                        If blkAttribut?.ToLower = GetType(Xbim.Ifc2x3.ProductExtension.IfcSpace).Name.ToLower Then
                            Dim surface As PlaneSurface = dbObj
                            Dim explodeObjects As New DBObjectCollection()
                            surface.Explode(explodeObjects)
                            If Not explodeObjects Is Nothing AndAlso explodeObjects.Count > 0 Then
                                Dim regions As New List(Of Region)
                                For Each obj As DBObject In explodeObjects
                                    If TypeOf obj Is Region Then
                                        regions.Add(obj)
                                    End If
                                Next

                                If regions.Count > 0 Then
                                    Dim bottom As Region = Nothing
                                    For Each reg In regions
                                        If bottom Is Nothing Then
                                            bottom = reg
                                        Else
                                            ' The bottom region is chosen by the same
                                            ' lowest-MaxPoint.Z rule as for solids. No top region
                                            ' is needed, because the height comes from an
                                            ' attribute.
                                            If reg.GeometricExtents.MaxPoint.Z < bottom.GeometricExtents.MaxPoint.Z Then
                                                bottom = reg
                                            End If
                                        End If
                                    Next
                                    If Not bottom Is Nothing Then
                                        '' Höhe des obersten Regions
                                        Dim height As Double = 3
                                        Dim value = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "RAUM_HOEHE")
                                        If Not value Is Nothing AndAlso IsNumeric(value) Then
                                            ' A numeric RAUM_HOEHE value is divided by 100, so
                                            ' "250" gives 2.5. A missing or non-numeric value
                                            ' keeps the default height of 3.
                                            height = CDbl(value) / 100
                                        End If
                                        Dim extObjects As New DBObjectCollection()
                                        bottom.Explode(extObjects)

                                        If Not extObjects Is Nothing AndAlso extObjects.Count > 0 Then
                                            Dim points As New List(Of IfcCartesianPoint)
                                            For Each obj In extObjects
                                                Dim lineEnt = TryCast(obj, Line)
                                                If Not lineEnt Is Nothing Then
                                                    points.Add(TORTERIO.IFCHelper.Create.IfcCartesianPoint(ifcStore,
                                                                                                  lineEnt.StartPoint.X,
                                                                                                  lineEnt.StartPoint.Y,
                                                                                                  lineEnt.StartPoint.Z))
                                                End If
                                            Next
                                            productShape = TORTERIO.IFCHelper.Create.IfcProductDefinitionShape(ifcStore, height,
                                                                                                                  points)
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    Case Else

                End Select
            End If
        Next

        ' Nothing here means no Solid3d or qualifying PlaneSurface produced a profile with line
        ' segments.
        Return productShape
    End Function
#End Region


End Class

' Imports an IFC model into the drawing through xBIM, turning each product's representation items
' into polylines, arcs, circles and, when Create3DElements is set, surfaces and solids built by
' CadHelper. Import drives the run: it resolves every product's world matrix from a TransformGraph
' and sends each representation through IfcRepresentationToCad, whose dispatcher picks a converter
' by item kind. The resulting entities are recorded per IFC object in TorterioIfcBase entries,
' which then feed CutOpenings and EntitiesToLayer; block references go through BlkToLayer.
' Converters read the shared fields Create3DElements and m_DrawErrorBlock rather than parameters,
' so Import sets them first.
Imports TORTERIO
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOTools
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports TORTERIO.TORTERIOAcadConn
Imports Xbim.Common.Geometry
Imports Xbim.Common
Imports Xbim.Ifc2x3.ProfileResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.GeometricModelResource
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.TopologyResource
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.PresentationAppearanceResource
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.PresentationOrganizationResource
Imports Xbim.Ifc4.Interfaces
Imports Xbim.ModelGeometry.Scene
Imports Xbim.Ifc2x3.Extensions
Imports Xbim.Ifc

''' <summary>
''' All members are Shared, so state set by one Import stays in the fields until the next Import
''' overwrites it.
''' </summary>
Public Class TORTERIO_IFC


    ''' <summary>
    ''' Emptied at the start of each Import and, when a point block name is passed, turned into
    ''' point blocks by CreateTorterioIfcPoints after all products are converted.
    ''' </summary>
    Public Shared IFC_Points As List(Of TorterioIfcPoint)
    Private Const m_ErrorBlockName As String = "TORTERIO_IFC_Error"
    ''' <summary>
    ''' Holds the definition only when CreateErrorBlock created it in this session; when the block
    ''' already existed in the drawing, CreateErrorBlock leaves this field untouched and
    ''' SetErrorBlock still inserts by m_ErrorBlockName.
    ''' </summary>
    Private Shared m_ErrorBlockDef As BlockTableRecord = Nothing
    ''' <summary>
    ''' Set from Import's drawErrorBlock argument; while False, SetErrorBlock returns at once, so
    ''' conversion errors leave no marker in the drawing.
    ''' </summary>
    Public Shared m_DrawErrorBlock As Boolean = False

    ''' <summary>
    ''' Points will be leveled to an attribut value or a decimal place of z-coordinate
    ''' </summary>
    Public Shared LevelIFC_Points As Boolean = False
    Public Shared FilterIFC_Points As Boolean = False
    Public Shared IfcPoint_Z As Double = 0
    ''' <summary>
    ''' When False, converters flatten profile and face points to Z = 0, PolyToSurface and
    ''' SurfacesToSolids are not run, and Import skips CutOpenings; PrepareExtrudeCurve still runs
    ''' for closed profile outlines but receives the flag.
    ''' </summary>
    Public Shared Create3DElements As Boolean = True

    ''' <summary>
    ''' Converts every IfcProduct in the file into entities in the transaction's database. ta must
    ''' be an open transaction on doc's database; it is ByRef because the loop commits it and starts
    ''' a new one every 20 products, so the caller gets back the newest transaction, still
    ''' uncommitted, and must commit it. A failing product is logged and skipped; a failure outside
    ''' the loop, such as an unreadable file, is logged and ends the import.
    ''' </summary>
    Public Shared Sub Import(ByVal doc As Document, ByRef ta As Transaction, ByVal filename As String, Optional ByVal eraseHelpObjects As Boolean = True, Optional ByVal createBlocks As Boolean = True, Optional ByVal drawErrorBlock As Boolean = False, Optional ByVal LayerPrefix As String = "", Optional ByVal LayerSuffix As String = "", Optional ByVal create3D As Boolean = True, Optional ByVal createIfcPoints As Boolean = False, Optional pointBlkName As String = "")
        ' Declared before Try so Finally can dispose the store whether opening succeeded or not.
        Dim store As IfcStore = Nothing
        Try
            m_DrawErrorBlock = drawErrorBlock
            ' A fresh point list per import keeps points from an earlier run from being turned
            ' into blocks again; the flags below are copied into shared fields because the
            ' converters read those instead of parameters.
            IFC_Points = New List(Of TorterioIfcPoint)
            FilterIFC_Points = True
            Create3DElements = create3D
            CadHelper.CreateIfcPoints = createIfcPoints


            ' Keyed by the EntityLabel of the product, or of the object it decomposes, and holding
            ' all of that object's CAD entities; CutOpenings and EntitiesToLayer look objects up
            ' by these labels.
            Dim torterioObjects As New Dictionary(Of Integer, TorterioIfcBase)
            ' Groups products by their concrete .NET type and then by EntityLabel; each type group
            ' becomes one layer in EntitiesToLayer, and a label seen twice is stored once.
            Dim importedIfcObjectDic As New Dictionary(Of Type, Dictionary(Of Integer, IfcProduct))
            ' Block references per product type, later handed to BlkToLayer so each reference
            ' lands on its type's layer.
            Dim blkDic As New Dictionary(Of Type, List(Of BlockReference))

            Dim mod_sp As BlockTableRecord
            Dim blkTable As BlockTable

            Dim lay_Att_Id As ObjectId
            Dim lay_Blk_Id As ObjectId


            ' Throws on a file xBIM cannot read; the outer Catch logs it and Finally still runs.
            store = IfcStore.Open(filename)
            Dim ifcElements As List(Of IfcProduct) = IFCHelper.GetInstances(Of IfcProduct)(store)

            mod_sp = TORTERIOAcTools.getModelSpace(ta, doc.Database)
            blkTable = Nothing

            ' The attribute layer is frozen below because CreateElementBlock stacks every
            ' attribute at the origin with height 1, which would otherwise show as a pile of text
            ' at the drawing origin.
            lay_Att_Id = TORTERIOAcTools.createLayer(ta, doc.Database, "TORTERIO_IFC_Attribute", 10)
            lay_Blk_Id = TORTERIOAcTools.createLayer(ta, doc.Database, "TORTERIO_IFC_Bloecke", 10)


            CType(ta.GetObject(lay_Att_Id, OpenMode.ForWrite), LayerTableRecord).IsFrozen = True
            ' The marker block must be defined before conversion, because SetErrorBlock inserts it
            ' by name from inside the converters.
            If m_DrawErrorBlock Then
                CreateErrorBlock(ta, doc)
            End If

            ' AddAllProducts builds placement nodes for the whole model up front, so each
            ' product's WorldMatrix already combines its chain of relative placements; products
            ' missing from the graph get one more try inside the loop.
            Dim store_TG As New TransformGraph(store)
            store_TG.AddAllProducts()

            If Not ifcElements Is Nothing Then
                ' Converters may write to the IFC model, as IfcAreaSolidToCad does when it zeroes
                ' a location's Z in 2D mode; xBIM only permits writes inside a transaction, and
                ' rolling this one back after the loop leaves the store as it was read.
                Dim ifcTransaction As ITransaction = IFCHelper.Transaction.Create(store, "DefaultTransaction")
                Dim current As Integer = 1
                For Each product As IfcProduct In ifcElements
                    Try
                        If Not importedIfcObjectDic.ContainsKey(product.GetType()) Then
                            importedIfcObjectDic.Add(product.GetType(), New Dictionary(Of Integer, IfcProduct))
                        End If

                        If Not importedIfcObjectDic(product.GetType()).ContainsKey(product.EntityLabel) Then
                            importedIfcObjectDic(product.GetType()).Add(product.EntityLabel, product)
                        End If


                        ' Every 20th product reports progress, commits and starts a new
                        ' transaction, so one transaction never holds more than about 20 products'
                        ' worth of new objects; with 45 products the commits happen at products 20
                        ' and 40, and the rest is committed by the caller.
                        If current Mod 20 = 0 Then
                            TORTERIOAcConn.AcSendMessage(vbCr & "IFC-Element: " & current.ToString & " / " & ifcElements.Count, False, True, False)

                            ta.Commit()
                            ta = doc.Database.TransactionManager.StartTransaction()

                            ' Objects opened by the committed transaction can no longer be used,
                            ' so model space and the layer ids are fetched again. blkTable is
                            ' cleared so the block table is reopened under the new transaction
                            ' below.
                            mod_sp = TORTERIOAcTools.getModelSpace(ta, doc.Database)
                            blkTable = Nothing
                            lay_Att_Id = TORTERIOAcTools.createLayer(ta, doc.Database, "TORTERIO_IFC_Attribute", 10)
                            lay_Blk_Id = TORTERIOAcTools.createLayer(ta, doc.Database, "TORTERIO_IFC_Bloecke", 10)
                            Try
                                ' Any failure of the forced collection is swallowed so the import
                                ' carries on.
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                GC.WaitForFullGCComplete()

                            Catch ex As Exception
                            End Try

                        End If

                        ' Opened lazily: once for the first product and again after each commit,
                        ' which clears blkTable.
                        If blkTable Is Nothing Then
                            blkTable = CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)

                        End If


                        If Not product Is Nothing Then
                            If Not product.Representation Is Nothing Then
                                ' A product with a representation but no graph node is added to
                                ' the graph; if it still has none it is skipped without geometry
                                ' and without a TorterioIfcBase entry, although
                                ' importedIfcObjectDic already lists it.
                                If (store_TG(product) Is Nothing) Then
                                    store_TG.AddProduct(product)
                                    If (store_TG(product) Is Nothing) Then
                                        current += 1
                                        Continue For
                                    End If
                                End If
                                ' Maps coordinates in the product's placement into world
                                ' coordinates; every converter receives it and applies it to the
                                ' points it creates.
                                Dim worldcoord = store_TG(product).WorldMatrix

                                ' Every entity starts on layer 0; EntitiesToLayer later moves it
                                ' to the layer of its IFC type.
                                Dim acadObjLayerId As ObjectId = doc.Database.LayerZero

                                Dim productAcEntities As New List(Of DBObject)
                                Dim productBlk As BlockTableRecord
                                productBlk = mod_sp
                                If createBlocks Then
                                    ' The label, GlobalId and a new Guid together make the name
                                    ' unique even when the same file is imported twice, since the
                                    ' block table rejects a second record with an existing name.
                                    Dim BlkName As String = "TORTERIO_IFC_" & product.EntityLabel & "_" & product.GlobalId.ToString & "_" & Guid.NewGuid.ToString

                                    'Erstellt Blöcke aus jedem Bauteil
                                    Dim newBlk As New BlockTableRecord
                                    newBlk.Name = BlkName
                                    productBlk = newBlk
                                    blkTable.Add(productBlk)
                                    ta.AddNewlyCreatedDBObject(productBlk, True)

                                End If


                                ' All representations of the product go into productBlk, which is
                                ' the new block when createBlocks is set and model space
                                ' otherwise.
                                For Each irsc As IfcRepresentation In product.Representation.Representations

                                    Dim dbObjCollected = IfcRepresentationToCad(product, irsc, worldcoord, productBlk, ta, doc, acadObjLayerId, eraseHelpObjects)
                                    If Not dbObjCollected Is Nothing AndAlso dbObjCollected.Count > 0 Then
                                        productAcEntities.AddRange(dbObjCollected)
                                    End If
                                Next

                                If createBlocks Then
                                    Dim properties = IFCHelper.GetProductProperties(product)
                                    ' The reference is inserted at the origin with scale 1, so
                                    ' entities already placed in world coordinates inside the
                                    ' block appear at their world position.
                                    Dim prodBlkRef As BlockReference = CreateElementBlock(product, productBlk, mod_sp, ta, doc, lay_Blk_Id, lay_Att_Id, properties)
                                    If Not prodBlkRef Is Nothing Then
                                        If Not blkDic.ContainsKey(product.GetType()) Then
                                            blkDic.Add(product.GetType(), New List(Of BlockReference))
                                        End If
                                        blkDic(product.GetType()).Add(prodBlkRef)
                                    End If
                                End If
                                ' Drops entries that conversion has already erased or disposed, so
                                ' SurfacesToSolids only receives live objects.
                                productAcEntities = productAcEntities.Where(Function(tAcadObject) Not tAcadObject Is Nothing AndAlso
                                                          Not tAcadObject.IsDisposed AndAlso
                                                          Not tAcadObject.IsErased).ToList
                                If Create3DElements Then
                                    CadHelper.SurfacesToSolids(productAcEntities, productBlk, mod_sp, ta, product, eraseHelpObjects)
                                End If

                                ' The same filter runs again because SurfacesToSolids works on the
                                ' list in between; only what survives is recorded for openings and
                                ' layers.
                                Dim validAcEntities As List(Of DBObject) = productAcEntities.Where(Function(tAcadObject) Not tAcadObject Is Nothing AndAlso
                                              Not tAcadObject.IsDisposed AndAlso
                                              Not tAcadObject.IsErased).ToList
                                ' A product that decomposes another object hands its entities to
                                ' that object's entry, keyed by the parent's label, so
                                ' EntitiesToLayer puts them on the parent's type layer and
                                ' CutOpenings treats them as part of the parent; a parent that is
                                ' not an IIfcProduct gets nothing from this product.
                                If Not product.Decomposes Is Nothing AndAlso product.Decomposes.Count > 0 Then
                                    For Each decomp As IfcRelDecomposes In product.Decomposes
                                        If TypeOf decomp.RelatingObject Is IIfcProduct Then
                                            If torterioObjects.ContainsKey(decomp.RelatingObject.EntityLabel) Then
                                                torterioObjects(decomp.RelatingObject.EntityLabel).AcadElements.AddRange(validAcEntities)
                                            Else
                                                Dim torterioProduct As New TorterioIfcBase(decomp.RelatingObject, validAcEntities)
                                                torterioObjects.Add(decomp.RelatingObject.EntityLabel, torterioProduct)
                                            End If
                                        End If
                                    Next
                                Else
                                    ' If a decomposing child already created this product's entry,
                                    ' the product's own entities are appended to it.
                                    Dim torterioProduct As New TorterioIfcBase(product, validAcEntities)
                                    If torterioObjects.ContainsKey(torterioProduct.EntityLabel) Then
                                        torterioObjects(torterioProduct.EntityLabel).AcadElements.AddRange(torterioProduct.AcadElements)
                                    Else
                                        torterioObjects.Add(torterioProduct.EntityLabel, torterioProduct)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Logged per product; the loop goes on and current is still incremented
                        ' below.
                        TORTERIOMessaging.MessageAdd("Fehler beim Erstellen eines Produkts!", "Import", ex)
                    End Try
                    current += 1
                Next
                IFCHelper.Transaction.RollBack(ifcTransaction)
                TORTERIOAcConn.AcSendMessage(vbCr & "IFC-Element: " & ifcElements.Count & " Importiert", True, True, False)
                ' Only 3D mode produces the Solid3d objects that CutOpenings subtracts.
                If Create3DElements Then
                    CutOpenings(torterioObjects, mod_sp, ta)
                End If


                ' Runs after CutOpenings so the cut solids are the ones moved to the type layers.
                EntitiesToLayer(doc, ta, importedIfcObjectDic, torterioObjects, LayerPrefix)

                BlkToLayer(doc, ta, blkDic, LayerPrefix)
                ' Point blocks are made only when a block name is given; their layers get the
                ' extra "Point_" part after the prefix.
                If Not String.IsNullOrEmpty(pointBlkName) Then
                    CreateTorterioIfcPoints(doc.Database, mod_sp, ta, IFC_Points, pointBlkName, LayerPrefix & "Point_")
                End If


                Bricscad.ApplicationServices.Application.AcadApplication.ZoomExtents()
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler beim Import!", "Import", ex)
        Finally
            ' Runs on every exit path, including failures, and releases the store's file.
            CadHelper.DisposeElements(ta)
            If store IsNot Nothing Then store.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Puts every recorded entity on one layer per IFC type, named prefix, type name and suffix,
    ''' and colours the layers from 10 upwards in steps of 5 in the order the types were first met:
    ''' the first type gets 10, the second 15, the third 20. Failures for one entity or one type
    ''' group are swallowed and the rest go on; the colour still steps for a failed group.
    ''' </summary>
    Private Shared Sub EntitiesToLayer(ByVal doc As Document, ByRef ta As Transaction, ByVal ifcElements As Dictionary(Of Type, Dictionary(Of Integer, IfcProduct)), ByVal torterioElements As Dictionary(Of Integer, TorterioIfcBase), Optional ByVal prefix As String = "", Optional ByVal suffix As String = "")
        Dim colorIndex As Short = 10

        If Not ifcElements Is Nothing Then
            For Each typeGroup As KeyValuePair(Of Type, Dictionary(Of Integer, IfcProduct)) In ifcElements
                Try
                    Dim layername = prefix & typeGroup.Key.Name & suffix
                    Dim layer As ObjectId = TORTERIOAcTools.createLayer(ta, doc.Database, layername, colorIndex)
                    ' The opening layer is frozen so the opening solids, which stay in the drawing
                    ' after CutOpenings, are hidden.
                    If typeGroup.Key.Name = GetType(IfcOpeningElement).Name Then
                        CType(ta.GetObject(layer, OpenMode.ForWrite), LayerTableRecord).IsFrozen = True
                    End If

                    If Not typeGroup.Value Is Nothing Then

                        For Each itm As Integer In typeGroup.Value.Keys
                            ' Labels with no entry are skipped: products without geometry, and
                            ' decomposing children whose entities were filed under their parent.
                            If torterioElements.ContainsKey(itm) Then
                                Dim element As TorterioIfcBase = torterioElements(itm)
                                If Not element.AcadElements Is Nothing Then
                                    For Each acadObj As DBObject In element.AcadElements
                                        Try
                                            If Not acadObj Is Nothing AndAlso
                                            Not acadObj.IsDisposed AndAlso
                                            Not acadObj.IsErased AndAlso
                                            Not acadObj.ObjectId.IsNull Then
                                                ' Reopened by ObjectId under the current
                                                ' transaction, because the DBObject instances may
                                                ' come from a transaction Import has already
                                                ' committed.
                                                Dim obj As Entity = CType(ta.GetObject(acadObj.ObjectId, OpenMode.ForWrite), Entity)
                                                ' Lines on TORTERIO_IFC_Line_EXV keep that layer
                                                ' instead of taking the type layer.
                                                If TypeOf obj Is Line AndAlso obj.Layer = CadHelper.ExtrusionLineLayerName Then
                                                    Continue For
                                                End If
                                                obj.LayerId = layer
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
                colorIndex += 5
            Next
        End If
    End Sub
    ''' <summary>
    ''' Puts each product's block reference on a layer named after its IFC type, all in colour 7.
    ''' With the same prefix and suffix, these names match the layers made in EntitiesToLayer.
    ''' </summary>
    Private Shared Sub BlkToLayer(ByVal doc As Document, ByRef ta As Transaction, ByVal blks As Dictionary(Of Type, List(Of BlockReference)), Optional ByVal prefix As String = "", Optional ByVal suffix As String = "")
        Const colorIndex As Short = 7
        If Not blks Is Nothing Then
            For Each typeGroup As KeyValuePair(Of Type, List(Of BlockReference)) In blks
                Try
                    Dim layername = prefix & typeGroup.Key.Name & suffix
                    Dim layer As ObjectId = TORTERIOAcTools.createLayer(ta, doc.Database, layername, colorIndex)

                    If Not typeGroup.Value Is Nothing Then
                        For Each blkRef As BlockReference In typeGroup.Value
                            Try
                                ' Erased or disposed references are skipped; exceptions per
                                ' reference and per group are swallowed so the remaining ones are
                                ' still moved.
                                If Not blkRef Is Nothing AndAlso
                                    Not blkRef.IsDisposed AndAlso
                                    Not blkRef.IsErased Then
                                    ' Reopened by ObjectId for the same reason as in
                                    ' EntitiesToLayer: the reference was created under a
                                    ' transaction that may since have been committed.
                                    Dim obj As Entity = CType(ta.GetObject(blkRef.ObjectId, OpenMode.ForWrite), Entity)
                                    obj.LayerId = layer
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Catch ex As Exception

                End Try

            Next
        End If
    End Sub


    ''' <summary>
    ''' Concatenates the lists from IfcRepresentationItemToCad for every non-null item; a Nothing
    ''' representation yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function IfcRepresentationToCad(ByVal product As IfcProduct, ByVal representationItem As IfcRepresentation, ByVal matrix As XbimMatrix3D, ByVal block As BlockTableRecord, ByVal ta As Transaction, ByVal doc As Document, ByVal layerId As ObjectId, Optional ByVal eraseHelpObjects As Boolean = True) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)


        If Not representationItem Is Nothing Then
            For Each item In representationItem.Items
                If Not item Is Nothing Then
                    Dim representationItemDbObjCollected = IfcRepresentationItemToCad(product, item, matrix, block, ta, doc, layerId, eraseHelpObjects)
                    If Not representationItemDbObjCollected Is Nothing AndAlso representationItemDbObjCollected.Count > 0 Then
                        AcadObjects.AddRange(representationItemDbObjCollected)
                    End If
                End If
            Next
        End If
        Return AcadObjects
    End Function

    ''' <summary>
    ''' Picks a converter by item kind and, in 3D mode, appends the surfaces CadHelper.PolyToSurface
    ''' makes from its output to the same list, so callers get outlines and surfaces together.
    ''' Standalone polylines and trimmed curves produce nothing because they are only drawn as parts
    ''' of profiles and composite curves, and any other item kind yields an empty list.
    ''' </summary>
    Public Shared Function IfcRepresentationItemToCad(ByVal product As IfcProduct, ByVal item As IfcRepresentationItem, ByVal matrix As XbimMatrix3D, ByVal block As BlockTableRecord, ByVal ta As Transaction, ByVal doc As Document, ByVal layerId As ObjectId, Optional ByVal eraseHelpObjects As Boolean = True) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)

        If Not item Is Nothing Then
            If TypeOf item Is IIfcExtrudedAreaSolid Then
                Dim areaSolidElements As List(Of DBObject) = IfcAreaSolidToCad(product, item, matrix, block, ta, doc, layerId, eraseHelpObjects)
                If Create3DElements Then
                    Dim surfaces = CadHelper.PolyToSurface(areaSolidElements, block, ta, layerId, product, eraseHelpObjects)
                    areaSolidElements.AddRange(surfaces)
                End If

                AcadObjects.AddRange(areaSolidElements)
            ElseIf TypeOf item Is IIfcMappedItem Then

                ' Mapped items are converted without surfaces in IfcMappedItemToCad, so the
                ' surfaces for their geometry are made only here.
                Dim areaSolidElements As List(Of DBObject) = IfcMappedItemToCad(product, item, matrix, block, ta, doc, layerId, eraseHelpObjects)
                If Create3DElements Then
                    Dim surfaces = CadHelper.PolyToSurface(areaSolidElements, block, ta, layerId, product, eraseHelpObjects)
                    areaSolidElements.AddRange(surfaces)
                End If
                AcadObjects.AddRange(areaSolidElements)

            ElseIf TypeOf item Is IIfcPolyline Then
                ' wird in ExtAreaSolid und im Profile erstellt
            ElseIf TypeOf item Is IIfcFacetedBrep Then
                Dim areaSolidElements As List(Of DBObject) = IfcBrepToCad(product, item, matrix, block, ta, layerId)
                If Create3DElements Then
                    Dim surfaces = CadHelper.PolyToSurface(areaSolidElements, block, ta, layerId, product, eraseHelpObjects)
                    areaSolidElements.AddRange(surfaces)
                End If
                AcadObjects.AddRange(areaSolidElements)

            ElseIf TypeOf item Is IfcCompositeCurve Then
                Dim areaSolidElements As List(Of DBObject) = IfcCompositeCurveToCad(product, item, matrix, block, ta, layerId)
                If Create3DElements Then
                    Dim surfaces = CadHelper.PolyToSurface(areaSolidElements, block, ta, layerId, product, eraseHelpObjects)
                    areaSolidElements.AddRange(surfaces)
                End If
                AcadObjects.AddRange(areaSolidElements)
            ElseIf TypeOf item Is IfcTrimmedCurve Then
                ' wird in Poly gelöst
            ElseIf TypeOf item Is IfcShellBasedSurfaceModel Then
                Dim areaSolidElements As List(Of DBObject) = IfcShellBasedSurfaceModelToCad(product, item, matrix, block, ta, layerId)
                If Create3DElements Then
                    Dim surfaces = CadHelper.PolyToSurface(areaSolidElements, block, ta, layerId, product, eraseHelpObjects)
                    areaSolidElements.AddRange(surfaces)
                End If
                AcadObjects.AddRange(areaSolidElements)
            ElseIf TypeOf item Is IfcBooleanClippingResult Then
                ' Only FirstOperand is converted, recursively, so nested clipping results reduce
                ' to their innermost first operand; the second operand adds no geometry.
                Dim ibc As IfcBooleanClippingResult = item
                Dim fo As List(Of DBObject) = IfcRepresentationItemToCad(product, ibc.FirstOperand, matrix, block, ta, doc, layerId, eraseHelpObjects)
                AcadObjects.AddRange(fo)
            End If
        End If
        Return AcadObjects
    End Function
    ''' <summary>
    ''' Transforms each point by matrix, keeps only X and Y, and skips a point that lies within
    ''' 0.001 of the previous kept one: (0,0), (0,0.0005), (5,0) gives two vertices. The polyline is
    ''' returned without being added to any database.
    ''' </summary>
    Public Shared Function IfcPolyToCad(ByVal poly As IIfcPolyline, ByVal matrix As XbimMatrix3D) As Polyline

        Dim p As Polyline = New Polyline()

        Dim nextPoints As List(Of Point2d) = New List(Of Point2d)

        For Each pTmp As IfcCartesianPoint In poly.Points
            Dim np As XbimPoint3D = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(pTmp))
            Dim apTmp As Point2d = CadHelper.IFCPointToAcadPoint2d(np)
            'Add if length > 0 and target is not Start
            If (nextPoints.Count = 0 OrElse Not CmpPoint(apTmp, nextPoints.Item(nextPoints.Count - 1))) Then
                nextPoints.Add(apTmp)
            End If
        Next
        CadHelper.AddPointToPoly(nextPoints, p)
        Return p
    End Function
    ''' <summary>
    ''' Inclusive box test, true when X and Y each differ by at most 0.001: (1,1) and
    ''' (1.0005,0.9995) match, (1,1) and (1.002,1) do not.
    ''' </summary>
    Public Shared Function CmpPoint(ByVal Pnt1 As Point2d, ByVal Pnt2 As Point2d) As Boolean
        Dim delta As Double = 0.001
        Return (Pnt1.X - delta <= Pnt2.X AndAlso
        Pnt1.X + delta >= Pnt2.X AndAlso
       Pnt1.Y - delta <= Pnt2.Y AndAlso
       Pnt1.Y + delta >= Pnt2.Y)
    End Function
    ''' <summary>
    ''' Same box test with Z included, used for 3D profile and face points.
    ''' </summary>
    Public Shared Function CmpPoint(ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d) As Boolean
        Dim delta As Double = 0.001
        Return (Pnt1.X - delta <= Pnt2.X AndAlso
        Pnt1.X + delta >= Pnt2.X AndAlso
        Pnt1.Y - delta <= Pnt2.Y AndAlso
        Pnt1.Y + delta >= Pnt2.Y AndAlso
        Pnt1.Z - delta <= Pnt2.Z AndAlso
        Pnt1.Z + delta >= Pnt2.Z)
    End Function


    ''' <summary>
    ''' Builds the profile outline in the solid's local coordinates, works out the extrusion vector
    ''' and the local-to-world transform xfmx, and hands both to CadHelper.PrepareExtrudeCurve.
    ''' Arbitrary closed profiles with a composite curve or polyline outer curve, rectangles,
    ''' circles and I-shapes are handled; circles and composite curves are extruded in their own
    ''' branches, the others through poly3d at the end.
    ''' </summary>
    Public Shared Function IfcAreaSolidToCad(ByVal product As IfcProduct, ByVal areaSolid As IIfcExtrudedAreaSolid, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal doc As Document, ByVal layerId As ObjectId, Optional ByVal eraseHelpObjects As Boolean = True) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)

        ' Extrusion vector in the solid's local coordinates: Depth 3 along (0,0,1) gives (0,0,3);
        ' it is brought into world coordinates by xfmx below.
        Dim v As XbimVector3D = XbimVector3D.Multiply(CType(areaSolid.Depth, Double), IFCHelper.Convert.IFCDirectionToVector3d(areaSolid.ExtrudedDirection))
        Dim dir As Vector3d = CadHelper.IFCVectorToAcadVector3d(v)

        Dim angle As Double = 0
        Dim xAxis As Vector3d = Vector3d.XAxis
        Dim yAxis As Vector3d = Vector3d.YAxis
        Dim zAxis As Vector3d = Vector3d.ZAxis

        Dim plmxCad As Matrix3d = CadHelper.GetCadMatrix(matrix)
        Dim pmx As Matrix3d = Matrix3d.Identity
        Dim xfmx As Matrix3d = Matrix3d.Identity

        'getCoordinationSystem des ExtAreaSolid
        If Not CType(areaSolid.Position, IfcAxis2Placement3D).P Is Nothing Then
            ' The three axes of the solid's placement replace the default world axes only when the
            ' placement supplies them.
            xAxis = CadHelper.IFCVectorToAcadVector3d(CType(areaSolid.Position, IfcAxis2Placement3D).P.Item(0))
            yAxis = CadHelper.IFCVectorToAcadVector3d(CType(areaSolid.Position, IfcAxis2Placement3D).P.Item(1))
            zAxis = CadHelper.IFCVectorToAcadVector3d(CType(areaSolid.Position, IfcAxis2Placement3D).P.Item(2))
        End If
        ' The location is the IFC entity itself, so the Z reset below writes into the model;
        ' Import's open xBIM transaction is what allows that write, and its rollback undoes it.
        Dim absoluteSweptAreaSolidPosition As IfcCartesianPoint = CType(CType(areaSolid.Position, IfcPlacement).Location, IfcCartesianPoint)
        If Not Create3DElements Then
            absoluteSweptAreaSolidPosition.Z = 0
        End If
        ' pmx carries the world axes at the origin onto the solid's placement axes at its
        ' location.
        pmx = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, CadHelper.IFCCartPointToAcadPoint3d(absoluteSweptAreaSolidPosition), xAxis, yAxis, zAxis)


        ' plmxCad times pmx: a local point is first placed by the solid's position and then by the
        ' product's world matrix.
        xfmx = pmx.PreMultiplyBy(plmxCad)

        Try
            dir = dir.TransformBy(xfmx)
        Catch ex As Exception
            ' A Nothing Point3d argument becomes the default point, so this marker is placed at
            ' the origin.
            SetErrorBlock(ta, modsp, Nothing, product, ex.ToString)
        End Try

        ' Appended to the block first and filled with vertices through the transaction afterwards;
        ' if no branch adds a vertex it is neither closed nor extruded.
        Dim poly3d As Polyline3d = New Polyline3d()
        modsp.AppendEntity(poly3d)
        ta.AddNewlyCreatedDBObject(poly3d, True)
        If TypeOf areaSolid.SweptArea Is IfcArbitraryClosedProfileDef Then
            'check if Poly
            Dim arbClosProfDef As IfcArbitraryClosedProfileDef = areaSolid.SweptArea
            Dim nextProfilePointCoordination As List(Of Point3d) = New List(Of Point3d)

            If TypeOf arbClosProfDef.OuterCurve Is IfcCompositeCurve Then

                ' Converted with the identity matrix because the profile lives in local
                ' coordinates; xfmx places each resulting polyline when it is extruded. In 2D mode
                ' the polylines stay in the block but none is added to the returned list.
                Dim polylist As List(Of DBObject) = IfcCompositeCurveToCad(product, arbClosProfDef.OuterCurve, XbimMatrix3D.Identity, modsp, ta, layerId)
                If Create3DElements Then
                    For Each poly As Polyline In polylist
                        Dim extrudedObjects = CadHelper.PrepareExtrudeCurve(modsp, ta, poly, dir, xfmx, product, eraseHelpObjects, Create3DElements)
                        If Not extrudedObjects Is Nothing AndAlso extrudedObjects.Count > 0 Then
                            For Each extrudedObject In extrudedObjects
                                AcadObjects.Add(extrudedObject)
                            Next
                        End If

                    Next
                End If
            ElseIf TypeOf arbClosProfDef.OuterCurve Is IfcPolyline Then
                ' Points stay in profile coordinates, with Z set to 0 in 2D mode, and a point
                ' within 0.001 of the previous one is skipped before it reaches poly3d.
                Dim iPolyl As IfcPolyline = CType(arbClosProfDef.OuterCurve, IfcPolyline)
                For Each ip As IfcCartesianPoint In iPolyl.Points
                    Dim np As Point3d = CadHelper.IFCPointToAcadPoint3d(IFCHelper.Convert.IFCCartPointToIfcPoint3d(ip))
                    If Not Create3DElements Then
                        np = New Point3d(np.X, np.Y, 0)
                    End If

                    'Add if length > 0 and target is not Start
                    If (nextProfilePointCoordination.Count = 0 OrElse Not CmpPoint(np, nextProfilePointCoordination.Item(nextProfilePointCoordination.Count - 1))) Then
                        nextProfilePointCoordination.Add(np)
                        CadHelper.AddPointTo3dPoly(np, poly3d, ta)
                    End If
                Next
            End If
        ElseIf TypeOf areaSolid.SweptArea Is IfcRectangleProfileDef Then
            ' The rectangle is centred on its position: corners go counterclockwise from the lower
            ' left at ±XDim/2 and ±YDim/2, then are rotated about the centre by the angle of
            ' RefDirection. XDim 4, YDim 2 at (0,0) gives (-2,-1), (2,-1), (2,1), (-2,1);
            ' RefDirection (0,1) gives an angle of π/2.
            Dim rect As IfcRectangleProfileDef = CType(areaSolid.SweptArea, IfcRectangleProfileDef)

            Dim coordPnt As XbimPoint3D = IFCHelper.Convert.IFCCartPointToIfcPoint3d(rect.Position.Location)
            Dim dimx As Double = rect.XDim.Value
            Dim dimy As Double = rect.YDim.Value

            Dim agmx As Matrix3d = Matrix3d.Identity
            If Not rect.Position.RefDirection Is Nothing Then
                angle = Math.Atan2(rect.Position.RefDirection.Y, rect.Position.RefDirection.X)
            End If
            agmx = Matrix3d.Rotation(angle, Vector3d.ZAxis, CadHelper.IFCPointToAcadPoint3d(coordPnt))


            If Not Create3DElements Then
                coordPnt = New XbimPoint3D(coordPnt.X, coordPnt.Y, 0)
            End If

            Dim p1 As XbimPoint3D = New XbimPoint3D(coordPnt.X - dimx / 2, coordPnt.Y - dimy / 2, coordPnt.Z)
            Dim p2 As XbimPoint3D = New XbimPoint3D(coordPnt.X + dimx / 2, coordPnt.Y - dimy / 2, coordPnt.Z)
            Dim p3 As XbimPoint3D = New XbimPoint3D(coordPnt.X + dimx / 2, coordPnt.Y + dimy / 2, coordPnt.Z)
            Dim p4 As XbimPoint3D = New XbimPoint3D(coordPnt.X - dimx / 2, coordPnt.Y + dimy / 2, coordPnt.Z)
            CadHelper.AddPointTo3dPoly(p1, poly3d, ta, agmx)
            CadHelper.AddPointTo3dPoly(p2, poly3d, ta, agmx)
            CadHelper.AddPointTo3dPoly(p3, poly3d, ta, agmx)
            CadHelper.AddPointTo3dPoly(p4, poly3d, ta, agmx)
        ElseIf TypeOf areaSolid.SweptArea Is IfcCircleProfileDef Then
            ' The circle is made as a Circle entity at the profile centre and extruded in its own
            ' branch, leaving poly3d empty so the final step is skipped; in 2D mode it stays in
            ' the block but is not returned.
            Dim circProfile As IfcCircleProfileDef = CType(areaSolid.SweptArea, IfcCircleProfileDef)
            Dim coordPnt As XbimPoint3D = IFCHelper.Convert.IFCCartPointToIfcPoint3d(circProfile.Position.Location)
            Dim radius As Double = circProfile.Radius.Value
            If Not Create3DElements Then
                coordPnt = New XbimPoint3D(coordPnt.X, coordPnt.Y, 0)
            End If

            Dim circle As Circle = New Circle() With {.Radius = radius, .Center = CadHelper.IFCPointToAcadPoint3d(coordPnt)}

            modsp.AppendEntity(circle)
            ta.AddNewlyCreatedDBObject(circle, True)
            If Create3DElements Then
                Dim extrudedObjects = CadHelper.PrepareExtrudeCurve(modsp, ta, circle, dir, xfmx, product, eraseHelpObjects, Create3DElements)
                If Not extrudedObjects Is Nothing AndAlso extrudedObjects.Count > 0 Then
                    For Each extrudedObject In extrudedObjects
                        AcadObjects.Add(extrudedObject)
                    Next
                End If
            End If

        ElseIf TypeOf areaSolid.SweptArea Is IfcIShapeProfileDef Then
            Dim iprofile As IfcIShapeProfileDef = areaSolid.SweptArea
            Dim FilletRadius As Double = iprofile.FilletRadius.GetValueOrDefault()
            Dim FlangeThickness As Double = iprofile.FlangeThickness
            Dim OverallDepth As Double = iprofile.OverallDepth
            Dim OverallWidth As Double = iprofile.OverallWidth
            Dim WebThickness As Double = iprofile.WebThickness

            Dim p1 As Point3d = New Point3d(iprofile.Position.Location.X - OverallWidth / 2, iprofile.Position.Location.Y - OverallDepth / 2, 0)
            Dim p2 As Point3d = New Point3d(p1.X + OverallWidth, p1.Y, 0)
            Dim p3 As Point3d = New Point3d(p2.X, p2.Y + FlangeThickness, 0)
            Dim p4 As Point3d = New Point3d(p3.X - OverallWidth / 2 + WebThickness / 2, p3.Y, 0)
            Dim p5 As Point3d = New Point3d(p4.X, p4.Y + (OverallDepth - 2 * FlangeThickness), 0)
            Dim p6 As Point3d = New Point3d(p5.X + OverallWidth / 2 - WebThickness / 2, p5.Y, 0)
            Dim p7 As Point3d = New Point3d(p6.X, p6.Y + FlangeThickness, 0)
            Dim p8 As Point3d = New Point3d(p7.X - OverallWidth, p7.Y, 0)
            Dim p9 As Point3d = New Point3d(p8.X, p8.Y - FlangeThickness, 0)
            Dim p10 As Point3d = New Point3d(p9.X + OverallWidth / 2 - WebThickness / 2, p9.Y, 0)
            Dim p11 As Point3d = New Point3d(p10.X, p10.Y - OverallDepth + 2 * FlangeThickness, 0)
            Dim p12 As Point3d = New Point3d(p11.X - OverallWidth / 2 + WebThickness / 2, p11.Y, 0)
            FilletRadius = 0

            CadHelper.AddPointTo3dPoly(p1, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p2, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p3, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p4, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p5, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p6, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p7, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p8, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p9, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p10, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p11, poly3d, ta)
            CadHelper.AddPointTo3dPoly(p12, poly3d, ta)
        End If
        ' Only profiles that produced vertices are closed and extruded; the list returned holds
        ' what PrepareExtrudeCurve gives back, not poly3d itself.
        If CadHelper.HasPoly3dPoints(poly3d) Then
            poly3d.Closed = True
            poly3d.LayerId = layerId

            Dim extrudedObjects = CadHelper.PrepareExtrudeCurve(modsp, ta, poly3d, dir, xfmx, product, eraseHelpObjects, Create3DElements)
            If Not extrudedObjects Is Nothing AndAlso extrudedObjects.Count > 0 Then
                For Each extrudedObject In extrudedObjects
                    AcadObjects.Add(extrudedObject)
                Next
            End If
        End If

        Return AcadObjects
    End Function
    ''' <summary>
    ''' Joins all segments into one lightweight Polyline in the block: polyline segments contribute
    ''' their points transformed by matrix and reduced to X and Y, and trimmed circle segments
    ''' contribute their end points plus a bulge that is applied once all vertices exist. Other
    ''' segment kinds add nothing. On any exception an error marker is placed, the message is
    ''' logged, and the returned list is empty.
    ''' </summary>
    Public Shared Function IfcCompositeCurveToCad(ByVal product As IfcProduct, ByVal curve As IfcCompositeCurve, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerId As ObjectId) As List(Of DBObject)
        Dim dbObjects As New List(Of DBObject)
        Dim retPoly As New Polyline
        Dim nextPoints As List(Of Point2d) = New List(Of Point2d)
        ' Maps a vertex index to the bulge of the segment that starts at that vertex.
        Dim bulges As New Dictionary(Of Integer, Double)
        Try
            modsp.AppendEntity(retPoly)
            ta.AddNewlyCreatedDBObject(retPoly, True)

            For Each segment In curve.Segments
                If TypeOf segment.ParentCurve Is IfcPolyline Then
                    For Each pTmp As IfcCartesianPoint In CType(segment.ParentCurve, IfcPolyline).Points
                        Dim np As XbimPoint3D = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(pTmp))
                        Dim apTmp As Point2d = CadHelper.IFCPointToAcadPoint2d(np)
                        If (nextPoints.Count = 0 OrElse Not CmpPoint(apTmp, nextPoints.Item(nextPoints.Count - 1))) Then
                            nextPoints.Add(apTmp)
                            CadHelper.AddPointToPoly(apTmp, retPoly)
                        End If
                    Next
                ElseIf TypeOf segment.ParentCurve Is IfcTrimmedCurve Then

                    Dim trimmedcurve As IfcTrimmedCurve = CType(segment.ParentCurve, IfcTrimmedCurve)
                    ' Only circles are handled as basis curves; other trimmed curves add no
                    ' vertices.
                    If TypeOf trimmedcurve.BasisCurve Is IfcCircle Then
                        Dim ifccirc As IfcCircle = CType(trimmedcurve.BasisCurve, IfcCircle)
                        Dim acPos As IfcAxis2Placement2D = CType(ifccirc.Position, IfcAxis2Placement2D)
                        ' Only the centre goes through matrix; the radius is taken unscaled.
                        Dim ipnt = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(acPos.Location))
                        Dim pnt = CadHelper.IFCPointToAcadPoint3d(ipnt)
                        If Not Create3DElements Then
                            pnt = New Point3d(pnt.X, pnt.Y, 0)
                        End If

                        ' The Arc is a temporary used to get end points and a bulge; it is never
                        ' added to the database and is disposed after the bulge is stored.
                        Dim circ As Arc = New Arc With {.Center = pnt, .Radius = ifccirc.Radius}

                        ' With cartesian trimming the trims are points, and the angles are
                        ' measured from the centre in the plane of the arc's normal: centre (0,0),
                        ' Trim1 (1,0) and Trim2 (0,1) give 0 and π/2.
                        If trimmedcurve.MasterRepresentation = IfcTrimmingPreference.CARTESIAN Then
                            Dim normalMatrix As Matrix3d = Matrix3d.PlaneToWorld(circ.Normal)
                            Dim plane As Plane = New Plane(normalMatrix.CoordinateSystem3d.Origin, normalMatrix.CoordinateSystem3d.Xaxis, normalMatrix.CoordinateSystem3d.Yaxis)
                            Dim startPnt As XbimPoint3D = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(CType(trimmedcurve.Trim1(0), IfcCartesianPoint)))
                            Dim acStartPnt As Point3d = CadHelper.IFCPointToAcadPoint3d(startPnt)
                            Dim endPnt As XbimPoint3D = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(CType(trimmedcurve.Trim2(0), IfcCartesianPoint)))
                            Dim acEndPnt As Point3d = CadHelper.IFCPointToAcadPoint3d(endPnt)

                            circ.StartAngle = (acStartPnt - circ.Center).AngleOnPlane(plane)
                            circ.EndAngle = (acEndPnt - circ.Center).AngleOnPlane(plane)
                        ElseIf trimmedcurve.MasterRepresentation = IfcTrimmingPreference.PARAMETER Then
                            circ.StartAngle = IFCMath.DegreeToRad(CType(trimmedcurve.Trim1(0), IfcParameterValue).Value)
                            circ.EndAngle = IFCMath.DegreeToRad(CType(trimmedcurve.Trim2(0), IfcParameterValue).Value)
                        End If
                        ' Only the exact reference directions X = -1 and Y = -1 shift the angles,
                        ' by 180° and -90° respectively; any other direction, or none, leaves
                        ' them unchanged.
                        If (acPos.RefDirection?.X = -1) Then
                            circ.StartAngle = circ.StartAngle + IFCMath.DegreeToRad(180)
                            circ.EndAngle = circ.EndAngle + IFCMath.DegreeToRad(180)
                        End If
                        If (acPos.RefDirection?.Y = -1) Then
                            circ.StartAngle = circ.StartAngle + IFCMath.DegreeToRad(-90)
                            circ.EndAngle = circ.EndAngle + IFCMath.DegreeToRad(-90)
                        End If
                        ' The bulge is computed from the arc and SenseAgreement; its sign may
                        ' still be flipped below when the arc is traversed end first.
                        Dim bulge As Double = CadHelper.GetArcBulge(circ, trimmedcurve.SenseAgreement)

                        Dim ap1 As Point2d = New Point2d(circ.StartPoint.X, circ.StartPoint.Y)
                        Dim ap2 As Point2d = New Point2d(circ.EndPoint.X, circ.EndPoint.Y)

                        Dim nextPoint As Point2d = Nothing
                        If nextPoints.Count <> 0 Then
                            nextPoint = nextPoints.Item(nextPoints.Count - 1)
                        End If

                        ' After the vertices are appended, the arc runs from the second-to-last
                        ' vertex to the last, so the bulge belongs at NumberOfVertices - 2: with 3
                        ' vertices and one end appended there are 4, and the bulge goes on vertex
                        ' 2.
                        Dim bulgeIndexOffset As Integer = -2
                        ' Without a vertex yet, both ends are appended. Otherwise there are three cases.
                        ' If the arc starts at the last vertex, its end is appended. If the arc
                        ' ends at the last vertex, its start is appended and the bulge sign is
                        ' flipped, because the arc is traversed backwards. If neither, both are
                        ' appended.
                        If nextPoints.Count <> 0 Then
                            If CmpPoint(ap1, nextPoint) Then
                                If Not CmpPoint(ap2, nextPoint) Then
                                    nextPoints.Add(ap2)
                                    CadHelper.AddPointToPoly(ap2, retPoly)
                                End If
                            ElseIf CmpPoint(ap2, nextPoint) Then
                                If Not CmpPoint(ap1, nextPoint) Then
                                    nextPoints.Add(ap1)
                                    CadHelper.AddPointToPoly(ap1, retPoly)
                                End If
                                bulge = bulge * (-1)
                            Else
                                nextPoints.Add(ap1)
                                CadHelper.AddPointToPoly(ap1, retPoly)
                                If Not CmpPoint(ap2, nextPoints.Item(nextPoints.Count - 1)) Then
                                    nextPoints.Add(ap2)
                                    CadHelper.AddPointToPoly(ap2, retPoly)
                                End If
                            End If
                        Else
                            nextPoints.Add(ap1)
                            CadHelper.AddPointToPoly(ap1, retPoly)
                            If Not CmpPoint(ap2, nextPoints.Item(nextPoints.Count - 1)) Then
                                nextPoints.Add(ap2)
                                CadHelper.AddPointToPoly(ap2, retPoly)
                            End If
                        End If

                        ' Two arcs resolving to the same index make Add throw, which the Catch
                        ' below reports as an error for the whole curve.
                        bulges.Add(retPoly.NumberOfVertices + bulgeIndexOffset, bulge)
                        CadHelper.DisposeElement(circ, ta, False, False)
                    End If
                End If
            Next
            ' Closed only when the IFC curve says so; matching first and last points alone do not
            ' close it.
            If (curve.ClosedCurve) Then
                retPoly.Closed = True
            End If

            retPoly.LayerId = layerId
            For Each bul As KeyValuePair(Of Integer, Double) In bulges
                ' A negative index arises when the arc left only one vertex in the polyline; its
                ' bulge is put on vertex 0.
                If bul.Key < 0 Then
                    retPoly.SetBulgeAt(0, bul.Value)
                Else
                    retPoly.SetBulgeAt(bul.Key, bul.Value)
                End If
            Next

            dbObjects.Add(retPoly)
            CadHelper.AddIfcPoints(retPoly, product)
        Catch ex As Exception
            SetErrorBlock(ta, modsp, Nothing, product, ex.ToString)
            TORTERIOMessaging.MessageAdd("Fehler beim Erstellen einer 3D Poly von einer Curve!", "IfcCompositeCurveToCad", ex)
        End Try
        Return dbObjects
    End Function

    ''' <summary>
    ''' Turns each bound of each face of the brep's outer shell into a closed Polyline3d whose
    ''' points are transformed by matrix, and groups them per face into outer bounds and inner
    ''' bounds, the latter coloured CadHelper.SubtractColor. In 3D mode every bound is kept. In 2D
    ''' mode only horizontal loops are kept, and of several faces only the lowest survives.
    ''' </summary>
    Public Shared Function IfcBrepToCad(ByVal product As IfcProduct, ByVal brep As IfcFacetedBrep, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerId As ObjectId) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)

        Dim faceBounds As New Dictionary(Of Xbim.Ifc2x3.TopologyResource.IfcFace, Tuple(Of List(Of Polyline3d), List(Of Polyline3d)))
        If Not brep?.Outer?.CfsFaces Is Nothing Then
            For Each ifc_face As IfcFace In brep.Outer.CfsFaces
                If ifc_face?.Bounds Is Nothing Then
                    Continue For
                End If

                ' Every face with bounds gets an entry, even if all its bounds are later skipped,
                ' leaving both lists empty.
                faceBounds.Add(ifc_face, New Tuple(Of List(Of Polyline3d), List(Of Polyline3d))(New List(Of Polyline3d), New List(Of Polyline3d)))


                For Each ifc_face_bound As IfcFaceBound In ifc_face.Bounds

                    Dim nextProfilePointCoordination As List(Of Point3d) = New List(Of Point3d)
                    If Not ifc_face_bound?.Bound Is Nothing Then

                        ' The bound must be an IfcPolyLoop; any other loop type makes the cast
                        ' throw, and the exception leaves this method.
                        Dim loop_bound As IfcPolyLoop = CType(ifc_face_bound.Bound, IfcPolyLoop)
                        If Not loop_bound.Polygon Is Nothing Then

                            For Each nextProfilePoint In loop_bound.Polygon
                                If nextProfilePoint Is Nothing Then
                                    Continue For
                                End If
                                ' Points are transformed one by one here, unlike IfcFaceToCad,
                                ' which transforms the finished polyline.
                                Dim n As XbimPoint3D = matrix.Transform(New XbimPoint3D(nextProfilePoint.X, nextProfilePoint.Y, nextProfilePoint.Z))
                                Dim nextProfilePointCoordinationTemp = CadHelper.IFCPointToAcadPoint3d(n)

                                'Add if length > 0 and target is not Start
                                If (nextProfilePointCoordination.Count = 0 OrElse Not CmpPoint(nextProfilePointCoordinationTemp, nextProfilePointCoordination.Item(nextProfilePointCoordination.Count - 1))) Then
                                    nextProfilePointCoordination.Add(nextProfilePointCoordinationTemp)
                                End If
                            Next
                        End If

                    End If
                    If nextProfilePointCoordination.Count > 0 Then

                        ' In 2D mode is3D is cleared when any point's Z differs exactly from the
                        ' first point's Z; Exit For then ends this whole face, so its later bounds
                        ' are dropped too. (0,0,5), (1,0,5), (1,1,5) is kept; (0,0,0), (1,0,0),
                        ' (1,0,3) ends the face.
                        Dim is3D As Boolean = True
                        If Not Create3DElements Then
                            Dim basePoint = nextProfilePointCoordination(0)
                            For Each pnt In nextProfilePointCoordination
                                If Not pnt.Z = basePoint.Z Then
                                    is3D = False
                                    Exit For
                                End If
                            Next
                        End If
                        If Not is3D Then
                            Exit For
                        End If


                        Dim polyl3d As New Polyline3d
                        modsp.AppendEntity(polyl3d)
                        ta.AddNewlyCreatedDBObject(polyl3d, True)
                        CadHelper.AddPointTo3dPoly(nextProfilePointCoordination, polyl3d, ta)
                        polyl3d.Closed = True
                        polyl3d.LayerId = layerId
                        AcadObjects.Add(polyl3d)

                        If TypeOf ifc_face_bound Is IfcFaceOuterBound Then
                            faceBounds(ifc_face).Item1.Add(polyl3d)
                        ElseIf TypeOf ifc_face_bound Is IfcFaceBound Then
                            polyl3d.Color = CadHelper.SubtractColor
                            faceBounds(ifc_face).Item2.Add(polyl3d)
                        Else
                            faceBounds(ifc_face).Item1.Add(polyl3d)
                        End If

                        CadHelper.AddIfcPoints(polyl3d, product, ta)

                    End If
                Next
            Next
        End If

        ' Keeps the face with the lowest first vertex: each other face's first outer polyline is
        ' compared by the Z of its first point with the current candidate; a higher face is
        ' removed, a lower or equal one removes the candidate and takes its place. Faces at Z 3,
        ' 0, 3 leave only the face at 0; with equal Z the later face wins.
        If Not Create3DElements AndAlso faceBounds.Count > 1 Then
            Dim firstPair = faceBounds.ElementAt(0)
            Dim actualPoints3d As List(Of Point3d) = Nothing
            Dim removeList As New List(Of DBObject)

            If firstPair.Value.Item1.Count > 0 Then
                actualPoints3d = CadHelper.GetPoly3dPoints(firstPair.Value.Item1.Item(0), ta)
            End If

            For Each f As KeyValuePair(Of Xbim.Ifc2x3.TopologyResource.IfcFace, Tuple(Of List(Of Polyline3d), List(Of Polyline3d))) In faceBounds
                If f.Key Is firstPair.Key Then
                    Continue For
                End If
                If f.Value?.Item1?.Count > 0 AndAlso firstPair.Value.Item1.Count > 0 Then
                    Dim secondPoints = CadHelper.GetPoly3dPoints(f.Value.Item1.Item(0), ta)

                    If Not secondPoints Is Nothing AndAlso secondPoints.Count > 0 Then
                        If Not actualPoints3d Is Nothing AndAlso actualPoints3d.Count > 0 Then
                            If secondPoints(0).Z > actualPoints3d(0).Z Then
                                If f.Value.Item1.Count > 0 Then
                                    removeList.AddRange(f.Value.Item1)
                                End If
                                If f.Value.Item2.Count > 0 Then
                                    removeList.AddRange(f.Value.Item2)
                                End If
                            Else
                                If firstPair.Value.Item1.Count > 0 Then
                                    removeList.AddRange(firstPair.Value.Item1)
                                End If
                                If firstPair.Value.Item2.Count > 0 Then
                                    removeList.AddRange(firstPair.Value.Item2)
                                End If

                                firstPair = f
                                If firstPair.Value.Item1.Count > 0 Then
                                    actualPoints3d = CadHelper.GetPoly3dPoints(firstPair.Value.Item1.Item(0), ta)
                                Else
                                    actualPoints3d = Nothing
                                End If
                            End If
                        End If
                    End If
                End If
                ' A candidate without outer polylines cannot be compared, so the face just visited
                ' takes its place.
                If firstPair.Value.Item1.Count = 0 Then
                    firstPair = f
                    If firstPair.Value.Item1.Count > 0 Then
                        actualPoints3d = CadHelper.GetPoly3dPoints(firstPair.Value.Item1.Item(0), ta)
                    Else
                        actualPoints3d = Nothing
                    End If
                End If


            Next
            ' Removed polylines are disposed and taken out of the result, so only the surviving
            ' face's bounds are returned.
            If Not removeList Is Nothing AndAlso removeList.Count > 0 Then
                For Each removeObj In removeList
                    Dim ent As Entity = removeObj
                    CadHelper.DisposeElement(ent, ta, False, True)

                    AcadObjects.Remove(removeObj)
                Next
            End If
        End If

        Return AcadObjects
    End Function


    ''' <summary>
    ''' Converts the mapped representation's items with one matrix combining the product's world
    ''' matrix and the mapping target's transformation. Faceted breps, extruded area solids,
    ''' shell-based and face-based surface models are handled; geometric sets and other kinds add
    ''' nothing. No surfaces are made here; IfcRepresentationItemToCad adds them to the result.
    ''' </summary>
    Public Shared Function IfcMappedItemToCad(ByVal product As IfcProduct, ByVal item As IfcMappedItem, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal doc As Document, ByVal layerId As ObjectId, Optional ByVal eraseHelpObjects As Boolean = True) As List(Of DBObject)

        Dim AcadObjects As New List(Of DBObject)
        Dim MappingTargetMatrix As XbimMatrix3D = item.MappingTarget.ToMatrix3D()
        Dim m As XbimMatrix3D = matrix * MappingTargetMatrix

        If Not item.MappingSource Is Nothing AndAlso Not item.MappingSource.MappedRepresentation Is Nothing AndAlso Not item.MappingSource.MappedRepresentation.Items Is Nothing Then
            For Each mappedItem In item.MappingSource.MappedRepresentation.Items
                If mappedItem Is Nothing Then
                ElseIf TypeOf mappedItem Is IfcFacetedBrep Then
                    Dim fb As IfcFacetedBrep = mappedItem
                    Dim facetedBrepElements As List(Of DBObject) = IfcBrepToCad(product, fb, m, modsp, ta, layerId)
                    If Not facetedBrepElements Is Nothing AndAlso facetedBrepElements.Count > 0 Then
                        AcadObjects.AddRange(facetedBrepElements)
                    End If
                ElseIf TypeOf mappedItem Is IfcExtrudedAreaSolid Then
                    Dim areaSolidElements As List(Of DBObject) = IfcAreaSolidToCad(product, mappedItem, m, modsp, ta, doc, layerId, eraseHelpObjects)
                    AcadObjects.AddRange(areaSolidElements)
                ElseIf TypeOf mappedItem Is IfcShellBasedSurfaceModel Then
                    Dim shellBasedElements As List(Of DBObject) = IfcShellBasedSurfaceModelToCad(product, mappedItem, m, modsp, ta, layerId)
                    AcadObjects.AddRange(shellBasedElements)
                ElseIf TypeOf mappedItem Is IfcFaceBasedSurfaceModel Then
                    Dim faceBasedElements As List(Of DBObject) = IfcFaceBasedSurfaceModelToCad(product, mappedItem, m, modsp, ta, layerId)
                    AcadObjects.AddRange(faceBasedElements)
                ElseIf TypeOf mappedItem Is IfcGeometricSet Then
                    Continue For
                End If
            Next
        End If
        Return AcadObjects
    End Function

    ''' <summary>
    ''' Builds a closed Polyline3d for each bound in the face's own coordinates, with Z set to 0 in
    ''' 2D mode before the transform, then moves the finished polyline by matrix; flattening first
    ''' means a transformed polyline can still have a nonzero Z. Inner and outer bounds are drawn
    ''' alike. If the transform throws, an error marker is placed at the origin and the polyline is
    ''' returned untransformed.
    ''' </summary>
    Public Shared Function IfcFaceToCad(ByVal product As IfcProduct, ByVal face As IfcFace, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerId As ObjectId) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)

        If Not face Is Nothing Then
            If Not face.Bounds Is Nothing Then
                For Each ifc_face_bound As IfcFaceBound In face.Bounds
                    If Not ifc_face_bound Is Nothing Then
                        If Not ifc_face_bound.Bound Is Nothing Then
                            Dim nextProfilePointCoordination As List(Of Point3d) = New List(Of Point3d)
                            ' Same cast rule as in IfcBrepToCad: any loop other than an
                            ' IfcPolyLoop throws out of this method.
                            Dim loop_bound As IfcPolyLoop = CType(ifc_face_bound.Bound, IfcPolyLoop)
                            If Not loop_bound.Polygon Is Nothing Then
                                For Each nextProfilePoint In loop_bound.Polygon
                                    If Not nextProfilePoint Is Nothing Then
                                        Dim n As XbimPoint3D = IFCHelper.Convert.IFCCartPointToIfcPoint3d(nextProfilePoint)
                                        Dim nextProfilePointCoordinationTemp = CadHelper.IFCPointToAcadPoint3d(n)
                                        If Not Create3DElements Then
                                            nextProfilePointCoordinationTemp = New Point3d(nextProfilePointCoordinationTemp.X, nextProfilePointCoordinationTemp.Y, 0)
                                        End If

                                        'Add if length > 0 and target is not Start
                                        If (nextProfilePointCoordination.Count = 0 OrElse Not CmpPoint(nextProfilePointCoordinationTemp, nextProfilePointCoordination.Item(nextProfilePointCoordination.Count - 1))) Then
                                            nextProfilePointCoordination.Add(nextProfilePointCoordinationTemp)
                                        End If
                                    End If
                                Next

                            End If

                            If nextProfilePointCoordination.Count > 0 Then

                                Dim polyl3d As New Polyline3d
                                modsp.AppendEntity(polyl3d)
                                ta.AddNewlyCreatedDBObject(polyl3d, True)
                                CadHelper.AddPointTo3dPoly(nextProfilePointCoordination, polyl3d, ta)
                                polyl3d.LayerId = layerId
                                polyl3d.Closed = True
                                Dim m As Matrix3d = CadHelper.GetCadMatrix(matrix)
                                Try
                                    polyl3d.TransformBy(m)
                                Catch ex As Exception
                                    SetErrorBlock(ta, modsp, Nothing, product, ex.ToString)
                                End Try
                                AcadObjects.Add(polyl3d)
                                CadHelper.AddIfcPoints(polyl3d, product, ta)
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return AcadObjects

    End Function
    ''' <summary>
    ''' Sends every face of every connected face set through IfcFaceToCad; a missing or empty face
    ''' list gives an empty result.
    ''' </summary>
    Public Shared Function IfcFaceBasedSurfaceModelToCad(ByVal product As IfcProduct, ByVal item As IfcFaceBasedSurfaceModel, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerId As ObjectId) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)

        If Not item.FbsmFaces Is Nothing AndAlso item.FbsmFaces.Count > 0 Then
            For Each faceSet As IfcConnectedFaceSet In item.FbsmFaces
                For Each face As IfcFace In faceSet.CfsFaces
                    AcadObjects.AddRange(IfcFaceToCad(product, face, matrix, modsp, ta, layerId))
                Next
            Next
        End If
        Return AcadObjects
    End Function
    ''' <summary>
    ''' Closed and open shells are treated alike: each face goes through IfcFaceToCad, and shells of
    ''' other kinds add nothing.
    ''' </summary>
    Public Shared Function IfcShellBasedSurfaceModelToCad(ByVal product As IfcProduct, ByVal item As IfcShellBasedSurfaceModel, ByVal matrix As XbimMatrix3D, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerId As ObjectId) As List(Of DBObject)
        Dim AcadObjects As New List(Of DBObject)
        If Not item.SbsmBoundary Is Nothing Then
            For Each shell As IfcShell In item.SbsmBoundary
                If Not shell Is Nothing Then
                    If TypeOf shell Is IfcClosedShell Then
                        Dim closedShell As IfcClosedShell = shell
                        For Each face In closedShell.CfsFaces
                            AcadObjects.AddRange(IfcFaceToCad(product, face, matrix, modsp, ta, layerId))
                        Next
                    ElseIf TypeOf shell Is IfcOpenShell Then
                        Dim openShell As IfcOpenShell = shell
                        For Each face In openShell.CfsFaces
                            AcadObjects.AddRange(IfcFaceToCad(product, face, matrix, modsp, ta, layerId))
                        Next
                    End If

                End If
            Next
        End If
        Return AcadObjects
    End Function
    ''' <summary>
    ''' Inserts a reference to the product's block at the origin on the block layer and attaches
    ''' attribute references directly to it: one per property with a non-empty key, then GUID,
    ''' IfcEntity, Name, IFCType and Tag. All attributes sit at the origin with height 1 on the
    ''' attribute layer, which Import freezes.
    ''' </summary>
    Public Shared Function CreateElementBlock(ByVal product As IfcProduct, ByVal block As BlockTableRecord, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal doc As Document, ByVal blockLayer As ObjectId, ByVal attLayer As ObjectId, ByVal properties As Dictionary(Of String, String)) As BlockReference
        Dim bltPoint As Point3d = Point3d.Origin
        Dim blkRef As BlockReference = New BlockReference(bltPoint, block.Id)

        blkRef.LayerId = blockLayer

        modsp.AppendEntity(blkRef)
        ta.AddNewlyCreatedDBObject(blkRef, True)
        'attributes with IFC_Properties
        If Not properties Is Nothing Then
            For Each prop As KeyValuePair(Of String, String) In properties
                ' Properties with an empty or Nothing key are skipped; an empty value is still
                ' written.
                If Not prop.Key Is Nothing AndAlso
                    prop.Key <> "" AndAlso
                    Not prop.Key Is String.Empty Then
                    Dim value As String = prop.Value
                    Dim attRef As AttributeReference = New AttributeReference
                    attRef.Position = Point3d.Origin
                    attRef.Tag = prop.Key
                    attRef.TextString = value
                    attRef.Height = 1
                    attRef.Justify = AttachmentPoint.MiddleCenter

                    attRef.LayerId = attLayer
                    blkRef.AttributeCollection.AppendAttribute(attRef)
                    ta.AddNewlyCreatedDBObject(attRef, True)
                End If
            Next
        End If

        Dim attRefGuid As AttributeReference = New AttributeReference
        attRefGuid.Position = Point3d.Origin
        attRefGuid.Tag = "GUID"
        attRefGuid.TextString = product.GlobalId.ToString
        attRefGuid.Height = 1
        attRefGuid.Justify = AttachmentPoint.MiddleCenter
        attRefGuid.LayerId = attLayer
        blkRef.AttributeCollection.AppendAttribute(attRefGuid)
        ta.AddNewlyCreatedDBObject(attRefGuid, True)
        Dim attrefIfcType As AttributeReference = New AttributeReference
        attrefIfcType.Position = Point3d.Origin
        attrefIfcType.Tag = "IfcEntity"
        ' IfcEntity holds the EntityLabel, while IFCType below holds the class name: product #123
        ' of class IfcWall gets "123" and "IfcWall".
        attrefIfcType.TextString = product.EntityLabel.ToString
        attrefIfcType.Height = 1
        attrefIfcType.Justify = AttachmentPoint.MiddleCenter
        attrefIfcType.LayerId = attLayer
        blkRef.AttributeCollection.AppendAttribute(attrefIfcType)
        ta.AddNewlyCreatedDBObject(attrefIfcType, True)

        Dim attrefName As AttributeReference = New AttributeReference
        attrefName.Position = Point3d.Origin
        attrefName.Tag = "Name"
        attrefName.TextString = product.FriendlyName.ToString
        attrefName.Height = 1
        attrefName.Justify = AttachmentPoint.MiddleCenter
        attrefName.LayerId = attLayer
        blkRef.AttributeCollection.AppendAttribute(attrefName)
        ta.AddNewlyCreatedDBObject(attrefName, True)

        Dim attrefIfcTypeCad As AttributeReference = New AttributeReference
        attrefIfcTypeCad.Position = Point3d.Origin
        attrefIfcTypeCad.Tag = "IFCType"
        attrefIfcTypeCad.TextString = product.GetType.Name
        attrefIfcTypeCad.Height = 1
        attrefIfcTypeCad.Justify = AttachmentPoint.MiddleCenter
        attrefIfcTypeCad.LayerId = attLayer
        blkRef.AttributeCollection.AppendAttribute(attrefIfcTypeCad)
        ta.AddNewlyCreatedDBObject(attrefIfcTypeCad, True)


        Dim attrefTag As AttributeReference = New AttributeReference
        attrefTag.Position = Point3d.Origin
        attrefTag.Tag = "Tag"
        ' Products that are not IfcElement get a Tag attribute with no text.
        If TypeOf product Is IfcElement Then
            attrefTag.TextString = CType(product, IfcElement).Tag.ToString
        End If
        attrefTag.Height = 1
        attrefTag.Justify = AttachmentPoint.MiddleCenter
        attrefTag.LayerId = attLayer
        blkRef.AttributeCollection.AppendAttribute(attrefTag)
        ta.AddNewlyCreatedDBObject(attrefTag, True)

        Return blkRef
    End Function
    ''' <summary>
    ''' For each opening, finds the element it voids and subtracts every opening solid from every
    ''' solid of that element. Only Solid3d entities take part; an opening with no voiding relation,
    ''' or whose element has no entry, is skipped. The opening's own solids stay in the drawing. A
    ''' failed subtraction places an error marker and the remaining pairs are still tried.
    ''' </summary>
    Private Shared Sub CutOpenings(ByRef torterioObjects As Dictionary(Of Integer, TorterioIfcBase), ByVal errorModsp As BlockTableRecord, ByVal ta As Transaction)
        'Openings
        If Not torterioObjects Is Nothing AndAlso torterioObjects.Count > 0 Then
            Dim allOpenings = torterioObjects.Values.Where(Function(tObject) Not tObject Is Nothing AndAlso Not tObject.IfcProduct Is Nothing AndAlso TypeOf tObject.IfcProduct Is IIfcOpeningElement)
            For Each openElem In allOpenings
                Dim ifcOpening As IfcOpeningElement = openElem.IfcProduct
                ' The null-conditional gives Nothing when the opening has no voiding relation, and
                ' such openings are skipped.
                Dim ifcVoidedElement As IfcElement = ifcOpening.VoidsElements?.RelatingBuildingElement
                If Not ifcVoidedElement Is Nothing Then
                    If torterioObjects.ContainsKey(ifcVoidedElement.EntityLabel) Then
                        Dim torterioVoidedElement As TorterioIfcBase = torterioObjects.Item(ifcVoidedElement.EntityLabel)

                        Dim voidedSolids = CadHelper.GetAllInstances(Of Solid3d)(torterioVoidedElement.AcadElements)
                        Dim voidSolids = CadHelper.GetAllInstances(Of Solid3d)(openElem.AcadElements)
                        If Not voidedSolids Is Nothing AndAlso voidedSolids.Count > 0 AndAlso
                            Not voidSolids Is Nothing AndAlso voidSolids.Count > 0 Then
                            For Each itm In voidedSolids
                                For Each v In voidSolids
                                    If Not itm Is Nothing AndAlso Not v Is Nothing Then

                                        Try

                                            ' Reopened ForWrite under the current transaction,
                                            ' since the stored instances may belong to a committed
                                            ' one; TryCast yields Nothing for anything that is no
                                            ' longer a solid.
                                            itm = TryCast(ta.GetObject(itm.ObjectId, OpenMode.ForWrite), Solid3d)
                                            v = TryCast(ta.GetObject(v.ObjectId, OpenMode.ForWrite), Solid3d)

                                            If Not itm Is Nothing AndAlso Not v Is Nothing Then
                                                ' A copy of the opening is subtracted, because the
                                                ' subtraction consumes its tool and the opening
                                                ' must still cut the element's other solids.
                                                Dim cutter As Solid3d = v.Clone()
                                                itm.BooleanOperation(BooleanOperationType.BoolSubtract, cutter)
                                                cutter.Dispose()

                                            End If
                                        Catch ex As Exception
                                            ' The marker goes at the opening solid's centroid; if
                                            ' MassProperties itself fails, at the origin.
                                            Try
                                                SetErrorBlock(ta, errorModsp, v.MassProperties.Centroid, ifcOpening, ex.ToString)
                                            Catch exc As Exception
                                                SetErrorBlock(ta, errorModsp, Nothing, ifcOpening, ex.ToString)
                                            End Try
                                        End Try
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates one layer, colour 150, per presentation layer assignment in the store, named after
    ''' the assignment. The names must differ, because Dictionary.Add throws on a repeated key.
    ''' </summary>
    Public Shared Sub IfcLayerToAcad(ByVal store As IfcStore, ByVal ta As Transaction, ByVal db As Database)
        Dim Layerlist As List(Of Xbim.Ifc2x3.PresentationOrganizationResource.IfcPresentationLayerAssignment) = IFCHelper.GetInstances(Of IfcPresentationLayerAssignment)(store)
        Dim layerDict As New Dictionary(Of String, ObjectId)
        If Not Layerlist Is Nothing AndAlso Layerlist.Count > 0 Then
            For Each layer In Layerlist
                layerDict.Add(layer.Name, TORTERIOAcTools.createLayer(ta, db, layer.Name, 150))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws a plain DBPoint for each IFC point on a layer named prefix, IFC class and suffix,
    ''' colour 7.
    ''' </summary>
    Private Shared Sub CreateTorterioIfcPointsTest(ByVal db As Database, ByVal modsp As BlockTableRecord, ByRef ta As Transaction, ByVal torterioIfcPoints As List(Of TorterioIfcPoint), Optional ByVal prefix As String = "", Optional ByVal suffix As String = "")
        If Not torterioIfcPoints Is Nothing AndAlso torterioIfcPoints.Count > 0 Then
            For Each ifcpt As TorterioIfcPoint In torterioIfcPoints
                Dim namePoint As String = prefix & ifcpt.IfcClass & suffix
                Dim lay3 As ObjectId = TORTERIOAcTools.createLayer(ta, db, namePoint, 7)
                Dim p As DBPoint = New DBPoint(New Point3d(ifcpt.x, ifcpt.y, ifcpt.z))
                p.LayerId = lay3
                modsp.AppendEntity(p)
                ta.AddNewlyCreatedDBObject(p, True)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Inserts the named point block at each IFC point on a layer per IFC class and fills its BEZ,
    ''' HOEHE, CODE and PNR attributes. Points are numbered per class from 001 in list order: three
    ''' IfcWall points and one IfcSlab point become IfcWall_001 to IfcWall_003 and IfcSlab_001.
    ''' </summary>
    Private Shared Sub CreateTorterioIfcPoints(ByVal db As Database, ByVal modsp As BlockTableRecord, ByRef ta As Transaction, ByVal torterioIfcPoints As List(Of TorterioIfcPoint), ByVal blkName As String, Optional ByVal prefix As String = "", Optional ByVal suffix As String = "")
        If Not torterioIfcPoints Is Nothing AndAlso torterioIfcPoints.Count > 0 Then
            Dim pointIncrement As New Dictionary(Of String, Integer)
            For Each ifcpt As TorterioIfcPoint In torterioIfcPoints

                Dim namePoint As String = prefix & ifcpt.IfcClass & suffix
                Dim lay3 As ObjectId = TORTERIOAcTools.createLayer(ta, db, namePoint, 7)

                If Not pointIncrement.ContainsKey(ifcpt.IfcClass) Then
                    pointIncrement.Add(ifcpt.IfcClass, 0)
                End If
                pointIncrement(ifcpt.IfcClass) += 1

                ' Format pads to three digits and grows past 999, so the thousandth point becomes
                ' "1000".
                Dim nameIfcPoint As String = ifcpt.IfcClass & "_" & Format(pointIncrement(ifcpt.IfcClass), "000")
                ' Rounded to three decimals, so 12.34567 becomes 12.346; ToString uses the current
                ' culture's decimal separator.
                Dim lvl As Double = Math.Round(ifcpt.z, 3)
                Dim code As String = ifcpt.Code

                Dim blkid = TORTERIOAcTools.BlockRefInsert(ta, modsp, blkName, New Point3d(ifcpt.x, ifcpt.y, ifcpt.z), lay3, New Scale3d(1))
                Dim blkref = CType(ta.GetObject(blkid, OpenMode.ForWrite), BlockReference)


                TORTERIOAcTools.BlockRefSetAttValue(ta, blkref.AttributeCollection, "BEZ", nameIfcPoint)
                TORTERIOAcTools.BlockRefSetAttValue(ta, blkref.AttributeCollection, "HOEHE", lvl.ToString)
                TORTERIOAcTools.BlockRefSetAttValue(ta, blkref.AttributeCollection, "CODE", code)
                ' TrimEnd strips any trailing run of the characters 0 and 8 before the counter is
                ' appended: code "AB80" with counter 1 gives "AB001", and "X100" gives "X1" plus
                ' the counter.
                TORTERIOAcTools.BlockRefSetAttValue(ta, blkref.AttributeCollection, "PNR", code.TrimEnd("08".ToCharArray) & Format(pointIncrement(ifcpt.IfcClass), "000"))


            Next
        End If
    End Sub
    ''' <summary>
    ''' Defines the marker block once per drawing: a cross of two polylines from (-1,-1) to (1,1)
    ''' and from (-1,1) to (1,-1) on TORTERIO_Error, and three attribute definitions GUID, ERROR and
    ''' IFCTYPE on TORTERIO_Error_Att, which is frozen. If the block already exists nothing is
    ''' created and the returned value is whatever m_ErrorBlockDef already held.
    ''' </summary>
    Private Shared Function CreateErrorBlock(ByVal ta As Transaction, ByVal doc As Document) As BlockTableRecord

        If Not TORTERIOAcTools.BlockExistsInDocument(ta, doc, m_ErrorBlockName) Then

            Dim blkTable As BlockTable = CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)

            Dim lay1 As ObjectId = TORTERIOAcTools.createLayer(ta, doc.Database, "TORTERIO_Error_Att", 7)
            Dim lay2 As ObjectId = TORTERIOAcTools.createLayer(ta, doc.Database, "TORTERIO_Error", 7)
            CType(ta.GetObject(lay1, OpenMode.ForWrite), LayerTableRecord).IsFrozen = True

            Dim block As BlockTableRecord = New BlockTableRecord
            block.Name = m_ErrorBlockName
            block.Origin = Point3d.Origin
            m_ErrorBlockDef = block
            blkTable.Add(m_ErrorBlockDef)
            ta.AddNewlyCreatedDBObject(m_ErrorBlockDef, True)
            'Attribute
            Dim att1 As AttributeDefinition = New AttributeDefinition()
            att1.Position = Point3d.Origin
            att1.Verifiable = True
            att1.Prompt = "GUID"
            att1.Tag = "GUID"
            att1.TextString = ""
            att1.Height = 1
            att1.Justify = AttachmentPoint.MiddleCenter
            att1.LayerId = lay1
            m_ErrorBlockDef.AppendEntity(att1)
            ta.AddNewlyCreatedDBObject(att1, True)

            Dim att2 As AttributeDefinition = New AttributeDefinition()
            att2.Position = Point3d.Origin
            att2.Verifiable = True
            att2.Prompt = "ERROR"
            att2.Tag = "ERROR"
            att2.TextString = ""
            att2.Height = 1
            att2.LayerId = lay1
            att2.Justify = AttachmentPoint.MiddleCenter
            m_ErrorBlockDef.AppendEntity(att2)
            ta.AddNewlyCreatedDBObject(att2, True)

            Dim att3 As AttributeDefinition = New AttributeDefinition()
            att3.Position = Point3d.Origin
            att3.Verifiable = True
            att3.Prompt = "IFCTYPE"
            att3.Tag = "IFCTYPE"
            att3.TextString = ""
            att3.Height = 1
            att3.LayerId = lay1
            att3.Justify = AttachmentPoint.MiddleCenter
            m_ErrorBlockDef.AppendEntity(att3)
            ta.AddNewlyCreatedDBObject(att3, True)

            Dim Poly1 As Polyline = New Polyline
            CadHelper.AddPointToPoly(New Point2d(-1, -1), Poly1)
            CadHelper.AddPointToPoly(New Point2d(1, 1), Poly1)
            Poly1.LayerId = lay2
            m_ErrorBlockDef.AppendEntity(Poly1)
            ta.AddNewlyCreatedDBObject(Poly1, True)

            Dim Poly2 As Polyline = New Polyline
            CadHelper.AddPointToPoly(New Point2d(-1, 1), Poly2)
            CadHelper.AddPointToPoly(New Point2d(1, -1), Poly2)
            Poly2.LayerId = lay2
            m_ErrorBlockDef.AppendEntity(Poly2)
            ta.AddNewlyCreatedDBObject(Poly2, True)
        End If
        Return m_ErrorBlockDef

    End Function
    ''' <summary>
    ''' Places a marker at position, which is the origin when callers pass Nothing, in the model
    ''' space of modsp's database rather than in modsp, so errors inside product blocks still show
    ''' in model space. It fills the attribute references the new reference carries, matched by tag.
    ''' Does nothing while m_DrawErrorBlock is False.
    ''' </summary>
    Public Shared Sub SetErrorBlock(ByVal ta As Transaction, ByVal modsp As BlockTableRecord, ByVal position As Point3d, ByVal product As IfcProduct, ByVal ex As String)
        If Not m_DrawErrorBlock Then
            Return
        End If
        Dim mod_sp As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, modsp.Database)

        Dim blockRef As ObjectId = TORTERIOAcTools.BlockRefInsert(ta, mod_sp, m_ErrorBlockName, Nothing, position, Nothing, New Scale3d(1, 1, 1))
        If Not blockRef.IsNull Then

            Dim blockRef2 As BlockReference = CType(TORTERIOAcTools.getObjectByObjectID(ta, blockRef, OpenMode.ForWrite), BlockReference)
            If Not blockRef2 Is Nothing Then
                For Each objid As ObjectId In blockRef2.AttributeCollection
                    Dim att As AttributeReference = ta.GetObject(objid, OpenMode.ForWrite)

                    Select Case att.Tag
                        Case "ERROR"
                            att.TextString = ex
                        Case "GUID"
                            att.TextString = product.GlobalId.ToString
                        Case "IFCTYPE"
                            ' Unlike the IFCType attribute of element blocks, this holds the
                            ' namespace-qualified type name.
                            att.TextString = product.GetType.ToString
                    End Select



                Next
            End If
        End If
    End Sub
End Class

' Shared helpers that move geometry between a Teigha drawing database and an Xbim IFC 2x3 model.
' For IFC to CAD, profile curves are transformed and extruded into solids (PrepareExtrudeCurve,
' then ExtrudeCurve), or turned into surfaces (PolyToSurface) that are cut by pink cutter surfaces
' and joined into one solid (SurfacesToSolids). For CAD to IFC, a solid is meshed into an
' IfcFacetedBrep, and a block reference becomes an IFC product whose attributes and entity
' settings are written as property sets. Every database change goes through the caller's
' Transaction. Entities that are no longer needed are queued in the shared EraseElements list by
' DisposeElement and stay in the drawing until DisposeElements(ta) flushes that list, so the queue
' persists across calls.
Imports TORTERIO
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOAcadConn
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports TORTERIO.IFCHelper
Imports TORTERIO.IFCHelper.Create
Imports Xbim
Imports Xbim.Common.Geometry
Imports Xbim.Ifc4.Interfaces
Imports Xbim.Ifc2x3.Extensions
Imports TORTERIO.GeomKernel.TORTERIOPoint

''' <summary>
''' Every member is Shared, so the properties below act as process-wide settings and state that all
''' callers see.
''' </summary>
Public Class CadHelper
    ''' <summary>
    ''' Layer for the debug line that ExtrudeCurve draws from the origin to the extrusion vector's
    ''' tip; that layer is frozen as soon as it is created.
    ''' </summary>
    Public Const ExtrusionLineLayerName As String = "TORTERIO_IFC_Line_EXV"

    ''' <summary>
    ''' Surfaces in this colour are cutters. PolyToSurface subtracts them from the other surfaces,
    ''' and SurfacesToSolids leaves them out of the solid it builds.
    ''' </summary>
    Public Shared ReadOnly Property SubtractColor As Color
        Get
            Return Color.FromColor(System.Drawing.Color.LightPink)
        End Get
    End Property

    ''' <summary>
    ''' Queue of ObjectIds filled by DisposeElement and emptied by DisposeElements(ta). It starts as
    ''' Nothing and is created on the first DisposeElement call.
    ''' </summary>
    Public Shared Property EraseElements As List(Of ObjectId)
    ''' <summary>
    ''' When False, both AddIfcPoints overloads return at once and TORTERIO_IFC.IFC_Points is left
    ''' unchanged.
    ''' </summary>
    Public Shared Property CreateIfcPoints As Boolean = False
    ''' <summary>
    ''' When True, every DisposeElement call flushes the whole EraseElements queue, not only the
    ''' element it was passed.
    ''' </summary>
    Public Shared Property EraseElementsImmediately As Boolean = False
    ''' <summary>
    ''' When True, ExtrudeCurve also adds a black copy of the profile and a line along the extrusion
    ''' vector to the drawing and to its result.
    ''' </summary>
    Public Shared Property AddDebugElements As Boolean = False

#Region "Helper"
    ''' <summary>
    ''' Returns a new list in every case. For Nothing or an empty input the list is empty; otherwise
    ''' it holds the items that are of type T or derived from it, in their original order.
    ''' </summary>
    Public Shared Function GetAllInstances(Of T As DBObject)(objects As List(Of DBObject)) As List(Of T)
        Dim instances As New List(Of T)

        If (Not objects Is Nothing) Then
            If objects.Count > 0 Then
                instances = objects.OfType(Of T).ToList
            End If
        End If

        Return instances
    End Function

    ''' <summary>
    ''' Turns each vertex of a 2D polyline into an IFC point for product and adds it to the shared
    ''' TORTERIO_IFC.IFC_Points list.
    ''' </summary>
    Public Shared Sub AddIfcPoints(ByVal poly As Polyline, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct)
        If Not CreateIfcPoints Then Exit Sub

        If Not poly Is Nothing Then
            If poly.NumberOfVertices > 0 Then
                ' The flag passed for the last vertex makes GetIfcPoint append "08" to that
                ' point's code only. Example: with 4 vertices, only p = 3 gets it.
                For p As Integer = 0 To poly.NumberOfVertices - 1
                    Dim pt As TorterioIfcPoint = GetIfcPoint(poly.GetPoint3dAt(p), product, p = poly.NumberOfVertices - 1)
                    If Not pt Is Nothing Then
                        ' When filtering is off, every point is added. When it is on, a point is
                        ' added only if the list's Contains does not already find it, so repeated
                        ' vertices are dropped.
                        If (Not TORTERIO_IFC.FilterIFC_Points) OrElse (TORTERIO_IFC.FilterIFC_Points And (Not TORTERIO_IFC.IFC_Points.Contains(pt))) Then
                            TORTERIO_IFC.IFC_Points.Add(pt)
                        End If
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same as the 2D polyline overload, but reads the vertices through the transaction with
    ''' GetPoly3dPoints and uses the Point3d overload of GetIfcPoint, which also fills z and Height.
    ''' </summary>
    Public Shared Sub AddIfcPoints(ByVal poly As Polyline3d, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, ByVal ta As Transaction)
        If Not CreateIfcPoints Then Exit Sub

        Dim pts As List(Of Point3d) = GetPoly3dPoints(poly, ta)
        Dim i As Integer = 0
        If (Not pts Is Nothing) AndAlso (pts.Count > 0) Then
            For Each pt As Point3d In pts
                ' i counts the points visited so far, so the "last point" flag is set only when i
                ' equals pts.Count - 1.
                Dim ifcpoint = GetIfcPoint(pt, product, i = pts.Count - 1)
                If Not ifcpoint Is Nothing Then
                    If (Not TORTERIO_IFC.FilterIFC_Points) OrElse (TORTERIO_IFC.FilterIFC_Points And (Not TORTERIO_IFC.IFC_Points.Contains(ifcpoint))) Then
                        TORTERIO_IFC.IFC_Points.Add(ifcpoint)
                    End If
                End If
                i += 1
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds one IFC point record. IfcClass is the runtime type name of product, for example
    ''' "IfcDoor". Doors, windows and spaces also get a type code. The height argument is not read.
    ''' </summary>
    Public Shared Function GetIfcPoint(ByVal point As Point3d, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional ByVal isLastPoint As Boolean = False, Optional height As Double = 0.0) As TorterioIfcPoint

        Dim ifcpt As New TorterioIfcPoint

        If Not product Is Nothing Then
            ifcpt.IfcClass = product.GetType().Name

            If TypeOf product Is Xbim.Ifc2x3.SharedBldgElements.IfcDoor Then ifcpt.Code = "OT"
            If TypeOf product Is Xbim.Ifc2x3.SharedBldgElements.IfcWindow Then ifcpt.Code = "OF"
            If TypeOf product Is Xbim.Ifc2x3.ProductExtension.IfcSpace Then ifcpt.Code = "RG"

        End If

        ' A Point3d of (0,0,0) equals the default value that Nothing stands for, so for the origin
        ' none of the coordinates are copied.
        If point <> Nothing Then
            ifcpt.x = point.X
            ifcpt.y = point.Y
            ifcpt.z = point.Z
            ' Height keeps the point's real elevation. With LevelIFC_Points set, z is then
            ' overwritten with the shared level TORTERIO_IFC.IfcPoint_Z, so all points share one z
            ' but keep their own Height.
            ifcpt.Height = ifcpt.z

            If TORTERIO_IFC.LevelIFC_Points Then ifcpt.z = TORTERIO_IFC.IfcPoint_Z
        End If

        ' The suffix is appended to whatever code the product type set. Example: the last point of
        ' a window becomes "OF08".
        If isLastPoint Then ifcpt.Code &= "08"

        Return ifcpt

    End Function
    ''' <summary>
    ''' 2D overload. Only x and y are filled, and z and Height are left untouched. Unlike the
    ''' Point3d overload, walls get the code "RG" and spaces get none.
    ''' </summary>
    Public Shared Function GetIfcPoint(ByVal point As Point2d, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional ByVal isLastPoint As Boolean = False) As TorterioIfcPoint

        Dim ifcpt As New TorterioIfcPoint

        If Not product Is Nothing Then
            ifcpt.IfcClass = product.GetType().Name

            If TypeOf product Is Xbim.Ifc2x3.SharedBldgElements.IfcDoor Then ifcpt.Code = "OT"
            If TypeOf product Is Xbim.Ifc2x3.SharedBldgElements.IfcWindow Then ifcpt.Code = "OF"
            If TypeOf product Is Xbim.Ifc2x3.SharedBldgElements.IfcWall OrElse TypeOf product Is Xbim.Ifc2x3.SharedBldgElements.IfcWallStandardCase Then ifcpt.Code = "RG"

        End If

        ' As in the 3D overload, a point of (0,0) equals Nothing, so its coordinates are not
        ' copied.
        If point <> Nothing Then
            ifcpt.x = point.X
            ifcpt.y = point.Y
        End If

        If isLastPoint Then ifcpt.Code &= "08"

        Return ifcpt

    End Function

    ''' <summary>
    ''' Rebuilds an IFC placement matrix as a Teigha Matrix3d. The matrix is applied to the three
    ''' unit axes and to the origin, and those four results define the target coordinate system.
    ''' </summary>
    Public Shared Function GetCadMatrix(ByVal matrix As Common.Geometry.XbimMatrix3D) As Matrix3d

        Dim x As New XbimVector3D(1, 0, 0)
        Dim y As New XbimVector3D(0, 1, 0)
        Dim z As New XbimVector3D(0, 0, 1)

        Dim r As XbimVector3D = matrix.Transform(x)
        Dim s As XbimVector3D = matrix.Transform(y)
        Dim t As XbimVector3D = matrix.Transform(z)

        Dim p As New XbimPoint3D(0, 0, 0)
        Dim tempPoint As XbimPoint3D = matrix.Transform(p)
        Dim o As Point3d = IFCPointToAcadPoint3d(tempPoint)

        Dim RAcad As Vector3d = IFCVectorToAcadVector3d(r)
        Dim SAcad As Vector3d = IFCVectorToAcadVector3d(s)
        Dim TAcad As Vector3d = IFCVectorToAcadVector3d(t)

        ' AlignCoordinateSystem maps the world system (origin plus X, Y and Z) onto the
        ' transformed origin o and axes R, S and T. An identity IFC matrix therefore yields the
        ' identity Matrix3d.
        Dim mtx3d As Matrix3d = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, o, RAcad, SAcad, TAcad)

        Return mtx3d
    End Function
    Public Shared Function IFCCartPointToAcadPoint3d(ByVal point As Xbim.Ifc2x3.GeometryResource.IfcCartesianPoint) As Point3d
        ' Goes through an XbimPoint3D first, so the NaN-to-zero rule of IFCPointToAcadPoint3d also
        ' applies to IFC cartesian points.
        Return IFCPointToAcadPoint3d(TORTERIO.IFCHelper.Convert.IFCCartPointToIfcPoint3d(point))
    End Function
    ''' <summary>
    ''' Each NaN coordinate becomes 0. Example: (NaN, 5, 2) gives (0, 5, 2). The other conversion
    ''' helpers below apply the same rule.
    ''' </summary>
    Public Shared Function IFCPointToAcadPoint3d(ByVal point As XbimPoint3D) As Point3d

        Dim x As Double = If(Double.IsNaN(point.X), 0, point.X)
        Dim y As Double = If(Double.IsNaN(point.Y), 0, point.Y)
        Dim z As Double = If(Double.IsNaN(point.Z), 0, point.Z)
        Dim newPoint As New Point3d(x, y, z)

        Return newPoint

    End Function
    ''' <summary>
    ''' Creates a new IfcCartesianPoint entity in ifcStore from all three coordinates. Each call
    ''' adds one more point to the model, even when the coordinates are the same.
    ''' </summary>
    Public Shared Function CadPoint3dToIfcCartesianPoint(ByVal ifcStore As Xbim.Ifc.IfcStore, ByVal point As Point3d) As Xbim.Ifc2x3.GeometryResource.IfcCartesianPoint
        Return TORTERIO.IFCHelper.Create.IfcCartesianPoint(ifcStore, point.X, point.Y, point.Z)
    End Function
    Public Shared Function IFCVectorToAcadVector3d(ByVal vector As XbimVector3D) As Vector3d

        Dim x As Double = If(Double.IsNaN(vector.X), 0, vector.X)
        Dim y As Double = If(Double.IsNaN(vector.Y), 0, vector.Y)
        Dim z As Double = If(Double.IsNaN(vector.Z), 0, vector.Z)
        Dim newVector As New Vector3d(x, y, z)

        Return newVector

    End Function
    ''' <summary>
    ''' Drops Z. Only X and Y are checked for NaN.
    ''' </summary>
    Public Shared Function IFCPointToAcadPoint2d(ByVal point As XbimPoint3D) As Point2d

        Dim x As Double = If(Double.IsNaN(point.X), 0, point.X)
        Dim y As Double = If(Double.IsNaN(point.Y), 0, point.Y)
        Dim newPoint As New Point2d(x, y)

        Return newPoint

    End Function
    Public Shared Function IFCVectorToAcadVector2d(ByVal vector As XbimVector3D) As Vector2d

        Dim x As Double = If(Double.IsNaN(vector.X), 0, vector.X)
        Dim y As Double = If(Double.IsNaN(vector.Y), 0, vector.Y)
        Dim newVector As New Vector2d(x, y)

        Return newVector

    End Function
    ''' <summary>
    ''' Prefixes "_", trims spaces at both ends, and turns line breaks into "_". CRLF is replaced
    ''' before the lone CR, so each CRLF becomes one underscore. Example: " Wall A " gives "_Wall
    ''' A".
    ''' </summary>
    Public Shared Function CleanLayerName(ByVal name As String) As String
        Return "_" & name.Trim(" "c).Replace(vbCrLf, "_").Replace(vbCr, "_")
    End Function
    ''' <summary>
    ''' The bulge is tan(sweep/4). With senseAgreement a negative sweep is wrapped by adding 2π;
    ''' without it a positive sweep is replaced by its complement 2π − sweep. Example: start 0, end
    ''' π/2 gives bulge tan(π/8) ≈ 0.414 when True, and tan(3π/8) ≈ 2.414 when False.
    ''' </summary>
    Public Shared Function GetArcBulge(ByVal arc As Arc, ByVal senseAgreement As Boolean) As Double

        Dim angle As Double = arc.EndAngle - arc.StartAngle

        If senseAgreement = True Then
            If angle < 0 Then angle = 2 * Math.PI + angle
        Else
            If angle > 0 Then angle = 2 * Math.PI - angle
        End If

        Dim bulge As Double = Math.Tan(angle / 4)

        Return bulge
    End Function

    ''' <summary>
    ''' Converts Region entities into polylines by exploding them and chaining the resulting curves.
    ''' </summary>
    Public Class RegionHelper

        ''' <summary>
        ''' Returns closed curves from the explode as they are, plus one new Polyline for each chain
        ''' of open curves that meet end to end, plus the polylines of any nested regions. A Nothing
        ''' region gives an empty collection.
        ''' </summary>
        Public Shared Function PolylineFromRegion(ByVal reg As Region) As DBObjectCollection
            Dim plyc As New DBObjectCollection

            If reg Is Nothing Then Return plyc

            Dim exdobjs As New DBObjectCollection

            reg.Explode(exdobjs)
            ' The plane is anchored at the first curve's start point and uses the region's normal,
            ' or the world origin when the first piece is not a curve. All chaining happens in 2D
            ' coordinates of this plane.
            Dim pt0 As New Point3d
            If (Not exdobjs Is Nothing) AndAlso (exdobjs.Count > 0) AndAlso (TypeOf (exdobjs(0)) Is Curve) Then
                pt0 = (TryCast(exdobjs(0), Curve)).StartPoint
            Else
                pt0 = Point3d.Origin
            End If
            Using pl As Plane = New Plane(pt0, reg.Normal)

                Dim done As Boolean = False
                ' Each pass of this loop collects closed curves, builds one chain from the open
                ' curves, and converts nested regions. Passes repeat while pieces remain and no
                ' exit condition has been met.
                While Not done And (exdobjs.Count > 0)
                    Dim numopen As Integer = 0
                    Dim numregions As Integer = 0
                    Dim k As Integer = -1

                    For i As Integer = 0 To exdobjs.Count - 1
                        ' The For bound is evaluated only once, but closed curves are removed
                        ' inside the loop, so i can run past the shrunken collection. This check
                        ' stops the loop there.
                        If i >= exdobjs.Count Then Exit For

                        Dim segment As Curve = TryCast(exdobjs(i), Curve)
                        ' Pieces that are not curves are counted as regions. The chaining loop
                        ' below stops once only that many pieces remain.
                        If segment Is Nothing Then
                            numregions += 1
                        Else
                            If segment.Closed Then
                                plyc.Add(segment)
                                exdobjs.Remove(segment)
                                ' Stepping back makes the next iteration look at the piece that
                                ' moved into slot i after the removal.
                                i -= 1
                            Else
                                numopen += 1
                                ' k records the first open curve, which seeds this pass's chain.
                                If k = -1 Then
                                    k = i
                                End If
                            End If
                        End If
                    Next
                    If k >= 0 Then
                        Dim firstcurve As Curve = TryCast(exdobjs(k), Curve)
                        Dim firstarm As Polyline = New Polyline
                        firstarm.SetPropertiesFrom(reg)
                        ' The first curve is taken in its own direction, so its bulge is not
                        ' negated. Its end point becomes the second vertex.
                        firstarm.AddVertexAt(firstarm.NumberOfVertices, firstcurve.StartPoint.Convert2d(pl), BulgeFromCurve(firstcurve, False), 0, 0)
                        firstarm.AddVertexAt(firstarm.NumberOfVertices, firstcurve.EndPoint.Convert2d(pl), 0, 0, 0)
                        exdobjs.Remove(firstcurve)
                        ' The end point is read before Dispose, because later segments are matched
                        ' against it.
                        Dim lastpt As Point3d = firstcurve.EndPoint
                        firstcurve.Dispose()
                        ' prevremain starts one above the count so the first pass runs. A pass
                        ' that removes nothing ends the loop, which stops endless passes when no
                        ' segment touches lastpt.
                        Dim prevremain As Integer = exdobjs.Count + 1
                        While exdobjs.Count > numregions AndAlso exdobjs.Count < prevremain
                            prevremain = exdobjs.Count
                            For Each dbobj As DBObject In exdobjs
                                Dim segment As Curve = TryCast(dbobj, Curve)
                                If Not segment Is Nothing Then
                                    ' A segment matches when either end equals lastpt. When its
                                    ' end point matches, it is walked backwards, so BulgeFromCurve
                                    ' is told to negate the arc's bulge.
                                    If segment.StartPoint = lastpt OrElse segment.EndPoint = lastpt Then
                                        Dim bulge As Double = BulgeFromCurve(segment, segment.EndPoint = lastpt)
                                        If bulge <> 0 Then
                                            ' The bulge belongs to the vertex where the segment
                                            ' starts, which is the current last vertex, so it is
                                            ' set before the segment's far point is appended.
                                            firstarm.SetBulgeAt(firstarm.NumberOfVertices - 1, bulge)
                                        End If
                                        If segment.StartPoint = lastpt Then
                                            lastpt = segment.EndPoint
                                        Else
                                            lastpt = segment.StartPoint
                                        End If
                                        ' Only the first matching segment is used per pass (Exit
                                        ' For), because removing it changes the collection being
                                        ' enumerated.
                                        firstarm.AddVertexAt(firstarm.NumberOfVertices, lastpt.Convert2d(pl), 0, 0, 0)
                                        exdobjs.Remove(segment)
                                        segment.Dispose()
                                        Exit For
                                    End If
                                End If
                            Next
                        End While
                        ' The chain was built in plane coordinates, so it is mapped back to world
                        ' space with the same plane.
                        firstarm.TransformBy(Matrix3d.PlaneToWorld(pl))
                        plyc.Add(firstarm)
                        ' When only region pieces are left, no open curves remain to chain, so no
                        ' further pass is needed.
                        If exdobjs.Count = numregions Then
                            done = True
                        End If
                    End If
                    ' Region pieces from the explode are converted recursively, and their
                    ' polylines are added to the same flat result. A copy is walked, because
                    ' each converted piece is removed from the collection.
                    If numregions > 0 AndAlso exdobjs.Count > 0 Then

                        For Each dbobj As DBObject In exdobjs.Cast(Of DBObject).ToList()

                            Dim inreg As Region = TryCast(dbobj, Region)
                            If Not inreg Is Nothing Then
                                Dim subdbobjs As DBObjectCollection = PolylineFromRegion(inreg)
                                For Each subdbobj As DBObject In subdbobjs
                                    plyc.Add(subdbobj)
                                Next
                                exdobjs.Remove(inreg)
                                inreg.Dispose()
                            End If
                        Next

                    End If

                    ' The loop also ends once every piece has been consumed, including when the
                    ' region branch took the last ones.
                    If exdobjs.Count = 0 Then
                        done = True
                    End If

                End While
            End Using
            Return plyc
        End Function

        ''' <summary>
        ''' Non-arc curves return 0, meaning a straight segment. When the start angle exceeds the
        ''' end angle, 2π is subtracted from the start. Example: start 3π/2, end π/2
        ''' gives a start of −π/2, a sweep of π and a bulge of tan(π/4) = 1.
        ''' </summary>
        Public Shared Function BulgeFromCurve(ByVal cv As Curve, ByVal clockwise As Boolean) As Double
            Dim bulge As Double = 0
            Dim arcCurve As Arc = TryCast(cv, Arc)
            If Not arcCurve Is Nothing Then
                Dim saarc As Double
                If arcCurve.StartAngle > arcCurve.EndAngle Then
                    saarc = arcCurve.StartAngle - 2 * Math.PI
                Else
                    saarc = arcCurve.StartAngle
                End If
                bulge = Math.Tan((arcCurve.EndAngle - saarc) / 4)
                ' PolylineFromRegion passes True when a segment is walked from its end point. That
                ' reverses the arc's direction, so the sign of the bulge flips.
                If clockwise Then
                    bulge = -bulge
                End If
            End If
            Return bulge
        End Function

    End Class


#End Region

#Region "Solid, Surface, Face"

    ''' <summary>
    ''' Splits a 3D polyline with exactly four vertices into two three-vertex polylines. Example:
    ''' vertices A, B, C and D give A, B, C and A, C, D. Any other vertex count returns the polyline
    ''' itself, and Nothing returns an empty list.
    ''' </summary>
    Public Shared Function TriangulatePoly3d(ByVal poly As Polyline3d, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, Optional eraseHelpObjects As Boolean = True) As List(Of Polyline3d)
        Dim surfaces As New List(Of Polyline3d)


        If Not poly Is Nothing Then
            ' Enumerating a Polyline3d yields its vertex ObjectIds, so this counts vertices.
            If poly.Cast(Of ObjectId)().Count = 4 Then
                'wenn es 4 punkten hat dann ist das definitiv eine Triangulation und kann sie aufgeteilt werden
                Dim poly1 As Polyline3d = poly.Clone
                Dim poly2 As Polyline3d = poly.Clone
                ' The clones are appended and registered first, so that their vertex ids can be
                ' opened through the transaction in the next steps.
                modsp.AppendEntity(poly1)
                ta.AddNewlyCreatedDBObject(poly1, True)

                modsp.AppendEntity(poly2)
                ta.AddNewlyCreatedDBObject(poly2, True)

                ' Erasing index 3 leaves A, B and C in poly1. Erasing index 1 leaves A, C and D in
                ' poly2. Together they cover the quad along its diagonal from A to C.
                ta.GetObject(poly1.Cast(Of ObjectId)().ToArray()(3), OpenMode.ForWrite).Erase()
                ta.GetObject(poly2.Cast(Of ObjectId)().ToArray()(1), OpenMode.ForWrite).Erase()

                surfaces.Add(poly1)
                surfaces.Add(poly2)

                If eraseHelpObjects Then
                    ' The original is only queued in EraseElements here; it stays in the drawing
                    ' until the queue is flushed.
                    DisposeElement(poly, ta)
                End If
            Else
                surfaces.Add(poly)
            End If


        End If

        Return surfaces
    End Function

    ''' <summary>
    ''' Converts every live curve in objects into surfaces, then applies the cutter surfaces. The
    ''' returned list holds the new or cut surfaces, and the cutters are kept in it only when
    ''' eraseHelpObjects is False.
    ''' </summary>
    Public Shared Function PolyToSurface(ByVal objects As List(Of DBObject), ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerid As ObjectId, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional eraseHelpObjects As Boolean = True) As List(Of Surface)
        Dim surfaces As New List(Of Surface)


        If Not objects Is Nothing Then

            Dim curves As List(Of Curve) = GetAllInstances(Of Curve)(objects)
            ' Curves that an earlier step has already disposed or erased are skipped, so the same
            ' list can be passed again after partial processing.
            Dim validCurves As List(Of Curve) = curves?.Where(Function(tObject) Not tObject.IsDisposed AndAlso Not tObject.IsErased).ToList

            If validCurves?.Count > 0 Then
                For Each curveItem As Curve In validCurves

                    If Not curveItem Is Nothing AndAlso Not curveItem.IsDisposed Then


                        Dim curvesList As New List(Of Curve)

                        ' Lines and black curves produce no surface. Black is also the colour
                        ' ExtrudeCurve gives its debug copies, so those copies are skipped here.
                        If TypeOf curveItem Is Line OrElse (curveItem.Color = Color.FromRgb(0, 0, 0)) Then
                            'do nothing
                        Else
                            If TypeOf curveItem Is Polyline3d Then
                                ' A four-vertex 3D polyline is split into two triangles first, and
                                ' each triangle then becomes its own surface.
                                Dim helpObjects As List(Of Polyline3d) = TriangulatePoly3d(curveItem, modsp, ta, eraseHelpObjects)
                                If helpObjects IsNot Nothing AndAlso helpObjects.Count > 0 Then
                                    curvesList.AddRange(helpObjects)
                                End If
                            Else
                                curvesList.Add(curveItem)

                            End If
                        End If

                        For Each crv As Curve In curvesList
                            ' Each curve goes through the single-curve overload, which returns an
                            ' empty list on failure, so one bad curve does not stop the others.
                            Dim sfcs As List(Of Surface) = PolyToSurface(crv, modsp, ta, layerid, product, eraseHelpObjects)
                            If sfcs?.Count > 0 Then
                                surfaces.AddRange(sfcs)
                            End If
                        Next

                    End If
                Next
            End If

            'If there are Surfaces who should be substracted from other surfaces
            If surfaces?.Count > 0 Then

                ' Surfaces in SubtractColor act as cutters and are subtracted from every other
                ' surface. They get that colour because PolyToSurface copies it from the source
                ' curve.
                Dim subtractSurfaces As List(Of Surface) = surfaces.Where(Function(x) x.Color = SubtractColor).ToList
                Dim eraseIds As New List(Of ObjectId)

                If subtractSurfaces?.Count > 0 Then

                    For Each subsfc As Surface In subtractSurfaces

                        'It can be that the new created Surface after completion will be in front of the other ones
                        For i = surfaces.Count - 1 To 0 Step -1
                            ' Walking from the end means the replacement appended at the back is
                            ' not visited again by the same cutter, and removing index i only
                            ' shifts items that have already been handled.
                            Dim mainSurface As Surface = surfaces(i)

                            If (Not mainSurface Is Nothing) AndAlso (Not mainSurface.Color = SubtractColor) Then
                                ' A cutter is never subtracted from itself or from another cutter,
                                ' because SubtractColor surfaces are excluded above.
                                Dim newobj As Surface = mainSurface.BooleanSubtract(subsfc)

                                If Not newobj Is Nothing Then
                                    surfaces.Remove(mainSurface)
                                    surfaces.Add(newobj)

                                    ' The uncut original is queued for erasing, since its cut
                                    ' version replaces it in the list.
                                    eraseIds.Add(mainSurface.ObjectId)
                                End If
                            End If
                        Next

                        ' Each cutter's id is queued once after it has been applied to all the
                        ' other surfaces. These ids are erased only when eraseHelpObjects is True.
                        eraseIds.Add(subsfc.ObjectId)
                    Next

                    If eraseHelpObjects Then
                        'erase all Surfaces
                        DisposeElements(ta, eraseIds)
                        ' The erased cutters are no longer handed back.
                        surfaces.RemoveAll(Function(x) subtractSurfaces.Contains(x))
                    End If

                End If

            End If

        End If

        Return surfaces
    End Function
    ''' <summary>
    ''' Makes one surface from a clone of curve, adds it to modsp, and returns it in a one-item
    ''' list. On any failure it sets an error block and returns an empty list.
    ''' </summary>
    Public Shared Function PolyToSurface(ByVal curve As Curve, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal layerid As ObjectId, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional eraseHelpObjects As Boolean = True) As List(Of Surface)
        Dim surfaces As New List(Of Surface)

        Dim newSurface As Surface = Nothing
        Dim crv As Curve = Nothing
        Try
            ' The surface is built from a clone so that curve keeps its state. The clone never
            ' enters the database, so the DisposeElement call in Finally disposes it at once.
            crv = curve.Clone
            newSurface = Surface.CreateFrom(crv)

            newSurface.LayerId = layerid
            newSurface.UIsoLineDensity = 0
            newSurface.VIsoLineDensity = 0
            newSurface.Visible = curve.Visible
            ' The colour is copied so that a curve in SubtractColor yields a cutter surface that
            ' the list overload recognises.
            newSurface.Color = curve.Color

            modsp.AppendEntity(newSurface)
            ta.AddNewlyCreatedDBObject(newSurface, True)
            surfaces.Add(newSurface)

            If eraseHelpObjects Then
                ' The source curve is queued only after the surface has been appended, so a failed
                ' conversion leaves the curve in the drawing.
                DisposeElement(curve, ta)
            End If
        Catch ex As Exception
            Try
                ' The error block is placed at the curve's start point when that can be read,
                ' otherwise with no position.
                TORTERIO_IFC.SetErrorBlock(ta, modsp, curve.StartPoint, product, ex.ToString)
            Catch
                TORTERIO_IFC.SetErrorBlock(ta, modsp, Nothing, product, ex.ToString)
            End Try
            ' If the surface had already been appended it is only queued; if it was never appended
            ' it is disposed immediately.
            DisposeElement(newSurface, ta)

        Finally
            DisposeElement(crv, ta)
        End Try
        Return surfaces
    End Function

    ''' <summary>
    ''' Joins the product's surfaces in objects (cutters in SubtractColor left out) into one solid in
    ''' block, which takes their place in objects. Without surfaces nothing happens; when no solid
    ''' can be made, an error block is set and the surfaces stay.
    ''' </summary>
    Public Shared Sub SurfacesToSolids(ByRef objects As List(Of DBObject), ByVal block As BlockTableRecord, ByVal errorModsp As BlockTableRecord, ByVal ta As Transaction, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional eraseHelpObjects As Boolean = True)
        ' Only live, non-cutter surfaces take part. Disposed or erased ones from earlier steps are
        ' ignored.
        Dim surfaces As List(Of Surface) = GetAllInstances(Of Surface)(objects).Where(Function(s) Not s.IsDisposed AndAlso Not s.IsErased AndAlso s.Color <> SubtractColor).ToList
        If surfaces.Count = 0 Then Exit Sub

        Dim solid As New Solid3d
        Try
            Dim limits As New DBObjectCollection
            For Each sfc As Surface In surfaces
                limits.Add(sfc)
            Next
            ' CreateSculptedSolid builds the solid enclosed by all the surfaces together, so if
            ' they do not close a volume the call throws and the catch branch runs.
            solid.CreateSculptedSolid(limits)
            ' The solid takes the layer of the first surface.
            solid.LayerId = surfaces(0).LayerId
            block.AppendEntity(solid)
            ta.AddNewlyCreatedDBObject(solid, True)

            ' objects is ByRef, so the caller receives a new list where the used surfaces are
            ' replaced by the solid and every other item keeps its place.
            objects = objects.Where(Function(o) Not surfaces.Contains(TryCast(o, Surface))).ToList
            objects.Add(solid)
            If eraseHelpObjects Then
                For Each sfc As Surface In surfaces
                    Dim ent As Entity = sfc
                    DisposeElement(ent, ta)
                Next
            End If
        Catch ex As Exception
            TORTERIO_IFC.SetErrorBlock(ta, errorModsp, Nothing, product, ex.ToString)
            ' The solid may never have been appended, and in that case DisposeElement disposes it
            ' at once instead of queueing it.
            DisposeElement(solid, ta, True)
        End Try
    End Sub

    ''' <summary>
    ''' Extrudes a clone of curve along extrusionVector into a Solid3d on the curve's layer and
    ''' appends it to modsp. The returned collection holds any debug entities first and the solid
    ''' last; it is empty when the extrusion fails.
    ''' </summary>
    Public Shared Function ExtrudeCurve(ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal curve As Curve, ByVal extrusionVector As Vector3d, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional eraseHelpObjects As Boolean = True) As DBObjectCollection
        Dim objects As New DBObjectCollection
        Dim solid As New Solid3d


        Dim curveHelp As Curve = Nothing
        Try
            curveHelp = curve.Clone
            ' Default SweepOptions are used. The clone keeps the source curve unchanged if the
            ' extrusion throws.
            solid.CreateExtrudedSolid(curveHelp, extrusionVector, New SweepOptions)
            solid.LayerId = curve.LayerId

            If AddDebugElements Then
                Dim curveHelp2 As Curve = curve.Clone
                ' The black colour makes PolyToSurface skip this copy if it is ever passed there.
                curveHelp2.Color = Color.FromRgb(0, 0, 0)
                modsp.AppendEntity(curveHelp2)
                ta.AddNewlyCreatedDBObject(curveHelp2, True)

                Dim debugLine As New Line(Point3d.Origin, New Point3d(extrusionVector.X, extrusionVector.Y, extrusionVector.Z))
                ' The layer is then frozen, so the debug lines are stored in the drawing but not
                ' displayed.
                Dim lineLayerId As ObjectId = TORTERIOAcTools.createLayer(ta, modsp.Database, ExtrusionLineLayerName, 10, -1, 0, "", True, True, 0)
                CType(ta.GetObject(lineLayerId, OpenMode.ForWrite), LayerTableRecord).IsFrozen = True
                debugLine.LayerId = lineLayerId

                modsp.AppendEntity(debugLine)
                ta.AddNewlyCreatedDBObject(debugLine, True)

                objects.Add(curveHelp2)
                objects.Add(debugLine)
            End If

            ' The solid is appended only after a successful extrusion, so a caller can treat a
            ' non-empty result as success.
            modsp.AppendEntity(solid)
            ta.AddNewlyCreatedDBObject(solid, True)
            objects.Add(solid)

            If eraseHelpObjects Then
                DisposeElement(curve, ta)
            End If
        Catch ex As Exception
            Try
                TORTERIO_IFC.SetErrorBlock(ta, modsp, curve.StartPoint, product, ex.ToString)
            Catch
                TORTERIO_IFC.SetErrorBlock(ta, modsp, Nothing, product, ex.ToString)
            End Try
            ' The solid is either unappended and disposed at once, or queued for erasing when the
            ' failure came after appending it.
            DisposeElement(solid, ta, True)


        Finally
            ' The clone was never appended, so it is disposed here immediately on both the success
            ' path and the failure path.
            DisposeElement(curveHelp, ta)
        End Try

        Return objects
    End Function

#End Region

#Region "Poly"

    ''' <summary>
    ''' Adds each polyline through the single overload. A Nothing list is ignored.
    ''' </summary>
    Public Shared Sub AddPolyToCad(ByVal polys As List(Of Polyline), ByVal modsp As BlockTableRecord, ByVal ta As Transaction, Optional ByVal layerId As ObjectId = Nothing)
        If Not polys Is Nothing Then
            For Each poly As Polyline In polys
                AddPolyToCad(poly, modsp, ta, layerId)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when modsp, ta or poly is Nothing. The layer is changed only when a non-null
    ''' layerId is given; otherwise the polyline keeps the layer it already has.
    ''' </summary>
    Public Shared Sub AddPolyToCad(ByVal poly As Polyline, ByVal modsp As BlockTableRecord, ByVal ta As Transaction, Optional ByVal layerId As ObjectId = Nothing)

        If (Not modsp Is Nothing) AndAlso (Not ta Is Nothing) AndAlso (Not poly Is Nothing) Then

            If layerId <> Nothing Then
                poly.LayerId = layerId
            End If
            modsp.AppendEntity(poly)
            ta.AddNewlyCreatedDBObject(poly, True)

        End If
    End Sub

    Public Shared Sub AddPointTo3dPoly(ByVal points As List(Of Point3d), ByVal poly As Polyline3d, ByVal ta As Transaction)
        If Not points Is Nothing Then
            For Each pt As Point3d In points
                AddPointTo3dPoly(pt, poly, ta)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The vertex is appended first and then registered with the transaction, so the transaction
    ''' commits or aborts it together with the polyline.
    ''' </summary>
    Public Shared Sub AddPointTo3dPoly(ByVal point As Point3d, ByVal poly As Polyline3d, ByVal ta As Transaction)


        Dim vert As New PolylineVertex3d(point)
        poly.AppendVertex(vert)

        ta.AddNewlyCreatedDBObject(vert, True)
    End Sub
    Public Shared Sub AddPointTo3dPoly(ByVal point As Point3d, ByVal poly As Polyline3d, ByVal ta As Transaction, ByVal matrix As Matrix3d)

        ' The Matrix3d is applied in CAD space before the vertex is appended.
        Dim newPoint As Point3d = point.TransformBy(matrix)
        AddPointTo3dPoly(newPoint, poly, ta)

    End Sub
    ''' <summary>
    ''' Here the Xbim matrix is applied in IFC space first, and the NaN-to-zero conversion happens
    ''' afterwards. The Matrix3d overload below does the reverse.
    ''' </summary>
    Public Shared Sub AddPointTo3dPoly(ByVal point As Common.Geometry.XbimPoint3D, ByVal poly As Polyline3d, ByVal ta As Transaction, ByVal matrix As Common.Geometry.XbimMatrix3D)


        Dim newPoint As XbimPoint3D = matrix.Transform(point)
        AddPointTo3dPoly(IFCPointToAcadPoint3d(newPoint), poly, ta)
    End Sub
    Public Shared Sub AddPointTo3dPoly(ByVal point As Common.Geometry.XbimPoint3D, ByVal poly As Polyline3d, ByVal ta As Transaction, ByVal matrix As Matrix3d)

        Dim newPoint As Point3d = IFCPointToAcadPoint3d(point).TransformBy(matrix)

        AddPointTo3dPoly(newPoint, poly, ta)

    End Sub
    Public Shared Sub AddPointTo3dPoly(ByVal point As Common.Geometry.XbimPoint3D, ByVal poly As Polyline3d, ByVal ta As Transaction)


        AddPointTo3dPoly(IFCPointToAcadPoint3d(point), poly, ta)
    End Sub
    ''' <summary>
    ''' Appends each point at the end of poly, in order. A Nothing list is ignored.
    ''' </summary>
    Public Shared Sub AddPointToPoly(ByVal points As List(Of Point2d), ByVal poly As Polyline)
        If Not points Is Nothing Then
            For Each pt As Point2d In points
                AddPointToPoly(pt, poly)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Every vertex is appended at the end with bulge 0 and width 0, so the polyline's segments are
    ''' straight.
    ''' </summary>
    Public Shared Sub AddPointToPoly(ByVal point As Point2d, ByVal poly As Polyline)

        poly.AddVertexAt(poly.NumberOfVertices, point, 0, 0, 0)

    End Sub
    Public Shared Sub AddPointToPoly(ByVal point As Common.Geometry.XbimPoint3D, ByVal poly As Polyline, ByVal matrix As Common.Geometry.XbimMatrix3D)


        Dim newPoint As XbimPoint3D = matrix.Transform(point)
        AddPointToPoly(IFCPointToAcadPoint2d(newPoint), poly)
    End Sub
    Public Shared Sub AddPointToPoly(ByVal point As Common.Geometry.XbimPoint3D, ByVal poly As Polyline, ByVal matrix As Matrix3d)

        Dim newPoint As Point3d = IFCPointToAcadPoint3d(point).TransformBy(matrix)
        ' After the transform, Z is dropped and only X and Y become the vertex. The overload below
        ' does the same.
        AddPointToPoly(New Point2d(newPoint.X, newPoint.Y), poly)

    End Sub
    Public Shared Sub AddPointToPoly(ByVal point As Point3d, ByVal poly As Polyline, ByVal matrix As Matrix3d)

        Dim newPoint As Point3d = point.TransformBy(matrix)
        AddPointToPoly(New Point2d(newPoint.X, newPoint.Y), poly)

    End Sub

    ''' <summary>
    ''' Reads the positions of all vertices through the transaction. A vertex that cannot be opened
    ''' is skipped, and any other failure returns the points gathered so far. Nothing gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetPoly3dPoints(ByVal poly As Polyline3d, ByVal ta As Transaction) As List(Of Point3d)
        Dim points As New List(Of Point3d)

        Try
            If Not poly Is Nothing Then
                For Each id As ObjectId In poly
                    Try
                        ' The vertex is opened ForWrite even though it is only read.
                        Dim vert As PolylineVertex3d = ta.GetObject(id, OpenMode.ForWrite)
                        points.Add(New Point3d(vert.Position.X, vert.Position.Y, vert.Position.Z))
                    Catch ex As Exception

                    End Try

                Next
            End If
        Catch ex As Exception

        End Try


        Return points
    End Function
    ''' <summary>
    ''' Stops at the first vertex id it finds. Returns False for Nothing, for a polyline without
    ''' vertices, or when enumerating throws.
    ''' </summary>
    Public Shared Function HasPoly3dPoints(ByVal poly As Polyline3d) As Boolean
        Dim hasPoints As Boolean = False
        Try
            If Not poly Is Nothing Then
                For Each id As ObjectId In poly
                    hasPoints = True
                    Exit For
                Next
            End If
        Catch ex As Exception
            hasPoints = False

        End Try

        Return hasPoints

    End Function

#End Region

#Region "Prepare Extrusion"

    ''' <summary>
    ''' Prepare the extrusion of a Curve by doing some checks and adding IfcPointsto the list if they are needed
    ''' </summary>
    ''' <param name="modsp"></param>
    ''' <param name="ta"></param>
    ''' <param name="curve">The Curve which should be extruded</param>
    ''' <param name="product">The represented IfcProduct</param>
    ''' <param name="eraseHelpObjects">True if all used objects in this method should be deleted from the cad modell</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PrepareExtrudeCurve(ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByRef curve As Curve, ByVal extrusionVector As Vector3d, ByVal matrix As Matrix3d, ByVal product As Xbim.Ifc2x3.Kernel.IfcProduct, Optional ByVal eraseHelpObjects As Boolean = True, Optional create3D As Boolean = True) As DBObjectCollection
        Dim objects As New DBObjectCollection
        Dim addCurveToObjects As Boolean = True

        Try
            ' If the transform fails, an error block is set and the method goes on with the
            ' untransformed curve.
            curve.TransformBy(matrix)
        Catch ex As Exception
            TORTERIO_IFC.SetErrorBlock(ta, modsp, Nothing, product, ex.ToString)
        End Try

        ' IFC points are taken from the transformed curve, so they are in the same coordinates as
        ' the extruded result.
        If TypeOf (curve) Is Polyline Then
            AddIfcPoints(curve, product)
        ElseIf TypeOf (curve) Is Polyline3d Then
            AddIfcPoints(curve, product, ta)
        End If

        ' Spaces, and calls with create3D False, are never extruded and get the curve back. A
        ' product of Nothing is not a space here, so it is extruded.
        If TypeOf (product) IsNot Xbim.Ifc2x3.Interfaces.IIfcSpace AndAlso (create3D) Then
            Dim objs As DBObjectCollection = ExtrudeCurve(modsp, ta, curve, extrusionVector, product, eraseHelpObjects)
            ' ExtrudeCurve returns an empty collection on failure, so in that case the curve
            ' itself is handed back instead.
            If objs IsNot Nothing AndAlso objs.Count > 0 Then
                addCurveToObjects = False
                objects = objs

                If eraseHelpObjects AndAlso Not curve.IsDisposed Then
                    DisposeElement(curve, ta)
                End If
            End If
        End If

        ' curve is ByRef, and this is the transformed instance, which is still in the drawing.
        If addCurveToObjects Then objects.Add(curve)

        Return objects
    End Function

#End Region

#Region "Dispose Elements"


    ''' <summary>
    ''' Database-resident entities are only queued; entities outside a database are disposed at
    ''' once. A global EraseElementsImmediately flush takes precedence over the per-call
    ''' eraseImmediately flag.
    ''' </summary>
    Public Shared Sub DisposeElement(ByRef element As Entity, ta As Transaction, Optional setNothing As Boolean = False, Optional eraseImmediately As Boolean = False)


        ' The queue is created lazily, so the first disposal also initialises EraseElements.
        If EraseElements Is Nothing Then EraseElements = New List(Of ObjectId)
        If Not element Is Nothing Then
            ' A database-resident entity is only queued and stays in the drawing until a flush. An
            ' entity that was never added has no ObjectId and is disposed at once.
            If Not element.ObjectId.IsNull Then
                EraseElements.Add(element.ObjectId)
            Else
                If Not element.IsDisposed Then element.Dispose()
            End If
        End If

        ' A global flush handles the whole queue, including the element just added, so the
        ' eraseImmediately branch is not needed in that case.
        If EraseElementsImmediately Then
            DisposeElements(ta)
        ElseIf eraseImmediately Then
            If Not element Is Nothing Then

                ' Erases only this element, then takes its id out of the queue so a later flush
                ' does not open it again. List.Remove takes out one occurrence.
                DisposeElements(ta, {element.ObjectId}.ToList)
                If EraseElements.Contains(element.ObjectId) Then EraseElements.Remove(element.ObjectId)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Erases everything queued and then empties the queue. The list object itself is kept, so
    ''' later DisposeElement calls add to it.
    ''' </summary>
    Public Shared Sub DisposeElements(ta As Transaction)


        DisposeElements(ta, EraseElements)
        EraseElements?.Clear()

    End Sub
    ''' <summary>
    ''' Does nothing for a Nothing transaction or an empty list. Each id is handled on its own, so
    ''' one failure does not stop the rest.
    ''' </summary>
    Public Shared Sub DisposeElements(ta As Transaction, elements As List(Of ObjectId))


        If ta IsNot Nothing Then
            If elements?.Count > 0 Then
                For Each id As ObjectId In elements
                    Try
                        ' Null or invalid ids, such as the id of an element that was disposed
                        ' outside a database, are skipped.
                        If Not id.IsNull AndAlso id.IsValid Then
                            Dim element As DBObject = ta.GetObject(id, OpenMode.ForWrite)
                            If Not element Is Nothing AndAlso Not element.IsDisposed Then
                                Try
                                    ' Only resident, not-yet-erased objects are erased, and a
                                    ' failed erase still lets the Dispose below run.
                                    If element.Database IsNot Nothing AndAlso element.IsErased = False Then element.Erase(True)
                                Catch
                                End Try
                                element.Dispose()
                            End If
                        End If
                    Catch

                    End Try
                Next

            End If
        End If
    End Sub

#End Region

#Region "To IFC"

    ''' <summary>
    ''' Writes the block reference's general entity settings (colour, layer, linetype, position,
    ''' scale, rotation, units and similar) as string properties into a property set on the product.
    ''' Returns True when both blk and ifcProduct are set.
    ''' </summary>
    Public Shared Function DefaultBlkPropertiesToIfc(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As Teigha.DatabaseServices.BlockReference, ByVal ifcProduct As Xbim.Ifc2x3.Kernel.IfcProduct, ByVal ifcStore As Xbim.Ifc.IfcStore, Optional propertySetName As String = "TORTERIO") As Boolean
        Dim ok As Boolean = False

        If Not blk Is Nothing AndAlso Not ifcProduct Is Nothing Then

            Dim propertyDict As New Dictionary(Of String, String)


            'Create a Property Set for attributs
            Dim pSet As Xbim.Ifc2x3.Interfaces.IIfcPropertySet = TORTERIO.IFCHelper.Create.CreateAndAddPropertySet(ifcStore, ifcProduct, propertySetName)

            propertyDict.Add("Farbe", blk.Color.ToString)
            propertyDict.Add("Layer", blk.Layer)
            propertyDict.Add("Linientyp", blk.Linetype)
            propertyDict.Add("Linientypfaktor", blk.LinetypeScale.ToString)
            propertyDict.Add("Plotstil", blk.PlotStyleName)
            propertyDict.Add("Linienstärke", blk.LineWeight.ToString)
            propertyDict.Add("Transparenz", blk.Transparency.ToString)
            If blk.Hyperlinks?.Count > 0 Then
                For j As Integer = 0 To blk.Hyperlinks.Count - 1
                    ' Hyperlinks are numbered from 0, for example Hyperlink_0 and Hyperlink_1, so
                    ' every key stays distinct for Dictionary.Add.
                    propertyDict.Add("Hyperlink_" & j, blk.Hyperlinks(j).DisplayString)
                Next
            End If
            propertyDict.Add("Material", blk.Material)


            propertyDict.Add("Position X", blk.Position.X.ToString)
            propertyDict.Add("Position Y", blk.Position.Y.ToString)
            propertyDict.Add("Position Z", blk.Position.Z.ToString)
            propertyDict.Add("Faktor X", blk.ScaleFactors.X.ToString)
            propertyDict.Add("Faktor Y", blk.ScaleFactors.Y.ToString)
            propertyDict.Add("Faktor Z", blk.ScaleFactors.Z.ToString)
            propertyDict.Add("Name", blk.Name)
            propertyDict.Add("Drehung", blk.Rotation.ToString)
            propertyDict.Add("Beschriftung", blk.Annotative.ToString)
            propertyDict.Add("Blockeinheit", blk.BlockUnit.ToString)
            propertyDict.Add("Einheitenfaktor", blk.UnitFactor.ToString)


            'add the propertySet with the propertyDict to the IfcProduct
            TORTERIO.IFCHelper.Create.AddProductProperties(ifcStore, ifcProduct, pSet, propertyDict)

            ok = True
        End If

        Return ok
    End Function
    ''' <summary>
    ''' Writes the block's attributes as tag/value properties. It returns False and creates no
    ''' property set when the block has no attributes.
    ''' </summary>
    Public Shared Function BlockPropertiesToIfc(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As Teigha.DatabaseServices.BlockReference, ByVal ifcProduct As Xbim.Ifc2x3.Kernel.IfcProduct, ByVal ifcStore As Xbim.Ifc.IfcStore, Optional propertySetName As String = "TORTERIO") As Boolean
        Dim ok As Boolean = False

        If Not blk Is Nothing AndAlso Not ifcProduct Is Nothing Then
            If Not blk.AttributeCollection Is Nothing AndAlso blk.AttributeCollection.Count > 0 Then
                Dim pSet As Xbim.Ifc2x3.Interfaces.IIfcPropertySet = TORTERIO.IFCHelper.Create.CreateAndAddPropertySet(ifcStore, ifcProduct, propertySetName)
                Dim propertyDict As New Dictionary(Of String, String)

                If Not blk.AttributeCollection Is Nothing AndAlso blk.AttributeCollection.Count > 0 Then
                    For Each id As ObjectId In blk.AttributeCollection

                        Dim attref As AttributeReference = ta.GetObject(id, OpenMode.ForRead)
                        ' When two attributes share a tag, the first one wins and later ones are
                        ' skipped instead of throwing.
                        If Not propertyDict.ContainsKey(attref.Tag) Then
                            propertyDict.Add(attref.Tag, attref.TextString)
                        End If
                    Next
                End If
                'add the propertySet with the propertyDict to the IfcProduct
                TORTERIO.IFCHelper.Create.AddProductProperties(ifcStore, ifcProduct, pSet, propertyDict)

                ok = True
            End If
        End If

        Return ok
    End Function

    ''' <summary>
    ''' Creates an IFC product at the origin from a block reference, chooses its IFC class from the
    ''' block's IFCType attribute, attaches both property sets, and adds the product to building,
    ''' which must not be Nothing. Returns Nothing when blk is Nothing.
    ''' </summary>
    Public Shared Function BlkToIFC(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal blk As Teigha.DatabaseServices.BlockReference, ByVal ifcStore As Xbim.Ifc.IfcStore,
                               ByVal building As Xbim.Ifc2x3.ProductExtension.IfcSpatialStructureElement, ByVal representation As Xbim.Ifc2x3.RepresentationResource.IfcProductRepresentation,
                               Optional ByVal name As String = "IFC-Element", Optional ByVal elementType As TORTERIO.IFCHelper.ElementType = TORTERIO.IFCHelper.ElementType.IfcBuildingElementProxy) As Xbim.Ifc2x3.Kernel.IfcProduct
        Dim ifcproduct As Xbim.Ifc2x3.Kernel.IfcProduct = Nothing

        If Not blk Is Nothing Then


            Dim startLocation As Xbim.Ifc2x3.GeometryResource.IfcCartesianPoint = TORTERIO.IFCHelper.Create.IfcCartesianPoint(ifcStore, 0, 0, 0)

            ' A missing or empty IFCType attribute falls back to the IfcBuildingElementProxy class
            ' name.
            Dim stringIfcElementType As String = TORTERIOAcTools.BlockRefGetAttValue(ta, blk.AttributeCollection, "IFCType")
            If stringIfcElementType = String.Empty Then
                stringIfcElementType = GetType(Xbim.Ifc2x3.ProductExtension.IfcBuildingElementProxy).Name
            End If
            ' Matching ignores case, so an attribute value of "IFCDOOR" or "ifcdoor" both select
            ' IfcDoor.
            Select Case stringIfcElementType.ToLower
                Case GetType(Xbim.Ifc2x3.SharedBldgElements.IfcDoor).Name.ToLower
                    ifcproduct = TORTERIO.IFCHelper.Create.Door(ifcStore, representation, startLocation, name)
                Case GetType(Xbim.Ifc2x3.ProductExtension.IfcBuildingElementProxy).Name.ToLower
                    ifcproduct = TORTERIO.IFCHelper.Create.ElementProxy(ifcStore, representation, startLocation, name, 0)
                ' Both wall class names produce the same Wall product.
                Case GetType(Xbim.Ifc2x3.SharedBldgElements.IfcWall).Name.ToLower, GetType(Xbim.Ifc2x3.SharedBldgElements.IfcWallStandardCase).Name.ToLower
                    ifcproduct = TORTERIO.IFCHelper.Create.Wall(ifcStore, representation, startLocation, name)
                Case GetType(Xbim.Ifc2x3.SharedBldgElements.IfcWindow).Name.ToLower
                    ifcproduct = TORTERIO.IFCHelper.Create.Window(ifcStore, representation, startLocation, name)
                Case GetType(Xbim.Ifc2x3.ProductExtension.IfcSpace).Name.ToLower
                    ifcproduct = TORTERIO.IFCHelper.Create.Space(ifcStore, representation, startLocation, name, "")
                ' An unknown class name also becomes a proxy element, so every non-Nothing block
                ' yields a product.
                Case Else
                    ifcproduct = TORTERIO.IFCHelper.Create.ElementProxy(ifcStore, representation, startLocation, name, 0)
            End Select

            'Properties to Ifc
            BlockPropertiesToIfc(ta, blk, ifcproduct, ifcStore, "TORTERIO")
            ' Runs after the attribute properties, with the same property set name "TORTERIO".
            DefaultBlkPropertiesToIfc(ta, blk, ifcproduct, ifcStore, "TORTERIO")

            'add The IfcProdukt to the IfcSpatialStructureElement
            building.AddElement(ifcproduct)
        End If

        Return ifcproduct
    End Function

    ''' <summary>
    ''' Meshes the solid into faces, optionally transforms them, and builds a faceted BRep from
    ''' them. Returns Nothing when solid is Nothing or the mesh has no faces.
    ''' </summary>
    Public Shared Function CadSolid3DToIfcFacetedBrep(ByVal ta As Transaction, ByVal modsp As BlockTableRecord, ByVal solid As Solid3d, ByVal ifcStore As Xbim.Ifc.IfcStore,
                                                      Optional ByVal maxSubdivisions As Integer = 1000, Optional matrix3D As Matrix3d = Nothing) As Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep
        Dim ifcBrep As Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep = Nothing

        If Not solid Is Nothing Then
            ' MeshFromSolid receives maxSubdivisions, 1000 by default.
            Dim meshFaces As List(Of Face) = MeshCreator.MeshFromSolid(solid, maxSubdivisions, Nothing)

            If meshFaces?.Count > 0 Then

                Dim deleteMeshFaces As Boolean = True

                ' The matrix is applied only when it differs from the default value.
                If matrix3D <> Nothing Then
                    For Each meshFace As Face In meshFaces
                        meshFace.TransformBy(matrix3D)
                    Next
                End If

                'Add Vertexes in a IfcPolyLoop
                ifcBrep = CadFacesToIfcBrep(meshFaces, ifcStore)

                If deleteMeshFaces Then

                    For Each meshFace As Face In meshFaces
                        ' The temporary mesh faces are erased or disposed right away through
                        ' eraseImmediately, so they are not left waiting in the EraseElements
                        ' queue.
                        DisposeElement(meshFace, ta, False, True)
                    Next

                End If

            Else
                Return ifcBrep
            End If


        End If

        Return ifcBrep
    End Function

    ''' <summary>
    ''' Builds one IfcFace per CAD face, each with an outer bound over a single poly loop, and
    ''' collects them in the BRep's outer shell. Returns Nothing for a Nothing or empty list.
    ''' </summary>
    Public Shared Function CadFacesToIfcBrep(cadFaces As List(Of Face), ByVal ifcStore As Xbim.Ifc.IfcStore) As Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep
        Dim ifcBrep As Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep = Nothing

        If cadFaces?.Count > 0 Then

            ifcBrep = TORTERIO.IFCHelper.Create.IfcFacetedBrep(ifcStore, Nothing)
            For Each cadFace As Face In cadFaces
                Dim ifcPolyLoop As Xbim.Ifc2x3.TopologyResource.IfcPolyLoop = TORTERIO.IFCHelper.Create.IfcPolyLoop(ifcStore, Nothing)
                Dim ifcBound As Xbim.Ifc2x3.TopologyResource.IfcFaceBound = TORTERIO.IFCHelper.Create.IfcFaceOuterBound(ifcStore, ifcPolyLoop)
                Dim ifcFace As Xbim.Ifc2x3.TopologyResource.IfcFace = TORTERIO.IFCHelper.Create.IfcFace(ifcStore, ifcBound)
                Dim helpPoints As New List(Of Point3d)
                ' A CAD Face always has four vertex slots, so indices 0 to 3 are read for every
                ' face.
                For i As Int16 = 0 To 3
                    'Add Vertexes in a IfcPolyLoop
                    Dim cadPoint As Teigha.Geometry.Point3d = cadFace.GetVertexAt(i)
                    ' Repeated vertices are skipped, so a triangle stored as A, B, C, C gives a
                    ' loop of three points, A, B and C.
                    If Not helpPoints.Contains(cadPoint) Then
                        ifcPolyLoop.Polygon.Add(CadPoint3dToIfcCartesianPoint(ifcStore, cadPoint))
                        helpPoints.Add(cadPoint)
                    End If
                Next

                'Add the Face to the Brep
                ifcBrep.Outer.CfsFaces.Add(ifcFace)

            Next
        Else
            Return ifcBrep
        End If

        Return ifcBrep
    End Function

#End Region


End Class

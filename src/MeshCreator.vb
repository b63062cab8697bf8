Option Strict On

Imports Bricscad.ApplicationServices

Imports Bricscad.EditorInput

Imports Teigha.Geometry

Imports Teigha.DatabaseServices

Imports Teigha.BoundaryRepresentation

Imports System


Imports System.Collections.Generic


''' <summary>
''' Turns 3D solids into Face entities with three or four corners, one per mesh element.
''' </summary>
Public Class MeshCreator

    ''' <summary>
    ''' Interactive command version: asks for one solid, meshes it finely and appends yellow faces
    ''' to model space.
    ''' </summary>
    Public Shared Sub MeshFromSolid_OriginalCode()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        ' Prompt the user for a solid to mesh
        ' We'll accept only Solid3d entities
        Dim peo As New PromptEntityOptions("Select a 3D solid")
        peo.SetRejectMessage(vbLf + "A 3D solid must be selected.")
        ' True asks for an exact type match, so only Solid3d entities can be picked, not derived
        ' types.
        peo.AddAllowedClass(GetType(Solid3d), True)

        Dim per As PromptEntityResult = ed.GetEntity(peo)

        If per.Status <> PromptStatus.OK Then
            Return
        End If

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' Get our block table and model space
            ' We'll use these to open the solid for read and
            ' for the source material our mesh, respectively
            Dim bt As BlockTable
            bt = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim btr As BlockTableRecord
            ' Opened for write because the generated faces are appended to model space.
            btr = DirectCast(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)

            ' Get the solid entity and try to create a Brep from it
            Dim solid As Solid3d = TryCast(tr.GetObject(per.ObjectId, OpenMode.ForRead), Solid3d)

            Dim ext As Extents3d = solid.GeometricExtents
            ' The bounding-box diagonal sets the mesh scale, e.g. a 1000 x 2000 x 2000 box gives a
            ' diagonal of 3000.
            Dim v As Vector3d = ext.MinPoint.GetVectorTo(solid.GeometricExtents.MaxPoint)
            Dim maxWidth As Double = v.Length

            Try
                Using brep As New Brep(solid)

                    ' Create our meshing control object
                    Using msos As New Mesh2dControl()

                        ' Let's set the max node spacing
                        ' We'll use a couple hardcoded variables
                        ' for holding the calculated bounds and chord
                        ' values to help explain the code
                        ' Use solid bounds to calculate
                        ' max node spacing
                        msos.MaxNodeSpacing = (maxWidth / 10000)

                        ' Set the max-sub-divisions
                        msos.MaxSubdivisions = 100000000

                        ' Create the filter object, we'll need this
                        ' to create our Mesh2d object from
                        Using mf As New Mesh2dFilter()

                            ' Set the solid we're looking to create
                            ' a mesh from
                            mf.Insert(brep, msos)

                            ' Create our source mesh object, 
                            ' initialized from the filter
                            Using mesh As New Mesh2d(mf)
                                ' Loop through our elements 
                                ' (faces, basically) of our newly
                                ' created mesh
                                For Each e As Element2d In mesh.Element2ds
                                    ' This collection will hold
                                    ' the points on a face
                                    Dim pts As New Point3dCollection()

                                    ' Loop through it's nodes
                                    ' (points, basically), adding to
                                    ' our point collection
                                    For Each n As Node In e.Nodes
                                        pts.Add(n.Point)
                                        ' Each node is disposed right after its point is read, so
                                        ' native mesh objects are released while looping.
                                        n.Dispose()
                                    Next

                                    e.Dispose()
                                    Dim newFace As Teigha.DatabaseServices.Face = Nothing

                                    ' We'll need to create triangular
                                    ' faces from the first three points
                                    ' or from all four points if we
                                    ' have a rectilinear 3d face
                                    If pts.Count = 3 Then
                                        ' All four edge-visibility flags are True, so every edge
                                        ' of the face is drawn.
                                        newFace = New Teigha.DatabaseServices.Face(pts(0), pts(1), pts(2), _
                                            True, True, True, True)
                                    ElseIf pts.Count = 4 Then
                                        newFace = New Teigha.DatabaseServices.Face(pts(0), pts(1), pts(2), _
                                            pts(3), True, True, True, True)
                                    End If

                                    ' We should have a face if we made
                                    ' it this far, so let's set the color
                                    ' and append it to our model-space
                                    If newFace IsNot Nothing Then
                                        newFace.ColorIndex = 2
                                        btr.AppendEntity(newFace)
                                        ' The new face must be registered with the transaction
                                        ' after appending so the transaction owns it and commits
                                        ' it.
                                        tr.AddNewlyCreatedDBObject(newFace, True)
                                    End If
                                Next

                            End Using
                        End Using
                    End Using
                End Using

                ' Commit the transaction
                ' We should have a mesh in our model-space
                tr.Commit()

            Catch ex As System.Exception
                ' On failure the commit is skipped, so the Using disposes the transaction
                ' uncommitted and no faces are kept.
                ed.WriteMessage("Exception: {0}", ex.Message)
            End Try

        End Using
    End Sub



    ''' <summary>
    ''' Returns faces that are not in any database; the caller owns them and must append or dispose
    ''' them.
    ''' </summary>
    Public Shared Function MeshFromSolid(solid As Solid3d, Optional ByVal maxSubdivisions As Integer = 1000, Optional ByVal matrix3D As Matrix3d = Nothing) As List(Of Teigha.DatabaseServices.Face)
        Dim flist As New List(Of Teigha.DatabaseServices.Face)
        Try
            Dim ext As Extents3d = solid.GeometricExtents
            Dim v As Vector3d = ext.MinPoint.GetVectorTo(solid.GeometricExtents.MaxPoint)
            Dim maxWidth As Double = v.Length
            Using brep As New Brep(solid)

                ' Create our meshing control object
                Using msos As New Mesh2dControl()

                    ' Let's set the max node spacing
                    ' from the solid bounds
                    msos.MaxNodeSpacing = (maxWidth)
                    ' Set the max-sub-divisions
                    ' from the given parameter
                    msos.MaxSubdivisions = CUInt(maxSubdivisions)


                    ' Create the filter object, we'll need this
                    ' to create our Mesh2d object from
                    Using mf As New Mesh2dFilter()

                        ' Set the solid we're looking to create
                        ' a mesh from
                        mf.Insert(brep, msos)

                        ' Create our source mesh object, 
                        ' initialized from the filter
                        Using mesh As New Mesh2d(mf)
                            ' Loop through our elements 
                            ' (faces, basically) of our newly
                            ' created mesh
                            For Each e As Element2d In mesh.Element2ds
                                ' This collection will hold
                                ' the points on a face
                                Dim pts As New Point3dCollection()

                                ' Loop through it's nodes
                                ' (points, basically), adding to
                                ' our point collection
                                For Each n As Node In e.Nodes
                                    pts.Add(n.Point)
                                    n.Dispose()
                                Next

                                e.Dispose()
                                Dim newFace As Teigha.DatabaseServices.Face = Nothing

                                ' We'll need to create triangular
                                ' faces from the first three points
                                ' or from all four points if we
                                ' have a rectilinear 3d face
                                If pts.Count = 3 Then
                                    newFace = New Teigha.DatabaseServices.Face(pts(0), pts(1), pts(2),
                                        True, True, True, True)
                                ElseIf pts.Count = 4 Then
                                    newFace = New Teigha.DatabaseServices.Face(pts(0), pts(1), pts(2),
                                        pts(3), True, True, True, True)
                                End If

                                ' We should have a face if we made
                                ' it this far, transform it and add it to the List
                                If newFace IsNot Nothing Then
                                    ' Nothing for this structure parameter is its default value,
                                    ' so the transform is applied only when the caller passes a
                                    ' different matrix.
                                    If matrix3D <> Nothing Then newFace.TransformBy(matrix3D)
                                    flist.Add(newFace)
                                End If
                            Next

                        End Using
                    End Using
                End Using
            End Using
        Catch ex As System.Exception
            MsgBox(ex.ToString)
            ' The faces built before the failure are dropped, so the result is empty and never
            ' partial.
            flist.ForEach(Sub(f) f.Dispose())
            flist.Clear()
        End Try
        Return flist
    End Function

End Class

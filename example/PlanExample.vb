Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports CYSALIN

''' <summary>
''' The example of the public calls for other programs: draws a small plan on the ÖNORM layers, asks
''' for the target file and writes it as IFC through exportGeomToIFC.
''' </summary>
Public Module PlanExample
    ''' <summary>
    ''' Opens a new drawing, draws the plan into it and passes that same document to
    ''' exportGeomToIFC. The target path comes from getSaveFileName with "DE". The Boolean result is
    ''' only printed, so a failed export still ends Run normally.
    ''' </summary>
    Public Sub Run()
        Dim doc As Document = Application.DocumentManager.Add("Plan")
        DrawPlan(doc)
        Dim file As String = TORTERIO_IFCFuncDefsForExternCalls.getSaveFileName("DE")
        Dim ok As Boolean = TORTERIO_IFCFuncDefsForExternCalls.createIFC_from2DOENorm.exportGeomToIFC(file, doc)
        Console.WriteLine("exportGeomToIFC('" & file & "'): " & ok)
    End Sub

    ''' <summary>
    ''' A room of 5 x 4 with its label (RAUM_HOEHE 250), its floor, the wall along its lower side with
    ''' a door and a window in it.
    ''' </summary>
    Public Sub DrawPlan(doc As Document)
        ' Every object below is added inside this one transaction. Leaving the Using block without
        ' the Commit at the end would abort it and drop the whole plan.
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim db As Database = doc.Database
            Dim bt As BlockTable = CType(ta.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            Dim ms As BlockTableRecord = CType(ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            ' Room and floor outlines share the 5 x 4 rectangle from 0,0 to 5,4. The wall is a
            ' 0.25 deep strip from y -0.25 to 0 along the room's lower side. The door takes x 1 to
            ' 2 of that strip and the window x 3 to 4, so both lie inside the wall's outline.
            Outline(ta, ms, Layer(ta, db, "ARRARAID-G"), 0, 0, 5, 4)
            Outline(ta, ms, Layer(ta, db, "ARFMGEID-G"), 0, 0, 5, 4)
            Outline(ta, ms, Layer(ta, db, "ARWA----G"), 0, -0.25, 5, 0)
            Outline(ta, ms, Layer(ta, db, "AROTOEFF-G"), 1, -0.25, 2, 0)
            Outline(ta, ms, Layer(ta, db, "AROFOEFF-G"), 3, -0.25, 4, 0)

            ' The label block is defined with no entities and no attribute definitions, so the
            ' height exists only as the attribute appended to the reference below. The block table
            ' rejects a duplicate name, so DrawPlan expects a drawing that does not yet have this
            ' block.
            Dim label As New BlockTableRecord With {.Name = "AR_RA_RAUMBLOCK"}
            bt.Add(label)
            ta.AddNewlyCreatedDBObject(label, True)
            ' Inserted at 2.5,2, the centre of the 5 x 4 room, on a layer created if it is
            ' missing.
            Dim labelRef As New BlockReference(New Point3d(2.5, 2, 0), label.ObjectId) With {.LayerId = Layer(ta, db, "ARRAEINF-B")}
            ms.AppendEntity(labelRef)
            ta.AddNewlyCreatedDBObject(labelRef, True)
            ' The room height is stored as the text "250" under the tag RAUM_HOEHE and placed at
            ' the label's insertion point.
            Dim height As New AttributeReference With {.Tag = "RAUM_HOEHE", .TextString = "250", .Position = labelRef.Position}
            labelRef.AttributeCollection.AppendAttribute(height)
            ta.AddNewlyCreatedDBObject(height, True)
            ta.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the id of the named layer, creating it only when the table lacks that name. Each
    ''' call in DrawPlan can therefore name a layer without checking first, and a repeated name
    ''' reuses one record. The table is opened for write because Add may be needed.
    ''' </summary>
    Private Function Layer(ta As Transaction, db As Database, name As String) As ObjectId
        Dim lt As LayerTable = CType(ta.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
        If lt.Has(name) Then Return lt(name)
        Dim ltr As New LayerTableRecord With {.Name = name}
        Dim id As ObjectId = lt.Add(ltr)
        ta.AddNewlyCreatedDBObject(ltr, True)
        Return id
    End Function

    ''' <summary>
    ''' Draws an axis-aligned rectangle with corners (x1,y1) and (x2,y2), visiting (x1,y1), (x2,y1),
    ''' (x2,y2) and (x1,y2). With x1 &lt; x2 and y1 &lt; y2 this runs counter-clockwise. Bulge 0
    ''' gives straight edges, and Closed supplies the last edge instead of a repeated first vertex.
    ''' </summary>
    Private Sub Outline(ta As Transaction, ms As BlockTableRecord, layerId As ObjectId, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Dim pl As New Polyline With {.LayerId = layerId}
        pl.AddVertexAt(0, New Point2d(x1, y1), 0, 0, 0)
        pl.AddVertexAt(1, New Point2d(x2, y1), 0, 0, 0)
        pl.AddVertexAt(2, New Point2d(x2, y2), 0, 0, 0)
        pl.AddVertexAt(3, New Point2d(x1, y2), 0, 0, 0)
        pl.Closed = True
        ms.AppendEntity(pl)
        ta.AddNewlyCreatedDBObject(pl, True)
    End Sub
End Module

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' Drawing helpers: model space, layers, block references and their attributes, selections.
    ''' Name and layer lists are comma-separated VB Like patterns, compared without case.
    ''' </summary>
    Public Class TORTERIOAcTools

        Public Shared Function getModelSpace(ByVal ta As Transaction, ByVal db As Database, Optional ByVal mode As OpenMode = OpenMode.ForWrite) As BlockTableRecord
            Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
            Return ta.GetObject(bt(BlockTableRecord.ModelSpace), mode)
        End Function

        ''' <summary>
        ''' Returns the layer's id, making the layer when it is missing. The other settings apply to
        ''' a new layer only: weight in 1/100 mm (negative gives the default weight), transparency in
        ''' percent, lockState other than 0 locks it.
        ''' </summary>
        Public Shared Function createLayer(ByVal ta As Transaction, ByVal db As Database, ByVal layerName As String, ByVal colorIndex As Short,
                                           Optional ByVal weight As Integer = -3, Optional ByVal transparencyPercent As Integer = 0, Optional ByVal description As String = "",
                                           Optional ByVal isPlottable As Boolean = True, Optional ByVal isOn As Boolean = True, Optional ByVal lockState As Integer = 0) As ObjectId
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForRead)
            If lt.Has(layerName) Then Return lt(layerName)

            Dim ltr As New LayerTableRecord With {.Name = layerName, .Color = Color.FromColorIndex(ColorMethod.ByAci, colorIndex), .Description = description,
                                                  .IsPlottable = isPlottable, .IsOff = Not isOn, .IsLocked = lockState <> 0}
            ltr.LineWeight = If(weight < 0, LineWeight.ByLineWeightDefault, CType(weight, LineWeight))
            If transparencyPercent > 0 Then ltr.Transparency = New Transparency(CByte(Math.Round(255 * (100 - Math.Min(transparencyPercent, 100)) / 100)))

            lt = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
            Dim id As ObjectId = lt.Add(ltr)
            ta.AddNewlyCreatedDBObject(ltr, True)
            Return id
        End Function

        ''' <summary>
        ''' Text of the first attribute with that tag (case ignored); Nothing when there is none.
        ''' </summary>
        Public Shared Function BlockRefGetAttValue(ByVal ta As Transaction, ByVal attributes As AttributeCollection, ByVal tag As String) As String
            For Each id As ObjectId In attributes
                Dim att As AttributeReference = TryCast(ta.GetObject(id, OpenMode.ForRead), AttributeReference)
                If att IsNot Nothing AndAlso String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return att.TextString
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets the text of every attribute with that tag (case ignored).
        ''' </summary>
        Public Shared Sub BlockRefSetAttValue(ByVal ta As Transaction, ByVal attributes As AttributeCollection, ByVal tag As String, ByVal value As String)
            For Each id As ObjectId In attributes
                Dim att As AttributeReference = TryCast(ta.GetObject(id, OpenMode.ForWrite), AttributeReference)
                If att IsNot Nothing AndAlso String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then att.TextString = value
            Next
        End Sub

        Public Shared Function BlockRefInsert(ByVal ta As Transaction, ByVal btr As BlockTableRecord, ByVal blockName As String, ByVal position As Point3d, ByVal layerId As ObjectId, ByVal scale As Scale3d) As ObjectId
            Return BlockRefInsert(ta, btr, blockName, Nothing, position, layerId, scale)
        End Function

        ''' <summary>
        ''' Inserts a reference to the drawing's block blockName into btr, with attribute references
        ''' made from the block's attribute definitions; attValues (Nothing = none) sets texts by
        ''' tag. A null layerId keeps layer 0. ObjectId.Null when the block is missing.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByVal ta As Transaction, ByVal btr As BlockTableRecord, ByVal blockName As String, ByVal attValues As Dictionary(Of String, String),
                                              ByVal position As Point3d, ByVal layerId As ObjectId, ByVal scale As Scale3d) As ObjectId
            Dim bt As BlockTable = ta.GetObject(btr.Database.BlockTableId, OpenMode.ForRead)
            If String.IsNullOrEmpty(blockName) OrElse Not bt.Has(blockName) Then Return ObjectId.Null

            Dim def As BlockTableRecord = ta.GetObject(bt(blockName), OpenMode.ForRead)
            Dim br As New BlockReference(position, def.ObjectId) With {.ScaleFactors = scale}
            If Not layerId.IsNull Then br.LayerId = layerId
            Dim id As ObjectId = btr.AppendEntity(br)
            ta.AddNewlyCreatedDBObject(br, True)

            If def.HasAttributeDefinitions Then
                For Each entId As ObjectId In def
                    Dim attDef As AttributeDefinition = TryCast(ta.GetObject(entId, OpenMode.ForRead), AttributeDefinition)
                    If attDef Is Nothing Then Continue For
                    Dim attRef As New AttributeReference
                    attRef.SetAttributeFromBlock(attDef, br.BlockTransform)
                    If attValues IsNot Nothing AndAlso attValues.ContainsKey(attRef.Tag) Then attRef.TextString = attValues(attRef.Tag)
                    br.AttributeCollection.AppendAttribute(attRef)
                    ta.AddNewlyCreatedDBObject(attRef, True)
                Next
            End If
            Return id
        End Function

        Public Shared Function BlockExistsInDocument(ByVal ta As Transaction, ByVal doc As Document, ByVal blockName As String) As Boolean
            Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            Return bt.Has(blockName)
        End Function

        ''' <summary>
        ''' The object, or Nothing when the id cannot be opened (null, erased, unknown).
        ''' </summary>
        Public Shared Function getObjectByObjectID(ByVal ta As Transaction, ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Try
                Return ta.GetObject(id, mode)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Curves on the layers of the list, of the allowed kinds (polylines of every kind, lines,
        ''' arcs, circles, splines), closed ones only when onlyClosed. An empty prompt takes all such
        ''' curves of model space; otherwise the user picks them one by one until an empty input.
        ''' </summary>
        Public Shared Function selectMultipleCurves(ByVal doc As Document, ByVal prompt As String, ByVal layers As String, ByVal allowPolyline As Boolean, ByVal onlyClosed As Boolean,
                                                    ByVal allowLine As Boolean, ByVal allowArc As Boolean, ByVal allowCircle As Boolean, ByVal allowSpline As Boolean) As ObjectIdCollection
            Dim accept = Function(e As Entity) As Boolean
                             Dim c As Curve = TryCast(e, Curve)
                             If c Is Nothing OrElse Not MatchesList(c.Layer, layers) OrElse (onlyClosed AndAlso Not c.Closed) Then Return False
                             Return (allowPolyline AndAlso (TypeOf c Is Polyline OrElse TypeOf c Is Polyline2d OrElse TypeOf c Is Polyline3d)) OrElse
                                    (allowLine AndAlso TypeOf c Is Line) OrElse (allowArc AndAlso TypeOf c Is Arc) OrElse
                                    (allowCircle AndAlso TypeOf c Is Circle) OrElse (allowSpline AndAlso TypeOf c Is Spline)
                         End Function
            Dim ids As List(Of ObjectId) = If(String.IsNullOrEmpty(prompt), FindEntities(doc.Database, True, accept), PickEntities(doc.Editor, prompt, accept))
            Dim result As New ObjectIdCollection
            For Each id In ids
                result.Add(id)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Block references whose name and layer match the lists, in model space (modelSpaceOnly) or
        ''' in model and paper space; with userSelect the user picks them after prompt instead.
        ''' </summary>
        Public Shared Function getSelectionSet_ByBlockNames(ByVal editor As Editor, ByVal blockNames As String, ByVal layers As String, ByVal modelSpaceOnly As Boolean,
                                                            ByVal userSelect As Boolean, ByVal prompt As String) As SelectionSet
            Dim accept = Function(e As Entity) TypeOf e Is BlockReference AndAlso MatchesList(CType(e, BlockReference).Name, blockNames) AndAlso MatchesList(e.Layer, layers)
            Dim ids As List(Of ObjectId) = If(userSelect, PickEntities(editor, prompt, accept), FindEntities(editor.Document.Database, modelSpaceOnly, accept))
            Return SelectionSet.FromObjectIds(ids.ToArray)
        End Function

        ''' <summary>
        ''' True when value matches one pattern of the comma-separated list; an empty list matches all.
        ''' </summary>
        Private Shared Function MatchesList(ByVal value As String, ByVal patterns As String) As Boolean
            If String.IsNullOrEmpty(patterns) Then Return True
            Return patterns.Split(","c).Any(Function(p) If(value, "").ToUpperInvariant Like p.Trim.ToUpperInvariant)
        End Function

        Private Shared Function FindEntities(ByVal db As Database, ByVal modelSpaceOnly As Boolean, ByVal accept As Func(Of Entity, Boolean)) As List(Of ObjectId)
            Dim ids As New List(Of ObjectId)
            Using ta As Transaction = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
                For Each btrId As ObjectId In bt
                    Dim btr As BlockTableRecord = ta.GetObject(btrId, OpenMode.ForRead)
                    Dim name As String = btr.Name.ToUpperInvariant
                    If name = BlockTableRecord.ModelSpace.ToUpperInvariant OrElse (Not modelSpaceOnly AndAlso name.StartsWith("*PAPER_SPACE")) Then
                        For Each id As ObjectId In btr
                            If accept(TryCast(ta.GetObject(id, OpenMode.ForRead), Entity)) Then ids.Add(id)
                        Next
                    End If
                Next
                ta.Commit()
            End Using
            Return ids
        End Function

        Private Shared Function PickEntities(ByVal editor As Editor, ByVal prompt As String, ByVal accept As Func(Of Entity, Boolean)) As List(Of ObjectId)
            Dim ids As New List(Of ObjectId)
            Do
                Dim res As PromptEntityResult = editor.GetEntity(New PromptEntityOptions(vbLf & prompt))
                If res.Status <> PromptStatus.OK Then Exit Do
                Using ta As Transaction = editor.Document.Database.TransactionManager.StartTransaction()
                    If Not accept(TryCast(ta.GetObject(res.ObjectId, OpenMode.ForRead), Entity)) Then
                        editor.WriteMessage(vbLf & "Objekt passt nicht.")
                    ElseIf Not ids.Contains(res.ObjectId) Then
                        ids.Add(res.ObjectId)
                    End If
                    ta.Commit()
                End Using
            Loop
            Return ids
        End Function

    End Class

    Public Class TORTERIOAcConn
        ''' <summary>
        ''' Writes text to the active drawing's command line (writeToEditor), with a line break after
        ''' it (appendNewLine); addToLog also logs it as a note.
        ''' </summary>
        Public Shared Sub AcSendMessage(ByVal text As String, ByVal appendNewLine As Boolean, ByVal writeToEditor As Boolean, ByVal addToLog As Boolean)
            If writeToEditor Then Application.DocumentManager.MdiActiveDocument?.Editor.WriteMessage(text & If(appendNewLine, vbLf, ""))
            If addToLog Then TORTERIOMessaging.MessageAdd(text, "AcSendMessage", Nothing, TORTERIOMessaging.MsgTypes.Info)
        End Sub
    End Class

    ''' <summary>
    ''' Plan outline of a curve (its stretch points: the vertices of a polyline), for point tests.
    ''' </summary>
    Public Class MPolygon_TORTERIO
        Private ReadOnly m_Points As New List(Of Point2d)

        Public Sub New(ByVal curve As Curve)
            Dim pts As New Point3dCollection
            curve.GetStretchPoints(pts)
            For Each p As Point3d In pts
                m_Points.Add(New Point2d(p.X, p.Y))
            Next
        End Sub

        ''' <summary>
        ''' True when the point lies inside the outline in plan, or within tolerance of its edge.
        ''' </summary>
        Public Function isInside2D(ByVal point As Point3d, ByVal tolerance As Double) As Boolean
            Dim n As Integer = m_Points.Count
            If n < 3 Then Return False
            Dim inside As Boolean = False
            For i As Integer = 0 To n - 1
                Dim a As Point2d = m_Points(i), b As Point2d = m_Points((i + 1) Mod n)
                Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
                Dim t As Double = If(dx = 0 AndAlso dy = 0, 0, Math.Max(0, Math.Min(1, ((point.X - a.X) * dx + (point.Y - a.Y) * dy) / (dx * dx + dy * dy))))
                If Math.Sqrt((a.X + t * dx - point.X) ^ 2 + (a.Y + t * dy - point.Y) ^ 2) <= tolerance Then Return True
                If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso point.X < a.X + dx * (point.Y - a.Y) / dy Then inside = Not inside
            Next
            Return inside
        End Function
    End Class

End Namespace

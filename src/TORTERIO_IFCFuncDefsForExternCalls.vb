' Reads outline curves from layers of the open drawing, pairs each outline with a label block
' placed inside it, and writes them as rooms, slabs, walls, doors and windows into an IFC file.
' exportGeomToIFC locks the document and opens one transaction, then calls getPolygons once per
' element kind. getPolygons uses getCurveAsPoints for the outline and getAttributesFromBlRef for
' the label, and wraps each result in an IFCPolygon. Walls are processed before doors and windows
' because their height range decides the filler walls around openings. Both file dialogs share the
' last chosen path through My.Settings.IFCFileSelectedPreviously.
Option Explicit On
Option Strict On

Public Class TORTERIO_IFCFuncDefsForExternCalls

    ''' <summary>
    ''' Builds one IFCPolygon for each curve on PolyLayername. The elevations and attributes come
    ''' from the first label block found inside the curve, or from the default range when no label
    ''' is loaded or none matches. The result is an empty list, not Nothing, when no curves are
    ''' selected.
    ''' </summary>
    Friend Shared Function getPolygons(AcadDoc As Bricscad.ApplicationServices.Document, TrAct As Teigha.DatabaseServices.Transaction,
                                       PolyLayername As String, LabelLayername As String, LabelBlockName As String,
                                       DefaultElevMin As Double, DefaultElevMax As Double,
                                       ElevationMultiplier As Double) As List(Of IFCPolygon)
        Dim retList As New List(Of IFCPolygon)


        Dim colPolys As Teigha.DatabaseServices.ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", PolyLayername, True, True, False, False, False, False)
        If colPolys IsNot Nothing AndAlso colPolys.Count > 0 Then
            ' The two defaults are put in order so that min <= max. For example, the floor call
            ' passes 0 and -0.3, which gives elevMinDefault -0.3 and elevMaxDefault 0.
            Dim elevMinDefault As Double = Val(IIf(DefaultElevMin <= DefaultElevMax, DefaultElevMin, DefaultElevMax))
            Dim elevMaxDefault As Double = Val(IIf(DefaultElevMin <= DefaultElevMax, DefaultElevMax, DefaultElevMin))
            'Import labels
            Dim colLabels As Teigha.DatabaseServices.DBObjectCollection = Nothing
            ' Labels are loaded only when both a block name and a layer are given. Floors and
            ' walls pass empty strings, so every one of them gets the defaults and Nothing
            ' attributes.
            If String.IsNullOrEmpty(LabelBlockName) OrElse String.IsNullOrEmpty(LabelLayername) Then
                'no labels loaded for room ceiling elevation
            Else
                colLabels = New Teigha.DatabaseServices.DBObjectCollection
                Dim ssetLabels As Bricscad.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, LabelBlockName, LabelLayername, True, False, "")
                If ssetLabels IsNot Nothing AndAlso ssetLabels.GetObjectIds IsNot Nothing Then
                    For Each curObjId As Teigha.DatabaseServices.ObjectId In ssetLabels.GetObjectIds
                        If curObjId.IsValid AndAlso curObjId.IsErased = False Then
                            Dim curLabel As Teigha.DatabaseServices.BlockReference = CType(TrAct.GetObject(curObjId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockReference)
                            colLabels.Add(curLabel)
                        End If
                    Next
                End If
            End If

            For Each curPlyId As Teigha.DatabaseServices.ObjectId In colPolys
                Dim curPolyObj As Teigha.DatabaseServices.Curve = TryCast(TrAct.GetObject(curPlyId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Curve)

                Dim polyData As TORTERIO.GeomKernel.TORTERIOPolygon = getCurveAsPoints(curPolyObj)
                ' getCurveAsPoints returns an empty polygon rather than Nothing, so this test
                ' passes for every curve, including curves with fewer than three stretch points.
                If polyData IsNot Nothing Then

                    Dim mPoly As New TORTERIO.TORTERIOAcadConn.MPolygon_TORTERIO(curPolyObj)
                    Dim blnLabelFound As Boolean = False
                    'Import LabelBlocks/Labels
                    If colLabels IsNot Nothing AndAlso colLabels.Count > 0 Then
                        ' Labels are tried in selection order, and the first one whose insertion
                        ' point mPoly.isInside2D accepts is used. Labels are never removed from
                        ' colLabels, so one label can supply the data for several overlapping
                        ' outlines.
                        For Each curBlock As Teigha.DatabaseServices.BlockReference In colLabels
                            If mPoly.isInside2D(curBlock.Position, 0.0) Then

                                ' A height the label does not carry keeps its default.
                                Dim elevMin As Double = elevMinDefault
                                Dim elevMax As Double = elevMaxDefault

                                'Get Attributes
                                Dim Attributes As Dictionary(Of String, String) = getAttributesFromBlRef(TrAct, curBlock, elevMin, elevMax, ElevationMultiplier)
                                Dim curIFCPolygon As IFCPolygon = Nothing
                                'If elevation is found in Block, then use
                                If Math.Abs(elevMax - elevMin) > 0.0 Then
                                    curIFCPolygon = New IFCPolygon(polyData, Attributes, elevMin, elevMax)

                                Else
                                    'No useful elevation found, use defaults
                                    curIFCPolygon = New IFCPolygon(polyData, Attributes, elevMinDefault, elevMaxDefault)
                                End If

                                retList.Add(curIFCPolygon)
                                blnLabelFound = True
                                Exit For
                            End If
                        Next
                    End If

                    ' The attributes stay Nothing here, so later consumers must accept an
                    ' IFCPolygon that has no attribute dictionary.
                    If blnLabelFound = False Then
                        'No reference block found, use defaults
                        Dim curIFCPolygon As IFCPolygon
                        Dim Attributes As Dictionary(Of String, String) = Nothing
                        curIFCPolygon = New IFCPolygon(polyData, Attributes, elevMinDefault, elevMaxDefault)
                        retList.Add(curIFCPolygon)
                    End If

                End If

            Next
        End If
        'handle no entities found
        Return retList

    End Function

    ''' <summary>
    ''' Converts the curve's stretch points into a TORTERIOPolygon and keeps each point's Z. Only
    ''' curves with three or more points produce points; otherwise the polygon is left empty.
    ''' </summary>
    Private Shared Function getCurveAsPoints(Curve As Teigha.DatabaseServices.Curve) As TORTERIO.GeomKernel.TORTERIOPolygon
        Dim RetVal As New TORTERIO.GeomKernel.TORTERIOPolygon
        Dim colPoints As New Teigha.Geometry.Point3dCollection
        Curve.GetStretchPoints(colPoints)

        If colPoints IsNot Nothing AndAlso colPoints.Count > 0 Then
            Dim HPList As New TORTERIO.GeomKernel.TORTERIOPointList
            For Each curPt As Teigha.Geometry.Point3d In colPoints
                HPList.Add(New TORTERIO.GeomKernel.TORTERIOPoint(curPt.X, curPt.Y, curPt.Z))
            Next
            ' A curve with fewer than three stretch points yields an empty TORTERIOPolygon instead of
            ' Nothing.
            If HPList.Count > 2 Then RetVal = New TORTERIO.GeomKernel.TORTERIOPolygon(HPList)
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Collects the block's attribute tags and text into a dictionary. While doing so it overwrites
    ''' RetHeightMin or RetHeightMax when a known height tag appears, with the tag matched
    ''' case-insensitively. Caller-supplied values survive for any height the block does not carry.
    ''' </summary>
    Private Shared Function getAttributesFromBlRef(TrAct As Teigha.DatabaseServices.Transaction, BlRef As Teigha.DatabaseServices.BlockReference,
                                ByRef RetHeightMin As Double, ByRef RetHeightMax As Double, ElevationMultiplier As Double) As Dictionary(Of String, String)
        Dim RetVal As New Dictionary(Of String, String)
        For Each objId As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
            If objId.IsValid AndAlso objId.IsErased = False Then
                Dim curAttributeRef As Teigha.DatabaseServices.AttributeReference = CType(TrAct.GetObject(objId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.AttributeReference)
                ' When a tag appears more than once, only its first occurrence is stored, and only
                ' that occurrence can set a height.
                If RetVal.ContainsKey(curAttributeRef.Tag) = False Then
                    RetVal.Add(curAttributeRef.Tag, curAttributeRef.TextString)

                    If curAttributeRef.Tag.ToUpper = "RAUM_HOEHE".ToUpper Then
                        ' The comma is replaced so that Val can read decimal commas. Val reads the
                        ' leading number: "2,75" becomes 2.75, and "275cm" becomes 275 before the
                        ' multiplier is applied. Text that has no leading number gives 0.
                        RetHeightMax = Val(curAttributeRef.TextString.Replace(",", ".")) * ElevationMultiplier
                    ElseIf curAttributeRef.Tag.ToUpper = "HOEHE_MIN".ToUpper Then
                        RetHeightMin = Val(curAttributeRef.TextString.Replace(",", ".")) * ElevationMultiplier
                    ElseIf curAttributeRef.Tag.ToUpper = "O_PARAPETHOEHE".ToUpper Then
                        RetHeightMin = Val(curAttributeRef.TextString.Replace(",", ".")) * ElevationMultiplier
                    ElseIf curAttributeRef.Tag.ToUpper = "HOEHE_MAX".ToUpper Then
                        RetHeightMax = Val(curAttributeRef.TextString.Replace(",", ".")) * ElevationMultiplier
                    ElseIf curAttributeRef.Tag.ToUpper = "DIM_HOEHE".ToUpper Then
                        RetHeightMax = Val(curAttributeRef.TextString.Replace(",", ".")) * ElevationMultiplier
                    End If

                End If
            End If
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Asks for an output IFC path and returns it, or returns "" on cancel, error, or when an
    ''' existing file cannot be removed. MsgLanguage starting with "DE" selects German messages; any
    ''' other value selects English.
    ''' </summary>
    Public Shared Function getSaveFileName(MsgLanguage As String) As String
        Dim RetVal As String = ""
        Try
            Dim dialogOutFile As New System.Windows.Forms.SaveFileDialog
            dialogOutFile.CheckFileExists = False
            dialogOutFile.AddExtension = True
            dialogOutFile.CheckPathExists = True
            dialogOutFile.CreatePrompt = False
            dialogOutFile.DefaultExt = "ifc"
            dialogOutFile.Filter = "IFC-Files (*.ifc)|*.ifc"

            Dim resOutFile As DialogResult
            ' The dialog opens in the folder of the last chosen file when that folder still
            ' exists, and on the desktop otherwise.
            If String.IsNullOrEmpty(My.Settings.IFCFileSelectedPreviously) = False Then
                Dim dirInitial As String = My.Computer.FileSystem.GetFileInfo(My.Settings.IFCFileSelectedPreviously).DirectoryName
                If My.Computer.FileSystem.DirectoryExists(dirInitial) = False Then
                    dirInitial = My.Computer.FileSystem.SpecialDirectories.Desktop
                End If
                dialogOutFile.InitialDirectory = dirInitial
            Else
                dialogOutFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
            End If
            dialogOutFile.OverwritePrompt = True
            resOutFile = dialogOutFile.ShowDialog
            If resOutFile = DialogResult.OK Then
                Dim fileName As String = dialogOutFile.FileName
                ' The user has already confirmed the overwrite through OverwritePrompt. The old
                ' file is deleted because exportGeomToIFC rejects any path that already exists.
                If My.Computer.FileSystem.FileExists(fileName) Then
                    My.Computer.FileSystem.DeleteFile(fileName)
                End If
                ' If the file is still present after the delete, the path is not returned, so the
                ' export is never attempted on it.
                If My.Computer.FileSystem.FileExists(fileName) Then
                    If MsgLanguage.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Datei kann nicht überschrieben werden.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("File can't be overwritten.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    RetVal = ""
                Else
                    RetVal = fileName
                    ' The path is stored only on success, and both dialogs use it as their
                    ' starting point next time.
                    My.Settings.IFCFileSelectedPreviously = fileName
                    My.Settings.Save()
                End If
            End If
        Catch ex As Exception
            If MsgLanguage.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Dateiangabe.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unkown error in file name selection.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            RetVal = ""
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Asks for an existing IFC file and returns its path, or "" on cancel or error. The last
    ''' chosen file is preselected when it still exists.
    ''' </summary>
    Public Shared Function getImportFileName(MsgLanguage As String) As String
        Dim RetVal As String = ""
        Try
            Dim dialogInFile As New System.Windows.Forms.OpenFileDialog
            dialogInFile.CheckFileExists = True
            dialogInFile.AddExtension = True
            dialogInFile.CheckPathExists = True
            dialogInFile.DefaultExt = "ifc"
            dialogInFile.Filter = "IFC-Files (*.ifc)|*.ifc"
            Dim resInFile As DialogResult
            If String.IsNullOrEmpty(My.Settings.IFCFileSelectedPreviously) = False Then
                Dim dirInitial As String = My.Computer.FileSystem.GetFileInfo(My.Settings.IFCFileSelectedPreviously).DirectoryName
                If My.Computer.FileSystem.DirectoryExists(dirInitial) = False Then
                    dirInitial = My.Computer.FileSystem.SpecialDirectories.Desktop
                End If
                dialogInFile.InitialDirectory = dirInitial
                If My.Computer.FileSystem.FileExists(My.Settings.IFCFileSelectedPreviously) Then
                    dialogInFile.FileName = My.Computer.FileSystem.GetFileInfo(My.Settings.IFCFileSelectedPreviously).Name
                End If
            Else
                dialogInFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
            End If
            resInFile = dialogInFile.ShowDialog
            If resInFile = DialogResult.OK Then
                Dim fileName As String = dialogInFile.FileName
                ' Only a path that exists at return time is returned and remembered.
                If My.Computer.FileSystem.FileExists(fileName) Then
                    RetVal = fileName
                    My.Settings.IFCFileSelectedPreviously = fileName
                    My.Settings.Save()
                End If
            End If
        Catch ex As Exception
            If MsgLanguage.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Dateiangabe.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unkown error in file name selection.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            RetVal = ""
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Holds the layer filters, label block names and label multipliers that exportGeomToIFC uses
    ''' for each element kind.
    ''' </summary>
    Public Class createIFC_from2DOENorm
        ''' <summary>
        ''' A filter may hold several comma-separated patterns with wildcards. Each filter is passed
        ''' unchanged to getPolygons as its layer argument.
        ''' </summary>
        Const Room_BorderLayer As String = "ARRARAID-G*"
        Const Room_BlockLayer As String = "ARRAEINF-B*"
        Const Room_BlockName As String = "AR_RA_RAUMBLOCK"
        ''' <summary>
        ''' Label heights are scaled by this factor, so a label value of 275 becomes 2.75 elevation
        ''' units.
        ''' </summary>
        Const Room_ElevationMultiplier As Double = 0.01

        Const Floor_BorderLayer As String = "ARFMGEID-G*"

        Const Wall_BorderLayer As String = "ARWA----G*,ARWA-----D*"
        Const Wall_ElevationMultiplier As Double = 1.0

        Const Door_BorderLayer As String = "RKV_HB_OEFF_TS,AROTOEFF-G*"
        Const Door_BlockLayer As String = "AROTEINF-B*"
        Const Door_BlockName As String = "AR_OT_TEXT-*"
        Const Door_ElevationMultiplier As Double = 0.01

        Const Window_BorderLayer As String = "RKV_HB_OEFF_FS,AROFOEFF-G*"
        Const Window_BlockLayer As String = "AROFEINF-B*"
        Const Window_BlockName As String = "AR_OF_TEXT-*"
        Const Window_ElevationMultiplier As Double = 0.01

        ''' <summary>
        ''' Returns False when the file name is empty, the file already exists, or reading the drawing
        ''' or writing the file fails. Elements that fail to be added are skipped one by one, so the
        ''' rest of the model is still written.
        ''' </summary>
        Public Shared Function exportGeomToIFC(FileName As String, ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
            Dim blnOk As Boolean = True

            ' The rest of the method checks the trimmed name, both for emptiness and for whether
            ' the file already exists.
            Dim CleanFileName As String = FileName.Trim
            If CleanFileName Is Nothing Then CleanFileName = ""
            Dim AcadDocLockDoc As Bricscad.ApplicationServices.DocumentLock = Nothing
            Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing

            If blnOk AndAlso String.IsNullOrEmpty(CleanFileName) Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid Filename '" & CleanFileName & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                blnOk = False
            End If
            ' An existing file is refused here, which is why getSaveFileName deletes the file the
            ' user chose to overwrite.
            If blnOk AndAlso My.Computer.FileSystem.FileExists(CleanFileName) Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("File already exists '" & CleanFileName & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                blnOk = False
            End If

            If blnOk Then
                Try
                    ' The lock and the transaction cover all reads from the drawing. Both are
                    ' released in Finally, transaction first, whether or not the export succeeds.
                    AcadDocLockDoc = AcadDoc.LockDocument()
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                    Dim IfcFileName As String = My.Computer.FileSystem.GetFileInfo(CleanFileName).Name
                    Dim BuildingName As String = "Building"
                    Dim ObjIFCStore As New TORTERIO.TORTERIOIfcStore(IfcFileName)
                    ObjIFCStore.addBuilding(BuildingName)

                    ' Rooms default to the range 0 to 3.5, but addRoom receives only ElevMax, so a
                    ' label's minimum height has no effect on rooms.
                    Dim BorderRoomList As List(Of IFCPolygon) = getPolygons(AcadDoc, TrAct, Room_BorderLayer, Room_BlockLayer, Room_BlockName, 0, 3.5, Room_ElevationMultiplier)
                    If BorderRoomList IsNot Nothing AndAlso BorderRoomList.Count > 0 Then
                        For Each curBorderRoom As IFCPolygon In BorderRoomList
                            Try
                                ObjIFCStore.addRoom(BuildingName, curBorderRoom.PolyObj, curBorderRoom.ElevMax, curBorderRoom.Attributes)
                            Catch ex As Exception
                                'Skip element
                            End Try
                        Next
                    End If


                    Dim BorderFloorList As List(Of IFCPolygon) = getPolygons(AcadDoc, TrAct, Floor_BorderLayer, "", "", 0, -0.3, 1.0)
                    If BorderFloorList IsNot Nothing AndAlso BorderFloorList.Count > 0 Then
                        For Each curBorderFloor As IFCPolygon In BorderFloorList
                            Try
                                ObjIFCStore.addSlab(BuildingName, curBorderFloor.PolyObj, curBorderFloor.ElevMin, curBorderFloor.ElevMax, curBorderFloor.Attributes)
                            Catch ex As Exception
                                'Skip element
                            End Try
                        Next
                    End If

                    ' Both extremes start at 0. The minimum can therefore only fall below 0 and
                    ' the maximum only rise above 0, so without any walls MaxElevWall stays 0.
                    Dim MinElevWall As Double = 0.0
                    Dim MaxElevWall As Double = 0.0
                    Dim BorderWallList As List(Of IFCPolygon) = getPolygons(AcadDoc, TrAct, Wall_BorderLayer, "", "", 0, 3.0, 1.0)
                    If BorderWallList IsNot Nothing AndAlso BorderWallList.Count > 0 Then
                        For Each curBorderWall As IFCPolygon In BorderWallList
                            Try
                                ObjIFCStore.addWall(BuildingName, curBorderWall.PolyObj, curBorderWall.ElevMin, curBorderWall.ElevMax, curBorderWall.Attributes)
                                If curBorderWall.ElevMin < MinElevWall Then MinElevWall = curBorderWall.ElevMin
                                ' The extremes are updated only after addWall succeeds, so a wall
                                ' that is skipped does not widen the range.
                                If curBorderWall.ElevMax > MaxElevWall Then MaxElevWall = curBorderWall.ElevMax
                            Catch ex As Exception
                                'Skip element
                            End Try
                        Next
                    End If

                    ' Doors default to 0 to 2.0. A label can change only the top, because addDoor
                    ' receives only ElevMax.
                    Dim BorderDoorList As List(Of IFCPolygon) = getPolygons(AcadDoc, TrAct, Door_BorderLayer, Door_BlockLayer, Door_BlockName, 0, 2.0, Door_ElevationMultiplier)
                    If BorderDoorList IsNot Nothing AndAlso BorderDoorList.Count > 0 Then
                        For Each curBorderDoor As IFCPolygon In BorderDoorList
                            Try
                                ObjIFCStore.addDoor(BuildingName, curBorderDoor.PolyObj, curBorderDoor.ElevMax, curBorderDoor.Attributes)
                                ' With walls from 0 to 3.0 and a door top of 2.0, a wall piece
                                ' from 2.0 to 3.0 fills the space above the door. If there are no
                                ' walls, MaxElevWall is 0, so no piece is added.
                                If curBorderDoor.ElevMax < MaxElevWall Then
                                    ObjIFCStore.addWall(BuildingName, curBorderDoor.PolyObj, curBorderDoor.ElevMax, MaxElevWall, Nothing)
                                End If

                            Catch ex As Exception
                                'Skip element
                            End Try
                        Next
                    End If

                    ' Windows default to 0.9 to 1.9. Their labels usually set the bottom through
                    ' O_PARAPETHOEHE or HOEHE_MIN.
                    Dim BorderWindowList As List(Of IFCPolygon) = getPolygons(AcadDoc, TrAct, Window_BorderLayer, Window_BlockLayer, Window_BlockName, 0.9, 1.9, Window_ElevationMultiplier)
                    If BorderWindowList IsNot Nothing AndAlso BorderWindowList.Count > 0 Then
                        For Each curBorderWindow As IFCPolygon In BorderWindowList
                            Try
                                ObjIFCStore.addWindow(BuildingName, curBorderWindow.PolyObj, curBorderWindow.ElevMin, curBorderWindow.ElevMax, curBorderWindow.Attributes)
                                ' With walls from 0 to 3.0 and a window from 0.9 to 1.9, two extra
                                ' wall pieces are added: 0 to 0.9 below the window and 1.9 to 3.0
                                ' above it. Each piece uses the window outline.
                                If curBorderWindow.ElevMin > MinElevWall Then
                                    ObjIFCStore.addWall(BuildingName, curBorderWindow.PolyObj, MinElevWall, curBorderWindow.ElevMin, Nothing)
                                End If
                                If curBorderWindow.ElevMax < MaxElevWall Then
                                    ObjIFCStore.addWall(BuildingName, curBorderWindow.PolyObj, curBorderWindow.ElevMax, MaxElevWall, Nothing)
                                End If
                            Catch ex As Exception
                                'Skip element
                            End Try
                        Next
                    End If

                    ' Every object was opened for reading only. The transaction is committed
                    ' before the file is written, so a failure in Save still lands in the Catch
                    ' with blnOk set to False.
                    TrAct.Commit()

                    ' Write IFC File
                    ObjIFCStore.Save(CleanFileName, True)

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("IFC file could not be written '" & CleanFileName & "'", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    blnOk = False
                Finally
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                    If AcadDocLockDoc IsNot Nothing Then
                        AcadDocLockDoc.Dispose()
                        AcadDocLockDoc = Nothing
                    End If

                End Try
            End If
            Return blnOk

        End Function

    End Class

    ''' <summary>
    ''' Carries one outline with its elevation range and optional label attributes from getPolygons
    ''' to the IFC store calls.
    ''' </summary>
    Friend Class IFCPolygon
        Private pPolygon As TORTERIO.GeomKernel.TORTERIOPolygon = Nothing
        Private pElevMin As Double = 0.0
        Private pElevMax As Double = 0.0
        Private pAttributes As Dictionary(Of String, String) = Nothing

        ''' <summary>
        ''' The polygon and the dictionary are stored as references, not copies, and Atts may be
        ''' Nothing for unlabeled outlines.
        ''' </summary>
        Friend Sub New(ByRef Poly As TORTERIO.GeomKernel.TORTERIOPolygon,
                       ByRef Atts As Dictionary(Of String, String),
                       ElevMin As Double, ElevMax As Double)

            pPolygon = Poly
            pAttributes = Atts
            pElevMin = ElevMin
            pElevMax = ElevMax

        End Sub
        ''' <summary>
        ''' Counts as valid only with at least four points and a strictly positive height; equal
        ''' elevations fail.
        ''' </summary>
        Friend Function isValid() As Boolean
            Dim RetVal As Boolean = True
            If RetVal Then RetVal = pPolygon IsNot Nothing AndAlso pPolygon.Points IsNot Nothing AndAlso pPolygon.Points.Count > 3
            If RetVal Then RetVal = pElevMax > pElevMin
            Return RetVal
        End Function
        Friend ReadOnly Property PolyObj As TORTERIO.GeomKernel.TORTERIOPolygon
            Get
                Return pPolygon
            End Get
        End Property
        Friend ReadOnly Property ElevMin As Double
            Get
                Return pElevMin
            End Get
        End Property
        Friend ReadOnly Property ElevMax As Double
            Get
                Return pElevMax
            End Get
        End Property
        Friend ReadOnly Property Attributes As Dictionary(Of String, String)
            Get
                Return pAttributes
            End Get
        End Property
    End Class

End Class

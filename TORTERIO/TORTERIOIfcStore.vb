Imports Xbim.Ifc
Imports Xbim.Ifc2x3.Extensions
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.SharedBldgElements
Imports Xbim.IO
Imports TORTERIO.GeomKernel

Namespace TORTERIO

    ''' <summary>
    ''' An IFC model built from plan outlines: each element extrudes its outline between two heights
    ''' and is contained in a building found by its name.
    ''' </summary>
    Public Class TORTERIOIfcStore
        Private ReadOnly m_Store As IfcStore
        Private ReadOnly m_Buildings As New Dictionary(Of String, IfcBuilding)

        ''' <summary>
        ''' A new model whose project is named name (metres).
        ''' </summary>
        Public Sub New(ByVal name As String)
            m_Store = IFCHelper.Create.IfcStore(name, IfcSIUnitName.METRE)
        End Sub

        Public Function addBuilding(ByVal buildingName As String) As IfcBuilding
            Dim building = IFCHelper.Create.IfcBuilding(m_Store, buildingName)
            m_Buildings(buildingName) = building
            Return building
        End Function

        ''' <summary>
        ''' A room from 0 to elevMax.
        ''' </summary>
        Public Function addRoom(ByVal buildingName As String, ByVal polygon As TORTERIOPolygon, ByVal elevMax As Double, ByVal attributes As Dictionary(Of String, String)) As IfcSpace
            Return AddElement(buildingName, polygon, 0, elevMax, attributes, Function(rep, loc) IFCHelper.Create.Space(m_Store, rep, loc, "Raum", ""))
        End Function

        Public Function addSlab(ByVal buildingName As String, ByVal polygon As TORTERIOPolygon, ByVal elevMin As Double, ByVal elevMax As Double, ByVal attributes As Dictionary(Of String, String)) As IfcSlab
            Return AddElement(buildingName, polygon, elevMin, elevMax, attributes,
                              Function(rep, loc)
                                  Dim slab = IFCHelper.Create.Place(Of IfcSlab)(m_Store, rep, loc, "Boden")
                                  slab.PredefinedType = IfcSlabTypeEnum.FLOOR
                                  Return slab
                              End Function)
        End Function

        Public Function addWall(ByVal buildingName As String, ByVal polygon As TORTERIOPolygon, ByVal elevMin As Double, ByVal elevMax As Double, ByVal attributes As Dictionary(Of String, String)) As IfcWall
            Return AddElement(buildingName, polygon, elevMin, elevMax, attributes, Function(rep, loc) IFCHelper.Create.Wall(m_Store, rep, loc, "Wand"))
        End Function

        ''' <summary>
        ''' A door from 0 to elevMax.
        ''' </summary>
        Public Function addDoor(ByVal buildingName As String, ByVal polygon As TORTERIOPolygon, ByVal elevMax As Double, ByVal attributes As Dictionary(Of String, String)) As IfcDoor
            Return AddElement(buildingName, polygon, 0, elevMax, attributes, Function(rep, loc) IFCHelper.Create.Door(m_Store, rep, loc, "Tür"))
        End Function

        Public Function addWindow(ByVal buildingName As String, ByVal polygon As TORTERIOPolygon, ByVal elevMin As Double, ByVal elevMax As Double, ByVal attributes As Dictionary(Of String, String)) As IfcWindow
            Return AddElement(buildingName, polygon, elevMin, elevMax, attributes, Function(rep, loc) IFCHelper.Create.Window(m_Store, rep, loc, "Fenster"))
        End Function

        ''' <summary>
        ''' Writes the model to fileName as a STEP file; an existing file is replaced only when
        ''' overwrite is set, else an IOException is thrown.
        ''' </summary>
        Public Sub Save(ByVal fileName As String, ByVal overwrite As Boolean)
            If Not overwrite AndAlso IO.File.Exists(fileName) Then Throw New IO.IOException("Datei existiert bereits: " & fileName)
            m_Store.SaveAs(fileName, IfcStorageType.Ifc)
        End Sub

        ''' <summary>
        ''' Makes the element through make, with a body extruding the outline from elevMin to elevMax,
        ''' the attributes as property set "TORTERIO", contained in the building. Throws, before
        ''' anything is made, for an unknown building or an outline that gives no body.
        ''' </summary>
        Private Function AddElement(Of T As IfcProduct)(ByVal buildingName As String, ByVal polygon As TORTERIOPolygon, ByVal elevMin As Double, ByVal elevMax As Double,
                                                         ByVal attributes As Dictionary(Of String, String), ByVal make As Func(Of IfcProductDefinitionShape, IfcCartesianPoint, T)) As T
            Dim building As IfcBuilding = Nothing
            If Not m_Buildings.TryGetValue(buildingName, building) Then Throw New ArgumentException("Unbekanntes Gebäude '" & buildingName & "'")

            ' Corners without repeats; a closing point equal to the first one is dropped.
            Dim corners As New List(Of TORTERIOPoint)
            For Each pt In If(polygon?.Points, New TORTERIOPointList)
                If corners.Count = 0 OrElse Not SamePlace(pt, corners.Last) Then corners.Add(pt)
            Next
            If corners.Count > 1 AndAlso SamePlace(corners(0), corners.Last) Then corners.RemoveAt(corners.Count - 1)
            Dim area As Double = 0
            For i As Integer = 0 To corners.Count - 1
                Dim a = corners(i), b = corners((i + 1) Mod corners.Count)
                area += a.X * b.Y - b.X * a.Y
            Next
            If corners.Count < 3 OrElse Math.Abs(area) < 0.000001 OrElse Not elevMax > elevMin Then
                Throw New ArgumentException("Aus dem Umriss entsteht kein Körper (" & corners.Count & " Punkte, Höhe " & elevMin & " bis " & elevMax & ")")
            End If

            Dim points = corners.Select(Function(p) IFCHelper.Create.IfcCartesianPoint(m_Store, p.X, p.Y)).ToList
            Dim shape = IFCHelper.Create.IfcProductDefinitionShape(m_Store, elevMax - elevMin, points, elevMin)
            Dim product As T = make(shape, IFCHelper.Create.IfcCartesianPoint(m_Store, 0, 0, 0))
            If attributes IsNot Nothing AndAlso attributes.Count > 0 Then
                IFCHelper.Create.AddProductProperties(m_Store, product, IFCHelper.Create.CreateAndAddPropertySet(m_Store, product, "TORTERIO"), attributes)
            End If
            building.AddElement(product)
            Return product
        End Function

        Private Shared Function SamePlace(ByVal a As TORTERIOPoint, ByVal b As TORTERIOPoint) As Boolean
            Return Math.Abs(a.X - b.X) < 0.000001 AndAlso Math.Abs(a.Y - b.Y) < 0.000001
        End Function

    End Class

End Namespace

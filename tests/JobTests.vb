Imports System.IO
Imports System.Xml
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports CYSALIN
Imports TORTERIO.TORTERIOTools

''' <summary>
''' One test per job of the plug-in, each through the job's own start: the commands as the host runs them, the
''' public calls directly; results read from the drawing and the written IFC files.
''' </summary>
Public Class JobTests
    ''' <summary>The entities of model space or of the named block.</summary>
    Private Shared Function Ents(doc As Document, Optional block As String = BlockTableRecord.ModelSpace) As List(Of Entity)
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(ta.GetObject(bt(block), OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Select(Function(id) CType(ta.GetObject(id, OpenMode.ForRead), Entity)).ToList()
        End Using
    End Function

    ''' <summary>Attribute texts of a reference by tag, the first of a repeated tag.</summary>
    Private Shared Function Atts(doc As Document, br As BlockReference) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            For Each id As ObjectId In br.AttributeCollection
                Dim a As AttributeReference = CType(ta.GetObject(id, OpenMode.ForRead), AttributeReference)
                If Not d.ContainsKey(a.Tag) Then d(a.Tag) = a.TextString
            Next
        End Using
        Return d
    End Function

    Private Shared Sub Add(ta As Transaction, btr As BlockTableRecord, e As Entity)
        btr.AppendEntity(e)
        ta.AddNewlyCreatedDBObject(e, True)
    End Sub

    ''' <summary>A closed square polyline of side 1 at x, y.</summary>
    Private Shared Function Square(x As Double, y As Double) As Polyline
        Dim pl As New Polyline With {.Closed = True}
        For Each p In {New Point2d(x, y), New Point2d(x + 1, y), New Point2d(x + 1, y + 1), New Point2d(x, y + 1)}
            pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
        Next
        Return pl
    End Function

    ''' <summary>A box 1 x 1 x 2 at x, y.</summary>
    Private Shared Function Box(x As Double, y As Double) As Solid3d
        Dim s As New Solid3d
        s.CreateExtrudedSolid(Square(x, y), New Vector3d(0, 0, 2), New SweepOptions)
        Return s
    End Function

    ''' <summary>A new block holding the entities, and a reference to it in owner at pos with an IFCType attribute (none for Nothing).</summary>
    Private Shared Function Insert(ta As Transaction, doc As Document, owner As BlockTableRecord, name As String, pos As Point3d, ifcType As String, ParamArray items As Entity()) As BlockReference
        Dim bt As BlockTable = CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
        Dim btr As New BlockTableRecord With {.Name = name}
        bt.Add(btr)
        ta.AddNewlyCreatedDBObject(btr, True)
        For Each e In items
            Add(ta, btr, e)
        Next
        Dim br As New BlockReference(pos, btr.ObjectId)
        Add(ta, owner, br)
        If ifcType IsNot Nothing Then
            Dim a As New AttributeReference With {.Tag = "IFCType", .TextString = ifcType}
            br.AttributeCollection.AppendAttribute(a)
            ta.AddNewlyCreatedDBObject(a, True)
        End If
        Return br
    End Function

    Private Shared Function ModelSpace(ta As Transaction, doc As Document) As BlockTableRecord
        Dim bt As BlockTable = CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
        Return CType(ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
    End Function

    Private Shared ReadOnly Ns As String = "http://www.iai-tech.org/ifcXML/IFC2x3/FINAL"

    ''' <summary>The entities of that class defined in an ifcXML file (references left out).</summary>
    Private Shared Function XmlDefs(x As XmlDocument, name As String) As List(Of XmlElement)
        Return x.GetElementsByTagName(name, Ns).Cast(Of XmlElement).Where(Function(e) e.HasAttribute("id")).ToList()
    End Function

    ''' <summary>A setting of the plug-in (Friend), set first when value is given.</summary>
    Private Shared Function Setting(name As String, Optional value As String = Nothing) As String
        Dim t As Type = GetType(TORTERIO_Main).Assembly.GetType("CYSALIN.My.MySettings")
        Dim s As Object = t.GetProperty("Default").GetValue(Nothing)
        If value IsNot Nothing Then t.GetProperty(name).SetValue(s, value)
        Return CStr(t.GetProperty(name).GetValue(s))
    End Function

    Private Shared Function TempDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function LoadPlugIn() As Teigha.Runtime.IExtensionApplication
        Return Host.Host.LoadPlugIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CYSALIN.dll"))
    End Function

    ''' <summary>TORTERIO_Main is the extension application and both commands are offered.</summary>
    <Fact>
    Public Sub Job01_PlugInLoads()
        Assert.IsType(Of TORTERIO_Main)(LoadPlugIn())
        Assert.Contains("TORTERIO_IFCImport", Host.Host.Commands)
        Assert.Contains("TORTERIO_IFCExport", Host.Host.Commands)
    End Sub

    ''' <summary>Cancel imports nothing; the chosen file is imported into blocks with their attributes, solids and type layers, and kept.</summary>
    <Fact>
    Public Sub Job02_ImportCommand()
        LoadPlugIn()
        Dim doc As Document = NewDrawing()
        WithDialogs(Nothing, Sub() Host.Host.RunCommand("TORTERIO_IFCImport"))
        Assert.Empty(Ents(doc))

        Setting("IFCFile", "")
        Dim out As New StringWriter, old As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            WithDialogs(DataFile("model.ifc"), Sub() Host.Host.RunCommand("TORTERIO_IFCImport"))
        Finally
            Console.SetOut(old)
        End Try
        Assert.Equal(DataFile("model.ifc"), Setting("IFCFile"))
        Assert.Contains("IFC-Element: 5 Importiert", out.ToString)
        Dim wall As BlockReference = Ents(doc).OfType(Of BlockReference).Single(Function(b) Atts(doc, b)("IFCType") = "IfcWall")
        Dim a = Atts(doc, wall)
        Assert.Equal("3vB2YO$MX4xv5uCqZZG05x", a("GUID"))
        Assert.Equal("Beton", a("Material"))
        Assert.Equal("TORTERIO_IfcWall", wall.Layer)
        Assert.Contains(Ents(doc, wall.Name), Function(e) TypeOf e Is Solid3d AndAlso e.Layer = "TORTERIO_IfcWall")

        ' Every representation kind of shapes.ifc gives a solid or, for the surface model, a surface.
        doc = NewDrawing()
        WithDialogs(DataFile("shapes.ifc"), Sub() Host.Host.RunCommand("TORTERIO_IFCImport"))
        Dim blocks = Ents(doc).OfType(Of BlockReference).Select(Function(b) Ents(doc, b.Name)).ToList()
        Assert.Equal(5, blocks.Count)
        Assert.Equal(4, blocks.Where(Function(b) b.OfType(Of Solid3d).Any()).Count())
        Assert.All(blocks, Sub(b) Assert.Contains(b, Function(e) TypeOf e Is Solid3d OrElse TypeOf e Is PlaneSurface))
        ' The column, placed in a storey, and the beam stand with their solids on the layers of their types.
        For Each layer As String In {"TORTERIO_IfcColumn", "TORTERIO_IfcBeam"}
            Dim member As BlockReference = Ents(doc).OfType(Of BlockReference).Single(Function(b) b.Layer = layer)
            Assert.Contains(Ents(doc, member.Name), Function(e) TypeOf e Is Solid3d AndAlso e.Layer = layer)
        Next
        ' The mapped item's pieces, the brep too, stand at its mapping target (2,0,0) from the product at (10,10,0).
        Dim mapped = Ents(doc).OfType(Of BlockReference).Single(Function(b) Atts(doc, b)("Name") = "Moebel")
        Assert.All(Ents(doc, mapped.Name), Sub(e) Assert.True(e.GeometricExtents.MinPoint.X >= 11.5 - 0.000001))
    End Sub

    ''' <summary>2D outlines straight into model space with survey point blocks; error markers for what fails; arcs joined in 2D.</summary>
    <Fact>
    Public Sub Job03_ImportOptions()
        Dim doc As Document = NewDrawing()
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim pkt As BlockReference = Insert(ta, doc, ModelSpace(ta, doc), "PKT", Point3d.Origin, Nothing,
                {"BEZ", "HOEHE", "CODE", "PNR"}.Select(Function(t) New AttributeDefinition With {.Tag = t}).ToArray())
            pkt.Erase()
            Dim t2 As Transaction = ta
            TORTERIO_IFC.Import(doc, t2, DataFile("model.ifc"), True, False, False, "TORTERIO_", "", False, True, "PKT")
            t2.Commit()
        End Using
        Dim ms As List(Of Entity) = Ents(doc)
        Assert.DoesNotContain(ms, Function(e) TypeOf e Is Solid3d OrElse TypeOf e Is Surface)
        Assert.Contains(ms, Function(e) TypeOf e Is Polyline3d AndAlso e.Layer = "TORTERIO_IfcWall")
        Dim points = ms.OfType(Of BlockReference).ToList()
        Assert.All(points, Sub(b) Assert.Equal("PKT", b.Name))
        Dim door = points.Select(Function(b) Atts(doc, b)).Single(Function(a) a("BEZ") = "IfcDoor_004")
        Assert.Equal({"OT08", "OT004"}, {door("CODE"), door("PNR")})
        Assert.All(points, Sub(b) Assert.Equal(Math.Round(b.Position.Z, 3).ToString, Atts(doc, b)("HOEHE")))

        doc = NewDrawing()
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim t2 As Transaction = ta
            TORTERIO_IFC.Import(doc, t2, DataFile("shapes.ifc"), True, True, True)
            t2.Commit()
        End Using
        Assert.Contains(Ents(doc).OfType(Of BlockReference), Function(b) b.Name = "TORTERIO_IFC_Error" AndAlso Atts(doc, b)("GUID") = "4aB1cD2eF3gH4iJ5kL6mN7")

        ' The 2D outline of the slab: the arc that starts at its corner at the origin adds no second corner there.
        doc = NewDrawing()
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim t2 As Transaction = ta
            TORTERIO_IFC.Import(doc, t2, DataFile("shapes.ifc"), True, False, False, "", "", False)
            t2.Commit()
        End Using
        Assert.Equal(5, Ents(doc).OfType(Of Polyline).Single(Function(p) p.NumberOfVertices > 2).NumberOfVertices)
    End Sub

    ''' <summary>Command and Export(doc, file) write the blocks by IFCType and loose solids as proxies, with property set and breps, from a locked layer too.</summary>
    <Fact>
    Public Sub Job04_Export()
        LoadPlugIn()
        Dim doc As Document = NewDrawing()
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim ms = ModelSpace(ta, doc)
            Insert(ta, doc, ms, "WAND", New Point3d(10, 0, 0), "IfcWall", Box(0, 0))
            Insert(ta, doc, ms, "TUER", Point3d.Origin, "IfcDoor", Box(5, 0))
            Add(ta, ms, Box(20, 0))
            ' Layer 0, that of all these entities and attributes, is locked: the export only reads them.
            CType(ta.GetObject(doc.Database.LayerZero, OpenMode.ForWrite), LayerTableRecord).IsLocked = True
            ta.Commit()
        End Using
        Dim dir As String = TempDir(), cwd As String = Environment.CurrentDirectory
        Directory.CreateDirectory(Path.Combine(dir, "C:/ProgrammeTORTERIO/Export"))
        Environment.CurrentDirectory = dir
        Try
            Assert.Empty(WithDialogs(Nothing, Sub() Host.Host.RunCommand("TORTERIO_IFCExport")))
            Assert.True(IFCExport.Export(doc, Path.Combine(dir, "b.ifc")))
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        For Each f In {Path.Combine(dir, "C:/ProgrammeTORTERIO/Export/3D_Test.ifc"), Path.Combine(dir, "b.ifc")}
            Dim x As New XmlDocument
            x.Load(f)
            Assert.Single(XmlDefs(x, "IfcWall"))
            Assert.Single(XmlDefs(x, "IfcDoor"))
            Assert.Equal("Solid3D", XmlDefs(x, "IfcBuildingElementProxy").Single()("Name", Ns).InnerText)
            Assert.Contains(XmlDefs(x, "IfcPropertySet"), Function(e) e("Name", Ns).InnerText = "TORTERIO")
            Assert.Contains(XmlDefs(x, "IfcPropertySingleValue"), Function(e) e("Name", Ns).InnerText = "IFCType" AndAlso e.InnerText.Contains("IfcWall"))
            Assert.Equal(3, XmlDefs(x, "IfcFacetedBrep").Count)
            Assert.Equal(18, XmlDefs(x, "IfcFace").Count)
        Next
    End Sub

    ''' <summary>One representation for the block's own solids, one per nested reference, each at its place; read from a locked layer.</summary>
    <Fact>
    Public Sub Job05_SeveralRepresentations()
        Dim doc As Document = NewDrawing()
        Dim store = TORTERIO.IFCHelper.Create.IfcStore("T", Xbim.Ifc2x3.MeasureResource.IfcSIUnitName.METRE)
        Dim building = TORTERIO.IFCHelper.Create.IfcBuilding(store, "B")
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim ms = ModelSpace(ta, doc)
            Dim outer = Insert(ta, doc, ms, "AUSSEN", New Point3d(0, 0, 3), Nothing, Box(0, 0))
            Dim owner As BlockTableRecord = CType(ta.GetObject(outer.BlockTableRecord, OpenMode.ForWrite), BlockTableRecord)
            Insert(ta, doc, owner, "INNEN1", New Point3d(10, 0, 0), Nothing, Box(0, 0))
            Insert(ta, doc, owner, "INNEN2", Point3d.Origin, Nothing, Box(0, 5), Box(0, 7))
            CType(ta.GetObject(doc.Database.LayerZero, OpenMode.ForWrite), LayerTableRecord).IsLocked = True
            Dim t2 As Transaction = ta
            Dim reps = IFCExport.BlkToIfcShapeRepresentation_Mit_Mehreren_Representations(t2, outer, store, building, ms)
            Assert.Equal(3, reps.Count)
            Assert.Equal({1, 1, 2}, reps.Select(Function(r) r.Items.Count).OrderBy(Function(n) n))
            ' Lowest corner of each brep: the nested reference at (10,0,0) inside the outer one at (0,0,3).
            Dim corners = reps.SelectMany(Function(r) r.Items).Cast(Of Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep).Select(
                Function(b)
                    Dim pts = b.Outer.CfsFaces.SelectMany(Function(f) CType(f.Bounds(0).Bound, Xbim.Ifc2x3.TopologyResource.IfcPolyLoop).Polygon).ToList()
                    Return pts.Min(Function(p) p.X) & "," & pts.Min(Function(p) p.Z)
                End Function)
            Assert.Contains("10,3", corners)
        End Using
    End Sub

    ''' <summary>The plan becomes room, slab, door, window and walls with the pieces above and below the openings.</summary>
    <Fact>
    Public Sub Job06_PlanToIfc()
        Dim doc As Document = NewDrawing()
        Host.PlanExample.DrawPlan(doc)
        Dim f As String = Path.Combine(TempDir(), "plan.ifc")
        Assert.True(TORTERIO_IFCFuncDefsForExternCalls.createIFC_from2DOENorm.exportGeomToIFC(f, doc))
        Dim store = Xbim.Ifc.IfcStore.Open(f)
        Assert.Single(store.Instances.OfType(Of Xbim.Ifc2x3.ProductExtension.IfcSpace))
        Assert.Single(store.Instances.OfType(Of Xbim.Ifc2x3.SharedBldgElements.IfcSlab))
        Assert.Single(store.Instances.OfType(Of Xbim.Ifc2x3.SharedBldgElements.IfcDoor))
        Assert.Single(store.Instances.OfType(Of Xbim.Ifc2x3.SharedBldgElements.IfcWindow))
        ' The wall, the piece above the door, below and above the window: base and height.
        Dim spans = store.Instances.OfType(Of Xbim.Ifc2x3.SharedBldgElements.IfcWall).Select(
            Function(w)
                Dim s As Xbim.Ifc2x3.GeometricModelResource.IfcExtrudedAreaSolid = w.Representation.Representations(0).Items(0)
                Return Math.Round(s.Position.Location.Z, 3) & "+" & Math.Round(CDbl(s.Depth), 3)
            End Function).OrderBy(Function(s) s)
        Assert.Equal({"0+0.9", "0+3", "1.9+1.1", "2+1"}, spans)
    End Sub

    ''' <summary>Both dialogs return the chosen file and remember it.</summary>
    <Fact>
    Public Sub Job07_FileDialogs()
        Dim target As String = Path.Combine(TempDir(), "neu.ifc"), r As String = Nothing
        Setting("IFCFileSelectedPreviously", "")
        WithDialogs(target, Sub() r = TORTERIO_IFCFuncDefsForExternCalls.getSaveFileName("DE"))
        Assert.Equal(target, r)
        Assert.Equal(target, Setting("IFCFileSelectedPreviously"))
        WithDialogs(DataFile("model.ifc"), Sub() r = TORTERIO_IFCFuncDefsForExternCalls.getImportFileName("EN"))
        Assert.Equal(DataFile("model.ifc"), r)
        Assert.Equal(DataFile("model.ifc"), Setting("IFCFileSelectedPreviously"))
    End Sub

    ''' <summary>One drawing layer per presentation layer assignment.</summary>
    <Fact>
    Public Sub Job08_IfcLayers()
        Dim doc As Document = NewDrawing()
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            TORTERIO_IFC.IfcLayerToAcad(Xbim.Ifc.IfcStore.Open(DataFile("model.ifc")), ta, doc.Database)
            ta.Commit()
        End Using
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim lt As LayerTable = CType(ta.GetObject(doc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
            Dim names = lt.Cast(Of ObjectId).Select(Function(id) CType(ta.GetObject(id, OpenMode.ForRead), LayerTableRecord).Name)
            Assert.Equal({"0", "A-Tuer", "A-Wand"}, names.OrderBy(Function(n) n, StringComparer.Ordinal))
        End Using
    End Sub

    ''' <summary>The faces cover the solid (its area), moved by the matrix; the picked solid gets yellow faces.</summary>
    <Fact>
    Public Sub Job09_Mesh()
        ' Face area from the diagonals; a triangle repeats its third corner.
        Dim area = Function(f As Face) 0.5 * (f.GetVertexAt(2) - f.GetVertexAt(0)).CrossProduct(f.GetVertexAt(3) - f.GetVertexAt(1)).Length
        Dim faces = MeshCreator.MeshFromSolid(Box(0, 0), 1000, Matrix3d.Displacement(New Vector3d(5, 0, 0)))
        Assert.Equal(10.0, faces.Sum(area), 6)
        Assert.All(faces, Sub(f) Assert.InRange(f.GetVertexAt(0).X, 5.0, 6.0))

        Dim doc As Document = NewDrawing()
        Dim id As ObjectId
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim s As Solid3d = Box(0, 0)
            Add(ta, ModelSpace(ta, doc), s)
            id = s.ObjectId
            ta.Commit()
        End Using
        Dim oldIn As TextReader = Console.In
        Console.SetIn(New StringReader(id.ToString & vbLf))
        Try
            MeshCreator.MeshFromSolid_OriginalCode()
        Finally
            Console.SetIn(oldIn)
        End Try
        Dim added = Ents(doc).OfType(Of Face).ToList()
        Assert.Equal(10.0, added.Sum(area), 6)
        Assert.All(added, Sub(f) Assert.Equal(2, f.ColorIndex))
    End Sub

    ''' <summary>The edges of an L-shaped region chain into one polyline back to its start.</summary>
    <Fact>
    Public Sub Job10_RegionToPolyline()
        Dim corners = {New Point2d(0, 0), New Point2d(3, 0), New Point2d(3, 1), New Point2d(1, 1), New Point2d(1, 2), New Point2d(0, 2)}
        Dim pl As New Polyline With {.Closed = True}
        For Each c In corners
            pl.AddVertexAt(pl.NumberOfVertices, c, 0, 0, 0)
        Next
        Dim parts As New DBObjectCollection
        Surface.CreateFrom(pl).Explode(parts)
        Dim res = CadHelper.RegionHelper.PolylineFromRegion(parts.OfType(Of Region).Single())
        Dim outline As Polyline = Assert.IsType(Of Polyline)(res.Cast(Of DBObject).Single())
        Dim pts = Enumerable.Range(0, outline.NumberOfVertices).Select(Function(i) outline.GetPoint3dAt(i)).ToList()
        Assert.Equal(7, pts.Count)
        Assert.True(pts(0).DistanceTo(pts(6)) < 0.000001)
        Assert.All(corners, Sub(c) Assert.Contains(pts, Function(p) p.DistanceTo(New Point3d(c.X, c.Y, 0)) < 0.000001))
    End Sub

    ''' <summary>An error logged during a command shows in the message window.</summary>
    <Fact>
    Public Sub Job11_Messages()
        LoadPlugIn()
        NewDrawing()
        Dim before As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.msgtDEBUG_ALL)
        Dim dir As String = TempDir(), cwd As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Dim texts As List(Of String)
        Try
            texts = WithDialogs(Nothing, Sub() Host.Host.RunCommand("TORTERIO_IFCExport"))
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Assert.True(TORTERIOMessaging.MessagesErrOccured(before))
        Assert.Contains(texts, Function(t) t.StartsWith("Meldungen") AndAlso t.Contains("Fehler beim Erstellen der IFC-Datei!"))
    End Sub
End Class

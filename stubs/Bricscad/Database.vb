' Plain stand-in for the BricsCAD .NET API: colors and the drawing database (Teigha.Colors, Teigha.DatabaseServices).
Imports System.Collections
Imports Teigha.Geometry

Namespace Teigha.Colors
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>An index color, a true color, ByLayer or ByBlock; equal by value.</summary>
    Public NotInheritable Class Color
        Private ReadOnly m As ColorMethod, idx As Short, rgb As Integer()
        Private Shared ReadOnly Aci As Integer()() = {({0, 0, 0}), ({255, 0, 0}), ({255, 255, 0}), ({0, 255, 0}), ({0, 255, 255}),
            ({0, 0, 255}), ({255, 0, 255}), ({255, 255, 255}), ({128, 128, 128}), ({192, 192, 192})}
        Private Sub New(m As ColorMethod, idx As Short, rgb As Integer())
            Me.m = m : Me.idx = idx : Me.rgb = rgb
        End Sub
        ''' <summary>Index 256 gives ByLayer, 0 ByBlock.</summary>
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            If index = 256 Then method = ColorMethod.ByLayer
            If index = 0 Then method = ColorMethod.ByBlock
            Return New Color(method, index, If(index > 0 AndAlso index < Aci.Length, Aci(index), Aci(8)))
        End Function
        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, -1, {CInt(red), green, blue})
        End Function
        Public Shared Function FromColor(c As System.Drawing.Color) As Color
            Return FromRgb(c.R, c.G, c.B)
        End Function
        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return m
            End Get
        End Property
        ''' <summary>For a true color the nearest of the first index colors.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                If m <> ColorMethod.ByColor Then Return idx
                Return CShort(Enumerable.Range(1, 9).OrderBy(Function(i) Enumerable.Range(0, 3).Sum(Function(k) (Aci(i)(k) - rgb(k)) ^ 2)).First())
            End Get
        End Property
        Public Shared Operator =(a As Color, b As Color) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.ToString = b.ToString
        End Operator
        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is Color AndAlso Me = CType(o, Color)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return ToString.GetHashCode
        End Function
        Public Overrides Function ToString() As String
            Select Case m
                Case ColorMethod.ByLayer : Return "BYLAYER"
                Case ColorMethod.ByBlock : Return "BYBLOCK"
                Case ColorMethod.ByColor : Return rgb(0) & "," & rgb(1) & "," & rgb(2)
                Case Else : Return idx.ToString
            End Select
        End Function
    End Class

    ''' <summary>Transparency by alpha; Nothing means ByLayer.</summary>
    Public Structure Transparency
        Private ReadOnly a As Byte, isSet As Boolean
        Public Sub New(alpha As Byte)
            a = alpha : isSet = True
        End Sub
        Public Overrides Function ToString() As String
            Return If(isSet, "(" & a & ")", "ByLayer")
        End Function
    End Structure
End Namespace

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    ''' <summary>
    ''' Id of an object in a database: a number from a process-wide counter (ToString prints it) and the object itself.
    ''' </summary>
    Public Structure ObjectId
        Friend ReadOnly N As Long, O As DBObject
        Friend Sub New(n As Long, o As DBObject)
            Me.N = n : Me.O = o
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return O Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return O IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return O IsNot Nothing AndAlso O.IsErased
            End Get
        End Property
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.N = b.N
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.N <> b.N
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso CType(o, ObjectId).N = N
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return N.GetHashCode
        End Function
        Public Overrides Function ToString() As String
            Return N.ToString
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    ''' <summary>A list of objects; For Each runs over a copy, so the loop may remove items.</summary>
    Public Class DBObjectCollection
        Inherits List(Of DBObject)
        Public Shadows Function GetEnumerator() As IEnumerator(Of DBObject)
            Return ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Base of all database objects. Dispose only marks the wrapper; Transaction.GetObject hands it back undisposed.
    ''' </summary>
    Public Class DBObject
        Implements IDisposable
        Friend Shared LastNo As Long
        Friend Db As Database, Owner As DBObject, Id_ As ObjectId, Erased As Boolean, Disposed As Boolean
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return Id_
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return Id_
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Disposed
            End Get
        End Property
        Public Sub [Erase]()
            Erased = True
        End Sub
        ''' <summary>False brings an erased object back.</summary>
        Public Sub [Erase](erasing As Boolean)
            Erased = erasing
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub
        ''' <summary>A copy outside any database; subclasses copy their lists and owned objects.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            c.Db = Nothing : c.Owner = Nothing : c.Id_ = Nothing : c.Erased = False : c.Disposed = False
            c.CopyDeep()
            Return c
        End Function
        Friend Overridable Sub CopyDeep()
        End Sub
        ''' <summary>Objects owned by this one (entities of a block, vertices, attributes, records).</summary>
        Friend Overridable Function Kids() As IEnumerable(Of DBObject)
            Return {}
        End Function
        ''' <summary>Puts the object and what it owns into the database with new ids.</summary>
        Friend Sub Register(d As Database, own As DBObject)
            Owner = own
            If d Is Nothing OrElse Db IsNot Nothing Then Return
            Db = d : LastNo += 1 : Id_ = New ObjectId(LastNo, Me) : d.Objs(LastNo) = Me
            OnRegister()
            For Each k As DBObject In Kids()
                k.Register(d, Me)
            Next
        End Sub
        Friend Overridable Sub OnRegister()
        End Sub
        ''' <summary>Ids of the live objects of a list.</summary>
        Friend Shared Function Live(Of T As DBObject)(l As IEnumerable(Of T)) As IEnumerator
            Return l.Where(Function(o) Not o.Erased).Select(Function(o) o.Id_).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Opens objects and records the ones added; Dispose without Commit erases those again.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly tm As TransactionManager, added As New List(Of DBObject)
        Private done As Boolean
        Friend Sub New(tm As TransactionManager)
            Me.tm = tm
        End Sub
        ''' <summary>The object of the id, reopened; throws for a null or erased id, and for writing an entity on a locked layer.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            ' Failures here throw InvalidOperationException with the status name in the message.
            ' The library throws its own runtime exception carrying an error status, so code
            ' catching that type behaves differently with this stub.
            If id.IsNull Then Throw New InvalidOperationException("eNullObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased: " & id.ToString)
            Dim ent As Entity = TryCast(id.O, Entity)
            If mode = OpenMode.ForWrite AndAlso ent IsNot Nothing AndAlso Not ent.LayerId.IsNull AndAlso CType(ent.LayerId.O, LayerTableRecord).IsLocked Then
                Throw New InvalidOperationException("eOnLockedLayer: " & id.ToString)
            End If
            id.O.Disposed = False
            Return id.O
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then added.Add(obj) Else added.Remove(obj)
        End Sub
        ''' <summary>Keeps the added objects; inside an outer transaction they then belong to it.</summary>
        Public Sub Commit()
            If done Then Throw New InvalidOperationException("Transaction ended")
            done = True : tm.Active.Remove(Me)
            If tm.Active.Count > 0 Then tm.Active.Last().added.AddRange(added)
        End Sub
        ''' <summary>
        ''' Aborting only marks the added objects erased. They keep their numbers in the database,
        ''' and GetObject with openErased still returns them. The library rolls the additions back
        ''' instead.
        ''' </summary>
        Public Sub Abort()
            If done Then Return
            done = True : tm.Active.Remove(Me)
            For Each o As DBObject In added
                o.Erased = True
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    Public Class TransactionManager
        Friend Active As New List(Of Transaction)
        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Active.Add(t)
            Return t
        End Function
    End Class

    ''' <summary>A drawing: a block table with model space and a layer table with layer "0".</summary>
    Public Class Database
        Implements IDisposable
        Friend Objs As New Dictionary(Of Long, DBObject)
        Private ReadOnly bt As New BlockTable, lt As New LayerTable, tm As New TransactionManager
        Public Sub New()
            bt.Register(Me, Nothing) : lt.Register(Me, Nothing)
            ' Only model space is created. A new drawing in the library also has paper space block
            ' records, which code iterating the block table would meet there.
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            lt.Add(New LayerTableRecord With {.Name = "0"})
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return tm
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return bt.Id
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return lt.Id
            End Get
        End Property
        Public ReadOnly Property LayerZero As ObjectId
            Get
                Return lt("0")
            End Get
        End Property
        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return CType(bt(BlockTableRecord.ModelSpace).O, BlockTableRecord)
            End Get
        End Property
        ''' <summary>
        ''' Empty body here. The library's Database releases the underlying drawing on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Named records; names compare case-insensitively, erased records are left out.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend Recs As New List(Of SymbolTableRecord)
        Private Function Find(name As String) As SymbolTableRecord
            Return Recs.FirstOrDefault(Function(r) Not r.Erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r As SymbolTableRecord = Find(name)
                ' A missing name throws KeyNotFoundException here, where the library throws its
                ' runtime exception.
                If r Is Nothing Then Throw New KeyNotFoundException(name)
                Return r.Id
            End Get
        End Property
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & record.Name)
            Recs.Add(record)
            record.Register(Db, Me)
            Return record.Id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Live(Recs)
        End Function
        Friend Overrides Function Kids() As IEnumerable(Of DBObject)
            Return Recs
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 7)
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean
        Public Property IsLocked As Boolean
        Public Property IsPlottable As Boolean = True
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Public Property Transparency As Teigha.Colors.Transparency
        Public Property Description As String = ""
    End Class

    ''' <summary>A block definition: For Each gives the ids of its live entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Friend Ents As New List(Of Entity)
        Public Property Origin As Point3d
        Public Function AppendEntity(ent As Entity) As ObjectId
            Ents.Add(ent)
            ent.Register(Db, Me)
            Return ent.Id
        End Function
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Ents.Any(Function(e) TypeOf e Is AttributeDefinition AndAlso Not e.Erased)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Live(Ents)
        End Function
        Friend Overrides Function Kids() As IEnumerable(Of DBObject)
            Return Ents
        End Function
    End Class
End Namespace

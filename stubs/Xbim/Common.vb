' Small replacement for the xBIM IFC toolkit: entity base, attribute map, transactions, geometry values.
Imports System.Collections
Imports System.Reflection
Imports Xbim.Ifc

Namespace Xbim.Common
    ''' <summary>Base of every IFC entity: its label in the model and the model.</summary>
    Public MustInherit Class StepEntity
        Public Property EntityLabel As Integer
        Public Property Model As IfcStore
    End Class

    ''' <summary>Marks an explicit attribute with its 1-based position in the STEP attribute list; Derived writes *.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class AttrAttribute : Inherits Attribute
        Public ReadOnly Index As Integer, Derived As Boolean
        Friend Prop As PropertyInfo
        Public Sub New(index As Integer, Optional derived As Boolean = False)
            Me.Index = index : Me.Derived = derived
        End Sub
        Private Shared ReadOnly Cache As New Dictionary(Of Type, List(Of AttrAttribute))
        ''' <summary>The attributes of a type in schema order (inherited ones first).</summary>
        Friend Shared Function Meta(t As Type) As List(Of AttrAttribute)
            SyncLock Cache
                Dim m As List(Of AttrAttribute) = Nothing
                If Not Cache.TryGetValue(t, m) Then
                    m = New List(Of AttrAttribute)
                    For Each p In t.GetProperties()
                        Dim a = p.GetCustomAttribute(Of AttrAttribute)()
                        If a IsNot Nothing Then a.Prop = p : m.Add(a)
                    Next
                    m.Sort(Function(x, y) x.Index.CompareTo(y.Index))
                    Cache(t) = m
                End If
                Return m
            End SyncLock
        End Function
    End Class

    ''' <summary>A defined type (IfcLabel, IfcPositiveLengthMeasure ...): Raw is its underlying value, Nothing when absent.</summary>
    Public Interface IExpressValue
        Function Raw() As Object
    End Interface

    Public Interface ITransaction : Inherits IDisposable
        Sub Commit()
        Sub RollBack()
    End Interface

    ''' <summary>The entities of a model, in creation order.</summary>
    Public Class EntityCollection : Implements IEnumerable(Of StepEntity)
        Friend ReadOnly Items As New List(Of StepEntity)
        Friend NextLabel As Integer = 1
        Private ReadOnly Store As IfcStore
        Friend Sub New(s As IfcStore)
            Store = s
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        ''' <summary>Creates an entity with the next label; IfcRoot descendants get a new GlobalId.</summary>
        Public Function [New](Of T As {StepEntity, New})() As T
            ' Nothing here checks for a running transaction. In xBIM, creating an entity or
            ' setting an attribute outside a transaction throws, so code that leaves out
            ' BeginTransaction works against this stub but would fail against the library.
            Dim e As New T
            Add(e, NextLabel)
            Dim r = TryCast(e, Xbim.Ifc2x3.Kernel.IfcRoot)
            If r IsNot Nothing Then r.GlobalId = Xbim.Ifc2x3.UtilityResource.IfcGloballyUniqueId.NewId()
            Return e
        End Function
        Friend Sub Add(e As StepEntity, label As Integer)
            e.EntityLabel = label : e.Model = Store : Items.Add(e)
            NextLabel = Math.Max(NextLabel, label + 1)
        End Sub
        Public Function OfType(Of T)() As IEnumerable(Of T)
            Return Items.OfType(Of T)()
        End Function
        Public Function GetEnumerator() As IEnumerator(Of StepEntity) Implements IEnumerable(Of StepEntity).GetEnumerator
            Return Items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Snapshot of all attribute values and list contents; RollBack restores them and drops newer entities.</summary>
    Friend Class StoreTransaction : Implements ITransaction
        Private ReadOnly Col As EntityCollection, NextLabel As Integer
        Private Done As Boolean
        Private ReadOnly Snap As New Dictionary(Of StepEntity, Object())
        Friend Sub New(c As EntityCollection)
            Col = c : NextLabel = c.NextLabel
            For Each e In c.Items
                Dim m = AttrAttribute.Meta(e.GetType()), a(m.Count - 1) As Object
                For i = 0 To m.Count - 1
                    Dim v = m(i).Prop.GetValue(e)
                    a(i) = If(TypeOf v Is IList, CType(v, IList).Cast(Of Object).ToArray(), v)
                Next
                Snap(e) = a
            Next
        End Sub
        Public Sub Commit() Implements ITransaction.Commit
            Done = True
        End Sub
        Public Sub RollBack() Implements ITransaction.RollBack
            If Done Then Return
            Done = True
            Col.Items.RemoveAll(Function(e) Not Snap.ContainsKey(e))
            Col.NextLabel = NextLabel
            For Each kv In Snap
                Dim m = AttrAttribute.Meta(kv.Key.GetType())
                For i = 0 To m.Count - 1
                    Dim p = m(i).Prop
                    If GetType(IList).IsAssignableFrom(p.PropertyType) Then
                        Dim l = CType(p.GetValue(kv.Key), IList)
                        l.Clear()
                        For Each x In CType(kv.Value(i), Object()) : l.Add(x) : Next
                    Else
                        p.SetValue(kv.Key, kv.Value(i))
                    End If
                Next
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            RollBack()
        End Sub
    End Class
End Namespace

Namespace Xbim.Common.Geometry
    Public Structure XbimPoint3D
        Public X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure XbimVector3D
        Public X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared Function Multiply(d As Double, v As XbimVector3D) As XbimVector3D
            Return New XbimVector3D(d * v.X, d * v.Y, d * v.Z)
        End Function
        Public Function DotProduct(v As XbimVector3D) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As XbimVector3D) As XbimVector3D
            Return New XbimVector3D(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        ''' <summary>The vector scaled to length 1 (unchanged when zero).</summary>
        Public Function Normalized() As XbimVector3D
            Dim l = Math.Sqrt(DotProduct(Me))
            Return If(l = 0, Me, Multiply(1 / l, Me))
        End Function
        Public Shared Operator -(a As XbimVector3D, b As XbimVector3D) As XbimVector3D
            Return New XbimVector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    ''' <summary>Affine matrix: the images of the unit axes (rows M1x, M2x, M3x) and the offset.
    ''' (A * B).Transform(p) = A.Transform(B.Transform(p)).</summary>
    Public Structure XbimMatrix3D
        ''' <summary>
        ''' Only the 3x3 part and the offset are held. xBIM's XbimMatrix3D is a full 4x4 matrix that
        ''' also has M14, M24, M34 and M44.
        ''' </summary>
        Public M11, M12, M13, M21, M22, M23, M31, M32, M33, OffsetX, OffsetY, OffsetZ As Double
        Public Sub New(x As XbimVector3D, y As XbimVector3D, z As XbimVector3D, o As XbimPoint3D)
            M11 = x.X : M12 = x.Y : M13 = x.Z : M21 = y.X : M22 = y.Y : M23 = y.Z
            M31 = z.X : M32 = z.Y : M33 = z.Z : OffsetX = o.X : OffsetY = o.Y : OffsetZ = o.Z
        End Sub
        Public Shared ReadOnly Property Identity As XbimMatrix3D
            Get
                Return New XbimMatrix3D(New XbimVector3D(1, 0, 0), New XbimVector3D(0, 1, 0), New XbimVector3D(0, 0, 1), New XbimPoint3D())
            End Get
        End Property
        ''' <summary>Transforms a vector (no translation).</summary>
        Public Function Transform(v As XbimVector3D) As XbimVector3D
            Return New XbimVector3D(v.X * M11 + v.Y * M21 + v.Z * M31, v.X * M12 + v.Y * M22 + v.Z * M32, v.X * M13 + v.Y * M23 + v.Z * M33)
        End Function
        ''' <summary>Transforms a point (with translation).</summary>
        Public Function Transform(p As XbimPoint3D) As XbimPoint3D
            Dim v = Transform(New XbimVector3D(p.X, p.Y, p.Z))
            Return New XbimPoint3D(v.X + OffsetX, v.Y + OffsetY, v.Z + OffsetZ)
        End Function
        ''' <summary>
        ''' The product applies b first and a last, as the summary states. xBIM's XbimMatrix3D
        ''' follows the row-vector convention of WPF's Matrix3D, where a point transformed by a * b
        ''' goes through a first, so a product written for this stub comes out in the reverse order
        ''' in xBIM.
        ''' </summary>
        Public Shared Operator *(a As XbimMatrix3D, b As XbimMatrix3D) As XbimMatrix3D
            Return New XbimMatrix3D(a.Transform(New XbimVector3D(b.M11, b.M12, b.M13)), a.Transform(New XbimVector3D(b.M21, b.M22, b.M23)),
                                    a.Transform(New XbimVector3D(b.M31, b.M32, b.M33)), a.Transform(New XbimPoint3D(b.OffsetX, b.OffsetY, b.OffsetZ)))
        End Operator
    End Structure
End Namespace

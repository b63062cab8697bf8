' Small replacement for the xBIM IFC toolkit: the model store, STEP (ISO 10303-21) read/write, ifcXML write, placements.
Imports System.Collections
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.Kernel

Namespace Xbim.IO
    ''' <summary>
    ''' This stub has only these two storage types, while xBIM's IfcStorageType also offers zipped
    ''' IFC and its own database format.
    ''' </summary>
    Public Enum IfcStorageType
        Ifc
        IfcXml
    End Enum
End Namespace

Namespace Xbim.Ifc
    ''' <summary>An IFC2X3 model: its entities, transactions, STEP and ifcXML files.</summary>
    Public Class IfcStore
        Implements IDisposable
        Public ReadOnly Property Instances As EntityCollection
        Public Sub New()
            Instances = New EntityCollection(Me)
        End Sub
        ''' <summary>Reads an IFC2X3 STEP file; entities of types not held are skipped, references to them read Nothing.</summary>
        Public Shared Function Open(path As String) As IfcStore
            ' This stub parses every file as STEP text, so an ifcXML or zipped file fails the
            ' ISO-10303-21 check and throws InvalidDataException, whereas xBIM picks its reader
            ' from the file's extension.
            Return New StepReader(File.ReadAllText(path)).Read()
        End Function
        Public Function BeginTransaction(Optional name As String = "") As ITransaction
            Return New StoreTransaction(Instances)
        End Function
        Public Sub SaveAs(path As String, Optional storageType As Xbim.IO.IfcStorageType = Xbim.IO.IfcStorageType.Ifc)
            ' Any storage type other than IfcXml is written as STEP here, so a zipped or database
            ' format cannot be produced through this stub.
            If storageType = Xbim.IO.IfcStorageType.IfcXml Then StepWriter.WriteXml(Me, path) Else StepWriter.WriteStep(Me, path)
        End Sub
        ''' <summary>Closes the model: its entities are released.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Instances.Items.Clear()
        End Sub
    End Class

    Friend Class StepRef
        Public Label As Integer
    End Class
    Friend Class StepEnum
        Public Name As String
    End Class
    Friend Class StepTyped
        Public Name As String, Value As Object
    End Class

    ''' <summary>Parses the DATA section (#n=NAME(...);) and maps the values onto the attributes of the entity classes.</summary>
    Friend Class StepReader
        Private ReadOnly S As String
        Private P As Integer
        Private Shared ReadOnly Derived As New Object
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly Entities As Dictionary(Of String, Type) = Types(Function(t) t.IsSubclassOf(GetType(StepEntity)) AndAlso Not t.IsAbstract)
        Private Shared ReadOnly Defined As Dictionary(Of String, Type) = Types(Function(t) t.IsValueType AndAlso GetType(IExpressValue).IsAssignableFrom(t))
        Private ReadOnly Labels As New Dictionary(Of Integer, StepEntity)

        Private Shared Function Types(f As Func(Of Type, Boolean)) As Dictionary(Of String, Type)
            Return GetType(StepEntity).Assembly.GetTypes().Where(f).ToDictionary(Function(t) t.Name.ToUpperInvariant())
        End Function
        Friend Sub New(text As String)
            S = text
        End Sub

        Friend Function Read() As IfcStore
            Ws()
            If Not S.Substring(P).StartsWith("ISO-10303-21") Then Throw New InvalidDataException("Keine IFC-Datei im STEP-Format (ISO-10303-21).")
            P = S.IndexOf("DATA;", P)
            If P < 0 Then Throw New InvalidDataException("STEP-Datei ohne DATA-Abschnitt.")
            P += 5
            Dim store As New IfcStore, pending As New List(Of Tuple(Of StepEntity, List(Of Object)))
            Do
                Ws()
                If P >= S.Length OrElse S(P) <> "#"c Then Exit Do
                P += 1
                Dim label = CInt(Num()), t As Type = Nothing
                Ws() : P += 1 : Ws()
                Dim name = Ident()
                Dim args = Lst()
                Ws() : P += 1
                If Entities.TryGetValue(name, t) Then
                    Dim e = CType(Activator.CreateInstance(t), StepEntity)
                    store.Instances.Add(e, label) : Labels(label) = e
                    pending.Add(Tuple.Create(e, args))
                End If
            Loop
            For Each x In pending
                For Each a In AttrAttribute.Meta(x.Item1.GetType())
                    If a.Index <= x.Item2.Count Then Assign(x.Item1, a.Prop, x.Item2(a.Index - 1))
                Next
            Next
            Return store
        End Function

        Private Sub Ws()
            Do While P < S.Length
                If Char.IsWhiteSpace(S(P)) Then
                    P += 1
                ElseIf String.CompareOrdinal(S, P, "/*", 0, 2) = 0 Then
                    Dim e = S.IndexOf("*/", P + 2)
                    P = If(e < 0, S.Length, e + 2)
                Else
                    Exit Do
                End If
            Loop
        End Sub
        Private Function Ident() As String
            Dim st = P
            Do While P < S.Length AndAlso (Char.IsLetterOrDigit(S(P)) OrElse S(P) = "_"c) : P += 1 : Loop
            Return S.Substring(st, P - st).ToUpperInvariant()
        End Function
        Private Function Num() As Double
            Dim st = P
            Do While P < S.Length AndAlso (Char.IsDigit(S(P)) OrElse ".+-Ee".IndexOf(S(P)) >= 0) : P += 1 : Loop
            Return Double.Parse(S.Substring(st, P - st).Replace(".E", ".0E").Replace(".e", ".0e"), NumberStyles.Float, Inv)
        End Function
        ''' <summary>A parenthesised list; also swallows complex instances (A(..)B(..)).</summary>
        Private Function Lst() As List(Of Object)
            Dim l As New List(Of Object)
            Ws() : P += 1
            Do
                Ws()
                If S(P) = ")"c Then P += 1 : Return l
                l.Add(Val())
                Ws()
                If S(P) = ","c Then P += 1
            Loop
        End Function
        Private Function Val() As Object
            Dim c = S(P)
            Select Case c
                Case "$"c : P += 1 : Return Nothing
                Case "*"c : P += 1 : Return Derived
                Case "#"c : P += 1 : Return New StepRef With {.Label = CInt(Num())}
                Case "("c : Return Lst()
                Case "."c
                    Dim e = S.IndexOf("."c, P + 1)
                    Dim r = New StepEnum With {.Name = S.Substring(P + 1, e - P - 1).ToUpperInvariant()}
                    P = e + 1 : Return r
                Case "'"c, """"c
                    Dim b As New StringBuilder
                    P += 1
                    Do
                        Dim e = S.IndexOf(c, P)
                        b.Append(S, P, e - P) : P = e + 1
                        If P < S.Length AndAlso S(P) = c Then b.Append(c) : P += 1 Else Exit Do
                    Loop
                    Return Decode(b.ToString())
            End Select
            If Char.IsDigit(c) OrElse c = "-"c OrElse c = "+"c Then Return Num()
            Dim n = Ident()
            Dim v = Lst()
            Return New StepTyped With {.Name = n, .Value = If(v.Count > 0, v(0), Nothing)}
        End Function
        ''' <summary>Decodes \X2\hhhh..\X0\, \X\hh, \S\c and \\ in a STEP string.</summary>
        Private Shared Function Decode(t As String) As String
            If t.IndexOf("\"c) < 0 Then Return t
            Dim b As New StringBuilder, i = 0
            Do While i < t.Length
                If t(i) <> "\"c Then
                    b.Append(t(i)) : i += 1
                ElseIf String.CompareOrdinal(t, i, "\X2\", 0, 4) = 0 Then
                    i += 4
                    Do While i + 4 <= t.Length AndAlso t(i) <> "\"c
                        b.Append(ChrW(Convert.ToInt32(t.Substring(i, 4), 16))) : i += 4
                    Loop
                    i += 4
                ElseIf String.CompareOrdinal(t, i, "\X\", 0, 3) = 0 Then
                    b.Append(ChrW(Convert.ToInt32(t.Substring(i + 3, 2), 16))) : i += 5
                ElseIf String.CompareOrdinal(t, i, "\S\", 0, 3) = 0 Then
                    b.Append(ChrW(AscW(t(i + 3)) + 128)) : i += 4
                Else
                    b.Append("\"c) : i += If(i + 1 < t.Length AndAlso t(i + 1) = "\"c, 2, 1)
                End If
            Loop
            Return b.ToString()
        End Function

        Private Sub Assign(e As StepEntity, p As Reflection.PropertyInfo, v As Object)
            If GetType(IList).IsAssignableFrom(p.PropertyType) Then
                Dim l = CType(p.GetValue(e), IList), et = p.PropertyType.GetGenericArguments()(0)
                If TypeOf v Is List(Of Object) Then
                    For Each x In CType(v, List(Of Object))
                        Dim o = Conv(x, et)
                        If o IsNot Nothing OrElse Not et.IsValueType Then l.Add(o)
                    Next
                End If
            Else
                Dim o = Conv(v, p.PropertyType)
                If o IsNot Nothing Then p.SetValue(e, o)
            End If
        End Sub
        ''' <summary>Converts a parsed value to the attribute's type; Nothing when absent or not fitting.</summary>
        Private Function Conv(v As Object, t As Type) As Object
            If v Is Nothing OrElse v Is Derived Then Return Nothing
            Dim u = If(Nullable.GetUnderlyingType(t), t), dt As Type = Nothing
            If TypeOf v Is StepRef Then
                Dim e As StepEntity = Nothing
                Return If(Labels.TryGetValue(CType(v, StepRef).Label, e) AndAlso u.IsInstanceOfType(e), e, Nothing)
            End If
            If TypeOf v Is StepTyped Then
                Dim tv = CType(v, StepTyped)
                If u Is GetType(Object) AndAlso Defined.TryGetValue(tv.Name, dt) Then u = dt
                Return Conv(tv.Value, u)
            End If
            If GetType(IExpressValue).IsAssignableFrom(u) Then
                Dim r = Conv(v, u.GetConstructors()(0).GetParameters()(0).ParameterType)
                Return If(r Is Nothing, Nothing, Activator.CreateInstance(u, r))
            End If
            If TypeOf v Is StepEnum Then
                Dim n = CType(v, StepEnum).Name
                If u Is GetType(Boolean) OrElse u Is GetType(Object) Then Return If(n = "T", True, If(n = "F", CObj(False), Nothing))
                Return If(u.IsEnum AndAlso [Enum].IsDefined(u, n), [Enum].Parse(u, n), Nothing)
            End If
            If u Is GetType(Object) OrElse u.IsInstanceOfType(v) Then Return v
            Try
                Return System.Convert.ChangeType(v, u, Inv)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>Writes a model as STEP (IFC2X3) or as ifcXML (one element per entity, references by id).</summary>
    Friend Class StepWriter
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Sub WriteStep(m As IfcStore, path As String)
            Dim b As New StringBuilder
            b.AppendLine("ISO-10303-21;").AppendLine("HEADER;")
            b.AppendLine("FILE_DESCRIPTION(('ViewDefinition [CoordinationView]'),'2;1');")
            b.AppendLine($"FILE_NAME({Str(System.IO.Path.GetFileName(path))},'{DateTime.Now:yyyy-MM-ddTHH:mm:ss}',(''),(''),'CYSALIN','CYSALIN','');")
            b.AppendLine("FILE_SCHEMA(('IFC2X3'));").AppendLine("ENDSEC;").AppendLine("DATA;")
            For Each e In m.Instances
                b.Append("#").Append(e.EntityLabel).Append("=").Append(e.GetType().Name.ToUpperInvariant()).Append("(")
                b.Append(String.Join(",", AttrAttribute.Meta(e.GetType()).Select(Function(a) If(a.Derived, "*", Val(a.Prop.GetValue(e), a.Prop.PropertyType))))).AppendLine(");")
            Next
            b.AppendLine("ENDSEC;").AppendLine("END-ISO-10303-21;")
            File.WriteAllText(path, b.ToString(), New UTF8Encoding(False))
        End Sub
        Private Shared Function Val(v As Object, decl As Type) As String
            If v Is Nothing Then Return "$"
            If TypeOf v Is StepEntity Then Return "#" & CType(v, StepEntity).EntityLabel
            If TypeOf v Is IExpressValue Then
                Dim r = CType(v, IExpressValue).Raw()
                If r Is Nothing Then Return "$"
                Return If(decl Is GetType(Object), v.GetType().Name.ToUpperInvariant() & "(" & Val(r, r.GetType()) & ")", Val(r, r.GetType()))
            End If
            If TypeOf v Is String Then Return Str(CStr(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), ".T.", ".F.")
            If TypeOf v Is [Enum] Then Return "." & v.ToString() & "."
            If TypeOf v Is Double Then Return Dbl(CDbl(v))
            If TypeOf v Is IList Then
                Dim l = CType(v, IList), et = If(v.GetType().IsGenericType, v.GetType().GetGenericArguments()(0), GetType(Object))
                Return If(l.Count = 0, "$", "(" & String.Join(",", l.Cast(Of Object).Where(Function(x) x IsNot Nothing).Select(Function(x) Val(x, et))) & ")")
            End If
            Return System.Convert.ToString(v, Inv)
        End Function
        Private Shared Function Dbl(d As Double) As String
            Dim s = d.ToString("R", Inv)
            If s.Contains("E") Then Return If(s.Contains("."), s, s.Replace("E", ".E"))
            Return If(s.Contains("."), s, s & ".")
        End Function
        ''' <summary>Quotes a string; '' for ', \\ for \, \X2\..\X0\ for characters beyond ASCII.</summary>
        Private Shared Function Str(t As String) As String
            Dim b As New StringBuilder("'")
            For Each ch In t
                If AscW(ch) > 126 OrElse AscW(ch) < 32 Then
                    b.Append("\X2\").Append(AscW(ch).ToString("X4")).Append("\X0\")
                Else
                    b.Append(If(ch = "'"c, "''", If(ch = "\"c, "\\", ch.ToString())))
                End If
            Next
            Return b.Append("'").ToString()
        End Function

        Private Const Ex = "urn:iso.org:standard:10303:part(28):version(2):xmlschema:common"
        Private Const Ns = "http://www.iai-tech.org/ifcXML/IFC2x3/FINAL"
        Friend Shared Sub WriteXml(m As IfcStore, path As String)
            Using w = XmlWriter.Create(path, New XmlWriterSettings With {.Indent = True})
                w.WriteStartElement("ex", "iso_10303_28", Ex)
                w.WriteAttributeString("version", "2.0")
                w.WriteStartElement("iso_10303_28_header", Ex)
                w.WriteElementString("name", Ex, System.IO.Path.GetFileName(path))
                w.WriteElementString("time_stamp", Ex, DateTime.Now.ToString("s"))
                w.WriteElementString("preprocessor_version", Ex, "CYSALIN")
                w.WriteEndElement()
                w.WriteStartElement("uos", Ns)
                w.WriteAttributeString("id", "uos_1")
                w.WriteAttributeString("configuration", "i_ifc2x3")
                For Each e In m.Instances
                    w.WriteStartElement(e.GetType().Name, Ns)
                    w.WriteAttributeString("id", "i" & e.EntityLabel)
                    For Each a In AttrAttribute.Meta(e.GetType())
                        Dim v = a.Prop.GetValue(e)
                        If a.Derived OrElse v Is Nothing OrElse (TypeOf v Is IExpressValue AndAlso CType(v, IExpressValue).Raw() Is Nothing) OrElse
                           (TypeOf v Is IList AndAlso CType(v, IList).Count = 0) Then Continue For
                        w.WriteStartElement(a.Prop.Name, Ns)
                        If TypeOf v Is IList Then
                            w.WriteAttributeString("ex", "cType", Ex, "list")
                            For Each x In CType(v, IList) : XItem(w, x) : Next
                        ElseIf TypeOf v Is StepEntity OrElse a.Prop.PropertyType Is GetType(Object) Then
                            XItem(w, v)
                        Else
                            w.WriteString(Txt(v))
                        End If
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteEndElement()
            End Using
        End Sub
        ''' <summary>An entity as reference element, a defined value as element of its type, others as wrapper elements.</summary>
        Private Shared Sub XItem(w As XmlWriter, x As Object)
            If TypeOf x Is StepEntity Then
                w.WriteStartElement(x.GetType().Name, Ns)
                w.WriteAttributeString("ref", "i" & CType(x, StepEntity).EntityLabel)
                w.WriteEndElement()
            ElseIf TypeOf x Is IExpressValue Then
                w.WriteElementString(x.GetType().Name, Ns, Txt(x))
            ElseIf x IsNot Nothing Then
                w.WriteElementString(If(TypeOf x Is Double, "double", "string") & "-wrapper", Ex, Txt(x))
            End If
        End Sub
        Private Shared Function Txt(v As Object) As String
            If TypeOf v Is IExpressValue Then v = CType(v, IExpressValue).Raw()
            If TypeOf v Is Boolean Then Return If(CBool(v), "true", "false")
            If TypeOf v Is [Enum] Then Return v.ToString().ToLowerInvariant()
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
            Return System.Convert.ToString(v, Inv)
        End Function
    End Class
End Namespace

Namespace Xbim.ModelGeometry.Scene
    Public Class TransformNode
        Public Property WorldMatrix As XbimMatrix3D
    End Class
    ''' <summary>World matrices of products from their IfcLocalPlacement chains.</summary>
    Public Class TransformGraph
        Private ReadOnly Store As Xbim.Ifc.IfcStore
        Private ReadOnly Nodes As New Dictionary(Of IfcProduct, TransformNode)
        Public Sub New(store As Xbim.Ifc.IfcStore)
            Me.Store = store
        End Sub
        Public Sub AddAllProducts()
            For Each p In Store.Instances.OfType(Of IfcProduct)() : AddProduct(p) : Next
        End Sub
        ''' <summary>Adds a node for the product when it has a local placement.</summary>
        Public Sub AddProduct(p As IfcProduct)
            Dim lp = TryCast(p.ObjectPlacement, IfcLocalPlacement)
            If lp IsNot Nothing Then Nodes(p) = New TransformNode With {.WorldMatrix = lp.World()}
        End Sub
        ''' <summary>The product's node, Nothing when it has none.</summary>
        Default Public ReadOnly Property Item(p As IfcProduct) As TransformNode
            Get
                Dim n As TransformNode = Nothing
                Nodes.TryGetValue(p, n)
                Return n
            End Get
        End Property
    End Class
End Namespace

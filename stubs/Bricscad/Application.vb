' Plain stand-in for the BricsCAD .NET API: application, documents, editor and runtime (console host).
Imports System.Collections
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Bricscad.ApplicationServices
    Public NotInheritable Class Application
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        ''' <summary>The host's application object, called late-bound (ZoomExtents).</summary>
        Public Shared ReadOnly Property AcadApplication As Object = New HostApplication
    End Class

    ''' <summary>The object behind Application.AcadApplication.</summary>
    Public Class HostApplication
        ''' <summary>Plain: prints the extents of the active drawing's model space.</summary>
        Public Sub ZoomExtents()
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return
            Dim p As List(Of Point3d) = doc.Database.ModelSpace.Ents.Where(Function(e) Not e.IsErased).SelectMany(Function(e) e.Pts()).ToList()
            Console.WriteLine(vbLf & "Zoom: " & If(p.Count = 0, "(leer)", Extents3d.Of_(p).ToString))
        End Sub
    End Class

    ''' <summary>The open drawings; Add opens a new empty one and makes it the active one.</summary>
    Public Class DocumentCollection
        Implements IEnumerable
        Private ReadOnly docs As New List(Of Document)
        Public Property MdiActiveDocument As Document
        Public Function Add(templateFileName As String) As Document
            Dim d As New Document(templateFileName)
            docs.Add(d) : MdiActiveDocument = d
            Return d
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return docs.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return docs.GetEnumerator()
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As Editor
        Friend Sub New(name As String)
            Me.Name = name : Editor = New Editor(Me)
        End Sub
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    ''' <summary>The command line on the console.</summary>
    Public Class Editor
        Public ReadOnly Property Document As ApplicationServices.Document
        Friend Sub New(d As ApplicationServices.Document)
            Document = d
        End Sub
        ''' <summary>Console.Write of String.Format; the text as is without arguments.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(If(parameter Is Nothing OrElse parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub
        ''' <summary>
        ''' Writes the prompt and reads one line: the number of an entity (as ObjectId.ToString prints it) of this drawing;
        ''' empty or end of input cancels; an entity of a class not allowed shows the reject message and asks again.
        ''' </summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Console.Write(options.Message & ": ")
                Dim s As String = Console.In.ReadLine()
                If String.IsNullOrWhiteSpace(s) Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
                Dim n As Long, o As DBObject = Nothing
                If Long.TryParse(s.Trim, n) AndAlso Document.Database.Objs.TryGetValue(n, o) AndAlso TypeOf o Is Entity AndAlso Not o.IsErased Then
                    If options.Allows(o.GetType) Then Return New PromptEntityResult(PromptStatus.OK, o.Id)
                    Console.WriteLine(options.RejectMessage)
                End If
            Loop
        End Function
    End Class

    Public Class PromptEntityOptions
        Private ReadOnly allowed As New List(Of Tuple(Of Type, Boolean))
        Public Property Message As String
        Public ReadOnly Property RejectMessage As String = ""
        Public Sub New(message As String)
            Me.Message = message
        End Sub
        Public Sub SetRejectMessage(message As String)
            _RejectMessage = message
        End Sub
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            allowed.Add(Tuple.Create(type, exactMatch))
        End Sub
        Friend Function Allows(t As Type) As Boolean
            Return allowed.Count = 0 OrElse allowed.Any(Function(a) If(a.Item2, a.Item1 Is t, a.Item1.IsAssignableFrom(t)))
        End Function
    End Class

    Public Class PromptEntityResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(status As PromptStatus, id As ObjectId)
            Me.Status = status : ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Private ids As ObjectId()
        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet With {.ids = ids}
        End Function
        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property
    End Class
End Namespace

Namespace Teigha.Runtime
    ''' <summary>What the host calls when it loads and unloads the plug-in.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Marks a sub as a command under its global name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

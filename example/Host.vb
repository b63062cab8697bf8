Imports System.IO
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

''' <summary>
''' The host's part, as BricsCAD plays it: opens a new empty drawing, loads CYSALIN.dll, starts its
''' extension application and runs the commands typed on the command line. "plan" as argument runs
''' the example of the public calls instead.
''' </summary>
Public Module Host
    Private m_Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    ' One instance of a command class per drawing, as the host keeps it.
    Private m_Instances As New Dictionary(Of Document, Dictionary(Of Type, Object))

    <STAThread>
    Public Sub Main(args As String())
        If args.Length > 0 AndAlso args(0) = "plan" Then
            PlanExample.Run()
            Return
        End If
        Dim doc As Document = Application.DocumentManager.Add("Drawing1")
        Dim app As IExtensionApplication = LoadPlugIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CYSALIN.dll"))
        Do
            Console.Write("Command: ")
            Dim line As String = Console.ReadLine()
            If String.IsNullOrEmpty(line) Then Exit Do
            If RunCommand(line.Trim) Then
                ListDrawing(Application.DocumentManager.MdiActiveDocument)
            Else
                Console.WriteLine("Unknown command")
            End If
        Loop
        app.Terminate()
    End Sub

    ''' <summary>
    ''' Loads the plug-in, creates and initializes its extension application and registers every
    ''' CommandMethod sub under its global name.
    ''' </summary>
    Public Function LoadPlugIn(file As String) As IExtensionApplication
        Dim asm As Assembly = Assembly.LoadFrom(file)
        Dim app As IExtensionApplication = Nothing
        For Each t As Type In asm.GetTypes()
            If app Is Nothing AndAlso GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                app = CType(Activator.CreateInstance(t), IExtensionApplication)
            End If
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
                Dim cmd As CommandMethodAttribute = m.GetCustomAttribute(Of CommandMethodAttribute)()
                If cmd IsNot Nothing Then m_Commands(cmd.GlobalName) = m
            Next
        Next
        If app IsNot Nothing Then app.Initialize()
        Return app
    End Function

    Public ReadOnly Property Commands As IEnumerable(Of String)
        Get
            Return m_Commands.Keys
        End Get
    End Property

    ''' <summary>
    ''' Runs the command of that name in the active drawing; False for an unknown name.
    ''' </summary>
    Public Function RunCommand(name As String) As Boolean
        Dim m As MethodInfo = Nothing
        If Not m_Commands.TryGetValue(name, m) Then Return False
        Dim target As Object = Nothing
        If Not m.IsStatic Then
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            If Not m_Instances.ContainsKey(doc) Then m_Instances(doc) = New Dictionary(Of Type, Object)
            If Not m_Instances(doc).TryGetValue(m.DeclaringType, target) Then
                target = Activator.CreateInstance(m.DeclaringType)
                m_Instances(doc)(m.DeclaringType) = target
            End If
        End If
        Try
            m.Invoke(target, Nothing)
        Catch ex As TargetInvocationException
            Console.WriteLine(ex.InnerException.ToString)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows the drawing as a plain host would: per block and layer, the count of each entity type
    ''' with the entities' ids.
    ''' </summary>
    Public Sub ListDrawing(doc As Document)
        Using ta As Transaction = doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each btrId As ObjectId In bt
                Dim btr As BlockTableRecord = CType(ta.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                Dim groups = btr.Cast(Of ObjectId)().Select(Function(id) CType(ta.GetObject(id, OpenMode.ForRead), Entity)).
                    GroupBy(Function(e) e.Layer & ": " & e.GetType().Name).OrderBy(Function(g) g.Key).ToList()
                If groups.Count = 0 Then Continue For
                Console.WriteLine(btr.Name)
                For Each g In groups
                    Console.WriteLine("  " & g.Key & " x" & g.Count & " (" & String.Join(", ", g.Select(Function(e) e.ObjectId.ToString)) & ")")
                Next
            Next
        End Using
    End Sub
End Module

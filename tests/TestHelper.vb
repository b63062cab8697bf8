Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' What the tests share: the data files, a new drawing as the active one, and the dialogs answered
''' from a timer while the code under test waits in them.
''' </summary>
Public Module TestHelper
    Public Function DataFile(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", name)
    End Function

    Public Function NewDrawing() As Bricscad.ApplicationServices.Document
        Return Bricscad.ApplicationServices.Application.DocumentManager.Add("Test")
    End Function

    ''' <summary>
    ''' Runs the action and answers every window it opens: a file dialog gets fileName and Open/Save
    ''' (Nothing: Cancel), any other window is closed. Returns the texts that the windows showed.
    ''' </summary>
    Public Function WithDialogs(fileName As String, action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick,
            Sub()
                For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray()
                    Dim all As List(Of Control) = AllControls(f).ToList()
                    texts.Add(f.Text & ": " & String.Join(" | ", all.Select(AddressOf ControlText)))
                    Dim ok As Button = all.OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open" OrElse b.Text = "Save")
                    If ok Is Nothing Then
                        f.Close()
                    ElseIf fileName Is Nothing Then
                        all.OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick()
                    Else
                        all.Where(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.Contains("(*.ifc)")).First().Text = fileName
                        ok.PerformClick()
                    End If
                Next
            End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return texts
    End Function

    Private Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(k) {k}.Concat(AllControls(k)))
    End Function

    Private Function ControlText(c As Control) As String
        Dim lv As ListView = TryCast(c, ListView)
        If lv Is Nothing Then Return c.Text
        Return String.Join(" ", lv.Items.Cast(Of ListViewItem).SelectMany(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)))
    End Function
End Module

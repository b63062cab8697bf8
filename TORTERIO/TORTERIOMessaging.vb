Imports System.Windows.Forms

Namespace TORTERIO.TORTERIOTools

    ''' <summary>
    ''' Message log of the whole process. Every message gets the next id, so a command takes
    ''' MessagesLastID before its work and looks only at the messages after it.
    ''' </summary>
    Public Class TORTERIOMessaging

        ''' <summary>
        ''' Message kinds, used as flags when filtering: a message matches a filter when they share
        ''' a bit. All covers errors and notes, msgtDEBUG_ALL every kind.
        ''' </summary>
        <Flags>
        Public Enum MsgTypes As Integer
            Err = 1
            Info = 2
            All = Err Or Info
            msgtDEBUG_ALL = &HFF
        End Enum

        Private Class Message
            Public Property ID As Long
            Public Property Type As MsgTypes
            Public Property Text As String
            Public Property Source As String
            Public Property Exception As Exception
        End Class

        Private Shared ReadOnly m_Messages As New List(Of Message)
        Private Shared m_LastID As Long = 0

        ''' <summary>
        ''' Logs a message, an error unless type says otherwise. echo also writes it to the console.
        ''' </summary>
        Public Shared Sub MessageAdd(ByVal text As String, ByVal source As String, ByVal ex As Exception, Optional ByVal type As MsgTypes = MsgTypes.Err, Optional ByVal echo As Boolean = False)
            SyncLock m_Messages
                m_LastID += 1
                m_Messages.Add(New Message With {.ID = m_LastID, .Type = type, .Text = text, .Source = source, .Exception = ex})
            End SyncLock
            If echo Then Console.WriteLine(text & If(ex Is Nothing, "", ": " & ex.Message))
        End Sub

        ''' <summary>
        ''' Like MessageAdd; the source is the type name of owner ("" for Nothing).
        ''' </summary>
        Public Shared Sub MessageAdd2(ByVal text As String, ByVal ex As Exception, ByVal type As MsgTypes, ByVal echo As Boolean, ByVal owner As Object)
            MessageAdd(text, If(owner Is Nothing, "", owner.GetType.Name), ex, type, echo)
        End Sub

        ''' <summary>
        ''' Id of the last message matching type; 0 when there is none.
        ''' </summary>
        Public Shared Function MessagesLastID(ByVal type As MsgTypes) As Long
            SyncLock m_Messages
                Return m_Messages.Where(Function(m) (m.Type And type) <> 0).Select(Function(m) m.ID).DefaultIfEmpty(0).Max
            End SyncLock
        End Function

        ''' <summary>
        ''' True when an error was logged after sinceId.
        ''' </summary>
        Public Shared Function MessagesErrOccured(ByVal sinceId As Long) As Boolean
            Return GetMessages(sinceId, MsgTypes.Err).Count > 0
        End Function

        ''' <summary>
        ''' Messages after sinceId that match type, oldest first.
        ''' </summary>
        Private Shared Function GetMessages(ByVal sinceId As Long, ByVal type As MsgTypes) As List(Of Message)
            SyncLock m_Messages
                Return m_Messages.Where(Function(m) m.ID > sinceId AndAlso (m.Type And type) <> 0).ToList
            End SyncLock
        End Function

        ''' <summary>
        ''' Shows the messages after sinceId that match type in a window (modal unless modeless):
        ''' id, source, text and exception; the selected row's full exception below. removeShown
        ''' takes the shown messages out of the log.
        ''' </summary>
        Public Shared Sub MessagesShow(ByVal sinceId As Long, ByVal type As MsgTypes, ByVal owner As IWin32Window, ByVal removeShown As Boolean, ByVal modeless As Boolean)
            Dim msgs As List(Of Message) = GetMessages(sinceId, type)
            Dim frm As New Form With {.Text = "Meldungen", .Width = 900, .Height = 450, .StartPosition = FormStartPosition.CenterScreen}
            Dim lv As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True, .HideSelection = False}
            Dim txt As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Bottom, .Height = 120}
            Dim btn As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            For Each col In {"Nr", "Quelle", "Meldung", "Ausnahme"}
                lv.Columns.Add(col, If(col = "Nr", 50, 250))
            Next
            For Each m In msgs
                Dim item As New ListViewItem({m.ID.ToString, m.Source, m.Text, If(m.Exception Is Nothing, "", m.Exception.GetType.Name & ": " & m.Exception.Message)})
                item.Tag = m
                lv.Items.Add(item)
            Next
            AddHandler lv.SelectedIndexChanged, Sub()
                                                    If lv.SelectedItems.Count > 0 Then txt.Text = CType(lv.SelectedItems(0).Tag, Message).Exception?.ToString
                                                End Sub
            frm.Controls.AddRange({lv, txt, btn})
            frm.AcceptButton = btn
            frm.CancelButton = btn
            If removeShown Then
                SyncLock m_Messages
                    m_Messages.RemoveAll(Function(m) msgs.Contains(m))
                End SyncLock
            End If
            If modeless Then
                frm.Show(owner)
            Else
                If owner Is Nothing Then frm.ShowDialog() Else frm.ShowDialog(owner)
                frm.Dispose()
            End If
        End Sub

    End Class

End Namespace

''' <summary>
''' Closes, from another thread, the message boxes and dialogs that the library shows, and records
''' each as "title|text", through its OK button (or with the answer OK). Tests run one at a time,
''' since a box blocks the thread that shows it.
''' </summary>
Public Class Boxes
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly Handled As New List(Of Form)
    Private Running As Boolean = True

    Public Sub New()
        Dim Watcher As New Threading.Thread(AddressOf Watch) With {.IsBackground = True}
        Watcher.Start()
    End Sub

    Private Sub Watch()
        Do While Running
            Try
                For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If Box.Modal AndAlso Box.IsHandleCreated AndAlso Not Handled.Contains(Box) Then
                        Handled.Add(Box)
                        Box.BeginInvoke(New Action(Sub() Answer(Box)))
                    End If
                Next
            Catch ex As InvalidOperationException
                ' The list changed while it was read: read it again.
            End Try
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Sub Answer(ByVal Box As Form)
        Dim Text = Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        SyncLock Shown
            Shown.Add(Box.Text & "|" & If(Text Is Nothing, "", Text.GetValue(Box)))
        End SyncLock
        If Box.AcceptButton Is Nothing Then
            Box.DialogResult = DialogResult.OK
        Else
            Box.AcceptButton.PerformClick()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Running = False
    End Sub

End Class

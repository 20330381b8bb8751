' Shows live and accumulated request activity, with a timer tick that redraws two list views. The
' tick lists unfinished requests first, then merges the global request list into a dictionary
' keyed by GUID string, then lists every request seen so far grouped by original request text.
' Entries are never removed from the dictionary, so the totals only grow. ListViewNF is a list
' view that cuts flicker through double buffering and by dropping one window message.
Namespace Forms.Utility
Public Class RequestMonitor
    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick

        Try
            ListViewCurrent.BeginUpdate()
            ListView1.BeginUpdate()
            ' This list is built from the dictionary before this tick's merge, so it shows the
            ' snapshot taken on the previous tick.
            ListViewCurrent.Items.Clear()
            map.Values _
                .Where(Function(r) Not r.Satisfied) _
                .ToList().ForEach(Sub(req)
                                      ' Satisfied is always False here because of the filter;
                                      ' elapsed time is the seconds since inception, e.g. a
                                      ' request started 2.5 s ago shows "2.5 (sec)".
                                      Dim item = New Windows.Forms.ListViewItem(New String() {req.OriginalRequest, req.Satisfied, Now.Subtract(req.inception).TotalSeconds & " (sec)"})
                                      item.Tag = req
                                      item.BackColor = Drawing.Color.BlanchedAlmond
                                      ListViewCurrent.Items.Add(item)
                                  End Sub)
            Extensions.DoubleBuffered(ListView1, True)

            UpdateTimer.Stop()
            ' Merging by GUID makes a later snapshot of the same request overwrite the earlier one
            ' instead of adding a duplicate.
            modMainProgram.AllBeltadorRequests.ForEach(Sub(r) map(r.GUID.ToString) = r)
            Label1.Text = String.Format("Current Active Request Count: {0}", modMainProgram.AllBeltadorRequests.Count)
            Label2.Text = String.Format("Accumulated Total Request Count: {0}", map.Count)

            ListView1.Items.Clear()
            map.Values _
                .GroupBy(Function(r) r.OriginalRequest) _
                .ToList().ForEach(Sub(req)
                                      Dim l = req.ToList()
                                      ' For three requests sharing one OriginalRequest, two of
                                      ' them satisfied, the row shows "False" and "3".
                                      Dim item = New Windows.Forms.ListViewItem(New String() {req.Key, l.All(Function(x) x.Satisfied).ToString(), l.Count})
                                      item.Tag = req
                                      item.BackColor = Drawing.Color.LightBlue
                                      ListView1.Items.Add(item)
                                  End Sub)

        Catch ex As Exception

        Finally
            ' Whatever happened above, both lists are unfrozen and the timer runs again, because
            ' any exception is caught and ignored.
            Me.ListView1.EndUpdate()
            ListViewCurrent.EndUpdate()

            UpdateTimer.Start()
        End Try

    End Sub

    Private Sub RequestMonitor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        UpdateTimer.Enabled = False
    End Sub

    Dim map As New Dictionary(Of String, Components.Communications.Request)
End Class

Public Class ListViewNF
    Inherits ListView

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only this constructor turns on the double-buffer styles; the parameterless one leaves the
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        container.Add(Me)

        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        ' EnableNotifyMessage is needed, or OnNotifyMessage is never called and the filter below
        ' does nothing.
        MyBase.SetStyle(ControlStyles.EnableNotifyMessage, True)
    End Sub

    Protected Overrides Sub OnNotifyMessage(ByVal m As Message)
        'Filter out the WM_ERASEBKGND message
        If m.Msg <> &H14 Then
            MyBase.OnNotifyMessage(m)
        End If
    End Sub

End Class
End Namespace

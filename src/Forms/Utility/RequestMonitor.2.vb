' Keeps two list views in step with the live request collection on a timer, plus a list view
' subclass that drops one window message to reduce flicker. Each tick stops the timer, copies
' every request in AllBeltadorRequests into a dictionary keyed by GUID, rebuilds both lists from
' that dictionary, and restarts the timer in Finally. The dictionary outlives ticks, so it keeps
' requests that have left the live collection.
Imports AlveZa.Components.Communications

Namespace Forms.Utility
Public Class RequestMonitor

    ''' <summary>
    ''' Keyed by GUID text, so a request seen again overwrites its own entry. Nothing is ever
    ''' removed, so the total shown in Label2 only grows.
    ''' </summary>
    Dim map As New Dictionary(Of String, Request)

    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        Try
            Me.ListViewCurrent.BeginUpdate()
            Me.ListView1.BeginUpdate()

            ' The pending list is built from the dictionary before this tick's merge, so it
            ' reflects requests gathered up to the previous tick.
            Me.ListViewCurrent.Items.Clear()

            map.Values.Where(Function(r) Not r.Satisfied).ToList().ForEach(Sub(req)

                ' The third column is the time since inception. For example, a request started 2.5
                ' seconds ago shows "2.5 (sec)".
                Dim lvi As New System.Windows.Forms.ListViewItem(New String() {req.OriginalRequest, req.Satisfied, Now.Subtract(req.inception).TotalSeconds & " (sec)"})
                lvi.Tag = req
                lvi.BackColor = Color.BlanchedAlmond

                Me.ListViewCurrent.Items.Add(lvi)

            End Sub)

            Extensions.DoubleBuffered(ListView1, True)

            ' Stopping here, with the restart in Finally, keeps ticks from overlapping. The timer
            ' runs again even when an exception is swallowed below.
            UpdateTimer.Stop()

            AllBeltadorRequests.ForEach(Sub(r)

                                            map(r.GUID.ToString()) = r

                                        End Sub)

            Label1.Text = $"Current Active Request Count: {AllBeltadorRequests.Count}"
            Label2.Text = $"Accumulated Total Request Count: {map.Count}"

            ListView1.Items.Clear()

            ' Builds one row per distinct request text. For example, three requests with the same
            ' text, two of them satisfied, give the row: text, "False", 3. The second column is
            ' "True" only when every request in the group is satisfied.
            map.Values.GroupBy(Function(r) r.OriginalRequest).ToList().ForEach(Sub(req)

                                                                                   Dim reqList As List(Of Request) = req.ToList()

                                                                                   Dim lvi As New System.Windows.Forms.ListViewItem(New String() {req.Key, reqList.All(Function(x) x.Satisfied).ToString(), reqList.Count})
                                                                                   lvi.Tag = req
                                                                                   lvi.BackColor = Color.LightBlue

                                                                                   Me.ListView1.Items.Add(lvi)

                                                                               End Sub)

        Catch ex As Exception

        Finally

            ListView1.EndUpdate()
            Me.ListViewCurrent.EndUpdate()
            UpdateTimer.Start()

        End Try
    End Sub

    Private Sub RequestMonitor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        UpdateTimer.Enabled = False
    End Sub

End Class

Public Class ListViewNF
    Inherits System.Windows.Forms.ListView

    Public Sub New()

    End Sub

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        container.Add(Me)

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.EnableNotifyMessage, True)
    End Sub

    'this changes the rendering rules for the current control
    'to eliminate the control flickering because of windows listview
    'this works by catching and destroying the WM_ERASEBKGND message
    'sent by the windows common control library 
    Protected Overrides Sub OnNotifyMessage(ByVal m As System.Windows.Forms.Message)
        ' &H14 is the message named in the comment above. Every other message is passed to the
        ' base class.
        If m.Msg <> &H14 Then MyBase.OnNotifyMessage(m)
    End Sub

End Class
End Namespace

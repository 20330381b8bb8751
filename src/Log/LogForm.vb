Namespace Global.DataservLog

    ''' <summary>
    ''' Window listing the log's items, newest first, refreshed every second while it is open.
    ''' </summary>
    Public Class LogForm
        Inherits Form

        Private ReadOnly lvLog As New ListView
        Private WithEvents RefreshTimer As New System.Windows.Forms.Timer With {.Interval = 1000}
        Private _log As Log
        ''' <summary>
        ''' Starts at -1 so the first RefreshItems never matches TotalAdded, which counts up from 0,
        ''' and the list is filled at once.
        ''' </summary>
        Private _shownTotal As Long = -1

        Public Sub New()
            Text = "Log"
            Width = 1000
            Height = 500
            lvLog.Dock = DockStyle.Fill
            lvLog.View = View.Details
            lvLog.FullRowSelect = True
            lvLog.Columns.Add("Time", 150)
            lvLog.Columns.Add("Level", 60)
            lvLog.Columns.Add("Event", 180)
            lvLog.Columns.Add("Message", 400)
            lvLog.Columns.Add("Details", 300)
            Controls.Add(lvLog)
        End Sub

        ''' <summary>
        ''' Shows the window listing the items of the given log.
        ''' </summary>
        Public Sub DisplayForm(log As Log)
            _log = log
            RefreshItems()
            RefreshTimer.Start()
            Show()
        End Sub

        Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs) Handles RefreshTimer.Tick
            RefreshItems()
        End Sub

        Private Sub RefreshItems()
            ' Compares the running count rather than the item count: once the log holds its 1000
            ' items, the count stays the same while new items still push old ones out.
            If _log Is Nothing OrElse _log.TotalAdded = _shownTotal Then Exit Sub
            ' Taken before the copy below, so items added in between are shown now and also
            ' trigger one extra redraw on the next tick, never a missed one.
            _shownTotal = _log.TotalAdded
            Dim items = _log.Items
            lvLog.BeginUpdate()
            lvLog.Items.Clear()
            ' Walks the copy backwards so the newest item is at the top.
            For i As Integer = items.Count - 1 To 0 Step -1
                Dim item As LogItem = items(i)
                Dim row As New ListViewItem(item.TimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                row.SubItems.Add(item.Level.ToString)
                row.SubItems.Add(item.EventType.ToString)
                row.SubItems.Add(item.Message)
                ' One column serves both: the stack trace shows only when there are no details.
                row.SubItems.Add(If(item.Details <> "", item.Details, item.StackTrace))
                row.Tag = item
                lvLog.Items.Add(row)
            Next
            lvLog.EndUpdate()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' Stopped here so the ticks end once the window is closed.
            RefreshTimer.Stop()
            MyBase.OnFormClosed(e)
        End Sub

    End Class

End Namespace

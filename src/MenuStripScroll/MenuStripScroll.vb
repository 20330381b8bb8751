Namespace MenuStripScroll

''' <summary>
''' Class that enables a MenuStrip to display a menu
''' that is longer than the screen
''' </summary>
Public Class MenuStripScroll
    Implements IDisposable

#Region "Data"

    ' menu definition
    Private MenuStripForScroll As MenuStrip
    ''' <summary>
    ''' These are the top-level items. They are passed unchanged to every new MultiColumnMenuStrip
    ''' built on a rebuild.
    ''' </summary>
    Private ParentMenuItemsForScroll As ToolStripMenuItem()
    Private ParentForm As Form

    ' and its design
    Private MultiColumnMenu As MultiColumnMenuStrip

    ' for MDI applications
    Private MdiContainerForScroll As MdiContainerFor

    ' overflow status
    Private FullMenuHeight As Integer
    ''' <summary>
    ''' The overflow state that the current layout was built for. ContentChanged rebuilds only when
    ''' the live state differs from this.
    ''' </summary>
    Private MenuStripWasOverflowing As Boolean
    ''' <summary>
    ''' The screen height is captured once, at construction. Example: a 1040 px working area with a
    ''' 24 px strip gives 1040 - 48 = 992.
    ''' </summary>
    Private ScreenHeight As Integer

    ''' <summary>
    ''' The ItemClicked delegate is kept here so a rebuild can detach it and attach it again.
    ''' MenuStrip_ItemClicked clears it while ContentChanged runs and restores it afterwards.
    ''' </summary>
    Private saveSelectedToolStripEventHandler As ToolStripItemClickedEventHandler

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Assigns scrolling to the menu
    ''' </summary>
    ''' <param name="menuStrip">original MenuStrip</param>
    ''' <param name="parentMenu">top-level items of the menu
    ''' (File, Edit, ...)</param>
    Public Sub New(ByVal parentForm As Form, ByVal menuStrip As MenuStrip, ByVal parentMenu As ToolStripMenuItem())
        Me.ParentForm = parentForm
        Me.MenuStripForScroll = menuStrip
        Me.ParentMenuItemsForScroll = parentMenu

        ' position and size of the screen that is available 
        ' for the application (minus taskbar)
        Me.ScreenHeight = _
            Screen.PrimaryScreen.WorkingArea.Height
        ' the screen should be at least 2 rows
        ' (the menu will be at least 2 rows)
        Me.ScreenHeight -= Me.MenuStripForScroll.Height * 2
    End Sub

    ''' <summary>
    ''' Automatic scroll of a menu suitable also for MDI applications
    ''' </summary>
    ''' <param name="mdiContainer">MDI parent (this)</param>
    ''' <param name="menuStrip">name of a MenuStrip control</param>
    Public Sub New(ByVal parentForm As Form, ByVal mdiContainer As Form, ByVal menuStrip As MenuStrip, ByVal parentMenu As ToolStripMenuItem())
        ' Only this overload creates an MdiContainerFor, so Dispose must allow for it being
        ' Nothing.
        Me.MdiContainerForScroll = New MdiContainerFor(mdiContainer)
        Me.ParentForm = parentForm
        Me.MenuStripForScroll = menuStrip
        Me.ParentMenuItemsForScroll = parentMenu

        ' position and size of the screen that is available 
        ' for the application (minus taskbar)
        Me.ScreenHeight = _
            Screen.PrimaryScreen.WorkingArea.Height
        ' the screen should be at least 2 rows
        ' (the menu will be at least 2 rows)
        Me.ScreenHeight -= Me.MenuStripForScroll.Height * 2
    End Sub

#End Region

#Region "Internal logic"

    ''' <summary>
    ''' Is the menu overflowing?
    ''' </summary>
    ''' <returns>true if menu overflows the screen height</returns>
    Private Function MenuStripIsOverflowing() As Boolean
        ' This measures the full-width strip built by MultiColumnMenu, not the scrolled one.
        ' MultiColumnMenu must already be assigned.
        Dim ms As MenuStrip = Me.MultiColumnMenu.TotalWidthMenuStrip
        Me.FullMenuHeight = 0

        ' MenuStrips are docked, find their last "real" top 
        For h As Integer = ms.Items.Count - 1 To 0 Step -1
            If _
               ms.Items(h).Bounds.Width > 0 AndAlso _
               ms.Items(h).Bounds.Height <> 0 Then
                ' add this value
                Me.FullMenuHeight += ms.Items(h).Bounds.Top
                ' and subtract top of the first item
                '(most likely zero)
                Me.FullMenuHeight -= ms.Items(0).Bounds.Top
                Exit For
            End If
        Next

        ' getting this from  MenuStripScroll.Height is too early
        Return Me.FullMenuHeight > Me.ScreenHeight
    End Function

#End Region

#Region "Event handlers"

#Region "Content has changed"

    Private Sub MenuStripScroll_ContentChanged(ByVal sender As Object, _
      ByVal e As EventArgs) Handles Me.ContentChanged
        ' need more/less columns or no columns?
        If Me.MenuStripIsOverflowing = Me.MenuStripWasOverflowing Then
            Return
        End If
        ' Held locally so that the same delegate is attached again after the rebuild.
        Dim selTE As ToolStripItemClickedEventHandler = Me.saveSelectedToolStripEventHandler

        ' change the number of columns AND the ItemClick 
        ' event handler
        RemoveHandler Me.MenuStripForScroll.ItemClicked, _
            Me.saveSelectedToolStripEventHandler
        ' The overflow check runs again here, so the new layout matches the state at build time.
        Me.MultiColumnMenu = New MultiColumnMenuStrip( _
                           Me.MenuStripForScroll, Me.ParentMenuItemsForScroll, _
                           Me.MenuStripIsOverflowing)
        AddHandler Me.MenuStripForScroll.ItemClicked, selTE
        Me.saveSelectedToolStripEventHandler = selTE

        ' After a rebuild, the strip is re-attached to the form and raised above its docked
        ' siblings.
        Me.MenuStripForScroll.Parent = ParentForm
        Me.MenuStripForScroll.BringToFront()

        ' Recorded last, so the next comparison is against the layout now shown.
        Me.MenuStripWasOverflowing = Me.MenuStripIsOverflowing()
    End Sub

#End Region

#Region "ItemClicked event handler logic"

    ''' <summary>
    ''' Detaches itself and clears the saved delegate before raising ContentChanged, then
    ''' attaches the same delegate again afterwards.
    ''' </summary>
    Private Sub MenuStrip_ItemClicked(ByVal sender As Object, _
      ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
        ' see if the selection requires the number of columns to change
        Dim clickHandler As ToolStripItemClickedEventHandler = Me.saveSelectedToolStripEventHandler
        RemoveHandler Me.MenuStripForScroll.ItemClicked, Me.saveSelectedToolStripEventHandler
        Me.saveSelectedToolStripEventHandler = Nothing

        RaiseEvent ContentChanged(Me, e)

        If Me.saveSelectedToolStripEventHandler Is Nothing Then
            Me.saveSelectedToolStripEventHandler = clickHandler
            AddHandler Me.MenuStripForScroll.ItemClicked, clickHandler
        End If
    End Sub

#End Region

#End Region

#Region "Events"

    Public Event ContentChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Me.MdiContainerForScroll IsNot Nothing Then
                    Me.MdiContainerForScroll.Dispose()
                    Me.MdiContainerForScroll = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Protected Overrides Sub Finalize()
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(False)
        MyBase.Finalize()
    End Sub
#End Region

#End Region
End Class
End Namespace

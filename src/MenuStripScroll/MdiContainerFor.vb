Namespace MenuStripScroll
''' <summary>
''' Keeps the MDI client area visible. Each time a child form is activated, it finds the MdiClient
''' window under the container and shows it again.
''' </summary>
Public Class MdiContainerFor
    Implements IDisposable

#Region "Data"
    Private WithEvents MdiContainer As   Form
#End Region

#Region "API Interop"

    Private Declare Auto Function FindWindowEx Lib "user32.dll" Alias "FindWindowEx" ( _
           ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, _
           ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr

    Private Declare Auto Function ShowWindow Lib "user32" ( _
        ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

#End Region

#Region "Constructor"

    Public Sub New(ByVal mdiContainer As Form)
        Me.MdiContainer = mdiContainer
    End Sub

#End Region

#Region "Internal logic"

    Private Sub ShowMdiClient()
        ' show hidden MDIClient
        Dim ctlMDI As IntPtr = FindWindowEx(Me.MdiContainer.Handle, _
                 IntPtr.Zero, "MdiClient", Nothing)
        ' In ShowWindow, nCmdShow 1 (SW_SHOWNORMAL) shows the window and restores it if it was
        ' minimized.
        ShowWindow(ctlMDI.ToInt32(), 1)
    End Sub

#End Region

#Region "Event handlers"

    Private Sub MdiContainer_MdiChildActivate(ByVal sender As Object, _
      ByVal e As System.EventArgs) Handles MdiContainer.MdiChildActivate

        ' This runs on every activation, so the client area reappears even if it was hidden
        ' between activations.
        Me.ShowMdiClient()
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Dispose detaches from the container's MdiChildActivate. This flag turns repeated Dispose
    ''' calls into no-ops.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.MdiContainer = Nothing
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

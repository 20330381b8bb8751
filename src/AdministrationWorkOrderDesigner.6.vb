Imports System.ComponentModel
Imports AlveZa.BeltadorData.WorkOrder.Models
Imports Newtonsoft.Json

Partial Public Class AdministrationWorkOrderDesigner
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

#Region "Fields"
    ''' <summary>
    ''' Sent through SendMessage with wParam 0 to stop a control repainting and 1 to resume it.
    ''' Every suspend must be matched by a resume, or the control stays frozen on screen until it is
    ''' handled again.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = &HB

    ''' <summary>
    ''' Declared with IntPtr parameters so the same signature serves both the redraw flag and a
    ''' window handle on 32-bit and 64-bit processes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ' ---------------------------- Fields ----------------------------------------
    ' Moved in from AdministrationWorkOrderDesigner.2.vb (left out of the build).
    Private sDataPath As String
    Private _suspendUi As Boolean = False
    Private _validationChromeTimer As Timer
    Private _parseInsertHighlightTimer As Timer
    ''' <summary>
    ''' Sorted descriptions of the IdLookups lists; Nothing until first loaded, and reset to
    ''' Nothing when DataPath changes.
    ''' </summary>
    Private _idLookupListDescriptions As List(Of String) = Nothing

    ' Moved in from AdministrationWorkOrderDesigner.vb (left out of the build).
    Private _editingPageIdx As Integer = -1
    Private _editingElemIdx As Integer = -1

    ''' <summary>
    ''' Starts at -2, which neither a valid index nor the -1 editing default can equal.
    ''' </summary>
    Private _lastListLoadedElementPageIdx As Integer = -2
    Private _lastListLoadedElementIdx As Integer = -2

    Private _definition As WorkOrderDefinition
    Private _selectedFileId As String
    Private _isNewUnsaved As Boolean
    Private _originalXmlSnapshot As String

    ''' <summary>
    ''' Each restart of the timer pushes the refresh back. With keystrokes 200 ms apart, the status
    ''' bar, toolbar and list highlight update once, 400 ms after the last keystroke.
    ''' </summary>
    Private Const ValidationChromeDebounceMs As Integer = 400
    ''' <summary>
    ''' Shorter than the validation delay, so when one keystroke restarts both timers the highlight
    ''' runs about 120 ms before the validation refresh.
    ''' </summary>
    Private Const ParseInsertHighlightDebounceMs As Integer = 280
    Private _highlightParseInsertInProgress As Boolean
    Private _loadingPageTitle As Boolean
    ''' <summary>
    ''' Kept per editor because the text content and the shared label are highlighted separately.
    ''' </summary>
    Private _lastParseHighlightTextContent As String
    Private _lastParseHighlightSharedLabel As String
    ''' <summary>
    ''' Display text for the no-list choice in the lookup combo. It is not one of the lookup
    ''' descriptions, so it must not be treated as a list name.
    ''' </summary>
    Private Const SelLookupNoneItem As String = "(None — use inline options below)"
    ''' <summary>Default placeholder when loading broken filenames; also treated as a no-image preview sentinel.</summary>
    Private Const WorkOrderImagePlaceholderDataUrl As String =
        "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg=="
#End Region

End Class

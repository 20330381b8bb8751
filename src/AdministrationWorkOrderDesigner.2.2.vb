' A Windows Forms dialog whose constructor builds its controls through InitializeComponent and
' whose Dispose frees the designer's component container before the base form.
Imports System.ComponentModel
Imports DataservCommunications
Imports DataservData
Imports DataservEngineerTools
Imports DataservLog
Imports DataservMessaging
Imports DataservSecurity
Imports BeltadorTag
Imports DataservTranslation
Imports DocumentFormat.OpenXml.Spreadsheet
Imports BeltadorGlobal
Imports System.Diagnostics.Eventing
Imports Newtonsoft.Json
Imports Microsoft.VisualBasic.CompilerServices
Imports Oracle.ManagedDataAccess.Client

Partial Public Class AdministrationWorkOrderDesigner
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Created once and shared by all instances; the hex channels make a light blue.
	''' </summary>
	Private Shared ReadOnly ParseInsertHighlightBack As System.Drawing.Color = System.Drawing.Color.FromArgb(&HAD, &HD8, &HFF)

	Public Sub New()
		InitializeComponent()
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			' Runs in Finally so the base form is disposed even if freeing components throws.
			MyBase.Dispose(disposing)
		End Try
	End Sub

End Class

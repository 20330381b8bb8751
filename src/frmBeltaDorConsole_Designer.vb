' Declares the console form's menu items and separators as fields, in the designer-managed part of
' a partial form class that also takes on the AlveZa.Redirect.IRedirectListener interface. Each
' field is WithEvents, so handler methods in the class can bind to its events with a Handles
' clause. Reassigning a field moves those bindings to the new object. Every field is Nothing until
' assigned, so code that touches one must run only after that assignment.
Imports System.Drawing
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBeltaDorConsole
    Inherits System.Windows.Forms.Form
    Implements AlveZa.Redirect.IRedirectListener

#Region "Component Specific Declarations"
    ''' <summary>
    ''' Separators are held as WithEvents fields like the menu items, so code in the class can reach
    ''' them by name.
    ''' </summary>
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExtrasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StreamSamplingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintLayoutsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintMappingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintLinksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InficonsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KeyComponentToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileTemplatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' From here on, types are written as Windows.Forms without the System prefix; both spellings
    ''' name the same ToolStrip types.
    ''' </summary>
    Friend WithEvents FlowMetersToolStripMenuItem1 As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As Windows.Forms.ToolStripSeparator
    Friend WithEvents ScheduledTasksToolStripMenuItem1 As Windows.Forms.ToolStripMenuItem
    Friend WithEvents SisterSystemsToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoStartsToolStripMenuItem1 As Windows.Forms.ToolStripMenuItem
    Friend WithEvents WatchdogToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator12 As Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator13 As Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator14 As Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator15 As Windows.Forms.ToolStripSeparator
    Friend WithEvents SecurityToolStripMenuItem1 As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator16 As Windows.Forms.ToolStripSeparator
    Friend WithEvents MailToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotificationToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents DataSourcesToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents RulesToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents AliasToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator17 As Windows.Forms.ToolStripSeparator
    Friend WithEvents SendTestMailToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator18 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' This is the only Public field here. Unlike the Friend fields, it can be reached from outside
    ''' the assembly, and such code can attach handlers to its events.
    ''' </summary>
    Public WithEvents NotificationMainScreenToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestoreFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BarCodesToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModbusToolStripMenuItem As Windows.Forms.ToolStripMenuItem
    Friend WithEvents RequestMonitorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The last four declarations use bare type names and depend on the Imports
    ''' System.Windows.Forms at the top of the file. Removing that import stops them from resolving.
    ''' </summary>
    Friend WithEvents LeakPromptTestToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuTetraComms As ToolStripMenuItem
    Friend WithEvents seperatorTetraComms As ToolStripSeparator
    Friend WithEvents ToolStripSeparator19 As ToolStripSeparator
#End Region

End Class

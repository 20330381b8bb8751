' Stand-in for the maker's DataservNotification library (not available): the notification configuration windows (mail, data sources, rules, aliases), as plain windows that show the configuration they can read.
Imports System.IO

Namespace Global.DataservNotification

    ''' <summary>The mail configuration the engine holds (server passwords are not shown).</summary>
    Public Class MailConfigForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Mail Configuration")
            Dim configuration As DataSet = DataservMailManager.getInstance.Save()
            For Each table As DataTable In configuration.Tables
                For Each column In table.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName.Equals("password", StringComparison.OrdinalIgnoreCase)).ToList
                    table.Columns.Remove(column)
                Next
            Next
            ShowData(configuration)
        End Sub

        Public Sub DisplayFormDSE3()
            Show()
        End Sub
    End Class

    Public Class DatasourceConfigForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Notification Data Sources")
        End Sub

        Public Sub DisplayFormDSE3()
            Show()
        End Sub
    End Class

    Public Class BasicRuleConfigForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Notification Rules")
        End Sub

        Public Sub DisplayFormFromDSE3()
            Show()
        End Sub
    End Class

    Public Class AliasForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Notification Aliases")
        End Sub

        Public Sub DisplayFormFromDSE3()
            Show()
        End Sub
    End Class

    ''' <summary>
    ''' The notification rules of Rules.encrypted in the data path. ErrorClose is True when the file
    ''' exists but could not be read; the caller then does not show the window.
    ''' </summary>
    Public Class RuleConfigForm_Remote
        Inherits DataservAdministration.AdministrationDataForm

        Public Const RulesFile As String = "Rules.encrypted"

        Public ReadOnly Property ErrorClose As Boolean

        Public Sub New(dataPath As String)
            MyBase.New("Notification Rules")
            Me.DataPath = dataPath
            Dim file As String = DataFile(RulesFile)
            If file = "" OrElse Not IO.File.Exists(file) Then
                SetStatus("There are no notification rules (" & RulesFile & ") in " & dataPath & ".")
                Return
            End If
            Try
                Dim rules As New DataSet("Rules")
                DataservSecurity.SecurityManager.ReadEncryptedXML(rules, RulesFile, dataPath)
                ShowData(rules)
                SetStatus(file)
            Catch ex As Exception
                _ErrorClose = True
                MessageBox.Show("The notification rules could not be read: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
    End Class

End Namespace

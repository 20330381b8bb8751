' Stand-in for the maker's DataservMessaging library (not available): the modal message window and its themes and button sets.
Namespace Global.DataservMessaging

    ''' <summary>The look of a message: which icon it shows and its default title.</summary>
    Public NotInheritable Class Theme

        Public Enum Themes
            Informative
            Caution
            [Error]
            Question
            Recommended
        End Enum

        Private Sub New()
        End Sub

        Friend Shared Function DefaultTitle(look As Themes) As String
            Select Case look
                Case Themes.Caution : Return "Caution"
                Case Themes.Error : Return "Error"
                Case Themes.Question : Return "Question"
                Case Themes.Recommended : Return "Recommended"
                Case Else : Return "Information"
            End Select
        End Function

        Friend Shared Function Icon(look As Themes) As Icon
            Select Case look
                Case Themes.Caution : Return SystemIcons.Warning
                Case Themes.Error : Return SystemIcons.Error
                Case Themes.Question : Return SystemIcons.Question
                Case Else : Return SystemIcons.Information
            End Select
        End Function
    End Class

    ''' <summary>The buttons a message offers.</summary>
    Public Enum ButtonType
        Okay
        YesNo
    End Enum

    ''' <summary>
    ''' A message shown modally as soon as it is created. The user's answer is in DialogResult:
    ''' OK for Okay, Yes or No for YesNo (closing the window without a button gives Cancel for Okay
    ''' and No for YesNo).
    ''' </summary>
    Public Class MessageDisplay
        Inherits Form

        Public Sub New(message As String, look As Theme.Themes, buttons As ButtonType, Optional owner As IWin32Window = Nothing)
            Me.New(Nothing, message, look, buttons, owner)
        End Sub

        Public Sub New(title As String, message As String, look As Theme.Themes, buttons As ButtonType, Optional owner As IWin32Window = Nothing)
            Text = If(String.IsNullOrEmpty(title), DataservMessaging.Theme.DefaultTitle(look), title)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = owner Is Nothing
            StartPosition = If(owner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
            ClientSize = New Size(440, 150)

            Dim picture As New PictureBox With {.Image = DataservMessaging.Theme.Icon(look).ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)}
            Dim lblMessage As New Label With {.Location = New Point(56, 12), .Size = New Size(372, 90), .Text = If(message, "")}
            Controls.Add(picture)
            Controls.Add(lblMessage)

            If buttons = ButtonType.YesNo Then
                Dim yes As New Button With {.Text = "Yes", .DialogResult = DialogResult.Yes, .Location = New Point(262, 112), .Width = 80}
                Dim no As New Button With {.Text = "No", .DialogResult = DialogResult.No, .Location = New Point(348, 112), .Width = 80}
                Controls.Add(yes)
                Controls.Add(no)
                AcceptButton = yes
                CancelButton = no
            Else
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(348, 112), .Width = 80}
                Controls.Add(ok)
                AcceptButton = ok
            End If

            Dim answer As DialogResult = If(owner Is Nothing, ShowDialog(), ShowDialog(owner))
            If buttons = ButtonType.YesNo AndAlso answer <> DialogResult.Yes Then DialogResult = DialogResult.No
        End Sub

    End Class

End Namespace

' Stand-in for the maker's DataservSecurity library (not available): the security configuration window (users and groups) and the invalid-licence window. Neither installs, alters or passes a licence.
Namespace Global.DataservSecurity

    ''' <summary>The users (with their groups) and groups of the security store.</summary>
    Public Class SecurityConfigForm
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Security")
            Dim security = SecurityManager.getInstance()
            ShowList("Users", security.GetUserList().Select(Function(u) New With {.Name = u.Name, .Descriptor = u.Descriptor, .IsAdmin = u.IsAdmin,
                                                                                       .Groups = String.Join(", ", u.Groups)}).ToList)
            ShowList("Groups", security.GetGroupList().Select(Function(g) New With {.Name = g}).ToList)
        End Sub
    End Class

    ''' <summary>
    ''' Tells the user that this system's licence is not valid and shows what the licence check
    ''' found, with the licence file (Base64) for support. It offers Close only.
    ''' </summary>
    Public Class InvalidLicenseForm
        Inherits Form

        Private ReadOnly _licenseBase64 As String
        Private ReadOnly _message As String
        Private ReadOnly txtDetails As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}

        Public Property GraceValid As Boolean
        Public Property GraceExpirationDate As Date
        Public Property ActualSerial As String
        Public Property ActualMac As String
        Public Property ExpectedMac As String
        Public Property ExpectedSerial As String
        Public Property SerialNumber As String
        Public Property PlcAddress As String
        Public Property PcAddress As String

        ''' <param name="licBase64">The licence file's contents in Base64 (Nothing when there is no file).</param>
        ''' <param name="text">An extra message shown above the details ("" for none).</param>
        Public Sub New(licBase64 As String, text As String)
            _licenseBase64 = licBase64
            _message = text
            Me.Text = "Invalid License"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(560, 340)
            Dim btnClose As New Button With {.Text = "Close", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            Controls.Add(txtDetails)
            Controls.Add(btnClose)
            CancelButton = btnClose
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim lines As New List(Of String)
            If Not String.IsNullOrEmpty(_message) Then lines.Add(_message) : lines.Add("")
            lines.Add("The license of this system is not valid.")
            lines.Add(If(GraceValid, "A grace period is active until " & GraceExpirationDate.ToString("g") & ".", "No grace period is active."))
            lines.Add("")
            lines.Add("Expected serial:  " & ExpectedSerial)
            lines.Add("Actual serial:    " & ActualSerial)
            lines.Add("Expected MAC:     " & ExpectedMac)
            lines.Add("Actual MAC:       " & ActualMac)
            lines.Add("Serial number:    " & SerialNumber)
            lines.Add("PLC address:      " & PlcAddress)
            lines.Add("PC address:       " & PcAddress)
            lines.Add("")
            If String.IsNullOrEmpty(_licenseBase64) Then
                lines.Add("No license file was found.")
            Else
                lines.Add("License file (Base64):")
                lines.Add(_licenseBase64)
            End If
            txtDetails.Lines = lines.ToArray
            txtDetails.Select(0, 0)
        End Sub
    End Class

End Namespace

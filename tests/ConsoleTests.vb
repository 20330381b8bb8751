Imports AlveZa
Imports DataservSecurity

''' <summary>A new user of the security library who holds the permission, signed in; Dispose signs out and removes the user.</summary>
Friend NotInheritable Class SignedInUser
    Implements IDisposable

    Public ReadOnly Name As String = "test-" & Guid.NewGuid.ToString("N")

    Public Sub New(permission As String)
        Dim security = SecurityManager.getInstance()
        Assert.Equal("Success", security.CreateNewUser(Name, "secret", False, ""))
        If permission IsNot Nothing Then Assert.Equal("Success", security.ChangeUserPermission(Name, permission, True))
        Assert.True(security.BlockingAttemptStaticLogin(Name, "secret"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SecurityManager.getInstance().CurrentUser = Nothing
        SecurityManager.getInstance().RemoveUser(Name)
    End Sub

End Class

''' <summary>Shows the console (the buttons of its windows click only while it is shown); Dispose hides it again.</summary>
Friend NotInheritable Class ShownConsole
    Implements IDisposable

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
        _engine.OnUi(Sub() DataservForm.ToggleVisibility(True))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _engine.OnUi(Sub() If DataservForm.Visible Then DataservForm.ToggleVisibility(False))
    End Sub

End Class

Friend Module ConsoleWindows

    ''' <summary>Clicks later on the console's UI thread, for a click that opens a modal window.</summary>
    Sub ClickLater(click As Action)
        DataservForm.BeginInvoke(click)
    End Sub

    ''' <summary>Waits for an open window with the title (a dialog that a click opened) and answers it on the UI thread.</summary>
    Sub Answer(engine As EngineFixture, title As String, answerIt As Action(Of Form))
        Dim found As Form = Nothing
        Assert.True(EngineFixture.WaitFor(Function()
                                              engine.OnUi(Sub() found = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = title))
                                              Return found IsNot Nothing
                                          End Function), "No window '" & title & "' opened.")
        engine.OnUi(Sub() answerIt(found))
    End Sub

End Module

<Collection("Engine")>
Public Class ConsoleMenuTests

    Private ReadOnly _engine As EngineFixture

    Public Sub New(engine As EngineFixture)
        _engine = engine
    End Sub

    <Fact>
    Public Sub ADesignerOpensWithViewOptionsAndIsRefusedWithout()
        Using user As New SignedInUser(Nothing)
            ClickLater(AddressOf DataservForm.mnuDesigner_Tag.PerformClick)
            Answer(_engine, "Sign In", Sub(login) login.Close())
            Assert.True(EngineFixture.WaitFor(Function() AllDataservLog.Items.Any(
                Function(i) i.Message = "Opening the Tag designer was refused." AndAlso i.Details.Contains("'" & user.Name & "' does not hold the permission 'ViewOptions'"))))
        End Using

        Using user As New SignedInUser("ViewOptions")
            Dim designers As DataservAdministration.AdministrationTag() = Nothing
            _engine.OnUi(Sub()
                             DataservForm.mnuDesigner_Tag.PerformClick()
                             designers = DataservForm.MdiChildren.OfType(Of DataservAdministration.AdministrationTag).ToArray
                             Array.ForEach(designers, Sub(d) d.Close())
                         End Sub)
            Assert.Equal(_engine.DataPath, Assert.Single(designers).DataPath)
        End Using
    End Sub

    <Fact>
    Public Sub TheParseTestItemOpensItsWindowAndRunsTheTest()
        Dim result As String = Nothing
        Using shown As New ShownConsole(_engine)
            _engine.OnUi(Sub()
                             DataservForm.ParseTestToolStripMenuItem2.PerformClick()
                             Dim test = DataservForm.MdiChildren.OfType(Of frmEngineParseTest).Single()
                             test.ParseTestStatementTB.Text = "EQUALS(ENVIRONMENT::RENSANORSerial,LITERAL::SAMPLE-0001)"
                             test.ParseTestButton.PerformClick()
                             result = test.ParseTestResultTB.Text
                             test.Close()
                         End Sub)
        End Using
        Assert.Equal("True", result)
    End Sub

    <Fact>
    Public Sub IgnoreAllUpdatesSavesTheSettingAndHidesTheUpdateMenu()
        Dim before = CStr(AllDataservEnvironmentItems("IgnoreUpdates").Value)
        Try
            Using user As New SignedInUser("UpdateSoftware")
                _engine.OnUi(Sub()
                                 DataservForm.mnuUpdateDS.Visible = True
                                 DataservForm.mnuIgnoreAllUpdates.PerformClick()
                             End Sub)
                Answer(_engine, "Update Ignored", Sub(box) box.Close())
            End Using
            Assert.Equal("All", CStr(AllDataservEnvironmentItems("IgnoreUpdates").Value))
            Assert.Contains("<Value>All</Value>", File.ReadAllText(Path.Combine(_engine.DataPath, "Environment.xml")))
            Dim menuShown As Boolean = True
            Assert.True(EngineFixture.WaitFor(Function()
                                                  _engine.OnUi(Sub() menuShown = DataservForm.mnuUpdateDS.Available)
                                                  Return Not menuShown
                                              End Function))
        Finally
            _engine.Send("UpdateEnvironmentItem?ITEMNAME=IgnoreUpdates&ITEMVALUE=" & Uri.EscapeDataString(before))
        End Try
    End Sub

End Class

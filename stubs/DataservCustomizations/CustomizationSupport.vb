' Stand-in for the maker's DataservCustomizations library (not available): the fixture cache check of the BardFixtureCreator customization.
Imports DataservLog

Namespace Global.DataservCustomizations.Bard_Fixture_Creator

    Public NotInheritable Class BardFixtureApplyCache
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Checks the fixture cache of the BardFixtureCreator customization against the engine at
        ''' host:port. The fixture creator's cache is not present on this system, so it only records that.
        ''' </summary>
        Public Shared Sub ValidateCache(ByVal host As String, ByVal port As Integer, ByVal dataPathUrl As String)
            Log.GetInstance.AddLogItem("BardFixtureCreator: no fixture cache is present for " & host & ":" & port & ".", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
        End Sub
    End Class

End Namespace

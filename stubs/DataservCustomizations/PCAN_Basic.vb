' Stand-in for the maker's PCAN-Basic adapter library (not available): no PCAN-USB channel is attached here, so modulation cannot start.
Namespace Global.DataservCustomizations.PCAN_Basic

    Public NotInheritable Class PCANBasic_Implementation_Workhorse

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Starts sending the modulation frames on the PCAN-USB channel; there is none on this
        ''' host, so it fails.
        ''' </summary>
        Public Shared Sub BeginModulation()
            Throw New InvalidOperationException("No PCAN-USB channel is available: modulation cannot start.")
        End Sub

        ''' <summary>
        ''' Stops the modulation frames; none can be running here, so there is nothing to stop.
        ''' </summary>
        Public Shared Sub StopModulation()
        End Sub
    End Class

End Namespace

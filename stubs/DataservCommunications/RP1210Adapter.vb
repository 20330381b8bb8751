' Stand-in for the maker's DataservCommunications RP1210 adapter definitions (not available): the direction of a configured RP1210 message.
Namespace Global.DataservCommunications.Adapters.RP1210_DPA_5

    ''' <summary>
    ''' The Direction column of an RP1210 message row (0 is receive only).
    ''' </summary>
    Public Enum RP1210_Direction
        TRANSMIT = 1
        TX_AND_RX = 2
    End Enum

End Namespace

' Stand-in for the maker's BrineNex stepper-valve transport (not available): its packet table and serial link belong to that library and no stepper controller is attached here, so every send fails into the caller's error path.
Namespace Global.DataservCustomizations.BrineNex

    ''' <summary>
    ''' A packet for the stepper controller, or its reply.
    ''' </summary>
    Public Class StepperPacket
        Public Sub New(data As Byte())
            Me.Data = data
        End Sub

        Public ReadOnly Property Data As Byte()
        ''' <summary>
        ''' True when this reply acknowledges the packet sent.
        ''' </summary>
        Public Property IsAcknowledge As Boolean

        ''' <summary>
        ''' A copy of the packet whose last data byte is value (low byte).
        ''' </summary>
        Public Function SetLastDataElement(value As Integer) As StepperPacket
            Dim copy = CType(Data.Clone(), Byte())
            copy(copy.Length - 1) = CByte(value And &HFF)
            Return New StepperPacket(copy)
        End Function
    End Class

    Public Class PacketTransport

        ''' <summary>
        ''' The controller's packet table; it belongs to the stepper library and is not available
        ''' here, so it is empty.
        ''' </summary>
        Public Shared ReadOnly Property ValidPackets As IReadOnlyList(Of StepperPacket) = New List(Of StepperPacket)
        Public Shared ReadOnly Property Compressor1 As StepperPacket
        Public Shared ReadOnly Property Compressor2 As StepperPacket

        ''' <summary>
        ''' Sends the packet and returns the controller's reply, trying retries times; no stepper
        ''' controller is attached here, so it fails.
        ''' </summary>
        Public Function SendPacket(packet As StepperPacket, retries As Integer) As StepperPacket
            If packet Is Nothing Then Throw New ArgumentNullException(NameOf(packet), "The stepper packet table is not available.")
            Throw New InvalidOperationException($"No stepper controller is attached: packet not sent ({retries} retries).")
        End Function
    End Class

End Namespace

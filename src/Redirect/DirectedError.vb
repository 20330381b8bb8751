Namespace Redirect

    ''' <summary>
    ''' An error sent on to the listeners: a general message with the error's own message and
    ''' stack trace.
    ''' </summary>
    Public Class DirectedError

        Public ReadOnly Property GeneralMessage As String
        Public ReadOnly Property ErrorMessage As String
        Public ReadOnly Property StackTrace As String

        Public Sub New(generalMessage As String, ex As Exception)
            Me.New(generalMessage, If(ex?.Message, ""), If(ex?.StackTrace, ""))
        End Sub

        Public Sub New(generalMessage As String, errorMessage As String, stackTrace As String)
            Me.GeneralMessage = If(generalMessage, "")
            Me.ErrorMessage = If(errorMessage, "")
            Me.StackTrace = If(stackTrace, "")
        End Sub

    End Class

End Namespace

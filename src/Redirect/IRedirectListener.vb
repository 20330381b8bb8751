Namespace Redirect

    ''' <summary>
    ''' Receives the errors passed to ErrorConsumer.Consume once subscribed.
    ''' </summary>
    Public Interface IRedirectListener
        Sub ErrorReceived(directedError As DirectedError)
    End Interface

End Namespace

''' <summary>
''' Signature for handlers told of an error by a sender, with details in GenericErrorEventArgs.
''' </summary>
Public Delegate Sub EasyLinkError(sender As Object, e As GenericErrorEventArgs)

' Delegate signature for handlers that take a sender object and StateChangedArgs.
Namespace Holders
    Friend Delegate Sub StateChangedHandler(sender As Object, e As StateChangedArgs)
End Namespace

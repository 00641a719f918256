' Gives the sender-and-arguments signature for handlers that receive
' DatabaseStateChangedEventArgs.
Namespace DAL
Public Delegate Sub DatabaseStateChangedEventHandler(ByVal sender As Object, ByVal e As DatabaseStateChangedEventArgs)
End Namespace

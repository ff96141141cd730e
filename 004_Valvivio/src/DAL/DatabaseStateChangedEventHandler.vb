' Declares the callback signature for database state change notifications, carrying
' DatabaseStateChangedEventArgs.
Namespace DAL

    Public Delegate Sub DatabaseStateChangedEventHandler(ByVal sender As Object, ByVal e As DatabaseStateChangedEventArgs)

End Namespace

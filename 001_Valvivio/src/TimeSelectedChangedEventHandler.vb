''' <summary>
''' Handler signature for a time-selection change, receiving routed event arguments.
''' </summary>
Public Delegate Sub TimeSelectedChangedEventHandler(sender As Object, e As TimeSelectedChangedRoutedEventArgs)

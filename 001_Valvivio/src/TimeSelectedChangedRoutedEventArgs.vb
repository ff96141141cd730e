' Routed event arguments that carry the old and new TimeSpan of a time change to handlers of the
' matching delegate type.
Imports System.Windows

Public Class TimeSelectedChangedRoutedEventArgs
    Inherits RoutedEventArgs
    ''' <summary>
    ''' The override invokes the typed delegate directly, so each handler receives the sender and
    ''' these typed arguments.
    ''' </summary>
    Protected Overrides Sub InvokeEventHandler(genericHandler As [Delegate], genericTarget As Object)
        Dim handler = CType(genericHandler, TimeSelectedChangedEventHandler)
        handler(genericTarget, Me)
    End Sub
    Public Property NewTime As TimeSpan
    Public Property OldTime As TimeSpan
    Public Sub New(id As RoutedEvent, oldTime As TimeSpan, newTime As TimeSpan)
        Me.RoutedEvent = id
        Me.OldTime = oldTime
        Me.NewTime = newTime
    End Sub
End Class

' Acts as a shared message hub: any code calls a Raise method, and every handler attached to the
' matching Shared event runs synchronously, in attach order, on the calling thread. Because the
' events are Shared, one raise reaches every subscriber, and each subscriber stays referenced
' until it detaches. Raising with no handlers attached does nothing.
Imports System.Windows

Public NotInheritable Class ThumbGroup
    Public Shared Event Move As MoveHandler
    Public Shared Event Resize As ResizeHandler
    Public Shared Event BeginRotate As BeginRotateEventHandler
    Public Shared Event EndRotate As EndRotateEventHandler
    Public Shared Event RotateCompleted As RotateCompletedEventHandler
    Public Shared Event DetachGroupedThumbs As DetachGroupedThumbsEventHandler

    Public Shared Sub DetachAllGroupedThumbs()
        RaiseEvent DetachGroupedThumbs()
    End Sub

    Public Shared Sub RaiseBeginRotate()
        RaiseEvent BeginRotate()
    End Sub

    Public Shared Sub RaiseEndRotate()
        RaiseEvent EndRotate()
    End Sub

    Public Shared Sub RaiseRotateCompleted()
        RaiseEvent RotateCompleted()
    End Sub

    Public Shared Sub RaiseMove(horizontalChange As Double, verticalChange As Double, originalItemMoved As FrameworkElement)
        ' Builds one new MoveEventArgs per call. Every handler in that raise gets the same object
        ' and sees any change an earlier handler made to it.
        RaiseEvent Move(New MoveEventArgs(horizontalChange, verticalChange, originalItemMoved))
    End Sub

    Public Shared Sub RaiseResize(horizontalChange As Double, ByVal verticalChange As Double,
                                  ByVal horizontalAlign As HorizontalAlignment, ByVal verticalAlign As VerticalAlignment)
        RaiseEvent Resize(New ResizeEventArgs(horizontalChange, verticalChange, horizontalAlign, verticalAlign))
    End Sub

    ' delegate for resize event handler.
    Public Delegate Sub ResizeHandler(ByVal e As ResizeEventArgs)

    ' delegate for move event handler.
    Public Delegate Sub MoveHandler(ByVal e As MoveEventArgs)
    Public Delegate Sub BeginRotateEventHandler()
    Public Delegate Sub EndRotateEventHandler()
    Public Delegate Sub RotateCompletedEventHandler()
    Public Delegate Sub DetachGroupedThumbsEventHandler()
End Class

' Shows the wait cursor until disposed, then restores the previous override, so nested Using
' blocks unwind in order.
Imports System.Windows.Input

Friend Class WaitCursor
    Implements IDisposable

    Private previousCursor As Cursor

    Public Sub New()
        previousCursor = Mouse.OverrideCursor

        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Mouse.OverrideCursor = previousCursor
    End Sub
End Class

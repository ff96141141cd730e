Namespace DAL
''' <summary>
''' Whether the database can be reached. Code that fails to open a connection sets CanConnect to
''' False, and later calls skip the database while it stays False. Each change of the value raises
''' DatabaseStateChanged.
''' </summary>
Public Class DatabaseStateTracker

    Private _canConnect As Boolean = True
    Private ReadOnly _lock As New Object

    Public Event DatabaseStateChanged As DatabaseStateChangedEventHandler

    Public Property CanConnect() As Boolean
        Get
            Return _canConnect
        End Get
        Set(ByVal value As Boolean)
            SyncLock _lock
                If _canConnect = value Then Return
                _canConnect = value
            End SyncLock

            ' Raised outside the lock, on the thread that changed the value.
            RaiseEvent DatabaseStateChanged(Me, New DatabaseStateChangedEventArgs With {
                .CurrentState = If(value, DatabaseStateChangedEventArgs.DatabaseState.Available, DatabaseStateChangedEventArgs.DatabaseState.Unavailable)})
        End Set
    End Property

End Class
End Namespace

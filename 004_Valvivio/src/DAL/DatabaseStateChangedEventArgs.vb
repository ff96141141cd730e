Namespace DAL
Public Class DatabaseStateChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Availability reported to handlers of a database state change.
    ''' </summary>
    Public Property CurrentState As DatabaseState

    Public Enum DatabaseState
        Available
        Unavailable
        ' The client's names for the same two states.
        KeyNotSet = Available
        ConnectionFailed = Unavailable
    End Enum
End Class
End Namespace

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
    End Enum
End Class
End Namespace

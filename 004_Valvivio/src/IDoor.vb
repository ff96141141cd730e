''' <summary>
''' Commands a door to lock, unlock, pulse, or unlock for a given number of minutes.
''' </summary>
Public Interface IDoor

#Region "Public Interface"

    Sub Lock()

    Sub Unlock()

    Sub Pulse()

    Sub TimedUnlock(ByVal minutes As Integer)

#End Region

End Interface

''' <summary>
''' Defines an interface for user controls used in Setup Mode.
''' </summary>
''' <remarks></remarks>
Public Interface IAuroraSetupControl
    ReadOnly Property PageManager As AuroraSetupPageManager
    ''' <summary>
    ''' Receives the Site that the setup control is shown for.
    ''' </summary>
    Sub Initialize(site As Site)
    Function ConfirmExit() As Boolean
End Interface

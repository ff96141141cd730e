Imports GenericToolBox.ExtensionMethods
Namespace Enums
''' <summary>
''' Comm server profile table: this signifies if we have a serial, network or reverse network connection to the panel
''' </summary>
Public Enum PanelCommunicationType
    ''' <summary>
    ''' The values start at zero, so an unset field reads as Serial instead of as no connection
    ''' type.
    ''' </summary>
    <LocalizedDescription("Serial", GetType(My.Resources.EnumResource))> Serial = 0
    <LocalizedDescription("Network", GetType(My.Resources.EnumResource))> Network = 1
    <LocalizedDescription("ReverseNetwork", GetType(My.Resources.EnumResource))> ReverseNetwork = 2
End Enum
End Namespace

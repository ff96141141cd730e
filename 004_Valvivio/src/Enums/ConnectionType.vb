' Two connection kinds, USB as 0 and Network as 1, each with a resource key for display.
Namespace Enums
    Public Enum ConnectionType
        <LocalizedDescription("USB", GetType(My.Resources.EnumResource))>
        USB
        <LocalizedDescription("Network", GetType(My.Resources.EnumResource))>
        Network
    End Enum
End Namespace

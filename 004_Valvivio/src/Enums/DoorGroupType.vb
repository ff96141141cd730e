' The only door group kind is fixed at 200, so an unassigned field holds 0, which names no member.
Namespace Enums
    Public Enum DoorGroupType
        <LocalizedDescription("EPlexDoorGroup", GetType(My.Resources.EnumResource))>
        EPlexDoorGroup = 200
    End Enum
End Namespace

Imports Valvivio.My.Resources

Namespace Enums

    ' ----------------------------------------------------------------
    ' Enum : ScheduleTypes
    '
    ' Use : Define schedule type
    ' ----------------------------------------------------------------
    Public Enum ScheduleTypes
        ''' <summary>
        ''' ValvivioSchedule is 0, the value an unset field holds. ScheduleType is a separate enum
        ''' starting at 1.
        ''' </summary>
        <LocalizedDescription("ValvivioSchedule", GetType(EnumResource))> [ValvivioSchedule] = 0
        <LocalizedDescription("EPlexSchedule", GetType(EnumResource))> [EPlexSchedule] = 1
    End Enum

End Namespace

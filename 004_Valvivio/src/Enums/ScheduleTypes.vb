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
        ''' <summary>
        ''' The kinds the client's schedule pages tell apart besides the two above.
        ''' </summary>
        <LocalizedDescription("EventSchedule", GetType(EnumResource))> [Event] = 2
        <LocalizedDescription("ExtendedSchedule", GetType(EnumResource))> [Extended] = 3
        <LocalizedDescription("FilterTimeZone", GetType(EnumResource))> [FilterTimeZone] = 4
        <LocalizedDescription("eTimezone", GetType(EnumResource))> [eTimezone] = 5
        <LocalizedDescription("DisplayColor", GetType(EnumResource))> [DisplayColor] = 6
    End Enum

End Namespace

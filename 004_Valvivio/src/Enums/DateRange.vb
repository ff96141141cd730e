' Date-range presets whose values are day counts, so a member converts directly to a number of
' days: CInt(Days90) is 90. Disabled is 0 days.
Namespace Enums
    Public Enum DateRange
        <LocalizedDescription("Disabled", GetType(My.Resources.EnumResource))>
        Disabled = 0
        <LocalizedDescription("Days365", GetType(My.Resources.EnumResource))>
        Days365 = 365
        <LocalizedDescription("Days180", GetType(My.Resources.EnumResource))>
        Days180 = 180
        <LocalizedDescription("Days90", GetType(My.Resources.EnumResource))>
        Days90 = 90
        <LocalizedDescription("Days60", GetType(My.Resources.EnumResource))>
        Days60 = 60
        <LocalizedDescription("Days30", GetType(My.Resources.EnumResource))>
        Days30 = 30
    End Enum
End Namespace

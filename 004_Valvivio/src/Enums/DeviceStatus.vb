Namespace Enums
    ''' <summary>
    ''' Implicit numbering 0 to 4 follows declaration order. Values 0 to 3 match DeviceStatusImages,
    ''' but there 4 is Armed, not Normal.
    ''' </summary>
    Public Enum DeviceStatus
        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
        Unknown = 0
        <LocalizedDescription("Shunt", GetType(My.Resources.EnumResource))>
        Shunt
        <LocalizedDescription("Alarm", GetType(My.Resources.EnumResource))>
        Alarm
        <LocalizedDescription("Warning", GetType(My.Resources.EnumResource))>
        Warning
        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))>
        Normal
        ''' <summary>
        ''' AlarmActive is the client's name of Alarm; FormC is an E-Plex door's Form C alarm.
        ''' </summary>
        <LocalizedDescription("Alarm", GetType(My.Resources.EnumResource))>
        AlarmActive = Alarm
        <LocalizedDescription("FormC", GetType(My.Resources.EnumResource))>
        FormC = 5
    End Enum
End Namespace

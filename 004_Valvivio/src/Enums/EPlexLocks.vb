' Lock models, starting at 2 with no member at 0 or 1, so an unassigned field names no model.
' Values jump from 7 to 24, and each member's resource key matches its name.
Namespace Enums
	Public Enum EPlexLocks
        <LocalizedDescription("EPlex5700", GetType(My.Resources.EnumResource))>
        EPlex5700 = 2
        <LocalizedDescription("EPlex5200", GetType(My.Resources.EnumResource))>
        EPlex5200 = 3
        <LocalizedDescription("EPlex3700", GetType(My.Resources.EnumResource))>
        EPlex3700 = 4
        <LocalizedDescription("EPlex3200", GetType(My.Resources.EnumResource))>
        EPlex3200 = 5
        <LocalizedDescription("EPlex5600", GetType(My.Resources.EnumResource))>
        EPlex5600 = 6
        <LocalizedDescription("EPlex3600", GetType(My.Resources.EnumResource))>
        EPlex3600 = 7
        ''' <summary>
        ''' EPlex7900 at 24 is followed directly by the models at 25 to 28, so any new model needs a
        ''' value above 28 to stay distinct.
        ''' </summary>
        <LocalizedDescription("EPlex7900", GetType(My.Resources.EnumResource))>
        EPlex7900 = 24
        ''' <summary>
        ''' Lock models the client names (PB1 is its default model); the wireless ones
        ''' (ePlex8500WiFi, WRX, PBLE) take the relay functions.
        ''' </summary>
        <LocalizedDescription("PB1", GetType(My.Resources.EnumResource))>
        PB1 = 25
        <LocalizedDescription("PBLE", GetType(My.Resources.EnumResource))>
        PBLE = 26
        <LocalizedDescription("WRX", GetType(My.Resources.EnumResource))>
        WRX = 27
        <LocalizedDescription("ePlex8500WiFi", GetType(My.Resources.EnumResource))>
        ePlex8500WiFi = 28
    End Enum
End Namespace

' Numbers the device status images, 0 to 22 with no gaps, each with a resource key for its
' caption. The values fall into groups: states 0 to 5, modes 6 to 14, signal strength 15 to 19 and
' battery level 20 to 22. The eleven members after BatteryDead are underscore spellings that reuse
' those values and keys.
Namespace Enums
    Public Enum DeviceStatusImages
        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
        Unknown = 0
        <LocalizedDescription("Shunt", GetType(My.Resources.EnumResource))>
        Shunt = 1
        <LocalizedDescription("Alarm", GetType(My.Resources.EnumResource))>
        Alarm = 2
        <LocalizedDescription("Warning", GetType(My.Resources.EnumResource))>
        Warning = 3
        <LocalizedDescription("Armed", GetType(My.Resources.EnumResource))>
        Armed = 4
        <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))>
        Disarmed = 5
		<LocalizedDescription("Manual", GetType(My.Resources.EnumResource))>
		Manual = 6
		''' <summary>
		''' Auto takes its text from the resource key Auto1, not Auto, so renaming the member does
		''' not change its caption.
		''' </summary>
		<LocalizedDescription("Auto1", GetType(My.Resources.EnumResource))>
		Auto = 7
		<LocalizedDescription("Timed", GetType(My.Resources.EnumResource))>
		Timed = 8
		<LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))>
		Pulse = 9
		<LocalizedDescription("DoorArmed", GetType(My.Resources.EnumResource))>
		DoorArmed = 10
		<LocalizedDescription("DoorDisarmed", GetType(My.Resources.EnumResource))>
		DoorDisarmed = 11
		<LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))>
		CardOrKeypad = 12
		<LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))>
		CardOnly = 13
		<LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))>
		CardAndKeypad = 14
		''' <summary>
		''' From here on, the resource keys drop the group prefix. SignalExcellent uses Excellent
		''' and BatteryNormal uses Normal, so the battery caption shares the Normal key that
		''' DeviceStatus.Normal also uses.
		''' </summary>
		<LocalizedDescription("Excellent", GetType(My.Resources.EnumResource))>
        SignalExcellent = 15
        <LocalizedDescription("VeryGood", GetType(My.Resources.EnumResource))>
        SignalVeryGood = 16
        <LocalizedDescription("Good", GetType(My.Resources.EnumResource))>
        SignalGood = 17
        <LocalizedDescription("Fair", GetType(My.Resources.EnumResource))>
        SignalFair = 18
        <LocalizedDescription("Weak", GetType(My.Resources.EnumResource))>
        SignalWeak = 19
        ''' <summary>
        ''' Battery levels follow the signal levels with no gap, making 22 the highest distinct
        ''' value. Any new image needs a value of 23 or more.
        ''' </summary>
        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))>
        BatteryNormal = 20
        <LocalizedDescription("Low", GetType(My.Resources.EnumResource))>
        BatteryLow = 21
        <LocalizedDescription("Dead", GetType(My.Resources.EnumResource))>
        BatteryDead = 22
        ''' <summary>
        ''' The client's names of 12 to 22, with an underscore after the group.
        ''' </summary>
        <LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))>
        Card_Or_Keypad = CardOrKeypad
        <LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))>
        Card_Only = CardOnly
        ''' <summary>
        ''' Card_and_Keypad has a lowercase "and", unlike CardAndKeypad. A case-sensitive Enum.Parse
        ''' accepts only that exact spelling. ToString on 14 may return either name.
        ''' </summary>
        <LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))>
        Card_and_Keypad = CardAndKeypad
        <LocalizedDescription("Excellent", GetType(My.Resources.EnumResource))>
        Signal_Excellent = SignalExcellent
        <LocalizedDescription("VeryGood", GetType(My.Resources.EnumResource))>
        Signal_VeryGood = SignalVeryGood
        <LocalizedDescription("Good", GetType(My.Resources.EnumResource))>
        Signal_Good = SignalGood
        <LocalizedDescription("Fair", GetType(My.Resources.EnumResource))>
        Signal_Fair = SignalFair
        <LocalizedDescription("Weak", GetType(My.Resources.EnumResource))>
        Signal_Weak = SignalWeak
        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))>
        Battery_Normal = BatteryNormal
        <LocalizedDescription("Low", GetType(My.Resources.EnumResource))>
        Battery_Low = BatteryLow
        <LocalizedDescription("Dead", GetType(My.Resources.EnumResource))>
        Battery_Dead = BatteryDead
    End Enum
End Namespace

' Defines three input enums whose members each carry a resource key in EnumResource through the
' description attribute. InputOperator and InputTimeZoneMode have a member at 0, so a field left
' unassigned reads as NotUsed or TimeZoneToInput. InputTransactions has no member at 0, so an
' unassigned field of that type holds a value with no name.
Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    Public Enum InputOperator
        ''' <summary>
        ''' Clear sits at -1, below NotUsed. Its key ClearSecondaryInput, like Or1 and And1 below,
        ''' differs from the member name. [Or] and [And] are bracketed because Or and And are
        ''' reserved words.
        ''' </summary>
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("ClearSecondaryInput", GetType(My.Resources.EnumResource))>
        Clear = -1
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = 0
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("Or1", GetType(My.Resources.EnumResource))>
        [Or] = 1
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("And1", GetType(My.Resources.EnumResource))>
        [And] = 2
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("RTE", GetType(My.Resources.EnumResource))>
        RTE = 3
    End Enum

    Public Enum InputTimeZoneMode
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("TimeZoneToInput", GetType(My.Resources.EnumResource))>
        TimeZoneToInput = 0
        <Valvivio.Enums.EnumExtensions.LocalizedDescriptionAttribute("InputToTimeZone", GetType(My.Resources.EnumResource))>
        InputToTimeZone = 1
    End Enum

    Public Enum InputTransactions
        ''' <summary>
        ''' The transaction values are sparse and set by hand, and AlarmCleared shares 3 with
        ''' IOCBTransactions.AlarmCleared.
        ''' </summary>
        <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))>
        AlarmCleared = 3
        <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))>
        AlarmTripped = 4
        <LocalizedDescription("TroubleOpen", GetType(My.Resources.EnumResource))>
        TroubleOpen = 14
        <LocalizedDescription("TroubleShort", GetType(My.Resources.EnumResource))>
        TroubleShort = 15
        <LocalizedDescription("AuxiliaryInputDisarmedManual", GetType(My.Resources.EnumResource))>
        AuxiliaryInputDisarmedManual = 44
        <LocalizedDescription("AuxiliaryInputArmedManual", GetType(My.Resources.EnumResource))>
        AuxiliaryInputArmedManual = 45
        <LocalizedDescription("AuxiliaryInputDisarmedAuto", GetType(My.Resources.EnumResource))>
        AuxiliaryInputDisarmedAuto = 52
        <LocalizedDescription("AuxiliaryInputArmedAuto", GetType(My.Resources.EnumResource))>
        AuxiliaryInputArmedAuto = 53
    End Enum
End Namespace

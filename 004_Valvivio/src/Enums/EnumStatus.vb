Imports Valvivio.My.Resources

Namespace Enums

    ' ----------------------------------------------------------------
    ' Enum : SoftwareTypeRegistered
    '
    ' Use : Used to know which licenses are registered
    ' ----------------------------------------------------------------
    Public Enum SoftwareTypeRegistered
        ''' <summary>
        ''' ModuleAndAdditionalLicense is 3, which equals ModuleLicense Or AdditionalLicense (1 Or
        ''' 2), so a bit test for either licence also matches it.
        ''' </summary>
        NoLicenseRegistered = 0
        ModuleLicense = 1
        AdditionalLicense = 2
        ModuleAndAdditionalLicense = 3
        ''' <summary>
        ''' The client's names of the two results in which module licences (the Basic licence
        ''' among them) were registered.
        ''' </summary>
        SoftwareIsBasic = ModuleLicense
        SoftwareIsRegistered = ModuleAndAdditionalLicense
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : SignalStrength
    '
    ' Use : Define the cellular phone signal reception strength
    ' ----------------------------------------------------------------
    Public Enum SignalStrength
        ''' <summary>
        ''' Higher values mean weaker reception: Excellent is 1 and NoSignal is 6. Unknown is 0 and
        ''' sorts below Excellent, so a less-than test for a good signal must exclude it.
        ''' </summary>
        <LocalizedDescription("Unknown", GetType(EnumResource))> [Unknown] = 0
        <LocalizedDescription("Excellent", GetType(EnumResource))> [Excellent] = 1
        <LocalizedDescription("VeryGood", GetType(EnumResource))> [VeryGood] = 2
        <LocalizedDescription("Good", GetType(EnumResource))> [Good] = 3
        <LocalizedDescription("Fair", GetType(EnumResource))> [Fair] = 4
        <LocalizedDescription("Weak", GetType(EnumResource))> [Weak] = 5
        <LocalizedDescription("NoSignal", GetType(EnumResource))> [NoSignal] = 6
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : SupervisionMode
    '
    ' Use : Used to know how the reader is supervised
    ' ----------------------------------------------------------------
    Public Enum SupervisionMode
        <LocalizedDescription("NonSupervised", GetType(EnumResource))> [NonSupervised] = 0
        <LocalizedDescription("SingleSupervised", GetType(EnumResource))> [SingleSupervised] = 1
        ''' <summary>
        ''' DoubleSupervised is 11, not 2, so a value built as SingleSupervised + 1 is not a member.
        ''' </summary>
        <LocalizedDescription("DoubleSupervised", GetType(EnumResource))> [DoubleSupervised] = 11
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : State
    '
    ' Use : Used to know state of Connected and Disconnected class
    ' ----------------------------------------------------------------
    Public Enum State
        ''' <summary>
        ''' Connected is 0 by default numbering, so an unset State reads as Connected.
        ''' </summary>
        Connected
        Disconnected
        ''' <summary>
        ''' The client's names for a KONE floor mask's state.
        ''' </summary>
        Enabled = Connected
        Disabled = Disconnected
    End Enum
End Namespace

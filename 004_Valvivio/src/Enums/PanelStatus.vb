' Panel states as fixed codes with EnumResource text keys; Active is 0, so a PanelStatus variable
' that was never assigned reads as Active.
Imports GenericToolBox.ExtensionMethods
Namespace Enums
Public Enum PanelStatus
    <LocalizedDescription("Active", GetType(My.Resources.EnumResource))> Active = 0
    <LocalizedDescription("Disabled", GetType(My.Resources.EnumResource))> Disabled = 1
    <LocalizedDescription("Inactive", GetType(My.Resources.EnumResource))> Inactive = 2
    <LocalizedDescription("DisasterRecovery", GetType(My.Resources.EnumResource))> DisasterRecovery = 3
End Enum
End Namespace

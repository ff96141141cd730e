' Package states as fixed codes with EnumResource text keys; comparisons follow the numbers, so
' Successful (10) sorts before Failed (20), and an unassigned variable holds 0, which names no
' state.
Imports GenericToolBox.ExtensionMethods
Namespace Enums
Public Enum PackageStatus
    <LocalizedDescription("NewPackage", GetType(My.Resources.EnumResource))> NewPackage = 1
    <LocalizedDescription("Failed", GetType(My.Resources.EnumResource))> Failed = 20
    <LocalizedDescription("Successful", GetType(My.Resources.EnumResource))> Successful = 10
    <LocalizedDescription("Processing", GetType(My.Resources.EnumResource))> Processing = 30
End Enum
End Namespace

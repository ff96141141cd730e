' ACU type codes with EnumResource text keys. They use 0 to 3, 10 and 12, while PanelECUType uses
' 4, 5 and 13 and PanelICUType uses 6 to 9 and 11, so no number collides across the three type
' enums.
Imports GenericToolBox.ExtensionMethods
Namespace Enums
''' <summary>
''' ACU type
''' </summary>
''' <remarks>DB storage - Hardware.ACU / Hardware.ACUTrace</remarks>
Public Enum PanelACUType
    <LocalizedDescription("CA8000", GetType(My.Resources.EnumResource))> CA8000 = 0
    <LocalizedDescription("CA4000", GetType(My.Resources.EnumResource))> CA4000 = 1
    <LocalizedDescription("CA200", GetType(My.Resources.EnumResource))> CA200 = 2
    <LocalizedDescription("CA100", GetType(My.Resources.EnumResource))> CA100 = 3
    <LocalizedDescription("CA8WLS", GetType(My.Resources.EnumResource))> CA8WLS = 10
    <LocalizedDescription("CA150WLN", GetType(My.Resources.EnumResource))> CA150WLN = 12
End Enum
End Namespace

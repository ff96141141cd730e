Imports GenericToolBox.ExtensionMethods
Namespace Enums
''' <summary>
''' ECU type
''' </summary>
''' <remarks>DB storage - Hardware.ECUTable.ECUType defined offset: 4)</remarks>
Public Enum PanelECUType
    ''' <summary>
    ''' The values 4, 5 and 13 fill gaps left by PanelACUType and PanelICUType, so the three never
    ''' overlap.
    ''' </summary>
    <LocalizedDescription("EC1000", GetType(My.Resources.EnumResource))> EC1000 = 4
    <LocalizedDescription("EC2000", GetType(My.Resources.EnumResource))> EC2000 = 5
    <LocalizedDescription("CA150EVKX", GetType(My.Resources.EnumResource))> CA150EVKX = 13
End Enum
End Namespace

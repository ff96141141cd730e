' ICU type codes with EnumResource text keys; they fill 6 to 9 and 11, numbers left free by
' PanelACUType and PanelECUType, and since 0 is not a member an unassigned variable has no name.
Imports GenericToolBox.ExtensionMethods
Namespace Enums
''' <summary>
''' ICU type
''' </summary>
''' <remarks>DB storage - Hardware.ICUTable.ICUType</remarks>
Public Enum PanelICUType
    <LocalizedDescription("DSCPC1616", GetType(My.Resources.EnumResource))> DSCPC1616 = 6
    <LocalizedDescription("DSCPC1832", GetType(My.Resources.EnumResource))> DSCPC1832 = 7
    <LocalizedDescription("DSCPC1864", GetType(My.Resources.EnumResource))> DSCPC1864 = 8
    <LocalizedDescription("DSCMaxsys", GetType(My.Resources.EnumResource))> DSCMaxsys = 9
    <LocalizedDescription("DMPXR550", GetType(My.Resources.EnumResource))> DMPXR550 = 11
End Enum
End Namespace

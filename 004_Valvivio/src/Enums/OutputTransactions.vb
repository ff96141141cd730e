' Codes for switching an auxiliary output on or off, by hand or automatically, each tied to an
' EnumResource text key; manual lists on first (6, 7) but automatic lists off first (18, 19).
Imports GenericToolBox.ExtensionMethods
Namespace Enums
Public Enum OutputTransactions
    <LocalizedDescription("AuxiliaryOutputOnManual", GetType(My.Resources.EnumResource))> AuxiliaryOutputOnManual = 6
    <LocalizedDescription("AuxiliaryOutputOffManual", GetType(My.Resources.EnumResource))> AuxiliaryOutputOffManual = 7
    <LocalizedDescription("AuxiliaryOutputOffAuto", GetType(My.Resources.EnumResource))> AuxiliaryOutputOffAuto = 18
    <LocalizedDescription("AuxiliaryOutputOnAuto", GetType(My.Resources.EnumResource))> AuxiliaryOutputOnAuto = 19
End Enum
End Namespace

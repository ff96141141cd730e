' Lists three authentication modes numbered 0 to 2 by position, each with a resource key in
' EnumResource, and Basic at 0 is the default.
Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    Public Enum MilestoneAuthenticationTypeEnum
        <LocalizedDescription("Basic", GetType(My.Resources.EnumResource))>
        Basic
        <LocalizedDescription("Windows", GetType(My.Resources.EnumResource))>
        Windows
        <LocalizedDescription("WindowsDefault", GetType(My.Resources.EnumResource))>
        WindowsDefault
    End Enum
End Namespace

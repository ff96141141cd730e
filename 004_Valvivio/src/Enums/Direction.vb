' In is 0 and Out is 1. In takes its caption from the resource key In1, not In.
Namespace Enums
    Public Enum Direction
        <LocalizedDescription("In1", GetType(My.Resources.EnumResource))>
        [In] = 0
        <LocalizedDescription("Out", GetType(My.Resources.EnumResource))>
        [Out] = 1
    End Enum
End Namespace

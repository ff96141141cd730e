' Lists the two area transaction codes, 168 and 169, each with a resource key in EnumResource.
Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    Public Enum IntrusionAreaTransactions
        <LocalizedDescription("AreaArmed", GetType(My.Resources.EnumResource))>
        AreaArmed = 168
        <LocalizedDescription("AreaDisarmed", GetType(My.Resources.EnumResource))>
        AreaDisarmed = 169
    End Enum
End Namespace

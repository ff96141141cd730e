' Sets which cards a dual-custody door needs. NotAssigned is 0, so an unset field reads as
' NotAssigned.
Namespace Enums
    Public Enum DualCustodyMode
        <LocalizedDescription("NotAssigned", GetType(My.Resources.EnumResource))>
        NotAssigned = 0
        <LocalizedDescription("AnyTwoCards", GetType(My.Resources.EnumResource))>
        AnyTwoCards = 1
        <LocalizedDescription("OneSupervisorAndAnyCard", GetType(My.Resources.EnumResource))>
        OneSupervisorAndAnyCard = 2
        <LocalizedDescription("TwoSupervisorCards", GetType(My.Resources.EnumResource))>
        TwoSupervisorCards = 3
    End Enum
End Namespace

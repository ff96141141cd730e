' Lists trouble states with localized description keys from the enum resource file; Normal is 0 by
' position.
#Region " Imports "


#End Region

Namespace Enums

    Public Enum TroubleStatus

        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))>
        Normal

        ''' <summary>
        ''' The description key is Short1, not Short.
        ''' </summary>
        <LocalizedDescription("Short1", GetType(My.Resources.EnumResource))>
        [Short]

        <LocalizedDescription("Open", GetType(My.Resources.EnumResource))>
        [Open]

        <LocalizedDescription("DoorRelayOn", GetType(My.Resources.EnumResource))>
        DoorRelayOn

    End Enum

End Namespace

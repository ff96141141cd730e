' Lists user roles numbered by position from 0, so Master is 0 and VisitorUser is 3.
#Region " Imports "


#End Region

Namespace Enums

    Public Enum UserType

        <LocalizedDescription("Master", GetType(My.Resources.EnumResource))>
        Master

        <LocalizedDescription("Administrator", GetType(My.Resources.EnumResource))>
        Administrator

        <LocalizedDescription("User", GetType(My.Resources.EnumResource))>
        User

        <LocalizedDescription("VisitorUser", GetType(My.Resources.EnumResource))>
        VisitorUser

    End Enum

End Namespace

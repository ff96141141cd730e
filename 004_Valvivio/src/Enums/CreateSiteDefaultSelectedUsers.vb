' Chooses which users are selected by default when a site is created. None is 0 and All is 4, but
' the members are declared out of numeric order, so list them by value rather than by position.
Namespace Enums
    Public Enum CreateSiteDefaultSelectedUsers
        <LocalizedDescription("AdministratorsAndMasters", GetType(My.Resources.EnumResource))>
        AdministratorsAndMasters = 2
        <LocalizedDescription("MastersOnly", GetType(My.Resources.EnumResource))>
        MastersOnly = 1
        <LocalizedDescription("UsersAdministratorsAndMasters", GetType(My.Resources.EnumResource))>
        UsersAdministratorsAndMasters = 3
		<LocalizedDescription("All", GetType(My.Resources.EnumResource))>
		All = 4
        <LocalizedDescription("None", GetType(My.Resources.EnumResource))>
        None = 0
    End Enum
End Namespace

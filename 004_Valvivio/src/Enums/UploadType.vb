' Lists upload kinds with localized description keys, and OnlyCredentials shares value 2 with
' AllCredentialsUpload, so both names compare equal and show the same description.
#Region " Imports "


#End Region

Namespace Enums

    Public Enum UploadType

        ''' <summary>
        ''' Each value is set explicitly, so the stored numbers stay fixed even if members are
        ''' reordered.
        ''' </summary>
        <LocalizedDescription("FullUpload", GetType(My.Resources.EnumResource))>
        FullUpload = 0

        <LocalizedDescription("HardwareSettingsUpload", GetType(My.Resources.EnumResource))>
        HardwareSettingsUpload = 1

        <LocalizedDescription("AllCredentialsUpload", GetType(My.Resources.EnumResource))>
        AllCredentialsUpload = 2

        <LocalizedDescription("SchedulesUpload", GetType(My.Resources.EnumResource))>
        SchedulesUpload = 3

        <LocalizedDescription("AllUsersUpload", GetType(My.Resources.EnumResource))>
        AllUsersUpload = 4

        <LocalizedDescription("TestUpload", GetType(My.Resources.EnumResource))>
        TestUpload = 5

        ''' <summary>
        ''' SensorReset (6) is the highest distinct value; OnlyCredentials below adds a name, not a
        ''' new number.
        ''' </summary>
        <LocalizedDescription("SensorReset", GetType(My.Resources.EnumResource))>
        SensorReset = 6

        ''' <summary>
        ''' The client's name of AllCredentialsUpload.
        ''' </summary>
        <LocalizedDescription("AllCredentialsUpload", GetType(My.Resources.EnumResource))>
        OnlyCredentials = AllCredentialsUpload

    End Enum

End Namespace

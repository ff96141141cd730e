Imports Valvivio.My.Resources

Namespace Enums

    ' ----------------------------------------------------------------
    ' Enum     : SystemTransactionType
    '
    ' Use      : Define Valvivio UI Transactions
    ' Warning  : Changing the values once these have been stored 
    '            in a user's database will cause them to recognize 
    '            respective names/values. 
    ' ----------------------------------------------------------------
    Public Enum SystemTransactionType
        ''' <summary>
        ''' These numbers are stored in the database, so a member must keep its value; a new member
        ''' goes after the last one rather than between existing ones. LogIn is 0, the value an
        ''' unset field holds.
        ''' </summary>
        <LocalizedDescription("LogIn", GetType(EnumResource))> [LogIn] = 0
        ''' <summary>
        ''' Each attribute's first argument is the key of the member's text in EnumResource. Apart
        ''' from Error, the key matches the member name exactly, so renaming a member leaves its
        ''' text unchanged, while changing a key needs an entry of that name in the resources.
        ''' </summary>
        <LocalizedDescription("Deleted", GetType(EnumResource))> [Deleted] = 1
        <LocalizedDescription("Created", GetType(EnumResource))> [Created] = 2
        <LocalizedDescription("Updated", GetType(EnumResource))> [Updated] = 3
        ''' <summary>
        ''' LogOut (4) pairs with LogIn (0), but Deleted, Created and Updated sit between them, so a
        ''' range test from 0 to 4 would take those three as well.
        ''' </summary>
        <LocalizedDescription("LogOut", GetType(EnumResource))> [LogOut] = 4
        <LocalizedDescription("Added", GetType(EnumResource))> [Added] = 5
        <LocalizedDescription("Removed", GetType(EnumResource))> [Removed] = 6
        ''' <summary>
        ''' Error is a Visual Basic keyword, hence the brackets. Its text key is Error1, not Error.
        ''' </summary>
        <LocalizedDescription("Error1", GetType(EnumResource))> [Error] = 7
        ''' <summary>
        ''' Armed (8) and Disarmed (9) are single values; DisarmCommandToIntrusionAreaSucceeded (44)
        ''' is separate, so a test for Disarmed does not match it.
        ''' </summary>
        <LocalizedDescription("Armed", GetType(EnumResource))> [Armed] = 8
        <LocalizedDescription("Disarmed", GetType(EnumResource))> [Disarmed] = 9
        <LocalizedDescription("Pulse", GetType(EnumResource))> [Pulse] = 10
        ''' <summary>
        ''' Failed (11) and Attempt (12) are general outcomes, and the specific failures, such as
        ''' LoginAttemptFailed (19) or BackupFailed (26), have their own values that a test for
        ''' Failed does not match.
        ''' </summary>
        <LocalizedDescription("Failed", GetType(EnumResource))> [Failed] = 11
        <LocalizedDescription("Attempt", GetType(EnumResource))> [Attempt] = 12
        <LocalizedDescription("Assigned", GetType(EnumResource))> [Assigned] = 13
        <LocalizedDescription("Unassigned", GetType(EnumResource))> [Unassigned] = 14
        <LocalizedDescription("Started", GetType(EnumResource))> [Started] = 15
        <LocalizedDescription("Stopped", GetType(EnumResource))> [Stopped] = 16
        <LocalizedDescription("Rejected", GetType(EnumResource))> [Rejected] = 17
        <LocalizedDescription("Registered", GetType(EnumResource))> [Registered] = 18
        <LocalizedDescription("LoginAttemptFailed", GetType(EnumResource))> [LoginAttemptFailed] = 19
        <LocalizedDescription("Finished", GetType(EnumResource))> [Finished] = 20
        <LocalizedDescription("Restored", GetType(EnumResource))> [Restored] = 21
        ''' <summary>
        ''' The failures that pair with this run sit at BackupFailed 26, CompressFailed 29 and
        ''' ReindexFailed 30. The gaps from their successes are 4, 6 and 6, so a failure value
        ''' cannot be computed from its success value by a fixed offset.
        ''' </summary>
        <LocalizedDescription("BackedUp", GetType(EnumResource))> [BackedUp] = 22
        <LocalizedDescription("Compressed", GetType(EnumResource))> [Compressed] = 23
        <LocalizedDescription("Reindexed", GetType(EnumResource))> [Reindexed] = 24
        <LocalizedDescription("Purged", GetType(EnumResource))> [Purged] = 25

        ''' <summary>
        ''' The failure outcomes 26 to 33 are numbered after all the successes, not next to the
        ''' success they pair with; for example, BackedUp is 22 and BackupFailed is 26.
        ''' </summary>
        <LocalizedDescription("BackupFailed", GetType(EnumResource))> [BackupFailed] = 26
        ''' <summary>
        ''' WatchDog (27) and BackupDeleted (28) lie between BackupFailed and CompressFailed, so a
        ''' range test over 26 to 33 includes them.
        ''' </summary>
        <LocalizedDescription("WatchDog", GetType(EnumResource))> [WatchDog] = 27
        <LocalizedDescription("BackupDeleted", GetType(EnumResource))> [BackupDeleted] = 28
        <LocalizedDescription("CompressFailed", GetType(EnumResource))> [CompressFailed] = 29

        <LocalizedDescription("ReindexFailed", GetType(EnumResource))> [ReindexFailed] = 30
        <LocalizedDescription("PatchUpdateFailed", GetType(EnumResource))> [PatchUpdateFailed] = 31
        ''' <summary>
        ''' RemovalFailed (32) is a separate value from Removed (6), not an offset of it.
        ''' </summary>
        <LocalizedDescription("RemovalFailed", GetType(EnumResource))> [RemovalFailed] = 32
        <LocalizedDescription("ChangePasswordAttemptFailed", GetType(EnumResource))> [ChangePasswordAttemptFailed] = 33
        ''' <summary>
        ''' MigrationCompleted (34) follows the last of the numbers 26 to 33, so a range test for
        ''' that block must stop at 33 to leave it out.
        ''' </summary>
        <LocalizedDescription("MigrationCompleted", GetType(EnumResource))> [MigrationCompleted] = 34

        <LocalizedDescription("ResetAntiPassBack", GetType(EnumResource))> [ResetAntiPassBack] = 35

        ''' <summary>
        ''' The members the callers name beyond ResetAntiPassBack follow from 36; WirelessCommandSent
        ''' is the highest value at 69, so the next new member takes 70.
        ''' </summary>
        <LocalizedDescription("AddReportTask", GetType(EnumResource))> [AddReportTask] = 36
        ''' <summary>
        ''' From AddReportTask (36) to WirelessCommandSent (69), the names run in ordinal
        ''' alphabetical order with consecutive values. A new member still goes at 70, because
        ''' placing it by name would shift every stored value after it.
        ''' </summary>
        <LocalizedDescription("ChangeReaderModeAttempted", GetType(EnumResource))> [ChangeReaderModeAttempted] = 37
        <LocalizedDescription("ChangeScheduleAttempted", GetType(EnumResource))> [ChangeScheduleAttempted] = 38
        <LocalizedDescription("ChangeScheduleTempAttempted", GetType(EnumResource))> [ChangeScheduleTempAttempted] = 39
        <LocalizedDescription("CommandToIntrusionAreaSucceeded", GetType(EnumResource))> [CommandToIntrusionAreaSucceeded] = 40
        <LocalizedDescription("CredentialDeleted", GetType(EnumResource))> [CredentialDeleted] = 41
        <LocalizedDescription("DefaultPhotoChange", GetType(EnumResource))> [DefaultPhotoChange] = 42
        <LocalizedDescription("DeviceUpload", GetType(EnumResource))> [DeviceUpload] = 43
        <LocalizedDescription("DisarmCommandToIntrusionAreaSucceeded", GetType(EnumResource))> [DisarmCommandToIntrusionAreaSucceeded] = 44
        <LocalizedDescription("DoorLock", GetType(EnumResource))> [DoorLock] = 45
        <LocalizedDescription("DoorPulse", GetType(EnumResource))> [DoorPulse] = 46
        <LocalizedDescription("DoorUnlock", GetType(EnumResource))> [DoorUnlock] = 47
        ''' <summary>
        ''' EPlexOperationDelete (48) comes before Enabled (49) because uppercase P sorts before
        ''' lowercase n in ordinal order; a case-insensitive sort would swap them, but the values
        ''' must stay as written.
        ''' </summary>
        <LocalizedDescription("EPlexOperationDelete", GetType(EnumResource))> [EPlexOperationDelete] = 48
        <LocalizedDescription("Enabled", GetType(EnumResource))> [Enabled] = 49
        ''' <summary>
        ''' FailedDatabaseBackup (50) and FailedScheduledDbBackups (51) are distinct from
        ''' BackupFailed (26), so each stored number reads back only as its own member.
        ''' </summary>
        <LocalizedDescription("FailedDatabaseBackup", GetType(EnumResource))> [FailedDatabaseBackup] = 50
        <LocalizedDescription("FailedScheduledDbBackups", GetType(EnumResource))> [FailedScheduledDbBackups] = 51
        <LocalizedDescription("LevelUpload", GetType(EnumResource))> [LevelUpload] = 52
        <LocalizedDescription("LockDown", GetType(EnumResource))> [LockDown] = 53
        <LocalizedDescription("Modified", GetType(EnumResource))> [Modified] = 54
        <LocalizedDescription("ModifyCredentialSetting", GetType(EnumResource))> [ModifyCredentialSetting] = 55
        <LocalizedDescription("PageDevice", GetType(EnumResource))> [PageDevice] = 56
        <LocalizedDescription("PanelPendingPackagesDeleted", GetType(EnumResource))> [PanelPendingPackagesDeleted] = 57
        <LocalizedDescription("SecureFloorAttempted", GetType(EnumResource))> [SecureFloorAttempted] = 58
        <LocalizedDescription("TimeZoneAdded", GetType(EnumResource))> [TimeZoneAdded] = 59
        <LocalizedDescription("TimeZoneDeleted", GetType(EnumResource))> [TimeZoneDeleted] = 60
        <LocalizedDescription("TimeZoneEdited", GetType(EnumResource))> [TimeZoneEdited] = 61
        <LocalizedDescription("TimeZoneToggleAttempted", GetType(EnumResource))> [TimeZoneToggleAttempted] = 62
        <LocalizedDescription("UnknownError", GetType(EnumResource))> [UnknownError] = 63
        <LocalizedDescription("UnlockDown", GetType(EnumResource))> [UnlockDown] = 64
        <LocalizedDescription("UnsecureFloorAttempted", GetType(EnumResource))> [UnsecureFloorAttempted] = 65
        <LocalizedDescription("UpdateTransaction", GetType(EnumResource))> [UpdateTransaction] = 66
        <LocalizedDescription("Upload", GetType(EnumResource))> [Upload] = 67
        <LocalizedDescription("UserDefinedCategory1", GetType(EnumResource))> [UserDefinedCategory1] = 68
        ''' <summary>
        ''' The enum's underlying type is Integer, and its 70 members cover 0 to 69 without gaps. A
        ''' stored number outside that range still converts to SystemTransactionType without error
        ''' but matches no member, so ToString gives only the digits and there is no
        ''' LocalizedDescription to read.
        ''' </summary>
        <LocalizedDescription("WirelessCommandSent", GetType(EnumResource))> [WirelessCommandSent] = 69
    End Enum

End Namespace

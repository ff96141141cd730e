' Lock file indices 0 to 9 in sequence, with Unknown placed right after the last one at 10.
Namespace Enums
	Public Enum EPlexLockFile
		Identity = 0
		Settings = 1
		Holidays = 2
		Schedules = 3
		MasterUser = 4
		UserList = 5
		VoidFile = 6
		AuditList = 7
		BootFile = 8
		Settings2 = 9

		Unknown = 10
    End Enum
End Namespace

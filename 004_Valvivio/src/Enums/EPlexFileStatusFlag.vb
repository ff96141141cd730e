' Bit flags 1, 2 and 4 that can be combined. Test each one with And rather than comparing for
' equality.
Namespace Enums
	Public Enum EPlexFileStatusFlag
		FileStatus5700_Open = &H1
		FileStatus5700_CircFull = &H2
		FileStatus5700_WriteProtected = &H4
	End Enum
End Namespace

' File type codes with gaps between them. Unknown is -1, below every other code.
Namespace Enums
	Public Enum EPlexFileTypes
		SystemFile = 0
		RecordFile = 3
		CircularFile = 6
		AVLFile = 10
		DeletedFile = 13

		Unknown = -1
    End Enum
End Namespace

' Database type codes with explicit values in no particular order, so reordering the members
' changes nothing.
Namespace Enums
    Public Enum DbDataType
        Bit = 3
        DateTime = 6
        [Decimal] = 7
        Image = 1
        Int = 11
        [Long] = 12
        NVarChar = 16
        Timestamp = 1
        UniqueIdentifier = 9
        Structured = 202
        Table = 99
    End Enum
End Namespace

' Assigns fixed numeric codes to column data types; codes 7 and 18 are unused, and Image 20
' follows 22.
Namespace Enums
Public Enum VistaDBType
    Uninitialized = -1
    Unknown = 31
    [Char] = 1
    NChar = 2
    [VarChar] = 3
    NVarChar = 4
    [Text] = 5
    NText = 6
    TinyInt = 8
    SmallInt = 9
    Int = 10
    BigInt = 11
    Real = 12
    Float = 13
    [Decimal] = 14
    Money = 15
    SmallMoney = 16
    Bit = 17
    [DateTime] = 19
    UniqueIdentifier = 22
    Image = 20
    Timestamp = 24
    VarBinary = 21
    SmallDateTime = 23
End Enum
End Namespace

Namespace Enums
''' <summary>
''' What a panel's disaster recovery brings back, as bits of its options byte: the operator
''' chooses credentials, schedules or both.
''' </summary>
<Flags()>
Public Enum DRCode As Byte
    [Credentials] = 1
    [Schedules] = 2
End Enum
End Namespace

Namespace Enums
''' <remarks>Equals to QueuePriority enum of the same name in the Device Comms</remarks>
Public Enum PackagePriority
    ''' <summary>
    ''' The values are implicit: High is 0, Normal is 1 and Low is 2. Reordering the members
    ''' renumbers them.
    ''' </summary>
    High
    Normal
    Low
End Enum
End Namespace

''' <summary>
''' Codes of the schedule assignment packets that Comms sends to the panels: the packet type goes
''' into the package's RequestedAction and the subtype, the memory address of the block, into its
''' MemoryLocation.
''' </summary>
Public NotInheritable Class PacketCommand

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The PackageType codes of the schedule assignments.
    ''' </summary>
    Public Enum ServerPacketType
        AssignInputAutoTimeZone = Enums.PackageType.AssignTZToInput
        AssignOutputAutoTimeZone = Enums.PackageType.AssignTZToAuxOutput
        AssignDoorAutoTimeZone = Enums.PackageType.AssignTZToDoor
        AssignReaderAutoTimeZone = Enums.PackageType.AssignTZToReader
    End Enum

    ''' <summary>
    ''' Addresses of the schedule blocks. The input block is the one CreateAssignTZToInputsPackage
    ''' writes at 1056, its modes 128 bytes on (TZDataSubType). The reader blocks (4608 modes, 4656
    ''' rules) are written with their addresses as numbers. The code names no address for the
    ''' output block (one byte for each of 16 outputs) and the door block (shunt flags and nine
    ''' door bytes); they follow the Present3 settings.
    ''' </summary>
    Public Enum ServerPacketSubType
        AssignInputAutoTimeZone = 1056
        AssignOutputAutoTimeZone = 1088
        AssignDoorAutoTimeZone = 1104
    End Enum

    ''' <summary>
    ''' Offsets added to a subtype to tell the rules block (the time zone of each device) from the
    ''' modes block.
    ''' </summary>
    Public Enum TZDataSubType
        Rules = 0
        Mode = 128
    End Enum

End Class

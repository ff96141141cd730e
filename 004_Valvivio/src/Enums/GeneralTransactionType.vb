Namespace Enums
    ''' <summary>
    ''' The class of an event, the number the Alarm table keeps in its Type column; the response page
    ''' searches one class at a time. The classes are the kinds of device an event comes from, with
    ''' DeviceType's numbers. A camera (13) reports no events of its own, so the page leaves it out,
    ''' and the page starts on Door, its second entry.
    ''' </summary>
    Public Enum GeneralTransactionType
        ACU = DeviceType.ACU
        Door = DeviceType.Door
        Reader = DeviceType.Reader
        AuxiliaryOutput = DeviceType.AuxiliaryOutput
        Input = DeviceType.Input
        IOCB = DeviceType.IOCB
        IOCBInput = DeviceType.IOCBInput
        IOCBOutput = DeviceType.IOCBOutput
        ECU = DeviceType.ECU
        Floor = DeviceType.Floor
        ICU = DeviceType.ICU
        IntrusionPartition = DeviceType.IntrusionPartition
        IntrusionZone = DeviceType.IntrusionZone
        Camera = DeviceType.Camera
        Panel = DeviceType.Panel
        TimeZone = DeviceType.TimeZone
        IntrusionArea = DeviceType.IntrusionArea
        EPlexDoor = DeviceType.EPlexDoor
        Gateway = DeviceType.Gateway
        Router = DeviceType.Router
        DualReader = DeviceType.DualReader
        IntellitrolMaster = DeviceType.IntellitrolMaster
        PC = DeviceType.PC
        [System] = DeviceType.System
    End Enum
End Namespace

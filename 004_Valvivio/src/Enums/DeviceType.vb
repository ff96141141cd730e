Namespace Enums
    ''' <summary>
    ''' Values run 0 to 19 with no gaps. ACU is 0, the value an unset DeviceType field holds.
    ''' </summary>
    Public Enum DeviceType
        ''' <summary>
        ''' ACU, ECU and ICU look up resource keys that differ from their member names. Renaming one
        ''' of those members leaves its label unchanged.
        ''' </summary>
        <LocalizedDescription("AccessControlUnitDoor", GetType(My.Resources.EnumResource))>
        ACU = 0
        ''' <summary>
        ''' Because 0 to 19 have no gaps, any stored integer in that range casts to a named device
        ''' member; for example, CType(14, DeviceType) gives Panel.
        ''' </summary>
        <LocalizedDescription("Door", GetType(My.Resources.EnumResource))>
        Door = 1
        <LocalizedDescription("Reader", GetType(My.Resources.EnumResource))>
        Reader = 2
        <LocalizedDescription("AuxiliaryOutput", GetType(My.Resources.EnumResource))>
        AuxiliaryOutput = 3
        <LocalizedDescription("Input", GetType(My.Resources.EnumResource))>
        Input = 4
        ''' <summary>
        ''' IOCB at 5 is followed by IOCBInput and IOCBOutput at 6 and 7, so its two sub-types are
        ''' its own value plus one and plus two.
        ''' </summary>
        <LocalizedDescription("IOCB", GetType(My.Resources.EnumResource))>
        IOCB = 5
        <LocalizedDescription("IOCBInput", GetType(My.Resources.EnumResource))>
        IOCBInput = 6
        <LocalizedDescription("IOCBOutput", GetType(My.Resources.EnumResource))>
        IOCBOutput = 7
        ''' <summary>
        ''' ECU at 8 has Floor right after it at 9, and ICU at 10 is followed by IntrusionPartition
        ''' and IntrusionZone at 11 and 12, while IntrusionArea sits apart at 16.
        ''' </summary>
        <LocalizedDescription("AccessControlUnitElevator", GetType(My.Resources.EnumResource))>
        ECU = 8
        <LocalizedDescription("Floor", GetType(My.Resources.EnumResource))>
        Floor = 9
        <LocalizedDescription("AccessControlUnitIntrusion", GetType(My.Resources.EnumResource))>
        ICU = 10
        <LocalizedDescription("IntrusionPartition", GetType(My.Resources.EnumResource))>
        IntrusionPartition = 11
        <LocalizedDescription("IntrusionZone", GetType(My.Resources.EnumResource))>
        IntrusionZone = 12
        <LocalizedDescription("Camera", GetType(My.Resources.EnumResource))>
        Camera = 13
        <LocalizedDescription("Panel", GetType(My.Resources.EnumResource))>
        Panel = 14
        <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))>
        TimeZone = 15
        <LocalizedDescription("IntrusionArea", GetType(My.Resources.EnumResource))>
        IntrusionArea = 16
        <LocalizedDescription("EPlexDoor", GetType(My.Resources.EnumResource))>
        EPlexDoor = 17
        <LocalizedDescription("Gateway", GetType(My.Resources.EnumResource))>
        Gateway = 18
        <LocalizedDescription("Router", GetType(My.Resources.EnumResource))>
        Router = 19
        ''' <summary>
        ''' The client's names of the members above; then, from 20, the sources of a transaction
        ''' that are not devices of a site here.
        ''' </summary>
        <LocalizedDescription("AuxiliaryOutput", GetType(My.Resources.EnumResource))>
        Output = AuxiliaryOutput
        <LocalizedDescription("Input", GetType(My.Resources.EnumResource))>
        Alarm_Input_Device = Input
        <LocalizedDescription("IntrusionPartition", GetType(My.Resources.EnumResource))>
        Partition = IntrusionPartition
        <LocalizedDescription("IntrusionZone", GetType(My.Resources.EnumResource))>
        Zone = IntrusionZone
        <LocalizedDescription("IntrusionArea", GetType(My.Resources.EnumResource))>
        Area = IntrusionArea
        ''' <summary>
        ''' Value 16 has three names: IntrusionArea, Area and TogglableArea. Enum.GetValues over
        ''' this type therefore lists 16 three times and 3 twice, and a list built straight from it
        ''' holds those repeats.
        ''' </summary>
        <LocalizedDescription("IntrusionArea", GetType(My.Resources.EnumResource))>
        TogglableArea = IntrusionArea
        <LocalizedDescription("EPlexDoor", GetType(My.Resources.EnumResource))>
        eDoor = EPlexDoor
        <LocalizedDescription("Gateway", GetType(My.Resources.EnumResource))>
        GatewayV3 = Gateway
        ''' <summary>
        ''' DualReader takes 20, the first value past Router, so the enum stays gapless from 0 to 23
        ''' and a new site device given 20 would collide with it.
        ''' </summary>
        <LocalizedDescription("DualReader", GetType(My.Resources.EnumResource))>
        DualReader = 20
        <LocalizedDescription("IntellitrolMaster", GetType(My.Resources.EnumResource))>
        IntellitrolMaster = 21
        <LocalizedDescription("PC", GetType(My.Resources.EnumResource))>
        PC = 22
        ''' <summary>
        ''' The brackets let the member be named System without resolving to the System namespace;
        ''' its name as ToString reports it carries no brackets.
        ''' </summary>
        <LocalizedDescription("System", GetType(My.Resources.EnumResource))>
        [System] = 23

    End Enum
End Namespace

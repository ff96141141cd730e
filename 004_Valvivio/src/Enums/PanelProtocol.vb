Namespace Enums

    ''' <summary>
    ''' The RequestedAction of the packages that Comms builds by what they carry. Each is the
    ''' PackageType code of the job: the firmware query (CA700) is FirmwareVerson, the reverse
    ''' network port and address (CA500) RNIPChange, the IO rule and input schedule memory writes
    ''' (CA800) IORule, the memory viewer read (EC800) MemoryViewer, the lockdown status request
    ''' (PanelCommandOptions) LockdownStatus, the auxiliary output names NewAuxOutConfig
    ''' AuxOutputName and the anti-passback reset time ResetAPB SetAntiPassbackResetTime.
    ''' </summary>
    Public Enum MessageDataType
        CA500 = PackageType.RNIPChange
        CA700 = PackageType.FirmwareVerson
        CA800 = PackageType.IORule
        EC800 = PackageType.MemoryViewer
        PanelCommandOptions = PackageType.LockdownStatus
        NewAuxOutConfig = PackageType.AuxOutputName
        ResetAPB = PackageType.SetAntiPassbackResetTime
    End Enum

    ''' <summary>
    ''' Memory addresses of the ACU configuration blocks that Comms writes with RequestedAction 24
    ''' (IOCB settings) and 26 (anti-passback). AcuTimers is the IOCB timer block
    ''' Comms.CreateIOCBTimerPackage writes at 6912 (64 output then 64 input timers). The code names
    ''' no address for the other blocks: the IOCB rule blocks follow the timers, 128 bytes each, and
    ''' the anti-passback bytes (mode, exception time, two executive groups) sit below the Present3
    ''' settings at 1077.
    ''' </summary>
    Public Enum PackageSubType
        AcuTimers = 6912
        AcuInputControllingOutputs = 7040
        AcuOutputControlParameters = 7168
        AcuAntiPassBack = 1072
        AcuAntiPassBackExceptionTime = 1073
        AcuAntiPassBackGroups = 1074
    End Enum

    ''' <summary>
    ''' Addresses of the command bytes written with RequestedAction 7 as value and mask: the relay
    ''' outputs 1 to 8 at 1728 and 9 to 16 at 1736, as CreateAuxOutputFlipRelayPackage writes them.
    ''' </summary>
    Public Enum CommandByte
        AUXILIARY_1_8 = 1728
        AUXILIARY_9_16 = 1736
    End Enum

End Namespace

Namespace Global.EVVETIA.Wireless.BLayer.WirelessTools

    ''' <summary>
    ''' The E-Plex wireless commands this library sends: lock commands, emergency commands for
    ''' several locks, door group commands and the gateway (network tool) commands. EPlexIntegration
    ''' turns each into the EPlexOperation the lock server carries out.
    ''' </summary>
    Public Enum eWirelessCommandType
        eWirelessCommandType_NO_KEY_UNLOCK = 1
        eWirelessCommandType_NO_KEY_LOCK_DOWN = 2
        eWirelessCommandType_NO_KEY_RELOCK_DOWN = 3
        eWirelessCommandType_GET_LOCK_DOOR_STATUS = 4
        eWirelessCommandType_PAGE = 5
        eWirelessCommandType_FULLPROGRAMMING = 6
        eWirelessCommandType_CLOCKSYNC = 7
        eWirelessCommandType_OUT_OF_SERVICE = 8
        eWirelessCommandType_ICON_POLL = 9
        eWirelessCommandType_IDENTIFY = 10
        eWirelessCommandTypeEmergency_LockDown = 11
        eWirelessCommandType_CancelLockDown = 12
        FullUploadBegin = 13
        ServerRequestDoorStatus = 14
        EPLNETOOLS_COMMANDFROMMANAGER_JOIN_ON = 15
        EPLNETOOLS_COMMANDFROMMANAGER_JOIN_OFF = 16
        EPLNETOOLS_COMMANDFROMMANAGER_GET_NETWORK_TOPOLOGY = 17
        EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_RESET = 18
        EPLNETOOLS_COMMANDFROMMANAGER_ROUTER_RESET = 19
        EPLNETOOLS_COMMANDFROMMANAGER_CHANGE_ZIGBEE_CHANNEL = 20
        EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY = 21
        EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL_ROUTERS = 22
        EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL_LOCKS = 23
        EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL = 24
        EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_STATUS_ALL = 25
        EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_STATUS = 26
        EPLNETOOLS_COMMANDFROMMANAGER_ALL_ROUTER_STATUS = 27
        EPLNETOOLS_COMMANDFROMMANAGER_ALL_LOCKS_STATUS = 28
        EPLNETOOLS_COMMANDFROMMANAGER_BEGIN_NETWORK_STATUS = 29
        EPLNETOOLS_GATEWAY_UPDATE_FIRMWARE = 30
    End Enum

End Namespace

Imports System.Security.Principal
Imports EVVETIA.Wireless.BLayer.WirelessTools
Imports Valvivio.Enums

''' <summary>
''' The bridge to the E-Plex lock server. Lock, emergency, door group and gateway commands are
''' turned into the EPlexOperation that carries them out and queued for the server (see
''' DAL.EPlexRequest); the server's answers come back as EPlexOperation rows of the door or gateway.
''' A lock is addressed by the number of its gateway (the hub) and its device ID on that gateway; a
''' gateway command goes to device 0 of the gateway.
''' </summary>
Friend NotInheritable Class EPlexIntegration

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The operation that carries out a wireless command. A timed relock (a duration given) is a
    ''' passage for that many minutes; without one it cancels the passage or lockdown, which the
    ''' lock's relock does.
    ''' </summary>
    Private Shared Function OperationOf(ByVal commandType As eWirelessCommandType, ByVal duration As Integer) As Enums.EPlexOperation
        Select Case commandType
            Case eWirelessCommandType.eWirelessCommandType_NO_KEY_UNLOCK : Return Enums.EPlexOperation.IndividualUnlock
            Case eWirelessCommandType.eWirelessCommandType_NO_KEY_LOCK_DOWN : Return Enums.EPlexOperation.IndividualLockdown
            Case eWirelessCommandType.eWirelessCommandType_NO_KEY_RELOCK_DOWN
                Return If(duration > 0, Enums.EPlexOperation.IndividualPassage, Enums.EPlexOperation.IndividualPassageOrLockdownCancel)
            Case eWirelessCommandType.eWirelessCommandType_GET_LOCK_DOOR_STATUS, eWirelessCommandType.ServerRequestDoorStatus : Return Enums.EPlexOperation.GetLockStatus
            Case eWirelessCommandType.eWirelessCommandType_PAGE : Return Enums.EPlexOperation.PageLock
            Case eWirelessCommandType.eWirelessCommandType_FULLPROGRAMMING, eWirelessCommandType.FullUploadBegin : Return Enums.EPlexOperation.ProgramLock
            Case eWirelessCommandType.eWirelessCommandType_CLOCKSYNC : Return Enums.EPlexOperation.SetDateTime
            Case eWirelessCommandType.eWirelessCommandType_OUT_OF_SERVICE : Return Enums.EPlexOperation.PutLockOutOfService
            Case eWirelessCommandType.eWirelessCommandType_ICON_POLL : Return Enums.EPlexOperation.GetLockAudit
            Case eWirelessCommandType.eWirelessCommandType_IDENTIFY, eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL_LOCKS : Return Enums.EPlexOperation.RequestIdentityoftheLocks
            Case eWirelessCommandType.eWirelessCommandTypeEmergency_LockDown : Return Enums.EPlexOperation.EmergencyLockDown
            Case eWirelessCommandType.eWirelessCommandType_CancelLockDown : Return Enums.EPlexOperation.EmergencyNormal
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_JOIN_ON : Return Enums.EPlexOperation.RFboardJoinON
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_JOIN_OFF : Return Enums.EPlexOperation.RFboardJoinOff
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GET_NETWORK_TOPOLOGY : Return Enums.EPlexOperation.RequestRSSI
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_RESET : Return Enums.EPlexOperation.RebootGateway
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_ROUTER_RESET : Return Enums.EPlexOperation.RebootRouter
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_CHANGE_ZIGBEE_CHANNEL : Return Enums.EPlexOperation.ChangeZigbeeChannel
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY : Return Enums.EPlexOperation.RequestIdentityoftheGateway
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL_ROUTERS : Return Enums.EPlexOperation.RequestIdentityoftheRouters
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL : Return Enums.EPlexOperation.RequestIdentityofalltheDevices
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_STATUS_ALL : Return Enums.EPlexOperation.RequestIdentityStatusandRSSI
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_STATUS : Return Enums.EPlexOperation.RequestStatusoftheGateway
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_ALL_ROUTER_STATUS : Return Enums.EPlexOperation.RequestStatusoftheRouters
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_ALL_LOCKS_STATUS : Return Enums.EPlexOperation.RequestStatusoftheLocks
            Case eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_BEGIN_NETWORK_STATUS : Return Enums.EPlexOperation.RequestStatusofalltheDevices
            Case eWirelessCommandType.EPLNETOOLS_GATEWAY_UPDATE_FIRMWARE : Return Enums.EPlexOperation.RequestFirmwareUpgrade
            Case Else : Throw New System.ComponentModel.InvalidEnumArgumentException("commandType", commandType, GetType(eWirelessCommandType))
        End Select
    End Function

    Private Shared Function PrincipalID(ByVal principal As IPrincipal) As Guid?
        Dim valvivioPrincipal As ValvivioPrincipal = TryCast(principal, ValvivioPrincipal)
        If valvivioPrincipal Is Nothing Then Return Nothing
        Return valvivioPrincipal.ID
    End Function

    ''' <summary>
    ''' The hub and device of each door that is assigned to a gateway; other doors cannot be
    ''' reached and are left out.
    ''' </summary>
    Private Shared Function LockAddresses(ByVal doors As IEnumerable(Of EPlexDoor)) As List(Of KeyValuePair(Of Integer, Integer))
        Return (From d In doors Where d.HasGateway Select New KeyValuePair(Of Integer, Integer)(d.Gateway.Number, d.DeviceID)).ToList
    End Function

    ''' <summary>
    ''' Queues a command for one lock: duration is the minutes of a timed unlock or the first
    ''' record of an audit, count the number of audits, fullProgramming whether the whole
    ''' programming is sent. Returns False when the lock has no gateway or the database cannot be
    ''' reached.
    ''' </summary>
    Public Shared Function SendLockCommand(ByVal principal As IPrincipal, ByVal commandType As eWirelessCommandType, ByVal door As EPlexDoor,
                                           Optional ByVal duration As UShort = 0, Optional ByVal count As Integer = 0, Optional ByVal fullProgramming As Boolean = False) As Boolean
        Dim devices As List(Of KeyValuePair(Of Integer, Integer)) = LockAddresses({door})
        If devices.Count = 0 Then Return False
        Dim operation As Enums.EPlexOperation = OperationOf(commandType, If(commandType = eWirelessCommandType.eWirelessCommandType_NO_KEY_RELOCK_DOWN, duration, 0))
        Return DAL.EPlexRequest.Queue(operation, PrincipalID(principal), devices, duration, count, fullProgramming)
    End Function

    ''' <summary>
    ''' Queues one emergency command (lockdown or its cancel) for all the given locks that have a
    ''' gateway.
    ''' </summary>
    Public Shared Function SendEmergencyCommand(ByVal principal As IPrincipal, ByVal commandType As eWirelessCommandType, ByVal doors As EPlexDoor()) As Boolean
        Dim devices As List(Of KeyValuePair(Of Integer, Integer)) = LockAddresses(doors)
        If devices.Count = 0 Then Return False
        Return DAL.EPlexRequest.Queue(OperationOf(commandType, 0), PrincipalID(principal), devices, 0, 0, False)
    End Function

    ''' <summary>
    ''' Queues the command for every door of the group that has a gateway; a full upload programs
    ''' each lock in full.
    ''' </summary>
    Public Shared Function SendDoorGroupCommand(ByVal principal As IPrincipal, ByVal commandType As eWirelessCommandType, ByVal doorGroup As DoorGroup, ByVal value As Integer) As Boolean
        Dim devices As List(Of KeyValuePair(Of Integer, Integer)) = LockAddresses(doorGroup.AssignedDoors)
        If devices.Count = 0 Then Return False
        Return DAL.EPlexRequest.Queue(OperationOf(commandType, 0), PrincipalID(principal), devices, value, 0, commandType = eWirelessCommandType.FullUploadBegin)
    End Function

    ''' <summary>
    ''' Queues a command for the gateway itself; value is the ZigBee channel of a channel change.
    ''' </summary>
    Public Shared Function SendGatewayCommand(ByVal principal As IPrincipal, ByVal commandType As eWirelessCommandType, ByVal gateway As Gateway, ByVal value As Integer) As Boolean
        Dim devices As New List(Of KeyValuePair(Of Integer, Integer)) From {New KeyValuePair(Of Integer, Integer)(gateway.Number, 0)}
        Return DAL.EPlexRequest.Queue(OperationOf(commandType, 0), PrincipalID(principal), devices, value, 0, False)
    End Function

    ''' <summary>
    ''' Stores the gateway's MAC address and restarts it, so that it comes up with the network
    ''' settings stored for it.
    ''' </summary>
    Public Shared Function ConfigureGateway(ByVal principal As IPrincipal, ByVal gateway As Gateway) As Boolean
        DAL.Gateway.UpdateDuringConfig(gateway.ID, gateway.MACAddress)
        Return SendGatewayCommand(principal, eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_RESET, gateway, 0)
    End Function

    ''' <summary>
    ''' Writes the door's offline data for the M-Unit programmer to the file: its access schedules,
    ''' its holidays and vacations and its users, as an XML data set with its schema.
    ''' </summary>
    Public Shared Sub CreateMUnitFiles(ByVal door As EPlexDoor, ByVal fileName As String)
        Using data As New DataSet("MUnit")
            data.Tables.Add(DAL.EPlexDoor.GetOffLineSchedules(door))
            data.Tables.Add(DAL.EPlexDoor.GetOffLineHolidays(door))
            data.Tables.Add(DAL.EPlexDoor.GetOffLineUsers(door))
            data.WriteXml(fileName, XmlWriteMode.WriteSchema)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the ZAC of each of the site's E-Plex doors to a text file named after the site in
    ''' the user's documents folder, one line per door: its door group, its name and its ZAC.
    ''' </summary>
    Public Shared Sub WriteZACFile(ByVal site As Site)
        Dim fileName As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), site.Name & " ZAC.txt")
        System.IO.File.WriteAllLines(fileName, From dg In site.DoorGroups From d In dg.AssignedDoors
                                               Select String.Join(ControlChars.Tab, dg.Name, d.Name, d.ZAC))
    End Sub

End Class

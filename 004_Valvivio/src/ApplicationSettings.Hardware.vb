''' <summary>
''' The hardware lists every part of the program shares, each made on first use.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _communicationServers As CommunicationServerList
    Private Shared _gateways As GatewayList
    Private Shared _defaultDeviceImages As DefaultDeviceImageList
    Private Shared ReadOnly _hardwareListsLock As New Object

    ''' <summary>
    ''' The communication servers that connect the panels.
    ''' </summary>
    Public Shared ReadOnly Property CommunicationServers As CommunicationServerList
        Get
            SyncLock _hardwareListsLock
                If _communicationServers Is Nothing Then _communicationServers = New CommunicationServerList
            End SyncLock
            Return _communicationServers
        End Get
    End Property

    ''' <summary>
    ''' The E-Plex gateways of the installation.
    ''' </summary>
    Public Shared ReadOnly Property Gateways As GatewayList
        Get
            SyncLock _hardwareListsLock
                If _gateways Is Nothing Then _gateways = New GatewayList
            End SyncLock
            Return _gateways
        End Get
    End Property

    ''' <summary>
    ''' The default images of the device types.
    ''' </summary>
    Public Shared ReadOnly Property DefaultDeviceImages As DefaultDeviceImageList
        Get
            SyncLock _hardwareListsLock
                If _defaultDeviceImages Is Nothing Then _defaultDeviceImages = New DefaultDeviceImageList
            End SyncLock
            Return _defaultDeviceImages
        End Get
    End Property

    ''' <summary>
    ''' Reloads the E-Plex doors no gateway serves yet, in the sites the logged-in user works in.
    ''' </summary>
    Public Shared Sub RefreshUnassignedEPlexDoors()
        DAL.EPlexDoor.PopulateUnassignedEPlexDoors(DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
    End Sub

End Class

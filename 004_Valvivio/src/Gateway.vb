' Wraps one gateway database row as a bindable device object. Getters read columns from the
' inherited row. Setters validate the value against the property's attributes, record the old
' value in the property history, write the column and raise change notifications.
' OnPropertyChanged turns most of those notifications into a WasModified flag. Save persists the
' row, the loaded routers, the status row and a system transaction built from the history;
' AcceptChanges or RejectChanges then finalize that work and clear the flag. The channel selection
' is a bitmask in the Channels column (bits 11 to 25) shared by the ChannelNN properties,
' ChangeAllChannelSelection, ChangeZigbeeChannel and Validate. Every command method checks roles
' on the thread principal and sends a gateway command through EPlexIntegration, and those needing
' Master or Administrator also log a SystemTransaction.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Security
Imports System.Net
Imports EVVETIA.Wireless.BLayer

Public Class Gateway
    Inherits TogglableDevice
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' The system transaction written by the latest Save or SystemLogging call. A later save
    ''' rejects it before writing a new one. AcceptChanges, RejectChanges, SystemLoggingAccept and
    ''' SystemLoggingReject finalize it and reset it to Nothing, so at most one such record is
    ''' pending at a time.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Dirty flag behind WasModified. It is set by OnPropertyChanged, by router list changes and by
    ''' the new-gateway constructor. It is cleared by AcceptChanges, RejectChanges and
    ''' SystemLoggingAccept.
    ''' </summary>
    Private _wasModified As Boolean

    ''' <summary>
    ''' Built lazily by AssignedDoors. The collection-changed and gateway-changed handlers below are
    ''' attached only while it is built, so they never run while this field is Nothing.
    ''' </summary>
    Private _assignedDoors As HelperClasses.MTObservableCollection(Of EPlexDoor)
    ''' <summary>
    ''' Created on first read of Routers. Save, AcceptChanges, Delete and RejectChanges test this
    ''' field rather than the property, so routers that were never loaded are skipped instead of
    ''' being loaded just to be saved.
    ''' </summary>
    Private _assignedRouters As RouterList

    ''' <summary>
    ''' Shared event args are reused for every notification of a name instead of being allocated per
    ''' change. OnPropertyChanged never treats the WasModified name as an edit, so raising it does
    ''' not recurse.
    ''' </summary>
    Protected Shared ReadOnly WasModifiedEventArgs As New PropertyChangedEventArgs("WasModified")

#Region "Database Mapped Properties"
    Protected Shared ReadOnly MACAddressEventArgs As New PropertyChangedEventArgs("MACAddress")
    Public ReadOnly Property MACAddress() As String
        Get
            ' Reading a column of a Deleted DataRow through its default version throws, so a
            ' deleted row and a DBNull column both read as an empty string; the other string
            ' getters follow the same pattern.
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("MACAddress") Is DBNull.Value, String.Empty, _row("MACAddress")))
        End Get
    End Property
    Protected Shared ReadOnly ServerNameEventArgs As New PropertyChangedEventArgs("ServerName")
    Public ReadOnly Property ServerName() As String
        Get
            ' ServerName has no setter; it is written only by the ServerIP setter, from the
            ' reverse lookup.
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("ServerName") Is DBNull.Value, String.Empty, _row("ServerName")))
        End Get
    End Property
    ''' <summary>
    ''' Each editable property keeps its own ValidationContext naming the member, so
    ''' Validator.ValidateProperty checks that property's attributes. Validator throws
    ''' ValidationException before the setter writes anything, which leaves the row and the history
    ''' untouched.
    ''' </summary>
    Private ServerIPValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ServerIP"}
    Protected Shared ReadOnly ServerIPEventArgs As New PropertyChangedEventArgs("ServerIP")
    ''' <summary>
    ''' Required rejects Nothing and empty or whitespace-only strings, so a blank server address
    ''' never reaches the row.
    ''' </summary>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="ProvideIPAddress")>
    Public Property ServerIP() As String
        Get
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("ServerIP") Is DBNull.Value, String.Empty, _row("ServerIP")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, ServerIPValidationContext)
            ' The old value is recorded before the row is overwritten. Save later turns this
            ' history into the logged system transaction.
            _propertyHistory.Add("ServerIP", ServerIP, Me, False, "", True, Nothing)
            _row("ServerIP") = value
            ' Every set performs a synchronous DNS lookup. An address without a reverse record
            ' keeps the address itself as ServerName.
            Try
                ' GetHostEntry given an address string does a reverse lookup, so the stored host
                ' name always follows the most recent ServerIP.
                _row("ServerName") = Dns.GetHostEntry(value).HostName
            Catch ex As Net.Sockets.SocketException
                _row("ServerName") = value
            End Try
            ' Both names are raised because ServerName changed too. Each raise also passes through
            ' OnPropertyChanged and marks the gateway modified.
            OnPropertyChanged(ServerIPEventArgs)
            OnPropertyChanged(ServerNameEventArgs)
        End Set
    End Property
    Private ConnectionTypeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ConnectionType"}
    Protected Shared ReadOnly ConnectionTypeEventArgs As New PropertyChangedEventArgs("ConnectionType")
    ''' <summary>
    ''' EnumDataType rejects any value that is not a defined member of Enums.ConnectionType, for
    ''' example an integer cast to the enum with no matching name.
    ''' </summary>
    <EnumDataType(GetType(Enums.ConnectionType), ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredConnectionType")>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredConnectionType")>
    Public Property ConnectionType() As Enums.ConnectionType
        Get
            ' A deleted row or a DBNull column reads as the enum member whose value is 0.
            Return CType(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("ConnectionType")), _row("ConnectionType"), 0), Enums.ConnectionType)
        End Get
        Set(value As Enums.ConnectionType)
            Validator.ValidateProperty(value, ConnectionTypeValidationContext)
            ' The old value is logged as the enum name, read directly from the row before the new
            ' value is written.
            _propertyHistory.Add("ConnectionType", DirectCast(_row("ConnectionType"), Enums.ConnectionType).ToString, Me, False, "", True, Nothing)
            _row("ConnectionType") = value

            ' Choosing USB forces the network settings to the defaults the new-gateway constructor
            ' writes, except DNSServer, which keeps its value. These writes go through the
            ' property setters, so each one adds its own history entry and notification after the
            ' ConnectionType entry.
            If value = Enums.ConnectionType.USB Then
                DHCP = True
                IP = "From DHCP"
                SubnetMask = "0.0.0.0"
                DefaultGateway = "0.0.0.0"
            End If

            ' Raised last, after the notifications from the cascaded USB settings.
            OnPropertyChanged(ConnectionTypeEventArgs)
        End Set
    End Property
    Private DHCPValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DHCP"}
    Protected Shared ReadOnly DHCPEventArgs As New PropertyChangedEventArgs("DHCP")
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredDHCP")>
    Public Property DHCP() As Boolean
        Get
            Return CType(_row("DHCP"), Boolean)
        End Get
        Set(value As Boolean)
            Validator.ValidateProperty(value, DHCPValidationContext)
            _propertyHistory.Add("DHCP", DHCP, Me, False, "", True, Nothing)
            _row("DHCP") = value
            OnPropertyChanged(DHCPEventArgs)
        End Set
    End Property
    Private IPValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IP"}
    Protected Shared ReadOnly IPEventArgs As New PropertyChangedEventArgs("IP")
    ''' <summary>
    ''' StringLength(50) accepts Nothing and any string up to 50 characters. The "From DHCP" text
    ''' written for USB and for new gateways fits.
    ''' </summary>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthIPAddress")>
    Public Property IP() As String
        Get
            ' The IP property maps to the IPAddress column, not to a column named IP.
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("IPAddress") Is DBNull.Value, String.Empty, _row("IPAddress")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, IPValidationContext)
            _propertyHistory.Add("IP", IP, Me, False, "", True, Nothing)
            _row("IPAddress") = value
            OnPropertyChanged(IPEventArgs)
        End Set
    End Property
    Private SubnetMaskValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SubnetMask"}
    Protected Shared ReadOnly SubnetMaskEventArgs As New PropertyChangedEventArgs("SubnetMask")
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthSubnetMask")>
    Public Property SubnetMask() As String
        Get
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("SubnetMask") Is DBNull.Value, String.Empty, _row("SubnetMask")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, SubnetMaskValidationContext)
            _propertyHistory.Add("SubnetMask", SubnetMask, Me, False, "", True, Nothing)
            If Not String.IsNullOrWhiteSpace(value) Then
                _row("SubnetMask") = value
            Else
                _row("SubnetMask") = "0.0.0.0"
            End If
            OnPropertyChanged(SubnetMaskEventArgs)
        End Set
    End Property
    Private DNSServerValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DNSServer"}
    Protected Shared ReadOnly DNSServerEventArgs As New PropertyChangedEventArgs("DNSServer")
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthDNSServer")>
    Public Property DNSServer() As String
        Get
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("DNSServer") Is DBNull.Value, String.Empty, _row("DNSServer")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, DNSServerValidationContext)
            _propertyHistory.Add("DNSServer", DNSServer, Me, False, "", True, Nothing)
            If Not String.IsNullOrWhiteSpace(value) Then
                _row("DNSServer") = value
            Else
                _row("DNSServer") = "0.0.0.0"
            End If
            OnPropertyChanged(DNSServerEventArgs)
        End Set
    End Property
    Private DefaultGatewayValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DefaultGateway"}
    Protected Shared ReadOnly DefaultGatewayEventArgs As New PropertyChangedEventArgs("DefaultGateway")
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthDefaultGateway")>
    Public Property DefaultGateway() As String
        Get
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("DefaultGateway") Is DBNull.Value, String.Empty, _row("DefaultGateway")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, DefaultGatewayValidationContext)
            _propertyHistory.Add("DefaultGateway", DefaultGateway, Me, False, "", True, Nothing)
            If Not String.IsNullOrWhiteSpace(value) Then
                _row("DefaultGateway") = value
            Else
                _row("DefaultGateway") = "0.0.0.0"
            End If
            OnPropertyChanged(DefaultGatewayEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' The version properties are read-only; nothing in this class writes their columns.
    ''' OnPropertyChanged skips their names, so their notifications never mark the gateway modified.
    ''' </summary>
    Protected Shared ReadOnly AVRBootVersionEventArgs As New PropertyChangedEventArgs("AVRBootVersion")
    Public ReadOnly Property AVRBootVersion() As String
        Get
            Return CStr(If(IsDBNull(_row("AVRBootVersion")), String.Empty, _row("AVRBootVersion")))
        End Get
    End Property
    Protected Shared ReadOnly AVRVersionEventArgs As New PropertyChangedEventArgs("AVRVersion")
    Public ReadOnly Property AVRVersion() As String
        Get
            Return CStr(If(IsDBNull(_row("AVRVersion")), String.Empty, _row("AVRVersion")))
        End Get
    End Property
    Protected Shared ReadOnly EmberVersionEventArgs As New PropertyChangedEventArgs("EmberVersion")
    Public ReadOnly Property EmberVersion() As String
        Get
            Return CStr(If(IsDBNull(_row("EmberVersion")), String.Empty, _row("EmberVersion")))
        End Get
    End Property
    Protected Shared ReadOnly ControllerVersionEventArgs As New PropertyChangedEventArgs("ControllerVersion")
    Public ReadOnly Property ControllerVersion() As String
        Get
            ' UpdateFirmware parses this text to decide whether a firmware update is allowed.
            Return CStr(If(IsDBNull(_row("ControllerVersion")), String.Empty, _row("ControllerVersion")))
        End Get
    End Property
    ''' <summary>
    ''' Raw channel bitmask: bit n set means channel n is enabled, for n from 11 to 25. A value of 0
    ''' means no channel, which Validate reports as an error.
    ''' </summary>
    Public ReadOnly Property Channels As Integer
        Get
            Return _row("Channels")
        End Get
    End Property

    Protected Shared ReadOnly Channel11EventArgs As New PropertyChangedEventArgs("Channel11")
    Public Property Channel11 As Boolean
        Get
            ' The masked Integer converts to Boolean as nonzero. With Channels = 6144 (bits 11 and
            ' 12), 6144 And 2048 = 2048, so Channel11 is True; 6144 And 8192 = 0, so Channel13 is
            ' False.
            Return _row("Channels") And (1 << 11)
        End Get
        Set(value As Boolean)
            ' Flipping only when the value differs turns the XOR in FlipChannelBit into a plain
            ' set or clear. The notification is raised either way, so every set passes through
            ' OnPropertyChanged.
            If value <> Channel11 Then FlipChannelBit(11)
            OnPropertyChanged(Channel11EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel12EventArgs As New PropertyChangedEventArgs("Channel12")
    Public Property Channel12 As Boolean
        Get
            ' Same test as Channel11, using bit 12 (4096).
            Return _row("Channels") And (1 << 12)
        End Get
        Set(value As Boolean)
            If value <> Channel12 Then FlipChannelBit(12)
            OnPropertyChanged(Channel12EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel13EventArgs As New PropertyChangedEventArgs("Channel13")
    Public Property Channel13 As Boolean
        Get
            Return _row("Channels") And (1 << 13)
        End Get
        Set(value As Boolean)
            If value <> Channel13 Then FlipChannelBit(13)
            OnPropertyChanged(Channel13EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel14EventArgs As New PropertyChangedEventArgs("Channel14")
    Public Property Channel14 As Boolean
        Get
            Return _row("Channels") And (1 << 14)
        End Get
        Set(value As Boolean)
            If value <> Channel14 Then FlipChannelBit(14)
            OnPropertyChanged(Channel14EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel15EventArgs As New PropertyChangedEventArgs("Channel15")
    Public Property Channel15 As Boolean
        Get
            Return _row("Channels") And (1 << 15)
        End Get
        Set(value As Boolean)
            If value <> Channel15 Then FlipChannelBit(15)
            OnPropertyChanged(Channel15EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel16EventArgs As New PropertyChangedEventArgs("Channel16")
    Public Property Channel16 As Boolean
        Get
            Return _row("Channels") And (1 << 16)
        End Get
        Set(value As Boolean)
            If value <> Channel16 Then FlipChannelBit(16)
            OnPropertyChanged(Channel16EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel17EventArgs As New PropertyChangedEventArgs("Channel17")
    Public Property Channel17 As Boolean
        Get
            Return _row("Channels") And (1 << 17)
        End Get
        Set(value As Boolean)
            If value <> Channel17 Then FlipChannelBit(17)
            OnPropertyChanged(Channel17EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel18EventArgs As New PropertyChangedEventArgs("Channel18")
    Public Property Channel18 As Boolean
        Get
            Return _row("Channels") And (1 << 18)
        End Get
        Set(value As Boolean)
            If value <> Channel18 Then FlipChannelBit(18)
            OnPropertyChanged(Channel18EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel19EventArgs As New PropertyChangedEventArgs("Channel19")
    Public Property Channel19 As Boolean
        Get
            Return _row("Channels") And (1 << 19)
        End Get
        Set(value As Boolean)
            If value <> Channel19 Then FlipChannelBit(19)
            OnPropertyChanged(Channel19EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel20EventArgs As New PropertyChangedEventArgs("Channel20")
    Public Property Channel20 As Boolean
        Get
            Return _row("Channels") And (1 << 20)
        End Get
        Set(value As Boolean)
            If value <> Channel20 Then FlipChannelBit(20)
            OnPropertyChanged(Channel20EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel21EventArgs As New PropertyChangedEventArgs("Channel21")
    Public Property Channel21 As Boolean
        Get
            Return _row("Channels") And (1 << 21)
        End Get
        Set(value As Boolean)
            If value <> Channel21 Then FlipChannelBit(21)
            OnPropertyChanged(Channel21EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel22EventArgs As New PropertyChangedEventArgs("Channel22")
    Public Property Channel22 As Boolean
        Get
            Return _row("Channels") And (1 << 22)
        End Get
        Set(value As Boolean)
            If value <> Channel22 Then FlipChannelBit(22)
            OnPropertyChanged(Channel22EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel23EventArgs As New PropertyChangedEventArgs("Channel23")
    Public Property Channel23 As Boolean
        Get
            Return _row("Channels") And (1 << 23)
        End Get
        Set(value As Boolean)
            If value <> Channel23 Then FlipChannelBit(23)
            OnPropertyChanged(Channel23EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel24EventArgs As New PropertyChangedEventArgs("Channel24")
    Public Property Channel24 As Boolean
        Get
            Return _row("Channels") And (1 << 24)
        End Get
        Set(value As Boolean)
            If value <> Channel24 Then FlipChannelBit(24)
            OnPropertyChanged(Channel24EventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Channel25EventArgs As New PropertyChangedEventArgs("Channel25")
    Public Property Channel25 As Boolean
        Get
            ' Bit 25 (33554432) is the highest channel bit and still fits in an Integer.
            Return _row("Channels") And (1 << 25)
        End Get
        Set(value As Boolean)
            If value <> Channel25 Then FlipChannelBit(25)
            OnPropertyChanged(Channel25EventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Holds the doors in every site's door groups whose Gateway is this object. Handlers go on
    ''' each site's DoorGroups, each group's AssignedDoors and each door's GatewayChanged, so later
    ''' additions, removals and reassignments update the list without rebuilding it.
    ''' </summary>
    Public ReadOnly Property AssignedDoors() As HelperClasses.MTObservableCollection(Of EPlexDoor)
        Get
            ' Built once on first read. It needs the current principal to be a
            ' ValvivioPrincipal; otherwise TryCast gives Nothing and the loop throws
            ' NullReferenceException.
            If _assignedDoors Is Nothing Then
                _assignedDoors = New HelperClasses.MTObservableCollection(Of EPlexDoor)

                ' Every door in every group gets a GatewayChanged handler, not only doors already
                ' on this gateway, so a door moved onto this gateway later is picked up.
                For Each s As Site In TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                    AddHandler s.DoorGroups.CollectionChanged, AddressOf DoorGroupsCollectionChanged

                    For Each dg As DoorGroup In s.DoorGroups
                        AddHandler dg.AssignedDoors.CollectionChanged, AddressOf AssignedDoorsCollectionChanged

                        For Each d As EPlexDoor In dg.AssignedDoors
                            AddHandler d.GatewayChanged, AddressOf EPlexGatewaysChanged

                            ' The test is reference equality: the door must point at this exact
                            ' Gateway instance, not merely one with the same ID.
                            If d.Gateway Is Me Then
                                _assignedDoors.Add(d)
                            End If
                        Next
                    Next
                Next
            End If

            Return _assignedDoors
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Overrides the base flag with the local field. The WasModified notification is raised only
    ''' when OnPropertyChanged sets the flag.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public ReadOnly Property IsGateway() As Boolean
        Get
            ' The column value is converted to Boolean, so the 1 written by the new-gateway
            ' constructor reads as True.
            Return If(_row.RowState = DataRowState.Deleted, False, _row("IsGateway"))
        End Get
    End Property
    ''' <summary>
    ''' Router list for this gateway, created on first read. Its CollectionChanged event feeds the
    ''' dirty flag through CollectionWasChanged.
    ''' </summary>
    Public ReadOnly Property Routers() As RouterList
        Get
            If _assignedRouters Is Nothing Then
                _assignedRouters = New RouterList(Me)
                AddHandler _assignedRouters.CollectionChanged, AddressOf CollectionWasChanged
            End If

            Return _assignedRouters
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing row loaded from the database. No defaults are written and WasModified
    ''' starts False.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row, Nothing)
    End Sub
    Protected Friend Sub New()
        ' Creates a fresh row through DAL.Gateway.Create. With two entries in
        ' ApplicationSettings.Gateways, both this third argument and the number in the name are 3.
        MyBase.New(DAL.Gateway.Create, Nothing, ApplicationSettings.Gateways.Count + 1)

        ' The name combines the localized "Gateway" resource with the number, giving something
        ' like "<resource> #3".
        Name = String.Format("{0} #{1}", GetResource("Gateway"), ApplicationSettings.Gateways.Count + 1)

        ' Channels starts at 0, so Validate reports ProvideGatewayChannels until at least one
        ' channel is enabled.
        _row("Channels") = 0
        _row("IsGateway") = 1

        ' ServerIP defaults to the first IPv4 address of the local host; First throws
        ' InvalidOperationException if the host has none. Going through the setter also fills
        ' ServerName, adds a history entry and raises notifications.
        ServerIP = Dns.GetHostEntry(Dns.GetHostName).AddressList.First(Function(x) x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).ToString()

        ' The remaining defaults are written to the row directly, bypassing validation, history
        ' and notifications. They match what the ConnectionType setter forces for USB.
        _row("ConnectionType") = Enums.ConnectionType.USB
        _row("DHCP") = True
        _row("IPAddress") = "From DHCP"
        _row("SubnetMask") = "0.0.0.0"
        _row("DefaultGateway") = "0.0.0.0"
        _row("DNSServer") = "0.0.0.0"

        ' Set explicitly because the direct row writes above raise no notification.
        _wasModified = True
    End Sub

#Region "Public Methods"
    ''' <summary>
    ''' Writes the routers (if loaded), the gateway row, the status row and a log record, all inside
    ''' the caller's transaction. Nothing is accepted here: on commit the caller must follow with
    ''' AcceptChanges, and on rollback with RejectChanges.
    ''' </summary>
    Protected Friend Overloads Sub Save(ByVal transaction As Common.DbTransaction)
        ' Forcing Modified makes an unchanged row still be written, for example when only the
        ' routers changed.
        If _row.RowState = DataRowState.Unchanged Then _row.SetModified()

        ' this is to support the fact that the Status tables are not type of rowversion
        Dim trType As New Enums.SystemTransactionType
        ' The log type comes from the row state before any saving step runs. A Detached row gives
        ' Created, a Deleted row gives Deleted, and anything else, including the Modified state
        ' forced above, gives Updated.
        If _row.RowState = DataRowState.Detached Then
            trType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            trType = Enums.SystemTransactionType.Deleted
        Else
            trType = Enums.SystemTransactionType.Updated
        End If

        ' A record left by an earlier Save that was never accepted is rejected first, so a retried
        ' save does not leave two records pending.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' A deleted row skips PreSave and DAL.Gateway.Add and goes straight to DAL.Gateway.Save.
        If _row.RowState <> DataRowState.Deleted Then
            MyBase.PreSave()
            DAL.Gateway.Add(_row)
        End If

        ' Routers are saved before the gateway row, using the same transaction.
        If _assignedRouters IsNot Nothing Then
            Routers.Save(transaction)
        End If

        DAL.Gateway.Save(_row, transaction)
        ' end of Status code

        SaveStatusRow(transaction)

        ' A log record is written only when a recording setter changed something. It is kept in
        ' _savedSystemTransaction until it is accepted or rejected.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(trType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Commits in-memory state after a successful save. The base object goes first, then the DAL
    ''' row unless it is now Detached, then the routers, the history and the pending log record.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()

        If _row.RowState <> DataRowState.Detached Then
            DAL.Gateway.AcceptChanges(_row)
        End If

        If _assignedRouters IsNot Nothing Then
            Routers.AcceptChanges()
            ' A row that is Detached after acceptance belongs to a removed gateway, so its router
            ' list is disposed.
            If _row.RowState = DataRowState.Detached Then
                Routers.Dispose()
            End If
        End If

        ' History is cleared so the next Save logs only later edits.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub
    ''' <summary>
    ''' Marks the base object, every loaded router and the DAL row as deleted. The next Save then
    ''' logs the gateway with the Deleted transaction type.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        MyBase.Delete()

        If _assignedRouters IsNot Nothing Then
            _assignedRouters.DeleteAllItems()
        End If
        DAL.Gateway.Delete(_row)
    End Sub
    ''' <summary>
    ''' Rolls back the base object and the loaded routers, drops the history and the pending log
    ''' record, then re-raises every notification so bound views show the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()

        If _assignedRouters IsNot Nothing Then
            Routers.RejectChanges()
        End If

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        RaisePropertyChangedEvents()
        ' Cleared after RaisePropertyChangedEvents, because those notifications pass through
        ' OnPropertyChanged and would otherwise leave the flag set unless IsRefreshing is on.
        _wasModified = False
    End Sub
    ''' <summary>
    ''' Re-raises all notifications when the row's original version is newer than maxRowVersion,
    ''' prompting views to re-read the values. New gateways are skipped, and
    ''' VersionNotFoundException ends the check without raising anything.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
        Catch ex As VersionNotFoundException
            'always skip changes if version not found
        End Try
    End Sub

    ''' <summary>
    ''' Appends errors to the caller's list. The result is False whenever the list holds any error,
    ''' including errors that were already in it before the call.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        ' A new gateway with Channels = 0 always fails here.
        If Me.Channels = 0 Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Channels"}, GetDataValidationResource("ProvideGatewayChannels")))
        End If

        Return validationErrors.Count = 0
    End Function
    ''' <summary>
    ''' Asks the DAL by ID. The function declares no return type, so its result is returned as
    ''' Object.
    ''' </summary>
    Public Function IsAssigned()
        Return DAL.Gateway.IsAssigned(ID)
    End Function
    Public Overrides Function ToString() As String
        ' Falls back to the base text when Name is Nothing or empty.
        If Not String.IsNullOrEmpty(Name) Then
            Return Name
        End If
        Return MyBase.ToString
    End Function
    ' Specifically used for EasyPlexGateway since it is not assigned _row.ID matching _row.RowVersion
    Friend Sub SystemLogging(transaction As Data.Common.DbTransaction)
        ' this is to support the fact that the Status tables are not type of rowversion
        Dim trType As New Enums.SystemTransactionType
        ' Same Created, Deleted or Updated choice as in Save, made from the current row state.
        If _row.RowState = DataRowState.Detached Then
            trType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            trType = Enums.SystemTransactionType.Deleted
        Else
            trType = Enums.SystemTransactionType.Updated
        End If

        ' As in Save, a pending record from an earlier call is rejected before a new one is
        ' written.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' Only a log record is written; the row, routers and status are not saved. A record is
        ' built from the history only when there is history and no deleted-transaction record is
        ' present; otherwise the deleted-transaction record is saved.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(trType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub
    ''' <summary>
    ''' Finalizes the records written by SystemLogging and clears the history and the dirty flag.
    ''' Unlike AcceptChanges, it leaves the row and the routers alone.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub
    ''' <summary>
    ''' Discards the pending records and the history but leaves WasModified unchanged, so the
    ''' gateway still shows as modified after a failed logging attempt.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' All Master/Administrator commands share this check. AndAlso binds tighter than OrElse, so
    ''' SecurityException is thrown when the principal is not a ValvivioPrincipal, or when it holds
    ''' neither role; the TypeOf test short-circuits before either TryCast result is used.
    ''' </summary>
    Public Sub SendJoin(ByVal JoinOn As Boolean)
        ' Only Master or Administrator may send this. The principal must be a
        ' ValvivioPrincipal; otherwise TryCast gives Nothing and the call throws
        ' NullReferenceException instead of SecurityException.
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        ' JoinOn chooses between the JOIN_ON and JOIN_OFF commands. The numeric argument is 0 for
        ' every command in this class except ChangeZigbeeChannel.
        If JoinOn Then
            EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_JOIN_ON, Me, 0)
        Else
            EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_JOIN_OFF, Me, 0)
        End If

        ' The log record is saved on its own, outside any caller transaction, and only after the
        ' send returns, so a send that throws leaves no record.
        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Join", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    ''' <summary>
    ''' Requests the network topology, with the same role check and logging as SendJoin.
    ''' </summary>
    Public Sub ZigbeeNetworkTopology()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GET_NETWORK_TOPOLOGY, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Zigbee Network Topology", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    ''' <summary>
    ''' Sends the gateway reset command and logs it.
    ''' </summary>
    Public Sub Reboot()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_RESET, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Reboot Gateway", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    ''' <summary>
    ''' Sends the router reset command through this gateway and logs it.
    ''' </summary>
    Public Sub RebootRouters()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_ROUTER_RESET, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Reboot Routers", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    ''' <summary>
    ''' The channel must be between 11 and 25 and already enabled in the Channels bitmask.
    ''' </summary>
    Public Sub ChangeZigbeeChannel(ByVal channel As Integer)
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        Dim chOk As Boolean = False

        ' A channel outside 11 to 25 matches no Case, so chOk stays False. For example, channel 15
        ' with Channels = 32768 (bit 15) passes, while channel 26 always fails.
        Select Case channel
            Case 11
                chOk = Channel11
            Case 12
                chOk = Channel12
            Case 13
                chOk = Channel13
            Case 14
                chOk = Channel14
            Case 15
                chOk = Channel15
            Case 16
                chOk = Channel16
            Case 17
                chOk = Channel17
            Case 18
                chOk = Channel18
            Case 19
                chOk = Channel19
            Case 20
                chOk = Channel20
            Case 21
                chOk = Channel21
            Case 22
                chOk = Channel22
            Case 23
                chOk = Channel23
            Case 24
                chOk = Channel24
            Case 25
                chOk = Channel25
        End Select

        ' The check runs before sending, so nothing is sent or logged for a rejected channel.
        If Not chOk Then Throw New ValidationException(GetDataValidationResource("MustHaveChannel"))

        ' The channel number travels as the command's numeric argument.
        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_CHANGE_ZIGBEE_CHANNEL, Me, channel)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Change Zigbee Channel", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub

    ''' <summary>
    ''' Sends the identify command for the gateway itself; the Identify methods that follow differ
    ''' only in the command sent and the log text.
    ''' </summary>
    Public Sub Identify()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Identify Gateway", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    Public Sub IdentifyAllRouters()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL_ROUTERS, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Identify All Routers", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    Public Sub IdentifyAllLocks()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL_LOCKS, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Identify All Locks", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    Public Sub IdentifyAll()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_ALL, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Identify All", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub
    ''' <summary>
    ''' Asks for the identity and status of every device, with the same role check and logging as
    ''' the other commands.
    ''' </summary>
    Public Sub IdentityandStatusofAllDevices()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_IDENTIFY_STATUS_ALL, Me, 0)

        Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Identity and Status of All Devices", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
        tr.Save()
    End Sub

    ''' <summary>
    ''' The status refreshes need only the View-GatewayStatus role and write no log record. A
    ''' principal that is not a ValvivioPrincipal short-circuits to SecurityException.
    ''' </summary>
    Public Sub RefreshGatewayStatus()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-GatewayStatus") Then
            Throw New SecurityException
        End If
        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_GATEWAY_STATUS, Me, 0)
    End Sub
    Public Sub RefreshAllRoutersStatus()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-GatewayStatus") Then
            Throw New SecurityException
        End If
        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_ALL_ROUTER_STATUS, Me, 0)
    End Sub
    Public Sub RefreshAllLockStatus()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-GatewayStatus") Then
            Throw New SecurityException
        End If
        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_ALL_LOCKS_STATUS, Me, 0)
    End Sub
    Public Sub RefreshAllStatus()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-GatewayStatus") Then
            Throw New SecurityException
        End If
        ' The "all status" refresh sends BEGIN_NETWORK_STATUS rather than separate gateway, router
        ' and lock requests.
        EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_COMMANDFROMMANAGER_BEGIN_NETWORK_STATUS, Me, 0)
    End Sub


    ''' <summary>
    ''' Enables all fifteen channels, or none, in one write, bypassing FlipChannelBit and the
    ''' property history.
    ''' </summary>
    Public Sub ChangeAllChannelSelection(ByVal SelectAll As Boolean)
        If SelectAll Then
            ' The sum of bits 11 to 25 is 2^26 - 2^11 = 67106816. The bits do not overlap, so +
            ' gives the same result as Or.
            _row("Channels") = (1 << 11) _
                          + (1 << 12) _
                          + (1 << 13) _
                          + (1 << 14) _
                          + (1 << 15) _
                          + (1 << 16) _
                          + (1 << 17) _
                          + (1 << 18) _
                          + (1 << 19) _
                          + (1 << 20) _
                          + (1 << 21) _
                          + (1 << 22) _
                          + (1 << 23) _
                          + (1 << 24) _
                          + (1 << 25)
        Else
            _row("Channels") = 0
        End If

        ' Every channel name is raised because any of them may have changed. These notifications
        ' also mark the gateway modified through OnPropertyChanged.
        OnPropertyChanged(Channel11EventArgs)
        OnPropertyChanged(Channel12EventArgs)
        OnPropertyChanged(Channel13EventArgs)
        OnPropertyChanged(Channel14EventArgs)
        OnPropertyChanged(Channel15EventArgs)
        OnPropertyChanged(Channel16EventArgs)
        OnPropertyChanged(Channel17EventArgs)
        OnPropertyChanged(Channel18EventArgs)
        OnPropertyChanged(Channel19EventArgs)
        OnPropertyChanged(Channel20EventArgs)
        OnPropertyChanged(Channel21EventArgs)
        OnPropertyChanged(Channel22EventArgs)
        OnPropertyChanged(Channel23EventArgs)
        OnPropertyChanged(Channel24EventArgs)
        OnPropertyChanged(Channel25EventArgs)
    End Sub

    ''' <summary>
    ''' Validates into _validationErrors, which is created once and cleared on later calls. On
    ''' failure it throws ValvivioValidationException carrying that list; otherwise it returns
    ''' EPlexIntegration.ConfigureGateway's result as Object.
    ''' </summary>
    Public Function Configure()
        If _validationErrors Is Nothing Then
            _validationErrors = New List(Of ValvivioValidationError)
        Else
            _validationErrors.Clear()
        End If

        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        Return EPlexIntegration.ConfigureGateway(Threading.Thread.CurrentPrincipal, Me)
    End Function

    ''' <summary>
    ''' Allows a firmware update only when the controller version is at least 2.0.7.6. The version
    ''' is read in two formats.
    ''' </summary>
    Public Sub UpdateFirmware()
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        Dim fwVersion As System.Version = Nothing
        ' A plain number is compared as a decimal against 2.076. For example, "2.08" passes, while
        ' "2.07" (2.070) throws.
        If IsNumeric(Me.ControllerVersion) Then
            If CDec(Me.ControllerVersion) < 2.076 Then
                Throw New ValidationException(GetDataValidationResource("GatewayFW2076orHigher"))
                ' less than "2.0.7.6" 
            Else
                EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_GATEWAY_UPDATE_FIRMWARE, Me, 0)


                Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Update Firmware", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
                tr.Save()
            End If
        ElseIf System.Version.TryParse(Me.ControllerVersion, fwVersion) AndAlso fwVersion >= New System.Version(2, 0, 7, 6) Then
            EPlexIntegration.SendGatewayCommand(Threading.Thread.CurrentPrincipal, WirelessTools.eWirelessCommandType.EPLNETOOLS_GATEWAY_UPDATE_FIRMWARE, Me, 0)

            Dim tr As New SystemTransaction(Enums.SystemTransactionType.Enabled, "Update Firmware", New Collections.Generic.List(Of Object)({Me}), Nothing, "", Nothing)
            tr.Save()
        Else
            Throw New ValidationException(GetDataValidationResource("GatewayFW2076orHigher"))
        End If

    End Sub
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        If Object.Equals(r("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Re-raises every mapped property, plus WasModified, after the base notifications. Each raise
    ''' passes through OnPropertyChanged and can set the dirty flag unless IsRefreshing is on, which
    ''' is why RejectChanges resets the flag afterwards.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(MACAddressEventArgs)
        OnPropertyChanged(ServerNameEventArgs)
        OnPropertyChanged(ServerIPEventArgs)
        OnPropertyChanged(ConnectionTypeEventArgs)
        OnPropertyChanged(DHCPEventArgs)
        OnPropertyChanged(IPEventArgs)
        OnPropertyChanged(SubnetMaskEventArgs)
        OnPropertyChanged(DNSServerEventArgs)
        OnPropertyChanged(DefaultGatewayEventArgs)
        OnPropertyChanged(AVRBootVersionEventArgs)
        OnPropertyChanged(AVRVersionEventArgs)
        OnPropertyChanged(EmberVersionEventArgs)
        OnPropertyChanged(ControllerVersionEventArgs)
        OnPropertyChanged(Channel11EventArgs)
        OnPropertyChanged(Channel12EventArgs)
        OnPropertyChanged(Channel13EventArgs)
        OnPropertyChanged(Channel14EventArgs)
        OnPropertyChanged(Channel15EventArgs)
        OnPropertyChanged(Channel16EventArgs)
        OnPropertyChanged(Channel17EventArgs)
        OnPropertyChanged(Channel18EventArgs)
        OnPropertyChanged(Channel19EventArgs)
        OnPropertyChanged(Channel20EventArgs)
        OnPropertyChanged(Channel21EventArgs)
        OnPropertyChanged(Channel22EventArgs)
        OnPropertyChanged(Channel23EventArgs)
        OnPropertyChanged(Channel24EventArgs)
        OnPropertyChanged(Channel25EventArgs)
        OnPropertyChanged(WasModifiedEventArgs)
    End Sub
    Private Sub FlipChannelBit(ByVal bitNum As Integer)
        ' XOR toggles a single bit. For example, with Channels = 2048, flipping 12 gives 6144, and
        ' then flipping 11 gives 4096.
        _row("Channels") = _row("Channels") Xor (1 << bitNum)
    End Sub

    ''' <summary>
    ''' Keeps AssignedDoors in step when door groups are added to or removed from a site. Only Add
    ''' and Remove are handled, so Replace, Move and Reset leave the list unchanged.
    ''' </summary>
    Private Sub DoorGroupsCollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For i As Integer = 0 To e.NewItems.Count - 1
                    Dim dg As DoorGroup = CType(e.NewItems(i), DoorGroup)
                    AddHandler dg.AssignedDoors.CollectionChanged, AddressOf AssignedDoorsCollectionChanged
                    ' A new group's doors are wired exactly as in the initial build of
                    ' AssignedDoors.
                    For Each d As EPlexDoor In dg.AssignedDoors
                        AddHandler d.GatewayChanged, AddressOf EPlexGatewaysChanged

                        If d.Gateway Is Me Then
                            AssignedDoors.Add(d)
                        End If
                    Next
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For i As Integer = 0 To e.OldItems.Count - 1
                    Dim dg As DoorGroup = CType(e.OldItems(i), DoorGroup)
                    ' Removal detaches both the group handler and the door handlers, so doors of a
                    ' removed group stop affecting this gateway.
                    RemoveHandler dg.AssignedDoors.CollectionChanged, AddressOf AssignedDoorsCollectionChanged
                    For Each d As EPlexDoor In dg.AssignedDoors
                        RemoveHandler d.GatewayChanged, AddressOf EPlexGatewaysChanged

                        If AssignedDoors.Contains(d) Then
                            AssignedDoors.Remove(d)
                        End If
                    Next
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Same wiring as DoorGroupsCollectionChanged, but for doors added to or removed from a single
    ''' group.
    ''' </summary>
    Private Sub AssignedDoorsCollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For i As Integer = 0 To e.NewItems.Count - 1
                    Dim d As EPlexDoor = CType(e.NewItems(i), EPlexDoor)
                    AddHandler d.GatewayChanged, AddressOf EPlexGatewaysChanged

                    If d.Gateway Is Me Then
                        AssignedDoors.Add(d)
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For i As Integer = 0 To e.OldItems.Count - 1
                    Dim d As EPlexDoor = CType(e.OldItems(i), EPlexDoor)
                    RemoveHandler d.GatewayChanged, AddressOf EPlexGatewaysChanged

                    If AssignedDoors.Contains(d) Then
                        AssignedDoors.Remove(d)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Runs when a door's gateway changes. The Contains checks keep this path from adding the door
    ''' twice and drop the door once it points at another gateway.
    ''' </summary>
    Private Sub EPlexGatewaysChanged(epd As EPlexDoor)
        If epd.Gateway Is Me AndAlso Not AssignedDoors.Contains(epd) Then
            _assignedDoors.Add(epd)
        ElseIf epd.Gateway IsNot Me AndAlso AssignedDoors.Contains(epd) Then
            _assignedDoors.Remove(epd)
        End If
    End Sub

    ''' <summary>
    ''' Router list changes set the dirty flag directly, without a WasModified notification, and are
    ''' ignored while IsRefreshing is on.
    ''' </summary>
    Private Sub CollectionWasChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' Every notification from this class passes through here. Any name containing one of the
        ' listed substrings never marks the gateway modified; because "Status" is itself listed,
        ' every name containing it is skipped. Excluding "WasModified" stops the nested raise
        ' below from recursing.
        If Not e.PropertyName.Contains("NetworkStatus") _
            And Not e.PropertyName.Contains("ArmedStatus") _
            And Not e.PropertyName.Contains("Status") _
            And Not e.PropertyName.Contains("AVRBootVersion") _
            And Not e.PropertyName.Contains("AVRVersion") _
            And Not e.PropertyName.Contains("EmberVersion") _
            And Not e.PropertyName.Contains("ControllerVersion") _
            And Not e.PropertyName.Contains("LastPolled") _
            And Not e.PropertyName.Contains("WasModified") AndAlso
                Not e.PropertyName.Contains("LastRefreshed") AndAlso
                Not e.PropertyName.Contains("SignalStrength") AndAlso
                Not e.PropertyName.Contains("LockDownStatus") AndAlso
                Not e.PropertyName.Contains("NetworkStatus") AndAlso
                Not e.PropertyName.Contains("Dirty") AndAlso
                Not IsRefreshing Then
            ' The flag is set and WasModified is raised before the original notification goes out,
            ' so listeners already see WasModified as True.
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)
        End If

        ' The base notification is raised for every name, whether excluded or not.
        MyBase.OnPropertyChanged(e)
    End Sub
End Class

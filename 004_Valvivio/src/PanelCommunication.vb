' Wraps one panel-communication DataRow, owned by a parent Panel, as bindable properties that read
' and write its columns and fall back to defaults when a column is DBNull or the row is deleted.
' Each setter runs the attribute checks for its member through a stored ValidationContext, records
' the old value in the inherited property history, writes the column and raises PropertyChanged.
' The string indexer combines annotation checks with hand-written rules that depend on the
' communication type and the parent panel type, and Validate gathers those messages into a list.
' PreSave clears the columns the current type does not use, and RaisePropertyChangedEvents resets
' the cached master panel before notifying every property.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Text
Imports Valvivio.Tools

Public Class PanelCommunication
    Inherits Base
    Implements INotifyPropertyChanged

#Region "Members"
    ''' <summary>
    ''' The parent panel of this connection.
    ''' </summary>
    Private _masterPanel As Panel
#End Region

#Region "Validation Contexts"
    ''' <summary>
    ''' There is one context per validated member, each bound to this instance and a member name in
    ''' the constructor. Setters pass them to Validator.ValidateProperty, which throws
    ''' ValidationException when an attribute on that member rejects the value. The Item indexer
    ''' does not use these fields and builds its own context on each call.
    ''' </summary>
    Private BaudRateValidationContext As Object
    Private CommsLocationValidationContext As Object
    Private CommsServerValidationContext As Object
    Private FailoverCommsIPAddressValidationContext As Object
    Private PortValidationContext As Object
    Private TargetCommsIPAddressValidationContext As Object
    Private IPValidationContext As Object
    Private TypeValidationContext As Object
    Private MasterPanelValidationContext As Object
    Private AccountNumberValidationContext As Object
#End Region

#Region "Ctor"
    ''' <summary>
    ''' The contexts are built after the base constructor runs because each one needs Me as its
    ''' object instance.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Panel)
        MyBase.New(row, parent)
        BaudRateValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BaudRate"}
        CommsLocationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CommsLocation"}
        CommsServerValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CommsServer"}
        FailoverCommsIPAddressValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FailoverCommsIPAddress"}
        PortValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Port"}
        TargetCommsIPAddressValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TargetCommsIPAddress"}
        IPValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IP"}
        TypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Type"}
        MasterPanelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "MasterPanel"}
        AccountNumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccountNumber"}
    End Sub

    ''' <summary>
    ''' Fills a newly constructed instance's row with defaults by writing columns directly, so no
    ''' validation, history entry or PropertyChanged event results. The defaults are Network type on
    ''' port 3001, account number 12345 only for a DMPXR550 parent, and the server named after this
    ''' machine as CommsLocation.
    ''' </summary>
    Protected Friend Shared Function Create(ByVal row As DataRow, ByVal parent As Panel) As PanelCommunication
        Dim data As PanelCommunication = New PanelCommunication(row, parent)
        data._row("CommsType") = Enums.PanelCommunicationType.Network
        data._row("CommsPort") = 3001
        If parent.PanelType = Enums.PanelType.DMPXR550 Then
            data._row("AccountNumber") = 12345
        End If
        ' Find returns the first server whose Name equals the machine name, and IndexOf turns it
        ' back into a position. When no server matches, defaultServer is -1 and CommsLocation
        ' stays DBNull.
        Dim defaultServer As Integer = ApplicationSettings.CommunicationServers.IndexOf(ApplicationSettings.CommunicationServers.ToList().Find(Function(x) x.Name = System.Environment.MachineName))
        If defaultServer <> -1 Then
            data._row("CommsLocation") = ApplicationSettings.CommunicationServers(defaultServer).ID
        End If
        Return data
    End Function
#End Region

#Region "Properties"

#Region "Public"

    <EnumDataType(GetType(Enums.PanelCommunicationType), ErrorMessageResourceName:="EnumCommsType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Type() As Enums.PanelCommunicationType
        Get
            ' A deleted row's columns cannot be read, so a deleted row and a DBNull column both
            ' report Serial.
            If _row.RowState <> DataRowState.Deleted Then
                Return If(Not IsDBNull(_row("CommsType")), CType(_row("CommsType"), Enums.PanelCommunicationType), Enums.PanelCommunicationType.Serial)
            End If
            Return Enums.PanelCommunicationType.Serial
        End Get
        Set(value As Enums.PanelCommunicationType)
            Validator.ValidateProperty(value, TypeValidationContext)
            ' History stores the old type as text before the column is overwritten.
            _propertyHistory.Add("Type", Type.ToString(), Me)
            ' The new type must be written before Port is assigned, because the Port setter checks
            ' its range against the current Type. For example, switching from Serial to Network
            ' sets Port to 3001; if the column still held Serial, the 1 to 16 serial check would
            ' throw. Every type change therefore resets Port, to 1 for Serial and 3001 otherwise,
            ' which adds a second history entry.
            _row("CommsType") = value
            If value = Enums.PanelCommunicationType.Serial Then
                Port = 1
            Else
                Port = 3001
            End If
            'Any time PanelCommunicationType is changed tell any presentation properties to fire their property changed events.
            RaisePropertyChangedEvents()
        End Set
    End Property

    ''' <summary>
    ''' Represents a physical Communication server
    ''' </summary>
    ''' <value>Either a Serial Expansion board or the Receiver Comms IP Address</value>
    <Required(ErrorMessageResourceName:="RequiredCommsLocation", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CommsLocation() As CommunicationServer
        Get
            ' The stored Guid is matched against the IDs of the configured servers. A DBNull
            ' column, no server list or no matching ID gives Nothing.
            If Not IsDBNull(_row("CommsLocation")) AndAlso Not ApplicationSettings.CommunicationServers Is Nothing Then
                Return ApplicationSettings.CommunicationServers.ToList.Find(
                    Function(x)
                        Dim CommsLocationID As Guid = CType(_row("CommsLocation"), Guid)
                        Return x.ID = CommsLocationID
                    End Function)
            End If
            Return Nothing
        End Get
        Set(value As CommunicationServer)
            ' A Nothing value fails the Required check and throws here, before value.ID is
            ' reached.
            Validator.ValidateProperty(value, CommsLocationValidationContext)
            _propertyHistory.Add("CommsLocation", CommsLocation, Me, Nothing)

            _row("CommsLocation") = value.ID
            Me.OnPropertyChanged(CommsLocationEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredCommsPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Port() As Integer
        Get
            If _row.RowState <> DataRowState.Deleted Then
                Return If(Not IsDBNull(_row("CommsPort")), CInt(_row("CommsPort")), 0)
            End If
            Return 0
        End Get
        Set(value As Integer)
            ' The range checks run after the attribute validation. A Serial connection accepts 1
            ' to 16, and any type accepts 1 to 65535. For example, 20 on Serial throws with the
            ' SelectValueForCommPort text, and 70000 on Network throws with SelectValidPortNumber.
            Validator.ValidateProperty(value, PortValidationContext)
            If Type = Enums.PanelCommunicationType.Serial Then
                If value < 1 Or value > 16 Then Throw New ArgumentException(GetResource("SelectValueForCommPort"))
            End If
            If value < 1 Or value > 65535 Then Throw New ArgumentException(GetResource("SelectValidPortNumber"))
            _propertyHistory.Add("Port", Port, Me, Nothing)

            _row("CommsPort") = value
            OnPropertyChanged(PortEventArgs)
        End Set
    End Property

    <EnumDataType(GetType(Enums.BaudRate), ErrorMessageResourceName:="EnumBaudRate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property BaudRate() As Enums.BaudRate
        Get
            ' Reading BaudRate on a Serial connection with no stored rate writes 57600 into the
            ' row, so this getter changes the data. A deleted row, or an empty non-serial row,
            ' returns -1 cast to BaudRate.
            If Type = Enums.PanelCommunicationType.Serial And (_row.RowState <> DataRowState.Deleted AndAlso _row("CommsBaudRate") Is DBNull.Value) Then
                _row("CommsBaudRate") = Enums.BaudRate.baud57600
            End If
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("CommsBaudRate")), -1, _row("CommsBaudRate"))
        End Get
        Set(value As Enums.BaudRate)
            Validator.ValidateProperty(value, BaudRateValidationContext)
            ' The history gets whatever the getter returns, which may be the serial default it has
            ' just written.
            _propertyHistory.Add("BaudRate", BaudRate, Me, Nothing)

            _row("CommsBaudRate") = value
            OnPropertyChanged(BaudRateEventArgs)
        End Set
    End Property

    <StringLength(50, ErrorMessageResourceName:="LengthIPAddress", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IP() As String
        Get
            ' Deleted rows and DBNull read as an empty string, so callers never receive DBNull.
            If _row.RowState <> DataRowState.Deleted Then
                Return If(IsDBNull(_row("CommsIPAddress")), String.Empty, _row("CommsIPAddress").ToString)
            End If
            Return String.Empty
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, IPValidationContext)
            _propertyHistory.Add("IP", IP, Me, Nothing)

            _row("CommsIPAddress") = value
            OnPropertyChanged(IPEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Represents a physical IP address
    ''' </summary>
    ''' <value>Either a Serial Expansion board or the Receiver Comms IP Address</value>
    <StringLength(50, ErrorMessageResourceName:="LengthIPAddress", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TargetCommsIPAddress As String
        Get
            Return If(_row.RowState = DataRowState.Deleted OrElse _row("CommsReceiverIPAddress") Is DBNull.Value, String.Empty, _row("CommsReceiverIPAddress"))
        End Get
        Set(ByVal value As String)
            ' A value longer than 50 characters fails StringLength and throws ValidationException
            ' before history or the row is touched.
            Validator.ValidateProperty(value, TargetCommsIPAddressValidationContext)
            _propertyHistory.Add("TargetCommsIPAddress", TargetCommsIPAddress, Me)

            _row("CommsReceiverIPAddress") = value
            OnPropertyChanged(TargetCommsIPAddressArgs)
        End Set
    End Property

    <StringLength(50, ErrorMessageResourceName:="LengthIPAddress", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FailoverCommsIPAddress As String
        Get
            Return If(_row.RowState = DataRowState.Deleted OrElse _row("CommsFailoverIPAddress") Is DBNull.Value, String.Empty, _row("CommsFailoverIPAddress"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, FailoverCommsIPAddressValidationContext)
            _propertyHistory.Add("FailoverCommsIPAddress", FailoverCommsIPAddress, Me)

            _row("CommsFailoverIPAddress") = value
            OnPropertyChanged(FailoverCommsIPAddressArgs)
        End Set
    End Property

    Public Property MasterPanel As Panel
        Get
            ' The panel is resolved lazily from the CommsMasterPanel_ID column by searching the
            ' panels of the Site that owns the parent panel, and the result is cached in
            ' _masterPanel until RaisePropertyChangedEvents drops it. The parent panel's own
            ' parent must be a Site, or the CType cast throws. If the column is unset or no panel
            ' has that ID, the result stays Nothing and the lookup repeats on the next read.
            If _row.RowState <> DataRowState.Deleted AndAlso _masterPanel Is Nothing Then
                If Not IsDBNull(_row("CommsMasterPanel_ID")) Then
                    _masterPanel = CType(CType(Parent, Panel).Parent, Site).Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("CommsMasterPanel_ID")))
                End If
            End If
            Return _masterPanel
        End Get
        Set(value As Panel)
            ' No validation context is used here. The history entry is keyed by the column name
            ' and holds the previous Panel. Assigning Nothing clears the column to DBNull.
            _propertyHistory.Add("CommsMasterPanel_ID", MasterPanel, Me, Nothing)

            _masterPanel = value
            If _masterPanel Is Nothing Then
                _row("CommsMasterPanel_ID") = DBNull.Value
            Else
                _row("CommsMasterPanel_ID") = _masterPanel.ID
            End If

            OnPropertyChanged(MasterPanelEventArgs)
        End Set
    End Property

    Public Property AccountNumber As Integer
        Get
            If _row.RowState <> DataRowState.Deleted Then
                ' Empty or deleted rows read as 12345, the same value Create writes for a
                ' DMPXR550, so an unset number passes the 1 to 99999 rule in the indexer.
                Return If(Not IsDBNull(_row("AccountNumber")), CInt(_row("AccountNumber")), 12345)
            End If
            Return 12345
        End Get
        Set(value As Integer)
            Validator.ValidateProperty(value, AccountNumberValidationContext)
            _propertyHistory.Add("AccountNumber", AccountNumber, Me, Nothing)
            _row("AccountNumber") = value
            OnPropertyChanged(AccountNumberEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Returns the error text for one property name, or an empty string when it is valid. For the
    ''' listed names the annotation attributes are checked first, and the hand-written rules below
    ''' run only when those checks pass, so a property reports at most one kind of error. Any other
    ''' name goes to the base indexer, and its result can still reach the manual rules only when
    ''' empty.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName

                Case "Type",
                     "CommsLocation",
                    "CommsServer",
                    "Port",
                    "BaudRate",
                    "IP",
                    "TargetCommsIPAddress",
                    "FailoverCommsIPAddress",
                    "MasterPanel",
                    "AccountNumber"

                    ' A name that matches no public property makes TryValidateProperty throw
                    ' ArgumentException. The exception is caught so the result stays empty and the
                    ' manual rules still run.
                    Try
                        ' Get errors for the property automatically generated from annotations
                        Dim propertyErrors As List(Of ValidationResult) = New List(Of ValidationResult)()
                        ' A fresh context is made per call. TryValidateProperty collects failures
                        ' into the list instead of throwing.
                        Dim context As ValidationContext = New ValidationContext(Me, Nothing, Nothing) With
                                                            {
                                                                .MemberName = propertyName
                                                            }
                        Validator.TryValidateProperty(GetPropertyValue(propertyName), context, propertyErrors)

                        ' Add errors to results
                        If propertyErrors.Count > 0 Then
                            ' Each message is appended with its own line break, so a non-empty
                            ' result ends with a newline.
                            Dim errorBuilder As New StringBuilder()
                            For Each vr As ValidationResult In propertyErrors
                                errorBuilder.AppendLine(vr.ErrorMessage)
                            Next
                            result = errorBuilder.ToString()
                        End If
                    Catch ex As ArgumentException
                        'There are no annotations for this property.  Nothing to do.
                    End Try

                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            If String.IsNullOrEmpty(result) Then
                'Add manual validation rules here
                Select Case propertyName
                    Case "Port"
                        ' These checks mirror the setter ranges for values already in the row. A
                        ' Serial port of 20 takes the first branch and reports
                        ' SelectValueForCommPort rather than the general message; a Network port
                        ' of 0 reports SelectValidPortNumber.
                        If Type = Enums.PanelCommunicationType.Serial AndAlso (Port < 1 Or Port > 16) Then  'UPC Serial Port 
                            result = GetResource("SelectValueForCommPort")
                        ElseIf Port < 1 Or Port > 65535 Then 'The network port can be whatever you want so other than valid port number we will not validate it.
                            result = GetResource("SelectValidPortNumber")
                        End If
                    Case "BaudRate"
                        ' The column is read directly, not through BaudRate, because that getter
                        ' would fill in 57600 and hide the missing value.
                        If (Type = Enums.PanelCommunicationType.Serial And _row("CommsBaudRate") Is DBNull.Value) Then
                            result = GetResource("ProvideBaudRate")
                        End If
                    Case "IP"
                        If Type = Enums.PanelCommunicationType.Network Then
                            If _row("CommsIPAddress") Is DBNull.Value OrElse _row("CommsIPAddress") = String.Empty Then
                                result = GetResource("ProvideIPAddress")
                                Return result 'FB 1347 Return immediately if IP address property is void. Don't log any more error messages.
                            End If
                        End If
                        ' The CommsLocation test is needed because IsDSCPanelUsingIpAndComms reads
                        ' CommsLocation.ID. It passes the IP, the server ID and this object's ID
                        ' to the data layer, and the Object it returns is converted to Boolean for
                        ' the If.
                        If TypeOf (Parent) Is ICU AndAlso CommsLocation IsNot Nothing Then 'FB 1480 Check for duplicate IP address and Port for DSC Panels Having different server
                            If IsDSCPanelUsingIpAndComms() Then
                                result = Utils.GetDataValidationResource("IntrusionIPComms")
                            End If
                        End If
                    Case "TargetCommsIPAddress"
                        ' Only ReverseNetwork requires a receiver address; other types never fail
                        ' here.
                        If Type = Enums.PanelCommunicationType.ReverseNetwork Then
                            If _row("CommsReceiverIPAddress") Is DBNull.Value OrElse _row("CommsReceiverIPAddress") = String.Empty Then
                                result = GetResource("ProvideRecieverCommsIP")
                            End If
                        End If
                    ' MasterPanel has no hand-written rule, so its message can come only from
                    ' annotations.
                    Case "MasterPanel"

                    Case "AccountNumber"
                        ' The account range applies only to a DMPXR550 parent. Values such as 0 or
                        ' 100000 fail, while an unset column reads as 12345 and passes.
                        If CType(Parent, Panel).PanelType = Enums.PanelType.DMPXR550 Then
                            If AccountNumber < 1 Or AccountNumber > 99999 Then
                                result = Utils.GetDataValidationResource("InvalidAccountNumber")
                            End If
                        End If
                End Select
            End If

            Return result
        End Get
    End Property

#End Region

#Region "Internal"

    ''' <summary>
    ''' Exposes, within the assembly, the same history list the setters append to.
    ''' </summary>
    Friend ReadOnly Property PropertyHistory As PropertyHistoryList
        Get
            Return _propertyHistory
        End Get
    End Property

#End Region

#End Region

#Region "Methods"

    Friend Sub PreSave()
        ' Only rows that are neither Unchanged nor Deleted are touched; a deleted row's columns
        ' cannot be written. For those rows, the columns the current type does not use are cleared
        ' by writing DBNull straight to the row, so no history or events result. Serial drops
        ' every address and the master panel. Network drops the baud rate, receiver, failover and
        ' master panel. ReverseNetwork drops the baud rate and CommsIPAddress. Any other type
        ' clears nothing.
        If _row.RowState <> DataRowState.Unchanged AndAlso _row.RowState <> DataRowState.Deleted Then
            Select Case Type
                Case Enums.PanelCommunicationType.Serial
                    _row("CommsIPAddress") = DBNull.Value
                    _row("CommsReceiverIPAddress") = DBNull.Value
                    _row("CommsFailoverIPAddress") = DBNull.Value
                    _row("CommsMasterPanel_ID") = DBNull.Value
                    Exit Select
                Case Enums.PanelCommunicationType.Network
                    _row("CommsBaudRate") = DBNull.Value
                    _row("CommsReceiverIPAddress") = DBNull.Value
                    _row("CommsFailoverIPAddress") = DBNull.Value
                    _row("CommsMasterPanel_ID") = DBNull.Value
                    Exit Select
                Case Enums.PanelCommunicationType.ReverseNetwork
                    _row("CommsBaudRate") = DBNull.Value
                    _row("CommsIPAddress") = DBNull.Value
                    Exit Select
            End Select
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
    End Sub

    ''' <summary>
    ''' Runs the base check, then asks the indexer about seven names and adds one error per
    ''' non-empty message, tagged with that property. EncryptionKey is not handled by this class's
    ''' indexer and falls through to the base. Type, CommsLocation and FailoverCommsIPAddress are
    ''' not queried here. The result is True when the list holds any entry, including entries it
    ''' held before the call.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        ' IP is evaluated first, and for an ICU parent with a server set it calls the data layer.
        Dim ipResult As String = Me("IP")
        Dim portResult As String = Me("Port")
        Dim baudRateResult As String = Me("BaudRate")
        Dim targetCommsIPAddresResult As String = Me("TargetCommsIPAddress")
        Dim masterPanelResult As String = Me("MasterPanel")
        Dim key As String = Me("EncryptionKey")
        Dim accountNumberResult As String = Me("AccountNumber")

        If Not String.IsNullOrEmpty(portResult) Then validationErrors.Add(New ValvivioValidationError(Me, {"Port"}, portResult))
        If Not String.IsNullOrEmpty(baudRateResult) Then validationErrors.Add(New ValvivioValidationError(Me, {"BaudRate"}, baudRateResult))
        If Not String.IsNullOrEmpty(targetCommsIPAddresResult) Then validationErrors.Add(New ValvivioValidationError(Me, {"TargetCommsIPAddress"}, targetCommsIPAddresResult))
        If Not String.IsNullOrEmpty(masterPanelResult) Then validationErrors.Add(New ValvivioValidationError(Me, {"MasterPanel"}, masterPanelResult))
        If Not String.IsNullOrEmpty(ipResult) Then validationErrors.Add(New ValvivioValidationError(Me, {"IP"}, ipResult))
        If Not String.IsNullOrEmpty(key) Then validationErrors.Add(New ValvivioValidationError(Me, {"EncryptionKey"}, key))
        If Not String.IsNullOrEmpty(accountNumberResult) Then validationErrors.Add(New ValvivioValidationError(Me, {"AccountNumber"}, accountNumberResult))

        Return validationErrors.Count > 0
    End Function

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Int64)
        ' Every property is renotified when the original row version is newer than the given
        ' maximum. For example, 12 against 10 notifies, and 10 against 10 does not.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' Unless the row is detached, every property is renotified so bindings re-read the row,
        ' and the master panel cache is reset as part of that.
        If _row.RowState <> DataRowState.Detached Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Private Function GetPropertyValue(ByVal propertyName As String) As Object
        ' BaudRate is read from the row so that its getter does not fill in the default.
        If propertyName = "BaudRate" AndAlso _row.RowState <> DataRowState.Deleted AndAlso IsDBNull(_row("CommsBaudRate")) Then Return Nothing
        ' The property is looked up by name through reflection, and a name with no matching public
        ' property gives Nothing.
        Dim prop As System.Reflection.PropertyInfo = Me.GetType().GetProperty(propertyName)
        Return If(prop Is Nothing, Nothing, prop.GetValue(Me, Nothing))
    End Function

    Function IsDSCPanelUsingIpAndComms() As Object
        ' CommsLocation must be set because its ID is read here; the indexer checks this before
        ' calling.
        Return Valvivio.DAL.Panel.IsUsingIPandComms(IP, CommsLocation.ID, ID)
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Clearing the cache first makes the next MasterPanel read look the panel up again from
        ' the row column.
        _masterPanel = Nothing
        Me.OnPropertyChanged(TypeEventArgs)
        Me.OnPropertyChanged(CommsLocationEventArgs)
        Me.OnPropertyChanged(PortEventArgs)
        Me.OnPropertyChanged(BaudRateEventArgs)
        Me.OnPropertyChanged(IPEventArgs)
        Me.OnPropertyChanged(TargetCommsIPAddressArgs)
        Me.OnPropertyChanged(FailoverCommsIPAddressArgs)
        Me.OnPropertyChanged(MasterPanelEventArgs)
        Me.OnPropertyChanged(AccountNumberEventArgs)
    End Sub

#End Region

#Region "Events"

#Region "PropertyChanged"

    ''' <summary>
    ''' Property changed events for observable properties.  In place in case the presentation layer needs them.  
    ''' Everything works without them.  
    ''' </summary>
    ''' <remarks>We thought we needed them but figured it out.  Our bindings were set up wrong.  </remarks>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' One shared, read-only args instance per property is reused on every raise instead of
    ''' allocating a new one each time.
    ''' </summary>
    Protected Shared ReadOnly BaudRateEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("BaudRate")
    Protected Shared ReadOnly CommsLocationEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CommsLocation")
    Protected Shared ReadOnly FailoverCommsIPAddressArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FailoverCommsIPAddress")
    Protected Shared ReadOnly MasterPanelEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("MasterPanel")
    Protected Shared ReadOnly TypeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Type")
    Protected Shared ReadOnly PortEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Port")
    Protected Shared ReadOnly TargetCommsIPAddressArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TargetCommsIPAddress")
    Protected Shared ReadOnly IPEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IP")
    Protected Shared ReadOnly AccountNumberEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AccountNumber")

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is raised through MTDispatchHelper.BeginInvoke rather than directly inside the
        ' setter.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

#End Region

End Class

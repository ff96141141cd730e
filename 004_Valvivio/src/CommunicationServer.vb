' Wraps one data row describing a communication server and exposes its columns as validated
' properties that raise change events. Each setter checks its data annotation attributes through a
' validation context for that property, records the old value in the property history, writes the
' row and raises PropertyChanged. The default Item property builds per-field error messages from
' custom checks plus the same attributes. A new instance gets a blank row from the data layer, a
' name based on the machine name, and a default port and key length. SystemLogging writes audit
' records from the property history inside a database transaction, and SystemLoggingAccept or
' SystemLoggingReject then settles them and clears the history.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Public Class CommunicationServer
    Inherits UniqueBase

#Region "Public Properties"

#Region "Name Property"
    ''' <summary>
    ''' Shared across instances, so the same argument object is reused every time Name changes,
    ''' including from RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    ''' <summary>
    ''' Name is required and at most 50 characters; uniqueness against other servers is checked
    ''' separately in Item.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
        <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
        Get
            ' ToString turns a DBNull column into an empty string, so this getter never returns
            ' Nothing.
            Return _row("Name").ToString
        End Get
        Set(value As String)
            ' Validation runs first, so an invalid value throws ValidationException before
            ' anything is recorded or written.
            Validator.ValidateProperty(value, NameValidationContext)

            ' The old value is read through the getter before the row is overwritten, so the
            ' history holds the value being replaced.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)

        End Set
    End Property
    ''' <summary>
    ''' Instance field initializers run right after the base constructor, so this context already
    ''' exists when the parameterless constructor assigns Name.
    ''' </summary>
    Dim NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
#End Region 'Name Property

#Region "ListenPort Property"
    Protected Shared ReadOnly ListenPortEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ListenPort")
    <Required(ErrorMessageResourceName:="RequiredCommsPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ListenPort() As Integer
        Get
            ' A DBNull column reads as 0, which Item then reports as an invalid port.
            If Not IsDBNull(_row("ListenPort")) Then
                Return CInt(If(Not _row.RowState = DataRowState.Deleted, _row("ListenPort"), 0))
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            Validator.ValidateProperty(value, ListenPortValidationContext)
            ' Required cannot reject 0 for a non-nullable Integer, so the 1 to 65535 range is
            ' enforced here; 0 or 70000 throws ArgumentException and leaves the row and history
            ' untouched.
            If value < 1 Or value > 65535 Then
                Throw New ArgumentException(Utils.GetResource("SelectValidPortNumber"))
            End If
            _propertyHistory.Add("ListenPort", ListenPort, Me, False, "", True, Nothing)
            _row("ListenPort") = value
            OnPropertyChanged(ListenPortEventArgs)
        End Set
    End Property
    Dim ListenPortValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ListenPort"}
#End Region 'ListenPort Property

#Region "EncryptionKey Property"
    Protected Shared ReadOnly EncryptionKeyEventArgs As New System.ComponentModel.PropertyChangedEventArgs("EncryptionKey")
    ''' <summary>
    ''' Allows only 32 to 64 hex digits; RegularExpressionAttribute accepts Nothing and an empty
    ''' string, so clearing the key passes this check.
    ''' </summary>
    <RegularExpression("^[a-fA-F\d]{32,64}$", ErrorMessageResourceName:="LengthEncryptionKey", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property EncryptionKey() As String
        Get
            ' Unlike the text properties, a DBNull key reads as Nothing rather than an empty
            ' string.
            Return CStr(If(IsDBNull(_row("EncryptionKey")), Nothing, _row("EncryptionKey")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, EncryptionKeyValidationContext)
            ' Nothing is stored as DBNull, while an empty string is stored as is.
            If String.IsNullOrEmpty(value) Then
                _propertyHistory.Add("EncryptionKey", EncryptionKey, Me, False, "", True, Nothing)
                _row("EncryptionKey") = If(value, CObj(DBNull.Value))
                OnPropertyChanged(EncryptionKeyEventArgs)
            ElseIf value.Length * 4 = EncryptionLength Then
                _propertyHistory.Add("EncryptionKey", EncryptionKey, Me, False, "", True, Nothing)
                _row("EncryptionKey") = value
                OnPropertyChanged(EncryptionKeyEventArgs)
            Else
                Throw New ValidationException(Utils.GetDataValidationResource("LengthEncryptionKey"))
            End If
        End Set
    End Property

    Dim EncryptionKeyValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EncryptionKey"}
#End Region 'EncryptionKey Property

#Region "EncryptionLength Property"
    Protected Shared ReadOnly EncryptionLengthEventArgs As New System.ComponentModel.PropertyChangedEventArgs("EncryptionLength")
    <EnumDataType(GetType(Enums.AESKeyLength), ErrorMessageResourceName:="EnumAESKeyLength", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property EncryptionLength() As Enums.AESKeyLength
        Get
            ' A DBNull column reads as Nothing, which converts to the enum's zero value.
            Return CType(If(IsDBNull(_row("EncryptionLength")), Nothing, _row("EncryptionLength")), Enums.AESKeyLength)
        End Get
        Set(value As Enums.AESKeyLength)
            ' Setting the length it already has does nothing, so no history entry or events are
            ' produced; a DBNull column always takes the new value.
            If IsDBNull(_row("EncryptionLength")) OrElse value <> EncryptionLength Then
                Validator.ValidateProperty(value, EncryptionLengthValidationContext)
                _propertyHistory.Add("EncryptionLength", EncryptionLength, Me, False, "", True, Nothing)
                ' Stored as its Integer value, matching the constructor's default of 256.
                _row("EncryptionLength") = CInt(value)
                OnPropertyChanged(EncryptionLengthEventArgs)

                'a little extra code to adjust the keylength
                If Not EncryptionKey Is Nothing AndAlso (EncryptionKey.Length * 4) > value Then
                    ' A shorter length trims the key through the EncryptionKey setter, so the trim
                    ' is validated, recorded and announced: going from 256 to 128 with a 64-digit
                    ' key gives 256 > 128 and keeps the first 128 / 4 = 32 digits.
                    EncryptionKey = EncryptionKey.Remove((value / 4))
                Else
                    ' An untrimmed key may now be too short for the new length, so listeners are
                    ' told to re-read it and Item reports any mismatch.
                    OnPropertyChanged(EncryptionKeyEventArgs)
                End If
            End If
        End Set
    End Property

    Dim EncryptionLengthValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EncryptionLength"}
#End Region 'EncryptionLength Property

#Region "OutputFilePath Property"
    Protected Shared ReadOnly OutputFilePathEventArgs As New System.ComponentModel.PropertyChangedEventArgs("OutputFilePath")
    <StringLength(255, ErrorMessageResourceName:="LengthOutputFilePath", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property OutputFilePath() As String
        Get
            Return _row("OutputFilePath").ToString
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, OutputFilePathValidationContext)
            _propertyHistory.Add("OutputFilePath", OutputFilePath, Me, False, "", True, Nothing)
            _row("OutputFilePath") = value
            OnPropertyChanged(OutputFilePathEventArgs)
        End Set
    End Property

    Dim OutputFilePathValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OutputFilePath"}
#End Region 'OutputFilePath Property

#Region "UDPRemotePort Property"
    Protected Shared ReadOnly UDPRemotePortEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UDPRemotePort")
    Public Property UDPRemotePort() As Integer?
        Get
            ' DBNull maps to Nothing, so an unset port reads as an empty Nullable.
            Return CType(If(IsDBNull(_row("UDPRemotePort")), Nothing, _row("UDPRemotePort")), Integer?)
        End Get
        Set(value As Integer?)
            Validator.ValidateProperty(value, UDPRemotePortValidationContext)
            ' Nothing clears the column to DBNull; any other value must lie in 1 to 65535, or the
            ' setter throws before touching history or row.
            If value Is Nothing Then
                _propertyHistory.Add("UDPRemotePort", UDPRemotePort, Me, False, "", True, Nothing)
                _row("UDPRemotePort") = DBNull.Value
            Else
                If value < 1 OrElse value > 65535 Then
                    Throw New ArgumentException(Utils.GetResource("SelectValidPortNumber"))
                Else
                    _propertyHistory.Add("UDPRemotePort", UDPRemotePort, Me, False, "", True, Nothing)
                    _row("UDPRemotePort") = value
                End If
            End If
            ' Raised for both the cleared and the stored case; an out-of-range value has already
            ' thrown, so no event follows it.
            OnPropertyChanged(UDPRemotePortEventArgs)
        End Set
    End Property

    Dim UDPRemotePortValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UDPRemotePort"}
#End Region 'udpRemotePort Property

#Region "UDPRemoteIP Property"
    Protected Shared ReadOnly UDPRemoteHostEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UDPRemoteHost")
    ''' <summary>
    ''' Only the length is checked; the host text is not parsed as an address here.
    ''' </summary>
    <StringLength(50, ErrorMessageResourceName:="UDPHostLength", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UDPRemoteHost() As String
        Get
            Return _row("UDPRemoteHost").ToString
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, UDPRemoteHostValidationContext)
            _propertyHistory.Add("UDPRemoteHost", UDPRemoteHost, Me, False, "", True, Nothing)
            _row("UDPRemoteHost") = value
            OnPropertyChanged(UDPRemoteHostEventArgs)
        End Set
    End Property

    Dim UDPRemoteHostValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UDPRemoteHost"}
#End Region 'UDPRemoteIP Property

#Region "UDPLocalPort Property"
    Protected Shared ReadOnly UDPLocalPortEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UDPLocalPort")
    Public Property UDPLocalPort() As Integer?
        Get
            Return CType(If(IsDBNull(_row("UDPLocalPort")), Nothing, _row("UDPLocalPort")), Integer?)
        End Get
        Set(value As Integer?)
            Validator.ValidateProperty(value, UDPLocalPortValidationContext)
            If value Is Nothing Then
                _propertyHistory.Add("UDPLocalPort", UDPLocalPort, Me, False, "", True, Nothing)
                _row("UDPLocalPort") = DBNull.Value
            Else
                If value < 1 OrElse value > 65535 Then
                    Throw New ArgumentException(Utils.GetResource("SelectValidPortNumber"))
                Else
                    _propertyHistory.Add("UDPLocalPort", UDPLocalPort, Me, False, "", True, Nothing)
                    _row("UDPLocalPort") = value
                End If
            End If
            OnPropertyChanged(UDPLocalPortEventArgs)
        End Set
    End Property

    Dim UDPLocalPortValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UDPLocalPort"}
#End Region 'UDPLocalPort Property

#Region "UDPLocalIP Property"
    Protected Shared ReadOnly UDPLocalHostEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UDPLocalHost")
    <StringLength(50, ErrorMessageResourceName:="UDPHostLength", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UDPLocalHost() As String
        Get
            Return _row("UDPLocalHost").ToString
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, UDPLocalHostValidationContext)
            _propertyHistory.Add("UDPLocalHost", UDPLocalHost, Me, False, "", True, Nothing)
            _row("UDPLocalHost") = value
            OnPropertyChanged(UDPLocalHostEventArgs)
        End Set
    End Property

    Dim UDPLocalHostValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UDPLocalHost"}
#End Region 'UDPLocalIP Property

#Region "Item Property"
    ''' <summary>
    ''' Returns an error message for the named property, or an empty string when none is found.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                ' Only these six names get custom checks plus attribute validation; every other
                ' name, including the host properties, goes to the base class.
                Case "Name", "EncryptionKey", "ListenPort", "OutputFilePath", "UDPRemotePort", "UDPLocalPort"
                    Select Case propertyName
                        Case "Name"
                            ' A name clashes when the data layer reports it under another ID or
                            ' when another in-memory server with a different ID has it, so unsaved
                            ' servers count too; Or evaluates both sides every time.
                            If DAL.CommunicationServer.CommsServerNameExists(Name, ID) Or (ApplicationSettings.CommunicationServers.Where(Function(x) x.Name = Name And x.ID <> Me.ID).Count > 0) Then
                                result = Utils.GetResource("CommunicationServerExists")
                            End If
                        Case "ListenPort"
                            ' An unset column reads as 0 and is reported here.
                            If ListenPort < 1 Or ListenPort > 65535 Or ListenPort = 0 Then
                                result = Utils.GetResource("SelectValidPortNumber")
                            End If
                        Case "EncryptionKey"
                            ' An empty or missing key passes; a present key must hold exactly
                            ' EncryptionLength / 4 hex digits, so 32 digits against 256 (32 * 4 =
                            ' 128) is reported.
                            If Not EncryptionKey Is Nothing AndAlso EncryptionKey.Length > 0 Then
                                If EncryptionKey.Length * 4 <> EncryptionLength Then
                                    result = Utils.GetDataValidationResource("LengthEncryptionKey")
                                End If
                            End If
                        Case "OutputFilePath"
                            If Not String.IsNullOrEmpty(OutputFilePath) Then
                                ' Only the last three characters are compared, ignoring case:
                                ' "out.csv" and "OUT.CSV" pass, "out.txt" and the two-character
                                ' "ab" fail, and an empty path is allowed.
                                If OutputFilePath.Length < 3 OrElse OutputFilePath.Substring(OutputFilePath.Length - 3).ToUpper <> "CSV" Then
                                    result = Utils.GetDataValidationResource("IncorrectFileFormatFileOutputPath")
                                End If
                            End If
                        Case "UDPRemotePort"
                            If UDPRemotePort IsNot Nothing AndAlso (UDPRemotePort < 1 OrElse UDPRemotePort > 65535) Then
                                result = Utils.GetResource("SelectValidPortNumber")
                            End If
                        Case "UDPLocalPort"
                            If UDPLocalPort IsNot Nothing AndAlso (UDPLocalPort < 1 OrElse UDPLocalPort > 65535) Then
                                result = Utils.GetResource("SelectValidPortNumber")
                            End If

                    End Select
                    ' The property's attribute rules run as well; the value is read late-bound by
                    ' name, so each listed name must match a real property.
                    Dim col = New List(Of ValidationResult)
                    Dim vc = New ValidationContext(Me, Nothing, Nothing)
                    vc.MemberName = propertyName
                    ' An ArgumentException thrown while reading or validating is swallowed,
                    ' leaving only the custom result.
                    Try
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, col)
                    Catch ex As ArgumentException
                    End Try
                    ' Attribute errors replace any custom message rather than adding to it, one
                    ' message per line.
                    If col.Count > 0 Then
                        Dim bs As New System.Text.StringBuilder
                        For Each vr In col
                            bs.AppendLine(vr.ErrorMessage)
                        Next
                        result = bs.ToString
                    End If
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property
#End Region

#Region "KONEPrimaryHost Property"
    Protected Shared ReadOnly KONEPrimaryHostEventArgs As New System.ComponentModel.PropertyChangedEventArgs("KONEPrimaryHost")
    <StringLength(50, ErrorMessageResourceName:="KONEHostLength", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property KONEPrimaryHost() As String
        Get
            Return _row("KONEPrimaryHost").ToString
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, KONEPrimaryHostValidationContext)
            _propertyHistory.Add("KONEPrimaryHost", KONEPrimaryHost, Me, False, "", True, Nothing)
            _row("KONEPrimaryHost") = value
            OnPropertyChanged(KONEPrimaryHostEventArgs)
        End Set
    End Property

    Dim KONEPrimaryHostValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "KONEPrimaryHost"}
#End Region 'KONEPrimaryHost Property

#Region "KONEPrimaryPort Property"
    Protected Shared ReadOnly KONEPrimaryPortEventArgs As New System.ComponentModel.PropertyChangedEventArgs("KONEPrimaryPort")
    Public Property KONEPrimaryPort() As Integer?
        Get
            ' DBNull reads as Nothing; otherwise DirectCast unboxes the stored Integer into a
            ' Nullable.
            Return If(IsDBNull(_row("KONEPrimaryPort")), Nothing, DirectCast(_row("KONEPrimaryPort"), Integer?))
        End Get
        Set(value As Integer?)
            Validator.ValidateProperty(value, KONEPrimaryPortValidationContext)
            ' Same rules as the UDP ports: Nothing clears the column, and an out-of-range value
            ' throws before any history entry or write.
            If value Is Nothing Then
                _propertyHistory.Add("KONEPrimaryPort", KONEPrimaryPort, Me, False, "", True, Nothing)
                _row("KONEPrimaryPort") = DBNull.Value
            Else
                If value < 1 OrElse value > 65535 Then
                    Throw New ArgumentException(Utils.GetResource("SelectValidPortNumber"))
                Else
                    _propertyHistory.Add("KONEPrimaryPort", KONEPrimaryPort, Me, False, "", True, Nothing)
                    _row("KONEPrimaryPort") = value
                End If
            End If

            OnPropertyChanged(KONEPrimaryPortEventArgs)
        End Set
    End Property

    Dim KONEPrimaryPortValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "KONEPrimaryPort"}
#End Region 'KONEPrimaryPort Property

#Region "KONEBackupHost Property"
    Protected Shared ReadOnly KONEBackupHostEventArgs As New System.ComponentModel.PropertyChangedEventArgs("KONEBackupHost")
    <StringLength(50, ErrorMessageResourceName:="KONEHostLength", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property KONEBackupHost() As String
        Get
            Return _row("KONEBackupHost").ToString
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, KONEBackupHostValidationContext)
            _propertyHistory.Add("KONEBackupHost", KONEBackupHost, Me, False, "", True, Nothing)
            _row("KONEBackupHost") = value
            OnPropertyChanged(KONEBackupHostEventArgs)
        End Set
    End Property

    Dim KONEBackupHostValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "KONEBackupHost"}
#End Region 'KONEBackupHost Property

#Region "KONEBackupPort Property"
    Protected Shared ReadOnly KONEBackupPortEventArgs As New System.ComponentModel.PropertyChangedEventArgs("KONEBackupPort")
    Public Property KONEBackupPort() As Integer?
        Get
            Return If(IsDBNull(_row("KONEBackupPort")), Nothing, DirectCast(_row("KONEBackupPort"), Integer?))
        End Get
        Set(value As Integer?)
            Validator.ValidateProperty(value, KONEBackupPortValidationContext)
            ' Same rules as the primary port: Nothing clears to DBNull, and anything outside 1 to
            ' 65535 throws.
            If value Is Nothing Then
                _propertyHistory.Add("KONEBackupPort", KONEBackupPort, Me, False, "", True, Nothing)
                _row("KONEBackupPort") = DBNull.Value
            Else
                If value < 1 OrElse value > 65535 Then
                    Throw New ArgumentException(Utils.GetResource("SelectValidPortNumber"))
                Else
                    _propertyHistory.Add("KONEBackupPort", KONEBackupPort, Me, False, "", True, Nothing)
                    _row("KONEBackupPort") = value
                End If
            End If
            OnPropertyChanged(KONEBackupPortEventArgs)
        End Set
    End Property

    Dim KONEBackupPortValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "KONEBackupPort"}
#End Region 'KONEBackupPort Property

#End Region 'Public properties

#Region "WasModified Property"
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Any state other than Unchanged counts, so Added, Detached and Deleted rows all
            ' report as modified.
            Return Not (_row.RowState = DataRowState.Unchanged)
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wraps a row that already exists.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' Creates a blank row through the data layer and fills in defaults.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New(DAL.CommunicationServer.Create)
        ' Counts servers whose names contain the machine name to pick a suffix: with two such
        ' servers on machine PC1 the new one is named "PC1 #3", and with none it is just "PC1".
        Dim existingCommsServers = (ApplicationSettings.CommunicationServers.ToList.FindAll(Function(x) x.Name.Contains(Environment.MachineName))).Count
        Name = If(existingCommsServers > 0, Environment.MachineName & " " & "#" & CStr(existingCommsServers + 1), Environment.MachineName)

        'set some defaults
        _row("ListenPort") = 3001
        ' Like the port above, the key length goes straight into the row, skipping validation,
        ' property history and change events, so these two defaults leave no history entries.
        _row("EncryptionLength") = 256
    End Sub
#End Region 'Constructors

#Region "PreSave"
    ''' <summary>
    ''' Shadows rather than overrides, so this version runs only when called through a
    ''' CommunicationServer reference; it runs the base step, passes the row to the data layer, then
    ''' queues the row if it has changes.
    ''' </summary>
    Friend Shadows Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        DAL.CommunicationServer.Add(_row)
        ' The Contains check keeps a row from being queued twice when PreSave runs more than once
        ' for the same list.
        If Not _row.RowState = DataRowState.Unchanged AndAlso Not rowsToSave.Contains(_row) Then
            rowsToSave.Add(_row)
        End If
    End Sub
#End Region 'PreSave

#Region "Delete"
    Protected Friend Overrides Sub Delete()
        ' Only the data layer's deletion of the row happens here; the base Delete is not called.
        DAL.CommunicationServer.Delete(_row)
    End Sub
#End Region 'Delete

#Region "RejectChanges"
    Public Overrides Sub RejectChanges()
        ' An unchanged row has nothing to undo, so no events are raised for it.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            ' No events are raised for a row that has left its table after the rejection.
            If _row.RowState <> DataRowState.Detached Then
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub
#End Region 'RejectChanges

#Region "CheckForChanges"
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' Raises change events when this saved row's original version stamp is newer than
        ' maxRowVersion, so listeners re-read every property; if reading the stamp throws
        ' VersionNotFoundException, the check is skipped without events.
        Try
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
        Catch ex As VersionNotFoundException

        End Try

    End Sub
#End Region 'CheckForChanges

#Region "Validate"
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' The base class adds its own errors first; only the Name message from Item is added here,
        ' and other field errors are left to Item.
        MyBase.Validate(validationErrors)
        Dim propertyError = Me("Name")
        If Not String.IsNullOrEmpty(propertyError) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Name"}, propertyError))
        End If
        ' The result reflects every entry in the list, including any present before this call.
        Return (validationErrors.Count = 0)
    End Function
#End Region 'Validate

#Region "IsAssigned"
    ''' <summary>
    ''' Declared without a return type, so the data layer's answer comes back as Object.
    ''' </summary>
    Public Function IsAssigned()
        Return DAL.CommunicationServer.IsAssigned(ID)
    End Function
#End Region 'IsAssigned

#Region "ToString"
    Public Overrides Function ToString() As String
        ' Falls back to the base text when Name is empty, as with a DBNull Name column.
        If Not String.IsNullOrEmpty(Name) Then
            Return Name
        Else
            Return MyBase.ToString
        End If
    End Function
#End Region 'ToString

#Region "SystemLogging"
    ''' <summary>
    ''' Audit records made by SystemLogging are held here until SystemLoggingAccept or
    ''' SystemLoggingReject settles and clears them.
    ''' </summary>
    Dim _savedSystemTransaction As SystemTransaction = Nothing
    Dim _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Writes an audit record of this server's changes inside the caller's database transaction.
    ''' </summary>
    Friend Sub SystemLogging(ByVal transaction As DbTransaction)

        Dim transactionType As Enums.SystemTransactionType = Nothing
        ' A row that is new, whether or not it is in a table yet, counts as newly created. Anything
        ' not deleted counts as an update.
        If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        ' A record kept from an earlier call is rolled back first, so calling this again does not
        ' leave two records.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        ' A record is built only when the property history holds changes, so an untouched server
        ' writes nothing; a pending deletion record takes the other branch and is saved as is.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)

        End If
    End Sub

    ''' <summary>
    ''' Clears the history, then accepts and drops each pending record, so the next SystemLogging
    ''' starts from nothing.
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
    End Sub

    ''' <summary>
    ''' Rolls the pending records back instead of accepting them; the history is cleared too, so
    ''' edits made before this call are not logged by a later SystemLogging.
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

#End Region 'SystemLogging

#Region "ModifiedRowDeleted"
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' Object.Equals compares the boxed ID values; on a match the current row is removed from
        ' its table and r becomes the wrapped row.
        If Object.Equals(r("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
        End If
    End Sub
#End Region 'ModifiedRowDeleted

#Region "RaisePropertyChangedEvents"
    Protected Overrides Sub RaisePropertyChangedEvents()
        'raise property changed events for all properties that can be modified by the user here. IsNew property is handled by the base class in UniqueBase
        MyBase.RaisePropertyChangedEvents()
        ' Every editable public property is listed; a property left out here keeps stale values in
        ' listeners after RejectChanges and CheckForChanges.
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(ListenPortEventArgs)
        OnPropertyChanged(EncryptionKeyEventArgs)
        OnPropertyChanged(EncryptionLengthEventArgs)
        OnPropertyChanged(OutputFilePathEventArgs)
        OnPropertyChanged(UDPRemotePortEventArgs)
        OnPropertyChanged(UDPRemoteHostEventArgs)
        OnPropertyChanged(UDPLocalPortEventArgs)
        OnPropertyChanged(UDPLocalHostEventArgs)
        OnPropertyChanged(KONEPrimaryHostEventArgs)
        OnPropertyChanged(KONEPrimaryPortEventArgs)
        OnPropertyChanged(KONEBackupHostEventArgs)
        OnPropertyChanged(KONEBackupPortEventArgs)
    End Sub

#End Region 'RaisePropertyChangedEvents

End Class

Imports System.ComponentModel
Imports System.Data.Common

''' <summary>
''' An event the panels reported (a row of the Alarm table) as the operators see and answer it. The
''' status is stored as one letter: N new, H on hold, C completed, R recorded only.
''' </summary>
Public Class Transaction
    Inherits UniqueBase

    Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
    Protected Shared ReadOnly ResponseEventArgs As New PropertyChangedEventArgs("Response")

    Private _response As TransactionResponse

    ''' <summary>
    ''' The event's Parent is the panel that reported it, when its site is loaded.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row, FindPanel(row))
    End Sub

#Region "Properties"

    Public ReadOnly Property TransNumber() As Long
        Get
            Return CLng(_row("TransNumber"))
        End Get
    End Property

    ''' <summary>
    ''' When the event happened, in local time (stored in UTC).
    ''' </summary>
    Public ReadOnly Property [Date]() As DateTime
        Get
            If IsDBNull(_row("DateTime")) Then Return Nothing
            Return Utils.ConvertDateFromUTCDate(CDate(_row("DateTime")))
        End Get
    End Property

    ''' <summary>
    ''' The event type number, read with the enum of the device type.
    ''' </summary>
    Public ReadOnly Property TransactionType() As Integer
        Get
            Return If(IsDBNull(_row("TransType")), 0, CInt(_row("TransType")))
        End Get
    End Property

    ''' <summary>
    ''' The event type number, under the name the response page reads.
    ''' </summary>
    Public ReadOnly Property Code() As Integer
        Get
            Return TransactionType
        End Get
    End Property

    ''' <summary>
    ''' The class of the event (the Type column), which the response page searches by.
    ''' </summary>
    Public ReadOnly Property TransactionClass() As Enums.GeneralTransactionType
        Get
            Return If(IsDBNull(_row("Type")), CType(0, Enums.GeneralTransactionType), CType(CInt(_row("Type")), Enums.GeneralTransactionType))
        End Get
    End Property

    Public ReadOnly Property DeviceType() As Enums.DeviceType
        Get
            Return If(IsDBNull(_row("DeviceType")), CType(0, Enums.DeviceType), CType(CInt(_row("DeviceType")), Enums.DeviceType))
        End Get
    End Property

    Public ReadOnly Property Location() As String
        Get
            Return If(IsDBNull(_row("Location")), String.Empty, _row("Location").ToString)
        End Get
    End Property

    Public ReadOnly Property Site_ID() As Guid
        Get
            Return If(IsDBNull(_row("Site_ID")), Guid.Empty, CType(_row("Site_ID"), Guid))
        End Get
    End Property

    Public ReadOnly Property Panel_ID() As Guid
        Get
            Return If(IsDBNull(_row("Panel_ID")), Guid.Empty, CType(_row("Panel_ID"), Guid))
        End Get
    End Property

    Public ReadOnly Property Person_ID() As Guid
        Get
            Return If(IsDBNull(_row("Person_ID")), Guid.Empty, CType(_row("Person_ID"), Guid))
        End Get
    End Property

    Public ReadOnly Property Credential_ID() As Guid
        Get
            Return If(IsDBNull(_row("Credential_ID")), Guid.Empty, CType(_row("Credential_ID"), Guid))
        End Get
    End Property

    Public ReadOnly Property Credential_Number() As String
        Get
            Return If(IsDBNull(_row("Credential_Number")), String.Empty, _row("Credential_Number").ToString)
        End Get
    End Property

    Public ReadOnly Property CredentialNumber() As String
        Get
            Return Credential_Number
        End Get
    End Property

    ''' <summary>
    ''' The number of the credential used, as the reports show it.
    ''' </summary>
    Public ReadOnly Property Credential() As String
        Get
            Return Credential_Number
        End Get
    End Property

    ''' <summary>
    ''' The name of the person, as stored with the event.
    ''' </summary>
    Public ReadOnly Property Person() As String
        Get
            Return String.Format("{0} {1}", _row("GivenName"), _row("Surname")).Trim()
        End Get
    End Property

    ''' <summary>
    ''' The bytes of the person's default photo; Nothing when the event names no person or the
    ''' person has no photo.
    ''' </summary>
    Public ReadOnly Property Photo() As Byte()
        Get
            If Person_ID = Guid.Empty Then Return Nothing
            Dim defaultPhoto As ValvivioImage = DAL.JoinImageLookup.GetImage(Person_ID, Nothing)
            Return If(defaultPhoto Is Nothing, Nothing, defaultPhoto.Image)
        End Get
    End Property

    ''' <summary>
    ''' The name of the event's site among the sites of the installation; empty when it is not
    ''' loaded.
    ''' </summary>
    Public ReadOnly Property Site() As String
        Get
            Dim eventSite As Site = ApplicationSettings.Sites.FirstOrDefault(Function(x) x.ID.Equals(Site_ID))
            Return If(eventSite Is Nothing, String.Empty, eventSite.Name)
        End Get
    End Property

    ''' <summary>
    ''' The name of the panel that reported the event; empty when its site is not loaded.
    ''' </summary>
    Public ReadOnly Property Panel() As String
        Get
            Dim eventSite As Site = ApplicationSettings.Sites.FirstOrDefault(Function(x) x.ID.Equals(Site_ID))
            If eventSite Is Nothing Then Return String.Empty
            Dim eventPanel As Panel = eventSite.Panels.FirstOrDefault(Function(x) x.ID.Equals(Panel_ID))
            Return If(eventPanel Is Nothing, String.Empty, eventPanel.Name)
        End Get
    End Property

    ''' <summary>
    ''' The device, by the location stored with the event.
    ''' </summary>
    Public ReadOnly Property Device() As String
        Get
            Return Location
        End Get
    End Property

    ''' <summary>
    ''' The device's name, by the location stored with the event; the event's panel is its Parent.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return Location
        End Get
    End Property

    ''' <summary>
    ''' The active event setting of the device and event type; Nothing when none applies or the
    ''' event's site is not loaded.
    ''' </summary>
    Public ReadOnly Property TransactionSettings() As TransactionSettings
        Get
            If IsDBNull(_row("AccessType_ID")) Then Return Nothing
            Dim eventSite As Site = ApplicationSettings.Sites.FirstOrDefault(Function(x) x.ID.Equals(Site_ID))
            If eventSite Is Nothing Then Return Nothing

            Dim settingsID As Guid = DAL.DeviceTransaction.GetTransactionSettings(CType(_row("AccessType_ID"), Guid), TransactionType, CInt(DeviceType))
            If settingsID = Guid.Empty Then Return Nothing
            Return eventSite.TransactionSettings.FirstOrDefault(Function(x) x.ID.Equals(settingsID))
        End Get
    End Property

    ''' <summary>
    ''' What the operator is told to do about the event; Nothing when no event setting applies.
    ''' </summary>
    Public ReadOnly Property ResponseInstruction() As ResponseInstruction
        Get
            Dim settings As TransactionSettings = TransactionSettings
            Return If(settings Is Nothing, Nothing, settings.ResponseInstruction)
        End Get
    End Property

    ''' <summary>
    ''' The text of the response instruction; Nothing when no event setting applies.
    ''' </summary>
    Public ReadOnly Property Instructions() As String
        Get
            Dim instruction As ResponseInstruction = ResponseInstruction
            Return If(instruction Is Nothing, Nothing, instruction.Instructions)
        End Get
    End Property

    ''' <summary>
    ''' The number of the priority that the view filters of the event's setting give the signed-in
    ''' user (the lowest when several do); lower numbers come first, and an event no filter gives a
    ''' priority comes after the rest.
    ''' </summary>
    Public ReadOnly Property PriorityNumber() As Integer
        Get
            Dim settings As TransactionSettings = TransactionSettings
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If settings Is Nothing OrElse principal Is Nothing Then Return Integer.MaxValue
            Dim numbers As List(Of Integer) = (From filter As ViewFilter In settings.ViewFilters
                                               Where filter.Priority IsNot Nothing AndAlso filter.Users.Contains(principal)
                                               Select filter.Priority.Number).ToList()
            Return If(numbers.Count = 0, Integer.MaxValue, numbers.Min())
        End Get
    End Property

    ''' <summary>
    ''' The video actions of the event's setting; Nothing when no event setting applies.
    ''' </summary>
    Public ReadOnly Property VideoAction() As List(Of VideoAction)
        Get
            Dim settings As TransactionSettings = TransactionSettings
            Return If(settings Is Nothing, Nothing, settings.Actions.OfType(Of VideoAction)().ToList())
        End Get
    End Property

    ''' <summary>
    ''' The event type as the operator reads it.
    ''' </summary>
    Public ReadOnly Property Type() As String
        Get
            Return GetDescription(TransactionType.ToString)
        End Get
    End Property

    ''' <summary>
    ''' The event type as the operator reads it, under the name the response page reads.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Return Type
        End Get
    End Property

    ''' <summary>
    ''' The operator who completed the event, and when (local time).
    ''' </summary>
    Public ReadOnly Property OperatorDone() As String
        Get
            Return If(IsDBNull(_row("OperatorDone")), String.Empty, _row("OperatorDone").ToString)
        End Get
    End Property

    Public ReadOnly Property DateTimeDone() As DateTime?
        Get
            If IsDBNull(_row("DateTimeDone")) Then Return Nothing
            Return Utils.ConvertDateFromUTCDate(CDate(_row("DateTimeDone")))
        End Get
    End Property

    ''' <summary>
    ''' An unknown status letter reads as Errors. Setting a status records the signed-in operator
    ''' and the time; the change is written by Save.
    ''' </summary>
    Public Property Status() As Enums.TransactionStatus
        Get
            Select Case If(IsDBNull(_row("Status")), String.Empty, _row("Status").ToString)
                Case "N"
                    Return Enums.TransactionStatus.New
                Case "H"
                    Return Enums.TransactionStatus.Hold
                Case "C"
                    Return Enums.TransactionStatus.Completed
                Case "R"
                    Return Enums.TransactionStatus.RecordOnly
                Case Else
                    Return Enums.TransactionStatus.Errors
            End Select
        End Get
        Set(ByVal value As Enums.TransactionStatus)
            Dim letter As String
            Select Case value
                Case Enums.TransactionStatus.New
                    letter = "N"
                Case Enums.TransactionStatus.Hold
                    letter = "H"
                Case Enums.TransactionStatus.Completed
                    letter = "C"
                Case Enums.TransactionStatus.RecordOnly
                    letter = "R"
                Case Else
                    Throw New ArgumentOutOfRangeException("value")
            End Select

            _row("Status") = letter
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If principal IsNot Nothing Then _row("OperatorDone") = principal.Identity.Name
            _row("DateTimeDone") = DateTime.UtcNow
            OnPropertyChanged(StatusEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The operator's response to the event, read on first use; Nothing while it has none. A new
    ''' one (CreateTransactionResponse) is set here and saved with the event.
    ''' </summary>
    Public Property Response() As TransactionResponse
        Get
            If _response Is Nothing Then
                Dim row As DataRow = DAL.TransactionResponse.GetResponseRow(ID)
                If row IsNot Nothing Then _response = New TransactionResponse(row, Me)
            End If
            Return _response
        End Get
        Set(ByVal value As TransactionResponse)
            _response = value
            OnPropertyChanged(ResponseEventArgs)
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The panel of the event row among the loaded sites; Nothing when its site is not loaded.
    ''' </summary>
    Private Shared Function FindPanel(ByVal row As DataRow) As Panel
        If IsDBNull(row("Site_ID")) OrElse IsDBNull(row("Panel_ID")) Then Return Nothing
        Dim eventSite As Site = ApplicationSettings.Sites.FirstOrDefault(Function(x) x.ID.Equals(row("Site_ID")))
        Return If(eventSite Is Nothing, Nothing, eventSite.Panels.FirstOrDefault(Function(x) x.ID.Equals(row("Panel_ID"))))
    End Function

    ''' <summary>
    ''' A new response to the event with the comment; set it as the event's Response to save it
    ''' with the event.
    ''' </summary>
    Public Function CreateTransactionResponse(ByVal comment As String) As TransactionResponse
        Return New TransactionResponse(DAL.TransactionResponse.Create(ID, comment), Me)
    End Function

    ''' <summary>
    ''' The number of the credential used, in the form a credential of the type is entered in.
    ''' </summary>
    Public Function GetFormattedCredentialNumber(ByVal type As Enums.CredentialType) As String
        Return Global.Valvivio.Credential.ConstructCardNumber(type, String.Empty, Credential_Number)
    End Function

    ''' <summary>
    ''' Writes the status change; a change made elsewhere meanwhile is reported as a
    ''' ValvivioConcurrencyException and the local change is dropped.
    ''' </summary>
    Public Sub Save()
        If _row.RowState = DataRowState.Unchanged AndAlso (_response Is Nothing OrElse Not _response.WasModified) Then Return
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    If _row.RowState <> DataRowState.Unchanged Then DAL.SiteTransactions.Save(_row, transaction)
                    If _response IsNot Nothing Then _response.Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    DAL.SiteTransactions.RejectChanges(_row)
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using

        DAL.SiteTransactions.AcceptChanges(_row)
        If _response IsNot Nothing Then _response.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Reads the event and its response again; with keepChanges the unsaved changes stay over the
    ''' values read.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        DAL.SiteTransactions.Refresh(_row, keepChanges)
        If _response Is Nothing OrElse Not _response.IsNew Then
            Dim row As DataRow = DAL.TransactionResponse.GetResponseRow(ID, keepChanges)
            _response = If(row Is Nothing, Nothing, New TransactionResponse(row, Me))
        End If
        OnPropertyChanged(StatusEventArgs)
        OnPropertyChanged(ResponseEventArgs)
    End Sub

    ''' <summary>
    ''' Drops the unsaved status and response; a response never saved is dropped with it.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _response IsNot Nothing Then
            Dim wasNew As Boolean = _response.IsNew
            _response.RejectChanges()
            If wasNew Then _response = Nothing
        End If
        OnPropertyChanged(StatusEventArgs)
        OnPropertyChanged(ResponseEventArgs)
    End Sub

    ''' <summary>
    ''' The localized name of an event type code (TransType); the code itself when it names no
    ''' event type.
    ''' </summary>
    Public Shared Function GetDescription(ByVal transactionType As String) As String
        Dim code As Integer
        If Not Integer.TryParse(transactionType, code) OrElse Not [Enum].IsDefined(GetType(Enums.TransactionType), code) Then Return transactionType
        Return Utils.GetEnumResource(CType(code, Enums.TransactionType))
    End Function

    ''' <summary>
    ''' Called when a reload brought a new status for the event.
    ''' </summary>
    Friend Sub StatusChanged()
        OnPropertyChanged(StatusEventArgs)
    End Sub

    ''' <summary>
    ''' True when the row is this event's row, or another row of the same event.
    ''' </summary>
    Public Overloads Function Equals(ByVal row As DataRow) As Boolean
        If row Is Nothing Then Return False
        If row Is _row Then Return True
        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        Return Object.Equals(row("ID", version), ID)
    End Function

#End Region

End Class

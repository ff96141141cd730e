Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' An action that mails the event, with the person's picture when asked, to the addresses typed in,
''' during or outside its time zone; with people chosen, a credential's event only when it is theirs.
''' </summary>
Public Class EmailAction
    Inherits EventAction

    ''' <summary>
    ''' Each change notice for these properties reuses one shared args object, both in the setters
    ''' and in RaisePropertyChangedEvents, so none is allocated per notice.
    ''' </summary>
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly SendPictureEventArgs As New PropertyChangedEventArgs("SendPicture")
    Protected Shared ReadOnly DuringTimeZoneEventArgs As New PropertyChangedEventArgs("DuringTimeZone")

    ''' <summary>
    ''' Loaded lazily by People. Nothing means it has not been read yet or RejectChanges discarded
    ''' it, so the next read rebuilds it from the database.
    ''' </summary>
    Private _people As ObservableCollection(Of Person)
    ''' <summary>
    ''' Set by any change to the People collection and cleared by AcceptChanges and RejectChanges.
    ''' Save writes the people links only while it is set, and WasModified reports it even when the
    ''' row is unchanged.
    ''' </summary>
    Private _peopleChanged As Boolean

    ''' <summary>
    ''' Wraps a loaded row. The people are not read until People is first used.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    ''' <summary>
    ''' A new action fires during the time zone DAL.TimeZone.AllDayTimeZoneID and sends no picture.
    ''' It has no addresses, so Validate rejects it until Email is given.
    ''' </summary>
    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.EmailAction.Create(), parentTransactionSettings)
        _row("DuringTimeZone") = True
        _row("TimeZone_ID") = DAL.TimeZone.AllDayTimeZoneID
        _row("SendPicture") = False
    End Sub

#Region "Properties"

    ''' <summary>
    ''' The addresses, separated by commas or semicolons.
    ''' </summary>
    Public Property Email() As String
        Get
            ' A null column reads as Nothing rather than an empty string. Validate treats both the
            ' same, as no addresses.
            Return If(IsDBNull(_row("Email")), Nothing, _row("Email").ToString)
        End Get
        Set(ByVal value As String)
            ' The history gets the current value before the row is overwritten. Moving this after
            ' the assignment would record the new value instead.
            _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
            _row("Email") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property

    Public Property SendPicture() As Boolean
        Get
            ' A null column reads as False. AndAlso keeps CBool from being applied to DBNull.
            Return Not IsDBNull(_row("SendPicture")) AndAlso CBool(_row("SendPicture"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("SendPicture", SendPicture, Me, False, "", True, Nothing)
            _row("SendPicture") = value
            OnPropertyChanged(SendPictureEventArgs)
        End Set
    End Property

    Public Property DuringTimeZone() As Boolean
        Get
            Return Not IsDBNull(_row("DuringTimeZone")) AndAlso CBool(_row("DuringTimeZone"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("DuringTimeZone", DuringTimeZone, Me, False, "", True, Nothing)
            _row("DuringTimeZone") = value
            OnPropertyChanged(DuringTimeZoneEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The people whose credentials' events are mailed, among those the user may see. Changes are
    ''' written with the next save.
    ''' </summary>
    Public ReadOnly Property People() As ObservableCollection(Of Person)
        Get
            If _people Is Nothing Then
                ' With no principal, or one of another type, the list starts empty even if the
                ' database links people to this action.
                Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
                ' A new action has no saved links, so the database is not queried for it.
                Dim personIDs As List(Of Guid) = If(IsNew, New List(Of Guid), DAL.EmailAction.GetPeopleIDs(ID))
                ' Only people in the principal's People whose IDs are linked are kept. If the list
                ' is then changed, Save writes just these IDs, so linked people outside the
                ' principal's set are not written back.
                _people = New ObservableCollection(Of Person)(
                    If(principal Is Nothing, Enumerable.Empty(Of Person)(), principal.People.Where(Function(x) personIDs.Contains(x.ID))))
                ' The handler is attached once, when the collection is created. From then on any
                ' edit marks the people for the next save.
                AddHandler _people.CollectionChanged, AddressOf PeopleChanged
            End If
            Return _people
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return MyBase.WasModified OrElse _peopleChanged
        End Get
    End Property

#End Region

#Region "Validation"

    ''' <summary>
    ''' Besides the rules of the properties: the e-mail needs an address, whatever the people (they
    ''' are not mailed), and every address typed in must be a valid one.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' A caller may pass Nothing. The errors then go to a local list, and only the Boolean
        ' result reports them.
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        ' The count taken beforehand makes the result reflect only this call's errors. This lets
        ' one list collect the errors of many objects.
        Dim countBefore As Integer = validationErrors.Count

        MyBase.Validate(validationErrors)

        Dim addresses As String() = If(Email, String.Empty).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(x) x.Trim).Where(Function(x) x.Length > 0).ToArray()

        ' At most one address error is added: a missing address takes precedence over invalid
        ' ones.
        If addresses.Length = 0 Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Email"}, Utils.GetDataValidationResource("ProvideEmailTo")))
        ElseIf addresses.Any(Function(x) Not IsValidAddress(x)) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Email"}, Utils.GetDataValidationResource("ProvideValidEmails")))
        End If

        Return validationErrors.Count = countBefore
    End Function

    Private Shared Function IsValidAddress(ByVal address As String) As Boolean
        Try
            Return New Net.Mail.MailAddress(address).Address = address
        Catch ex As FormatException
            Return False
        End Try
    End Function

#End Region

#Region "Data layer"

    ''' <summary>
    ''' These three overrides point the base class's link handling at the join table that pairs
    ''' transaction settings with e-mail actions.
    ''' </summary>
    Protected Overrides Function FindLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsEmailActions.Find(transactionSettingsID, ID)
    End Function

    Protected Overrides Function CreateLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsEmailActions.Create(transactionSettingsID, ID)
    End Function

    Protected Overrides Sub SaveLinkRow(ByVal transaction As Common.DbTransaction)
        DAL.JoinTransactionSettingsEmailActions.Save(LinkRow, transaction)
    End Sub

    ''' <summary>
    ''' The row, and the people when they were changed; a deleted action loses its people.
    ''' </summary>
    Friend Overrides Sub Save(ByVal transaction As Common.DbTransaction)
        Dim actionID As Guid = ID
        ' For a deleted action, an empty list clears its people links before the row is written.
        ' An empty sequence is passed because _people may never have been loaded.
        If _row.RowState = DataRowState.Deleted Then
            DAL.EmailAction.SavePeople(actionID, Enumerable.Empty(Of Guid)(), transaction)
            DAL.EmailAction.Save(_row, transaction)
        Else
            ' The row is written first, so a new action exists before people are linked to it.
            ' _people is loaded whenever _peopleChanged is set, because only its handler sets the
            ' flag.
            DAL.EmailAction.Save(_row, transaction)
            If _peopleChanged Then DAL.EmailAction.SavePeople(actionID, _people.Select(Function(x) x.ID).ToList(), transaction)
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        _peopleChanged = False
    End Sub

    ''' <summary>
    ''' Instead of undoing edits one by one, the collection is dropped, and the next People read
    ''' reloads the saved links. The handler is removed so the discarded collection can no longer
    ''' set the flag.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _people IsNot Nothing Then
            RemoveHandler _people.CollectionChanged, AddressOf PeopleChanged
            _people = Nothing
        End If
        _peopleChanged = False
    End Sub

#End Region

    ''' <summary>
    ''' Every kind of collection change, a Reset included, counts as modified.
    ''' </summary>
    Private Sub PeopleChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        _peopleChanged = True
        OnItemChanged()
    End Sub

    ''' <summary>
    ''' Extends the base class's full round of change notices with this type's row properties.
    ''' People is not included, because it is never replaced through a setter.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(SendPictureEventArgs)
        OnPropertyChanged(DuringTimeZoneEventArgs)
    End Sub

End Class

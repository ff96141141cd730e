Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' What happens while an event of a setting is left unanswered: after AuxiliaryOutputTime the
''' chosen auxiliary outputs are set, after EmailTime an e-mail goes to Email, during or outside the
''' time zone. The background agent carries it out.
''' </summary>
Public Class Escalation
    Inherits UniqueBase

    ''' <summary>
    ''' Shared args are reused by each setter and by RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")
    Protected Shared ReadOnly DuringTimeZoneEventArgs As New PropertyChangedEventArgs("DuringTimeZone")
    Protected Shared ReadOnly AuxiliaryOutputTimeEventArgs As New PropertyChangedEventArgs("AuxiliaryOutputTime")
    Protected Shared ReadOnly EmailTimeEventArgs As New PropertyChangedEventArgs("EmailTime")
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")

    ''' <summary>
    ''' Raised when an output is added to or removed from AuxiliaryOutputs.
    ''' </summary>
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

    ''' <summary>
    ''' Nothing until AuxiliaryOutputs is first read, and again after RejectChanges, so that the
    ''' next read reloads the saved outputs.
    ''' </summary>
    Private _auxiliaryOutputs As ObservableCollection(Of AuxiliaryOutput)
    ''' <summary>
    ''' Link rows created for outputs added since the last accept, keyed by output ID. Adding the
    ''' same output twice still makes only one row.
    ''' </summary>
    Private ReadOnly _addedOutputRows As New Dictionary(Of Guid, DataRow)
    ''' <summary>
    ''' Saved link rows marked deleted for outputs removed since the last accept. They are kept so
    ''' Save can write them and RejectChanges can restore them.
    ''' </summary>
    Private ReadOnly _deletedOutputRows As New Dictionary(Of Guid, DataRow)
    ''' <summary>
    ''' The link between the setting and this escalation. It is found, or created, once and then
    ''' reused by Save, Delete, AcceptChanges and RejectChanges.
    ''' </summary>
    Private _linkRow As DataRow

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    ''' <summary>
    ''' A new escalation fires during the time zone DAL.TimeZone.AllDayTimeZoneID and has no wait
    ''' times, address or outputs. Validate rejects it until it has an address or an output.
    ''' </summary>
    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.Escalation.Create(), parentTransactionSettings)
        _row("DuringTimeZone") = True
        _row("TimeZone_ID") = DAL.TimeZone.AllDayTimeZoneID
    End Sub

#Region "Properties"

    Public Property TimeZone() As TimeZone
        Get
            If IsDBNull(_row("TimeZone_ID")) Then Return Nothing
            ' An ID that is not in ApplicationSettings.TimeZones reads as Nothing, the same as a
            ' null column.
            Return ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
        End Get
        Set(ByVal value As TimeZone)
            _propertyHistory.Add("TimeZone", TimeZone, Me, False, "", True, Nothing)
            _row("TimeZone_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(TimeZoneEventArgs)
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
    ''' How long the event waits unanswered before the outputs are set.
    ''' </summary>
    Public Property AuxiliaryOutputTime() As Integer?
        Get
            ' A null column gives an empty Integer?, so "not set" stays distinct from 0. Validate
            ' requires EmailTime whenever addresses are present.
            Return If(IsDBNull(_row("AuxiliaryOutputTime")), New Integer?(), CInt(_row("AuxiliaryOutputTime")))
        End Get
        Set(ByVal value As Integer?)
            _propertyHistory.Add("AuxiliaryOutputTime", AuxiliaryOutputTime, Me, False, "", True, Nothing)
            ' CObj gives both branches the type Object, so an empty value is stored as DBNull.
            _row("AuxiliaryOutputTime") = If(value.HasValue, CObj(value.Value), DBNull.Value)
            OnPropertyChanged(AuxiliaryOutputTimeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' How long the event waits unanswered before the e-mail is sent.
    ''' </summary>
    Public Property EmailTime() As Integer?
        Get
            Return If(IsDBNull(_row("EmailTime")), New Integer?(), CInt(_row("EmailTime")))
        End Get
        Set(ByVal value As Integer?)
            _propertyHistory.Add("EmailTime", EmailTime, Me, False, "", True, Nothing)
            _row("EmailTime") = If(value.HasValue, CObj(value.Value), DBNull.Value)
            OnPropertyChanged(EmailTimeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The addresses, separated by commas or semicolons.
    ''' </summary>
    Public Property Email() As String
        Get
            Return If(IsDBNull(_row("Email")), Nothing, _row("Email").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
            _row("Email") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The auxiliary outputs set on escalation, among the outputs of the ACUs of the setting's
    ''' site. Changes are written with the next save.
    ''' </summary>
    Public ReadOnly Property AuxiliaryOutputs() As ObservableCollection(Of AuxiliaryOutput)
        Get
            If _auxiliaryOutputs Is Nothing Then
                If IsNew Then
                    _auxiliaryOutputs = New ObservableCollection(Of AuxiliaryOutput)
                Else
                    ' Saved outputs are looked up within the site, reached as the parent of the
                    ' parent settings. A parent chain of other types makes DirectCast throw
                    ' InvalidCastException.
                    _auxiliaryOutputs = DAL.JoinEscalationOutputs.GetEscalationOutputs(ID, DirectCast(DirectCast(Parent, TransactionSettings).Parent, Site))
                End If
                ' Attached once per collection. Only edits made after this point produce link
                ' rows.
                AddHandler _auxiliaryOutputs.CollectionChanged, AddressOf AuxiliaryOutputsChanged
            End If
            Return _auxiliaryOutputs
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Pending output links count as a modification even when the escalation's own row is
            ' unchanged.
            Return MyBase.WasModified OrElse _addedOutputRows.Count > 0 OrElse _deletedOutputRows.Count > 0
        End Get
    End Property

    Private ReadOnly Property LinkRow() As DataRow
        Get
            If _linkRow Is Nothing Then
                Dim settingsID As Guid = DirectCast(Parent, TransactionSettings).ID
                _linkRow = DAL.JoinTransactionSettingsEscalations.Find(settingsID, ID)
                ' A new escalation has no link row yet, so one is created. Reading LinkRow from
                ' Delete, AcceptChanges or RejectChanges creates one in the same way.
                If _linkRow Is Nothing Then _linkRow = DAL.JoinTransactionSettingsEscalations.Create(settingsID, ID)
            End If
            Return _linkRow
        End Get
    End Property

#End Region

#Region "Validation"

    ''' <summary>
    ''' Besides the rules of the properties: an escalation sets outputs or sends an e-mail, and an
    ''' e-mail needs its wait time and valid addresses.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        ' Counting the errors beforehand lets the result reflect only this call, so a caller can
        ' gather many objects' errors in one list.
        Dim countBefore As Integer = validationErrors.Count

        MyBase.Validate(validationErrors)

        Dim addresses As String() = If(Email, String.Empty).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(x) x.Trim).Where(Function(x) x.Length > 0).ToArray()

        ' A blank Email with no outputs gives one error naming both fields. Reading
        ' AuxiliaryOutputs here loads the collection if it is not loaded yet.
        If addresses.Length = 0 AndAlso AuxiliaryOutputs.Count = 0 Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Email", "AuxiliaryOutputs"}, Utils.GetDataValidationResource("ProvideAuxiliaryOutputsOrEmail")))
        End If

        ' These two checks are independent, so one address list can produce both the wait time
        ' error and the address error. AuxiliaryOutputTime is not checked when outputs are chosen.
        If addresses.Length > 0 Then
            If Not EmailTime.HasValue Then
                validationErrors.Add(New ValvivioValidationError(Me, New String() {"EmailTime"}, Utils.GetDataValidationResource("ProvideEmailSentWaitTime")))
            End If
            If addresses.Any(Function(x) Not IsValidAddress(x)) Then
                validationErrors.Add(New ValvivioValidationError(Me, New String() {"Email"}, Utils.GetDataValidationResource("ProvideValidEmails")))
            End If
        End If

        Return validationErrors.Count = countBefore
    End Function

    Private Shared Function IsValidAddress(ByVal address As String) As Boolean
        Try
            ' An address with a display name parses, but its Address differs from the input, so
            ' only a bare address passes. Unparsable text counts as invalid.
            Return New Net.Mail.MailAddress(address).Address = address
        Catch ex As FormatException
            Return False
        End Try
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the output links, the escalation and its link to the setting. A deleted escalation
    ''' loses its output links too.
    ''' </summary>
    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        ' An unsaved escalation that was removed again has left its table: nothing to write.
        If _row.RowState = DataRowState.Detached Then Return

        ' PreSave runs before the branch below, so it also runs for a deleted row.
        PreSave()

        If _row.RowState = DataRowState.Deleted Then
            ' Deletion order: every output link of this escalation is found, marked deleted and
            ' written first, then the escalation row, then its link to the setting. ToList
            ' collects the rows before any of them is changed.
            For Each outputRow As DataRow In DAL.JoinEscalationOutputs.Find(ID).ToList()
                ' Rows already marked deleted, for example by removing the output from the list,
                ' are only written.
                If outputRow.RowState <> DataRowState.Deleted Then DAL.JoinEscalationOutputs.Delete(outputRow)
                DAL.JoinEscalationOutputs.Save(outputRow, transaction)
            Next
            DAL.Escalation.Save(_row, transaction)
            DAL.JoinTransactionSettingsEscalations.Save(LinkRow, transaction)
            Return
        End If

        ' The escalation and its settings link are written before the output links. This way a new
        ' escalation exists before anything refers to it, and removals are written before
        ' additions.
        DAL.Escalation.Save(_row, transaction)
        DAL.JoinTransactionSettingsEscalations.Save(LinkRow, transaction)

        For Each outputRow As DataRow In _deletedOutputRows.Values
            DAL.JoinEscalationOutputs.Save(outputRow, transaction)
        Next
        For Each outputRow As DataRow In _addedOutputRows.Values
            DAL.JoinEscalationOutputs.Save(outputRow, transaction)
        Next
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The settings link is marked deleted along with the escalation itself. Save writes both.
        DAL.Common.DeleteRow(LinkRow)
        MyBase.Delete()
    End Sub

    Friend Overrides Sub AcceptChanges()
        DAL.Common.AcceptChanges(LinkRow)
        ' Both pending sets are accepted and emptied, so WasModified drops back to the base result
        ' and later edits start from the saved state.
        For Each outputRow As DataRow In _addedOutputRows.Values.Concat(_deletedOutputRows.Values)
            DAL.JoinEscalationOutputs.AcceptChanges(outputRow)
        Next
        _addedOutputRows.Clear()
        _deletedOutputRows.Clear()
        MyBase.AcceptChanges()
    End Sub

    Public Overrides Sub RejectChanges()
        ' The settings link and every pending output link are restored, and the collection is
        ' dropped so the next read reloads the saved outputs. Notices for all properties then
        ' refresh any bound views.
        DAL.Common.RejectChanges(LinkRow)
        For Each outputRow As DataRow In _addedOutputRows.Values.Concat(_deletedOutputRows.Values)
            DAL.Common.RejectChanges(outputRow)
        Next
        _addedOutputRows.Clear()
        _deletedOutputRows.Clear()
        If _auxiliaryOutputs IsNot Nothing Then
            RemoveHandler _auxiliaryOutputs.CollectionChanged, AddressOf AuxiliaryOutputsChanged
            _auxiliaryOutputs = Nothing
        End If
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

#End Region

    ''' <summary>
    ''' Keeps the output link rows in step with the list: an added output gets a new link (or its
    ''' pending delete is withdrawn), a removed one has its link marked deleted.
    ''' </summary>
    Private Sub AuxiliaryOutputsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Removals are handled before additions. Removing an output that was added since the last
        ' accept just drops its pending row. Removing a saved output marks its link deleted, and
        ' only once.
        If e.OldItems IsNot Nothing Then
            For Each output As AuxiliaryOutput In e.OldItems
                If _addedOutputRows.ContainsKey(output.ID) Then
                    _addedOutputRows.Remove(output.ID)
                Else
                    Dim outputRow As DataRow = DAL.JoinEscalationOutputs.Find(ID, output.ID)
                    If outputRow IsNot Nothing AndAlso Not _deletedOutputRows.ContainsKey(output.ID) Then
                        DAL.JoinEscalationOutputs.Delete(outputRow)
                        _deletedOutputRows.Add(output.ID, outputRow)
                    End If
                End If
            Next
        End If

        If e.NewItems IsNot Nothing Then
            For Each output As AuxiliaryOutput In e.NewItems
                ' Re-adding a removed output restores its deleted link instead of creating a
                ' second one. For example, removing X and adding X back leaves X with no pending
                ' change.
                If _deletedOutputRows.ContainsKey(output.ID) Then
                    DAL.Common.RejectChanges(_deletedOutputRows(output.ID))
                    _deletedOutputRows.Remove(output.ID)
                ElseIf Not _addedOutputRows.ContainsKey(output.ID) Then
                    _addedOutputRows.Add(output.ID, DAL.JoinEscalationOutputs.Create(ID, output.ID))
                End If
            Next
        End If

        ' Raised after the link rows are updated. A Reset, as from Clear, carries no items, so it
        ' changes no link rows but is still raised.
        RaiseEvent ChildCollectionChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Adds this type's row properties to the base class's full round of notices. RejectChanges
    ''' calls it so that restored values are shown.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeZoneEventArgs)
        OnPropertyChanged(DuringTimeZoneEventArgs)
        OnPropertyChanged(AuxiliaryOutputTimeEventArgs)
        OnPropertyChanged(EmailTimeEventArgs)
        OnPropertyChanged(EmailEventArgs)
    End Sub

End Class

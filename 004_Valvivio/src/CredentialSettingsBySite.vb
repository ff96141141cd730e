' Represents one credential's settings at one site, backed by a DataRow from the join-table data
' layer: the temporary flag, the validity date range, the limited use count, the temporary group
' and the list of assigned groups. Property setters write to the row, record the prior value in
' the inherited _propertyHistory, and raise PropertyChanged through a dispatcher. Save writes a
' system transaction built from that history, then the row, then the group list; AcceptChanges or
' RejectChanges must follow to commit or undo in-memory state. Deletion has two stages:
' MarkForDeletion flags the object and updates the site's bookkeeping, and a later Save clears the
' groups and records a CredentialDeleted transaction. Most getters return defaults and most
' setters do nothing while Site is Nothing.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports GenericToolbox
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports Valvivio.Enums

''' <summary>
''' DataMember orders run from 0 (Site) to 7 (AssignedGroups), so the site is serialized before the
''' values that depend on it.
''' </summary>
<DataContract()> _
Public Class CredentialSettingsBySite
    Inherits Base
    Implements INotifyPropertyChanged
    Implements IEquatable(Of CredentialSettingsBySite)
    Implements IEquatable(Of Site)

#Region " Class Data "

    'Property changed event args   
    Protected Shared ReadOnly IsTemporaryEventArgs As New PropertyChangedEventArgs("IsTemporary")
    ''' <summary>
    ''' These args instances are shared by all objects and reused by every notification; each string
    ''' must match its property name exactly, or bound views will not refresh.
    ''' </summary>
    Protected Shared ReadOnly LimitedUsesEventArgs As New PropertyChangedEventArgs("LimitedUses")
    Protected Shared ReadOnly OriginalLimitedUsesEventArgs As New PropertyChangedEventArgs("OriginalLimitedUses")
    Protected Shared ReadOnly ValidFromEventArgs As New PropertyChangedEventArgs("ValidFrom")
    Protected Shared ReadOnly ValidToEventArgs As New PropertyChangedEventArgs("ValidTo")
    Protected Shared ReadOnly MarkedForDeletionEventArgs As New PropertyChangedEventArgs("MarkedForDeletion")
    Protected Shared ReadOnly TemporaryGroupEventArgs As New PropertyChangedEventArgs("TemporaryGroup")

    ''' <summary>
    ''' Cached site, resolved lazily by the Site getter from the row's Site_ID when the row-based
    ''' constructor leaves it unset.
    ''' </summary>
    Private _site As Site
    ''' <summary>
    ''' Stays Nothing until AssignedGroups is first read; Save, Validate, Refresh and the change
    ''' methods test this field directly, so they never create the list themselves.
    ''' </summary>
    Private _assignedGroups As GroupList
    Private _markedForDeletion As Boolean
    ''' <summary>
    ''' Created by Delete or by a deletion Save, and reused by later saves so only one removal
    ''' record exists; AcceptChanges and RejectChanges clear it.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Rebuilt by each Save that finds row changes; the previous one is rejected first.
    ''' </summary>
    Private _systemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' The IDs are copied from the row at construction so site bookkeeping and the hash still work
    ''' after the row is detached, deleted or replaced.
    ''' </summary>
    Private _credentialID As Guid
    Private _siteID As Guid
    ''' <summary>
    ''' Declared without a type, so it is an Object; it holds the ValidationContext that the
    ''' LimitedUses setter passes to Validator.ValidateProperty.
    ''' </summary>
    Private LimitedUsesValidationContext

#Region " Constructors "

    ''' <summary>
    ''' Wraps an existing row; the site is left for the Site getter to resolve from Site_ID, and no
    ''' site bookkeeping call is made.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parent As Credential)
        MyBase.New(row)

        ' Built before any setter can run, because the LimitedUses setter needs it.
        LimitedUsesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LimitedUses"}

        Me.Parent = parent

        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)

        ' The event is shared, so every instance receives every update and
        ' CredentialSettingUpdated filters by credential and site.
        AddHandler Valvivio.DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf Me.CredentialSettingUpdated

    End Sub

    ''' <summary>
    ''' Creates a fresh row for the pair and registers the credential with the site; _site is
    ''' assigned first so Site returns it without a lookup.
    ''' </summary>
    Protected Friend Sub New(site As Site, credential As Credential)
        MyBase.New(DAL.JoinCredentialSettingsBySite.Create(credential.ID, site.ID), credential)

        LimitedUsesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LimitedUses"}

        _site = site
        Me.Parent = credential

        ' A new row must not leave IsTemporary as DBNull, because the getter's CBool cannot
        ' convert DBNull.
        _row("IsTemporary") = False

        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)
        Me.Site.AddCredentialSetting(_credentialID)

        AddHandler Valvivio.DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf Me.CredentialSettingUpdated

    End Sub

    ''' <summary>
    ''' Used by Clone: builds a new row for the target credential at the same site and copies values
    ''' through the setters, so history and validation apply.
    ''' </summary>
    Private Sub New(settings As CredentialSettingsBySite, target As Credential)
        MyBase.New(DAL.JoinCredentialSettingsBySite.Create(target.ID, settings.Site.ID), target)

        LimitedUsesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LimitedUses"}

        _site = settings.Site
        Me.Parent = target

        ' The fields are reset first so each setter below starts from a defined value.
        _row("IsTemporary") = False
        _row("ValidFrom") = DBNull.Value
        _row("ValidTo") = DBNull.Value
        _row("LimitedUses") = DBNull.Value

        IsTemporary = settings.IsTemporary

        ' ValidFrom must be set before ValidTo. While ValidTo is still Nothing the lifted
        ' comparison yields Nothing and does not throw; ValidTo is then checked against the copied
        ' ValidFrom. For example, day 1 then day 31 passes both checks.
        ValidFrom = settings.ValidFrom
        ValidTo = settings.ValidTo

        ' Goes through the Range(0, 250) check, so an out-of-range source value throws here.
        LimitedUses = settings.LimitedUses

        Dim g As Group
        For Each g In settings.AssignedGroups
            ' A principal in the VisitorUser role copies only visitor groups; any other principal
            ' copies every group.
            If Not Thread.CurrentPrincipal.IsInRole("VisitorUser") OrElse g.IsVisitor Then
                Me.AssignedGroups.Add(g)
            End If
        Next

        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)
        Me.Site.AddCredentialSetting(_credentialID)

        AddHandler Valvivio.DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf Me.CredentialSettingUpdated

    End Sub

#End Region

#Region " Public Method "

    ''' <summary>
    ''' Saves nothing when Site is Nothing.
    ''' </summary>
    Public Sub Save(transaction As Common.DbTransaction)
        If Me.Site Is Nothing Then Exit Sub

        If Me.MarkedForDeletion Then
            ' The group list is cleared only if it was loaded; clearing marks its entries as
            ' removed so that its Save persists the removals.
            If Not _assignedGroups Is Nothing Then
                Me.AssignedGroups.Clear()
                Me.AssignedGroups.Save(transaction)
            End If
            ' Runs even when the list was never loaded, so persisted groups for this credential
            ' and site are removed anyway.
            DAL.JoinCredentialSiteGroups.DeleteAssignedGroupsNotInMemory(transaction, Me.Credential.ID, _site.ID)

            ' Reuses a removal transaction already made by Delete or by an earlier attempt instead
            ' of creating a second one.
            If Me._deletedSystemTransaction Is Nothing Then
                Me._deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.CredentialDeleted, New List(Of Object)({Me.Credential}), Nothing, Me.Site, $"Settings for credential ({Me.Credential.ToString}) removed from site ({Me.Site})")
            End If

            Me._deletedSystemTransaction.Save(transaction)

            DAL.JoinCredentialSettingsBySite.Save(Me._row, transaction)
        Else
            ' An Unchanged row writes no transaction and no row, but the groups below are still
            ' saved.
            If Me._row.RowState <> DataRowState.Unchanged Then
                ' Discards the transaction built by an earlier Save that was never accepted, so
                ' only the new one remains.
                If Not Me._systemTransaction Is Nothing Then Me._systemTransaction.RejectChanges()

                If Me._deletedSystemTransaction Is Nothing Then
                    ' A Detached or Added row is a creation. PrepareAddedPropertyHistory fills in
                    ' every property not yet recorded, and the creation record references both the
                    ' credential and the site, while an update references only the credential.
                    If Me._row.RowState = DataRowState.Detached Or Me._row.RowState = DataRowState.Added Then
                        Me.PrepareAddedPropertyHistory()
                        Me._systemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.ModifyCredentialSetting, New List(Of Object)({Me.Credential, Me.Site}), Me._propertyHistory, Me.Site, $"Settings created for credential ({Me.Credential.ToString}) in site ({Me.Site}).")
                    Else
                        Me._systemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.ModifyCredentialSetting, New List(Of Object)({Me.Credential}), Me._propertyHistory, Me.Site, $"Settings updated for credential ({Me.Credential.ToString}) in site ({Me.Site}).")
                    End If
                    Me._systemTransaction.Save(transaction)
                Else
                    ' A removal transaction made by Delete is saved in place of a modify record.
                    Me._deletedSystemTransaction.Save(transaction)
                End If

                DAL.JoinCredentialSettingsBySite.Save(Me._row, transaction)
            End If

            If Not Me._assignedGroups Is Nothing Then
                Me._assignedGroups.Save(transaction)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Call after the database work from Save has committed; detached rows are skipped.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Me._row.RowState <> DataRowState.Detached Then Me._row.AcceptChanges()
        If Not Me._assignedGroups Is Nothing Then Me._assignedGroups.AcceptChanges()

        Me._propertyHistory.Clear()

        ' Tells the site that this credential's setting is now committed.
        If Not Me.Site Is Nothing Then Me.Site.AcceptCredentialSetting(_credentialID)

        ' Both transactions are accepted and dropped, so the next Save builds fresh ones.
        If Not Me._deletedSystemTransaction Is Nothing Then
            Me._deletedSystemTransaction.AcceptChanges()
            Me._deletedSystemTransaction = Nothing
        End If

        If Not Me._systemTransaction Is Nothing Then
            Me._systemTransaction.AcceptChanges()
            Me._systemTransaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Only Added or Modified rows are rolled back. An Added row becomes Detached after
    ''' RejectChanges, so notifications are raised only for rows still in their table.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If Not (Me._row.RowState = DataRowState.Detached Or Me._row.RowState = DataRowState.Unchanged) Then
            Me._row.RejectChanges()
            If Me._row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
        End If
        If Not Me._assignedGroups Is Nothing Then Me._assignedGroups.RejectChanges()

        ' Sets the field directly instead of using the setter; the site's bookkeeping is rolled
        ' back by RejectCredentialSetting instead.
        Me._markedForDeletion = False
        If Not Me.Site Is Nothing Then Me.Site.RejectCredentialSetting(_credentialID)

        Me._propertyHistory.Clear()

        If Not Me._deletedSystemTransaction Is Nothing Then
            Me._deletedSystemTransaction.RejectChanges()
            Me._deletedSystemTransaction = Nothing
        End If

        If Not Me._systemTransaction Is Nothing Then
            Me._systemTransaction.RejectChanges()
            Me._systemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Touches only the group list and the history; the row's values are left as they are.
    ''' </summary>
    Friend Sub Refresh(KeepChanges As Boolean)
        If Not Me._assignedGroups Is Nothing Then Me._assignedGroups.Refresh(KeepChanges)

        If Not KeepChanges Then Me._propertyHistory.Clear()
    End Sub

    ''' <summary>
    ''' Notifies only when the row's version is newer than the largest seen before. For example,
    ''' previous max 10 and row version 12 notify, while 10 does not.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
        If OriginalRowVersion > previousMaxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Raises all seven properties so that bound views re-read every value after a rollback or an
    ''' external update.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(TemporaryGroupEventArgs)
        OnPropertyChanged(IsTemporaryEventArgs)
        OnPropertyChanged(LimitedUsesEventArgs)
        OnPropertyChanged(ValidFromEventArgs)
        OnPropertyChanged(ValidToEventArgs)
        OnPropertyChanged(OriginalLimitedUsesEventArgs)
        OnPropertyChanged(MarkedForDeletionEventArgs)
    End Sub

    ''' <summary>
    ''' Records the removal transaction before the data layer deletes the row; Save later persists
    ''' both.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If Me._deletedSystemTransaction Is Nothing Then
            Me._deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.CredentialDeleted, New List(Of Object)({Me.Credential}), Nothing, Me.Site, $"Settings for credential ({Me.Credential.ToString}) removed from site ({Me.Site})")
        End If

        DAL.JoinCredentialSettingsBySite.Delete(Me._row)
    End Sub

    Public Sub MarkForDeletion()
        ' Goes through the setter so the site's bookkeeping and the notification happen; it has no
        ' effect while Site is Nothing.
        Me.MarkedForDeletion = True
    End Sub

    ''' <summary>
    ''' The result reflects the whole shared list, so errors added earlier for other objects also
    ''' make it False. Marked-for-deletion settings skip every check.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean

        If Not _markedForDeletion Then
            MyBase.Validate(validationErrors)

            ' Date rules apply only to temporary settings: both dates or neither, and ValidTo
            ' strictly after ValidFrom; equal dates add both errors.
            If Me.IsTemporary Then
                If Me.ValidFrom.HasValue And Not Me.ValidTo.HasValue Then validationErrors.Add(New ValvivioValidationError(Me.Credential.Person, {"ValidTo"}, Utils.GetResource("SelectValidToDate")))
                If Me.ValidTo.HasValue And Not Me.ValidFrom.HasValue Then validationErrors.Add(New ValvivioValidationError(Me.Credential.Person, {"ValidFrom"}, Utils.GetResource("SelectValidFromDate")))
                If Me.ValidTo.HasValue And Me.ValidFrom.HasValue Then
                    If Me.ValidTo <= Me.ValidFrom Then
                        validationErrors.Add(New ValvivioValidationError(Me.Credential.Person, {"ValidTo"}, Utils.GetResource("ToDateBeforeFromDate")))
                        validationErrors.Add(New ValvivioValidationError(Me.Credential.Person, {"ValidFrom"}, Utils.GetResource("FromDateGreaterThanToDate")))
                    End If
                End If
            End If

            If Not _assignedGroups Is Nothing Then
                Me.AssignedGroups.Validate(validationErrors)
                ' Flags the panel firmware case only when all three parts hold. For example, five
                ' groups with a highest number of 300 add the error if the firmware check is true;
                ' four groups numbered 300 do not.
                If Me.AssignedGroups.Count > 4 AndAlso Me.AssignedGroups.Max(Function(group As Group) group.Number) > 255L AndAlso DAL.Panel.GroupIssueBadFirmwareVersion(Me.Site) Then
                    validationErrors.Add(New ValvivioValidationError(Me.Credential.Person, {"AssignedGroups"}, String.Format(Utils.GetResource("CredentialOldFirmware"), Me.Credential.CardNumber)))
                End If
            ElseIf IsNew Then
                validationErrors.Add(New ValvivioValidationError(Me, {"AssignedGroups"}.AsEnumerable, Utils.GetResource("NoAssignedGroups")))
            End If

        End If

        Return (validationErrors.Count = 0)
    End Function

    Friend Function Clone(target As Credential) As CredentialSettingsBySite
        Return New CredentialSettingsBySite(Me, target)
    End Function

    ''' <summary>
    ''' Replaces the row with a detached copy that holds the same values; the copy is taken before
    ''' Remove so the original's values are still readable.
    ''' </summary>
    Friend Sub CredModifiedDeleted()
        If Not Me._assignedGroups Is Nothing Then Me._assignedGroups.CredModifiedDeleted()

        ' NewRow makes a row with the table's schema but does not add it, so the replacement stays
        ' Detached.
        Dim rowNew As DataRow = _row.Table.NewRow
        Dim o As Object
        For Each o In _row.Table.Columns
            rowNew(o) = _row(o)
        Next

        _row.Table.Rows.Remove(_row)
        _row = rowNew
    End Sub

    Public Sub SetTemporaryDateRange(fDate As Date?, tDate As Date?)

        ' Needs Edit-Credentials, or Add-Credentials on a new setting; a principal in a
        ' visitors-only role may edit only when the credential's person type is a visitor.
        If Not ((Thread.CurrentPrincipal.IsInRole("Edit-Credentials") OrElse (Thread.CurrentPrincipal.IsInRole("Add-Credentials") AndAlso Me.IsNew)) AndAlso (Not (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) OrElse DirectCast(Me.Parent, Credential).Person.Type.IsVisitor)) Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoEditCredential"))
        If Me.Site Is Nothing Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoEditCredential"))

        ' Both dates are set together, bypassing the per-property order checks. For example,
        ' moving from days 1–5 to days 10–20 works here, while setting ValidFrom = 10 first would
        ' fail against ValidTo = 5. Passing two Nothing values clears the range.
        If fDate.HasValue AndAlso tDate.HasValue Then
            If fDate >= tDate Then Throw New ValidationException(Utils.GetResource("ToDateBeforeFromDate"))
        Else
            If fDate.HasValue Then Throw New ValidationException(Utils.GetResource("SelectValidToDate"))
            If tDate.HasValue Then Throw New ValidationException(Utils.GetResource("SelectValidFromDate"))
        End If

        ' The old values are recorded before the row is overwritten.
        Me._propertyHistory.Add("ValidFrom", Me.ValidFrom, Me, True)
        Me._propertyHistory.Add("ValidTo", Me.ValidTo, Me, True)

        _row("ValidFrom") = If(fDate Is Nothing, DBNull.Value, CType(fDate, Object))
        _row("ValidTo") = If(tDate Is Nothing, DBNull.Value, CType(tDate, Object))

        OnPropertyChanged(ValidFromEventArgs)
        OnPropertyChanged(ValidToEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        If Me.Site Is Nothing Then Return MyBase.ToString()

        Return $"{Me.Credential} ({Me.Site})"
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Adds only properties not recorded yet, so values recorded earlier by setters keep the first
    ''' old value captured.
    ''' </summary>
    Private Sub PrepareAddedPropertyHistory()

        If Not Me._propertyHistory.HasPropertyHistory("IsTemporary") Then _propertyHistory.Add("IsTemporary", Me.IsTemporary, Me, True)
        If Not Me._propertyHistory.HasPropertyHistory("LimitedUses") Then _propertyHistory.Add("LimitedUses", Me.LimitedUses, Me, True)
        If Not Me._propertyHistory.HasPropertyHistory("ValidFrom") Then _propertyHistory.Add("ValidFrom", Me.ValidFrom, Me, True)
        If Not Me._propertyHistory.HasPropertyHistory("ValidTo") Then _propertyHistory.Add("ValidTo", Me.ValidTo, Me, True)
        If Not Me._propertyHistory.HasPropertyHistory("TemporaryGroup") Then _propertyHistory.Add("TemporaryGroup", Me.TemporaryGroup, Me, True)

    End Sub

    Private Sub CredentialSettingUpdated(credentialID As Guid, siteID As Guid, e As EventArgs)
        If Me.Site Is Nothing Then Exit Sub

        ' Handles only updates for this exact credential and site pair.
        If Object.Equals(credentialID, Me.Parent.ID) And Object.Equals(siteID, Me.Site.ID) Then
            ' The flags are set around the notifications and reset in reverse order.
            Me.Credential.IsRefreshing = True
            CType(Me.Credential.Parent, Person).IsRefreshing = True
            RaisePropertyChangedEvents()
            CType(Me.Credential.Parent, Person).IsRefreshing = False
            Me.Credential.IsRefreshing = False
        End If
    End Sub

#End Region

#End Region

#Region " Properties "

    <DataMember(Name:="IsTemporary", Order:=1)> Public Property IsTemporary As Boolean
        Get
            ' Returns False when the site is unavailable or the row is detached or deleted.
            Return CBool(If(Me.Site Is Nothing OrElse Me._row.RowState = DataRowState.Detached OrElse Me._row.RowState = DataRowState.Deleted, False, Me._row("IsTemporary")))
        End Get
        Set(Value As Boolean)
            If Not Me.Site Is Nothing AndAlso Me._row.RowState <> DataRowState.Detached AndAlso Me._row.RowState <> DataRowState.Deleted Then
                Me._propertyHistory.Add("IsTemporary", Me.IsTemporary, Me, True)
                Me._row("IsTemporary") = Value
                ' Clearing the flag keeps the stored dates but notifies both date properties so
                ' dependants re-read them.
                If Not Value Then
                    OnPropertyChanged(ValidFromEventArgs)
                    OnPropertyChanged(ValidToEventArgs)
                End If
                OnPropertyChanged(IsTemporaryEventArgs)
            End If
        End Set
    End Property

    <DataMember(Name:="LimitedUses", EmitDefaultValue:=False, Order:=4), Range(0, 250, ErrorMessageResourceName:="RangeLimitedUses", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> Public Property LimitedUses As Integer?
        Get
            ' Falls through and returns Nothing when unavailable or DBNull.
            If Not Me.Site Is Nothing AndAlso Me._row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(Me._row("LimitedUses")) AndAlso Me._row.RowState <> DataRowState.Deleted Then Return CType(Me._row("LimitedUses"), Integer?)
        End Get
        Set(Value As Integer?)
            If Not Me.Site Is Nothing AndAlso Me._row.RowState <> DataRowState.Detached AndAlso Me._row.RowState <> DataRowState.Deleted Then
                ' Throws ValidationException outside 0–250 before anything is recorded or written;
                ' for example, 251 throws and leaves the row unchanged.
                Validator.ValidateProperty(Value, LimitedUsesValidationContext)
                Me._propertyHistory.Add("LimitedUses", Me.LimitedUses, Me, True)
                Me._row("LimitedUses") = If(Value Is Nothing, DBNull.Value, CType(Value, Object))
                ' OriginalLimitedUses mirrors LimitedUses on every assignment.
                Me._row("OriginalLimitedUses") = Me._row("LimitedUses")
                OnPropertyChanged(LimitedUsesEventArgs)
                OnPropertyChanged(OriginalLimitedUsesEventArgs)
            End If
        End Set
    End Property

    <DataMember(Name:="OriginalLimitedUses", EmitDefaultValue:=False, Order:=5)> Public Property OriginalLimitedUses As UInteger?
        Get
            ' Returns 0 instead of Nothing when unavailable; stored values come only from
            ' LimitedUses, which is limited to 0–250, so the unsigned conversion fits.
            If Not Me.Site Is Nothing AndAlso Me._row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(Me._row("OriginalLimitedUses")) AndAlso Me._row.RowState <> DataRowState.Deleted Then Return Convert.ToUInt32(Me._row("OriginalLimitedUses"))
            Return 0
        End Get
        Private Set(Value As UInteger?)
        End Set
    End Property

    ''' <summary>
    ''' Ignored while Site is Nothing; otherwise it moves the credential into or out of the site's
    ''' setting bookkeeping on every assignment.
    ''' </summary>
    Public Property MarkedForDeletion As Boolean
        Get
            Return Me._markedForDeletion
        End Get
        Set
            If Not Me.Site Is Nothing Then
                Me._markedForDeletion = Value
                If Me._markedForDeletion Then
                    Me.Site.RemoveCredentialSetting(Me._credentialID)
                Else
                    Me.Site.AddCredentialSetting(Me._credentialID)
                End If
                OnPropertyChanged(MarkedForDeletionEventArgs)
            End If
        End Set
    End Property

    Public ReadOnly Property Credential As Credential
        Get
            Return TryCast(Me.Parent, Credential)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' True for any row state other than Unchanged, including Added and Detached, or when
            ' the loaded group list reports changes.
            If Not Me._row.RowState = DataRowState.Unchanged OrElse ((Not Me._assignedGroups Is Nothing) AndAlso Me._assignedGroups.WasModified) Then Return True

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Visibility depends on the current principal, which must be a ValvivioPrincipal: a site not
    ''' in its EnrolledSites yields Nothing, and most members become inert.
    ''' </summary>
    <DataMember(Name:="Site", Order:=0)> Public Property Site As Site
        Get
            ' For detached or deleted rows the cached _site is returned without the enrollment
            ' check.
            If Not _row.RowState = DataRowState.Detached AndAlso Not _row.RowState = DataRowState.Deleted Then
                If Me._site Is Nothing Then
                    ' The first lookup returns Nothing if the site is not enrolled, and the next
                    ' call retries it.
                    Me._site = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Site_ID")))
                ElseIf DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x) Object.Equals(x.ID, _site.ID)) Is Nothing Then
                    Return Nothing
                End If
            End If

            Return _site
        End Get
        Private Set(Value As Site)

        End Set
    End Property

    <DataMember(Name:="ValidFrom", EmitDefaultValue:=False, Order:=2)> Public Property ValidFrom As Date?
        Get
            Return CType(If(Me.Site Is Nothing OrElse Me._row.RowState = DataRowState.Detached OrElse Me._row.RowState = DataRowState.Deleted OrElse IsDBNull(Me._row("ValidFrom")), Nothing, Me._row("ValidFrom")), Date?)
        End Get
        Set(Value As Date?)
            If Not Me.Site Is Nothing AndAlso Me._row.RowState <> DataRowState.Detached AndAlso Me._row.RowState <> DataRowState.Deleted Then
                ' A comparison with Nothing on either side yields Nothing, which If treats as
                ' False, so it does not throw. For example, with ValidTo on day 10, day 10 throws
                ' and day 9 passes.
                If Value >= Me.ValidTo Then Throw New ValidationException(Utils.GetResource("FromDateGreaterThanToDate"))

                Me._propertyHistory.Add("ValidFrom", Me.ValidFrom, Me, True)
                Me._row("ValidFrom") = If(Value Is Nothing, DBNull.Value, CType(Value, Object))
                OnPropertyChanged(ValidFromEventArgs)
                ' Both dates are notified because the pair is validated together.
                OnPropertyChanged(ValidToEventArgs)
            End If
        End Set
    End Property

    <DataMember(Name:="ValidTo", EmitDefaultValue:=False, Order:=3)> Public Property ValidTo As Date?
        Get
            Return CType(If(Me.Site Is Nothing OrElse Me._row.RowState = DataRowState.Detached OrElse Me._row.RowState = DataRowState.Deleted OrElse IsDBNull(Me._row("ValidTo")), Nothing, Me._row("ValidTo")), Date?)
        End Get
        Set(Value As Date?)
            If Not Me.Site Is Nothing AndAlso Me._row.RowState <> DataRowState.Detached AndAlso Me._row.RowState <> DataRowState.Deleted Then
                ' Mirrors the ValidFrom check: a value on or before ValidFrom throws, and Nothing
                ' on either side passes.
                If Value <= Me.ValidFrom Then Throw New ValidationException(Utils.GetResource("ToDateBeforeFromDate"))

                Me._propertyHistory.Add("ValidTo", Me.ValidTo, Me, True)
                Me._row("ValidTo") = If(Value Is Nothing, DBNull.Value, CType(Value, Object))
                OnPropertyChanged(ValidFromEventArgs)
                OnPropertyChanged(ValidToEventArgs)
            End If
        End Set
    End Property

    <DataMember(Name:="AssignedGroups", Order:=7)> Public ReadOnly Property AssignedGroups As GroupList
        Get
            ' Created only once the site is available, so this returns Nothing while Site is
            ' Nothing.
            If _assignedGroups Is Nothing AndAlso Not Me.Site Is Nothing Then
                Me._assignedGroups = New GroupList(Me)
                ' Collection changes in the list are forwarded to listeners of
                ' ChildCollectionChanged.
                AddHandler Me._assignedGroups.CollectionChanged, AddressOf Me.ChildCollectionChangedHandler
            End If
            Return Me._assignedGroups
        End Get
    End Property

    Public Shared ReadOnly Property MaxGroups As Integer
        Get
            ' The limit is 10 without an Enterprise license. With one, it is 30 in
            ' SymelorIntegratedMode and 40 otherwise.
            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Enterprise) Then
                If ApplicationSettings.AppSettings.SymelorIntegratedMode Then
                    Return 30
                Else
                    Return 40
                End If
            Else
                Return 10
            End If
        End Get
    End Property

    <DataMember(Name:="TemporaryGroup", EmitDefaultValue:=False, Order:=6)> Public Property TemporaryGroup As Group
        Get
            ' Available only with an Enterprise license. First throws if the stored ID matches no
            ' group in Site.Groups.
            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Enterprise) AndAlso Not Me.Site Is Nothing AndAlso Not _row.RowState = DataRowState.Detached AndAlso Not _row.RowState = DataRowState.Deleted AndAlso Not IsDBNull(Me._row("TemporaryGroup_ID")) Then
                Return Me.Site.Groups.First(Function(x) Object.Equals(x.ID, Me._row("TemporaryGroup_ID")))
            End If

            Return Nothing
        End Get
        Set(value As Group)
            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Enterprise) AndAlso Not Me.Site Is Nothing AndAlso Not _row.RowState = DataRowState.Detached AndAlso Not _row.RowState = DataRowState.Deleted Then
                If Not value Is Nothing Then
                    ' A group must belong to the site and already be assigned to this credential;
                    ' Nothing clears the temporary group.
                    If Not Me.Site.Groups.Contains(value) Then Throw New ArgumentException(Utils.GetResource("GroupNotInSite"))
                    If Not Me.AssignedGroups.Contains(value) Then Throw New ArgumentException(Utils.GetResource("GroupNotAppliedToCredential"))
                End If
                Me._propertyHistory.Add("TemporaryGroup", Me.TemporaryGroup, Me, True)

                Me._row("TemporaryGroup_ID") = If(value Is Nothing, DBNull.Value, CType(value.ID, Object))

                OnPropertyChanged(TemporaryGroupEventArgs)
            End If
        End Set
    End Property

#End Region

#Region " Events "

    Friend Event ChildCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    ''' <summary>
    ''' Forwards the list's original sender and arguments unchanged.
    ''' </summary>
    Private Sub ChildCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)

        ' Notifications are queued through MTDispatchHelper.BeginInvoke instead of being raised
        ' inline, so handlers may run after the setter has returned.
        MTDispatchHelper.BeginInvoke(New Action(Sub() RaiseEvent PropertyChanged(Me, e)))

    End Sub

#End Region

#Region " Interface Implementations "

#Region " Equals "

    ''' <summary>
    ''' Both sides need an available Site, so a setting whose site is unavailable is not equal even
    ''' to itself; the comparison uses Site.Equals.
    ''' </summary>
    Public Overloads Function Equals(other As CredentialSettingsBySite) As Boolean Implements IEquatable(Of CredentialSettingsBySite).Equals
        Return other IsNot Nothing AndAlso Me.Site IsNot Nothing AndAlso other.Site IsNot Nothing AndAlso _site.Equals(other.Site)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash uses the site ID captured at construction, so it agrees with Equals and does
        ' not change when the row is replaced or the site becomes unavailable.
        Return _siteID.GetHashCode()
    End Function

#End Region

#Region " Equals "

    Public Overloads Function Equals(other As Site) As Boolean Implements IEquatable(Of Site).Equals
        ' False when either site is missing; otherwise Site.Equals decides.
        If Me.Site Is Nothing OrElse other Is Nothing Then Return False

        Return Me.Site.Equals(other)
    End Function

#End Region

#End Region

End Class

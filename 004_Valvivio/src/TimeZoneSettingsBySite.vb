' Wraps one data row that joins a site to a schedule (a TimeZone) and tracks edits to that
' pairing, its schedule and its First Person In reader list through a save, accept or reject
' cycle. The schedule is looked up lazily in ApplicationSettings.TimeZones. Events from the
' schedule, its Schedules collection and the reader list set _wasModified unless a refresh is
' running. Save calls PreSave to number and add the row, then saves the schedule, the reader list
' and the row, and records a system transaction; AcceptChanges or RejectChanges must follow to
' settle the row and those transactions. Rows for the AllDayTimeZoneID, NATimeZoneID and
' AlwaysTimeZoneID schedules are skipped by PreSave and Save and never get a system transaction.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports Valvivio.Enums
Imports Valvivio.DAL

<DataContract()> _
Public Class TimeZoneSettingsBySite
    Inherits Base
    Implements IComparable(Of TimeZoneSettingsBySite), IEquatable(Of TimeZoneSettingsBySite), IComparable(Of Integer), INotifyPropertyChanged

#Region "Field Region"
    ''' <summary>
    ''' Copied from the row when the object is built and never changed afterwards. Equality and
    ''' hashing use them, so the identity still holds after the row is deleted and its current
    ''' values can no longer be read.
    ''' </summary>
    Private _tzID, _siteID As Guid
    Private _tz As TimeZone
    ''' <summary>
    ''' Created on first use of FirstPersonIn. Save, AcceptChanges and RefreshChildren skip it while
    ''' it is Nothing.
    ''' </summary>
    Private _fpi As ReaderList
    ''' <summary>
    ''' Filled by IsReferenced with the names returned by JoinSiteTimeZones.GetReferences for this
    ''' schedule and site.
    ''' </summary>
    Private _references As New ObservableCollection(Of String)
    ''' <summary>
    ''' Set by the change handlers and for a new non-built-in setting. Cleared by AcceptChanges and
    ''' RejectChanges. RefreshChildren restores it or clears it.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Created once by Delete and saved by Save or CommitDelete. AcceptChanges or RejectChanges
    ''' settles it and sets it back to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Created by each Save that leaves the row changed. A later Save rejects the previous one
    ''' before making a new one.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
#End Region

#Region "Events"

    ''' <summary>
    ''' Raised when rejecting changes leaves the row detached, meaning an unsaved setting has been
    ''' discarded. The owner can use it to remove this object.
    ''' </summary>
    Public Event TimeZoneSettingsBySiteRejected(tzSettings As TimeZoneSettingsBySite)
    ''' <summary>
    ''' Shared instances, reused for every notification of these property names.
    ''' </summary>
    Protected Shared ReadOnly FirstPersonInEventArgs As New PropertyChangedEventArgs("FirstPersonIn")
    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")
    Protected Shared ReadOnly ReferencesEventArgs As New PropertyChangedEventArgs("References")
    Protected Shared ReadOnly HasFirstPersonInEventArgs As New PropertyChangedEventArgs("HasFirstPersonIn")
#End Region

#Region "Properties"

    ''' <summary>
    ''' Always returns Nothing, which for a Guid is Guid.Empty. Identity comes from the site and
    ''' schedule pair used by Equals instead.
    ''' </summary>
    Public Overloads ReadOnly Property ID() As Guid
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property FirstPersonIn() As ReaderList
        Get
            If _fpi Is Nothing Then
                ' The list gets this object and the parent site. It shares _propertyHistory, so
                ' reader changes are logged in the same history that Save passes to the system
                ' transaction.
                _fpi = New ReaderList(Me, DirectCast(Parent, Site))
                _fpi.Name = "First Person In"
                _fpi._propertyHistory = _propertyHistory
                AddHandler _fpi.CollectionChanged, AddressOf FPIChanged
            End If

            Return _fpi
        End Get
    End Property

    Public ReadOnly Property HasFirstPersonIn() As Boolean
        Get
            ' Reading this creates the reader list if it does not exist yet.
            Return FirstPersonIn.Count > 0
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            ' A DBNull number reads as 0. A new setting holds -1 until PreSave assigns a real
            ' number.
            Return If(IsDBNull(_row("TimeZoneNumber")), 0, CInt(_row("TimeZoneNumber")))
        End Get
    End Property

    <DataMember(Name:="Schedule")> _
    Public Property TimeZone() As TimeZone
        Get
            If _tz Is Nothing AndAlso Not IsDBNull(_row("TimeZone_ID")) Then
                ' Lookup is lazy and cached in _tz. While the row has no TimeZone_ID, or no match
                ' is found, this returns Nothing and tries again on the next read.
                _tz = ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) tz.ID.Equals(_row("TimeZone_ID")))

                If _tz Is Nothing Then
                    ' On a miss, the shared schedule cache is refreshed once and searched again
                    ' before giving up.
                    ApplicationSettings.TimeZones.Refresh(True)
                    _tz = ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) tz.ID.Equals(_row("TimeZone_ID")))
                End If

                If _tz IsNot Nothing Then
                    ' Subscribing here lets edits made to the shared schedule, or to its schedule
                    ' entries, mark this setting as modified.
                    AddHandler _tz.PropertyChanged, AddressOf TimeZonePropertyChanged
                    AddHandler _tz.Schedules.CollectionChanged, AddressOf TimeZoneSchedulesChanged
                End If
            End If

            Return _tz
        End Get
        Private Set(value As TimeZone)

        End Set
    End Property

    ''' <summary>
    ''' The description of the site's schedule; Nothing while the schedule cannot be found.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return If(TimeZone Is Nothing, Nothing, TimeZone.Description)
        End Get
    End Property

    Public ReadOnly Property References() As ObservableCollection(Of String)
        Get
            ' The list is loaded only while it is empty. IsReferenced recreates it if it is
            ' Nothing, and the change notification is raised only when references were found.
            If _references Is Nothing OrElse _references.Count = 0 Then
                If IsReferenced() AndAlso _references.Count <> 0 Then
                    OnPropertyChanged(ReferencesEventArgs)
                End If
            End If

            Return _references
        End Get
    End Property

    ''' <summary>
    ''' Replaces the contents of _references in place, so bound views see the update, and reports
    ''' whether any references exist. TimeZone must resolve, because its ID is used for the lookup.
    ''' </summary>
    Public Function IsReferenced() As Boolean
        If _references IsNot Nothing Then
            _references.Clear()
        Else
            _references = New ObservableCollection(Of String)
        End If

        Dim references As ObservableCollection(Of String) = JoinSiteTimeZones.GetReferences(Me.TimeZone.ID, CType(Parent.id, Guid))
        For Each reference As String In references
            _references.Add(reference)
        Next

        Return _references.Count > 0
    End Function

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public Overrides ReadOnly Property IsNew() As Boolean
        Get
            ' The three built-in schedules never count as new, whatever the row state is.
            If Not Equals(Me.TimeZone.ID, DAL.TimeZone.AllDayTimeZoneID) AndAlso _
               Not Equals(Me.TimeZone.ID, DAL.TimeZone.NATimeZoneID) AndAlso _
               Not Equals(Me.TimeZone.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                Return MyBase.IsNew
            End If

            Return False
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
        _tzID = CType(_row("TimeZone_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)

        AddHandler PropertyChanged, AddressOf PropertyWasChanged
    End Sub

    Protected Friend Sub New(ByVal timeZone As TimeZone, ByVal site As Site, ByVal number As Integer)
        ' The row is created with the caller's number, and that number is overwritten with -1 just
        ' below so that PreSave will assign the next free number at save time.
        MyBase.New(JoinSiteTimeZones.Create(site.ID, timeZone.ID, CUInt(number)), site)

        _tz = timeZone
        AddHandler _tz.PropertyChanged, AddressOf TimeZonePropertyChanged
        AddHandler _tz.Schedules.CollectionChanged, AddressOf TimeZoneSchedulesChanged
        _row("TimeZoneNumber") = -1

        _tzID = timeZone.ID
        _siteID = site.ID

        ' A custom schedule starts out modified so that it gets saved. A built-in one is added and
        ' accepted at once, so its row is never pending a save.
        If Not Equals(timeZone.ID, DAL.TimeZone.NATimeZoneID) AndAlso _
           Not Equals(timeZone.ID, DAL.TimeZone.AllDayTimeZoneID) AndAlso _
           Not Equals(timeZone.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
            _wasModified = True
        Else
            JoinSiteTimeZones.Add(_row)
            JoinSiteTimeZones.AcceptChanges(_row)
        End If

        AddHandler PropertyChanged, AddressOf PropertyWasChanged
    End Sub

#End Region

    ''' <summary>
    ''' For custom schedules only. It numbers an unnumbered row and adds it to the table. For
    ''' example, a new setting holding -1 gets whatever GetNextTimeZoneNumber returns for this site
    ''' and schedule type, such as 5. A result of 0 or less means the site has no free number, and
    ''' an ArgumentOutOfRangeException is raised with the MaxSchedules limit in its message.
    ''' </summary>
    Protected Friend Sub PreSave()
        If Me.TimeZone.ID <> DAL.TimeZone.AllDayTimeZoneID And _
           Me.TimeZone.ID <> DAL.TimeZone.NATimeZoneID AndAlso _
           Me.TimeZone.ID <> DAL.TimeZone.AlwaysTimeZoneID Then
            'If TimeZoneNumber is less than 0 get next one
            If IsDBNull(_row("TimeZoneNumber")) OrElse _row("TimeZoneNumber") < 0 Then
                Dim nextTimeZoneNumber = JoinSiteTimeZones.GetNextTimeZoneNumber(_siteID, TimeZone.Type)
                If nextTimeZoneNumber > 0 Then
                    _row("TimeZoneNumber") = nextTimeZoneNumber
                Else
                    Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", Utils.GetResource("ReachedMaxSchedules"), TimeZoneSettingsBySiteList.MaxSchedules))
                End If
            End If

            JoinSiteTimeZones.Add(_row)
        End If
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        If Me.TimeZone.ID <> DAL.TimeZone.AllDayTimeZoneID And _
            Me.TimeZone.ID <> DAL.TimeZone.NATimeZoneID AndAlso _
            Me.TimeZone.ID <> DAL.TimeZone.AlwaysTimeZoneID Then
            ' A failed earlier save may have left a system transaction. It is rejected so that
            ' only one transaction describes this save.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If

            ' The row state is read before PreSave runs, because PreSave adds a detached row to
            ' the table and would turn Created into Updated.
            Dim systemTransType As SystemTransactionType = Nothing
            If _row.RowState = DataRowState.Detached Then
                systemTransType = SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                systemTransType = SystemTransactionType.Deleted
            Else
                systemTransType = SystemTransactionType.Updated
            End If

            If _row.RowState <> DataRowState.Deleted Then PreSave()

            If _tz IsNot Nothing Then
                Try
                    _tz.Save(transaction)
                Catch ex As ItemAlreadyDeleted
                    Exit Sub
                End Try
            End If

            If _fpi IsNot Nothing Then _fpi.Save(transaction)
            JoinSiteTimeZones.Save(_row, transaction)

            ' A pending deletion transaction takes priority over a created or updated one. An
            ' unchanged row gets no new transaction.
            If _row.RowState <> DataRowState.Unchanged AndAlso _deletedSystemTransaction Is Nothing Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemTransType, New List(Of Object)({Me}), _propertyHistory, DirectCast(Parent, Site), "", "")
                _savedSystemTransaction.Save(transaction)
            ElseIf _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves only the deletion. It does not check for built-in schedules and does not save the
    ''' schedule or the reader list.
    ''' </summary>
    Friend Sub CommitDelete(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Deleted Then JoinSiteTimeZones.Save(_row, transaction)
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Does nothing for rows that are already deleted or were never added.
        If Not _row.RowState = DataRowState.Deleted And Not _row.RowState = DataRowState.Detached Then
            If CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AllDayTimeZoneID And _
               CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.NATimeZoneID AndAlso _
               CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AlwaysTimeZoneID Then
                ' Repeated Delete calls reuse the first deletion transaction. Built-in schedules
                ' get none and keep their reader list.
                If _deletedSystemTransaction Is Nothing Then
                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, DirectCast(Parent, Site), "", "")
                End If

                If _fpi IsNot Nothing Then _fpi.DeleteAllItems()
            End If

            ' The row itself is removed for every schedule, built-in ones included.
            JoinSiteTimeZones.Delete(_row)
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        _propertyHistory.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _row.RowState <> DataRowState.Detached Then
            ' The Deleted test comes first, and OrElse stops there, because reading the current
            ' TimeZone_ID of a deleted DataRow throws.
            If _row.RowState = DataRowState.Deleted OrElse _
               (_row.RowState <> DataRowState.Deleted AndAlso _
                CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AllDayTimeZoneID And _
                CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.NATimeZoneID AndAlso _
                CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AlwaysTimeZoneID) Then

                If _tz IsNot Nothing Then _tz.RejectChanges()
                ' Reading FirstPersonIn creates the reader list if it was never loaded, so there
                ' is always a list to reject.
                FirstPersonIn.RejectChanges()

                If _row.RowState <> DataRowState.Unchanged Then
                    If _row.RowState <> DataRowState.Detached Then
                        MyBase.RejectChanges()
                        ' A rejected row that was only added becomes detached, which is reported
                        ' as a discarded setting. A row that survives raises property
                        ' notifications so bindings reread it.
                        If _row.RowState = DataRowState.Detached Then
                            RaiseEvent TimeZoneSettingsBySiteRejected(Me)
                        Else
                            RaisePropertyChangedEvents()
                        End If
                    Else
                        RaiseEvent TimeZoneSettingsBySiteRejected(Me)
                    End If
                End If
            End If
        Else
            ' A row that was never added to the table has nothing to roll back, so the setting is
            ' reported as discarded.
            RaiseEvent TimeZoneSettingsBySiteRejected(Me)
            If _tz IsNot Nothing Then _tz.RejectChanges()
        End If

        _wasModified = False
    End Sub

    Protected Friend Sub AcceptChanges()
        ' A detached row has no table changes to accept.
        If _row.RowState <> DataRowState.Unchanged AndAlso _
           _row.RowState <> DataRowState.Detached Then
            JoinSiteTimeZones.AcceptChanges(_row)
        End If

        If _fpi IsNot Nothing Then _fpi.AcceptChanges()
        If _tz IsNot Nothing Then
            _tz.AcceptChanges()
            ' The shared schedule cache is also told to accept the schedule, keeping the cached
            ' copy in step with the saved one.
            ApplicationSettings.TimeZones.AcceptChanges(_tz)
        End If

        _propertyHistory.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing

            ' After a committed deletion, the parent site reloads its transaction settings,
            ' schedule statuses, panels, access levels and elevator banks.
            DirectCast(Parent, Site).RefreshTransactionSettings()
            DirectCast(Parent, Site).RefreshTimeZoneStatuses()
            DirectCast(Parent, Site).RefreshPanels()
            DirectCast(Parent, Site).RefreshDoorGroupAccessLevels()
            DirectCast(Parent, Site).RefreshElevatorGroupAccessLevels()
            DirectCast(Parent, Site).RefreshElevatorBanks()
        End If

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub

    ''' <summary>
    ''' Left empty, so row-version checks do nothing here. Change detection relies on _wasModified
    ''' and the handlers below.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)

    End Sub

    Public Overrides Function ToString() As String
        ' TimeZone must resolve; the name of the schedule is used.
        Return TimeZone.Name
    End Function

    Public Function WasDeleted() As Boolean
        Dim isDeleted As Boolean = False

        ' A new setting reports False without querying the store. Otherwise it checks whether the
        ' join row was removed, then whether the schedule itself was removed.
        If Not IsNew Then
            isDeleted = JoinSiteTimeZones.TimeZoneSettingHasBeenDeleted(_tzID, _siteID)
            If Not isDeleted Then isDeleted = DAL.TimeZone.TimeZoneHasBeenDeleted(_tzID)
        End If

        Return isDeleted
    End Function

    ''' <summary>
    ''' IsRefreshing stays True throughout, so notifications raised by the reloads do not set
    ''' _wasModified. The flag is then restored when changes are kept, or cleared otherwise.
    ''' </summary>
    Friend Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        IsRefreshing = True
        Dim keepParentChanges = _wasModified
        Me.TimeZone.Refresh(keepChanges)
        If _fpi IsNot Nothing Then FirstPersonIn.Refresh(keepChanges, Nothing)

        ' References are reloaded only if they were loaded before.
        If _references IsNot Nothing Then
            IsReferenced()
            OnPropertyChanged(ReferencesEventArgs)
        End If

        If keepChanges = True Then
            _wasModified = keepParentChanges
        Else
            _wasModified = False
        End If

        IsRefreshing = False
    End Sub

#Region "Event Handlers"

    Private Sub TimeZonePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' References and LastRefreshed notifications from the schedule are not forwarded and do
        ' not count as edits. Every other schedule property is reported here as a change to
        ' TimeZone.
        If e.PropertyName <> "References" AndAlso _
           e.PropertyName <> "LastRefreshed" Then
            OnPropertyChanged(TimeZoneEventArgs)

            If Not IsRefreshing AndAlso Not Me.TimeZone.IsRefreshing Then _wasModified = True
        End If
    End Sub

    Private Sub TimeZoneSchedulesChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)

        If Not IsRefreshing AndAlso Not Me.TimeZone.IsRefreshing Then _wasModified = True
    End Sub

    Private Sub FPIChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged(FirstPersonInEventArgs)
        OnPropertyChanged(HasFirstPersonInEventArgs)

        If Not IsRefreshing AndAlso Not Me.TimeZone.IsRefreshing Then _wasModified = True
    End Sub

    ''' <summary>
    ''' Names that the forwarding handlers raise, or that reload-time code raises, are excluded.
    ''' Only this object's own edits set _wasModified here.
    ''' </summary>
    Private Sub PropertyWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "References" AndAlso _
           e.PropertyName <> "LastRefreshed" AndAlso _
           e.PropertyName <> "TimeZone" AndAlso _
           e.PropertyName <> "FirstPersonIn" AndAlso _
           e.PropertyName <> "HasFirstPersonIn" AndAlso _
           Not IsRefreshing AndAlso Not Me.TimeZone.IsRefreshing Then _wasModified = True
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Only notifications that can change after a reject are re-raised.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(HasFirstPersonInEventArgs)
        OnPropertyChanged(ReferencesEventArgs)
    End Sub

#End Region

    Public Function CompareTo(other As TimeZoneSettingsBySite) As Integer Implements IComparable(Of TimeZoneSettingsBySite).CompareTo
        ' Settings sort by schedule number. An unsaved setting holding -1 sorts before one with a
        ' DBNull number, which counts as 0, and that sorts before number 3.
        Return Me.Number.CompareTo(other.Number)
    End Function

    Public Function CompareTo(other As Integer) As Integer Implements IComparable(Of Integer).CompareTo
        Return Me.Number.CompareTo(other)
    End Function

    Public Overloads Function Equals(other As TimeZoneSettingsBySite) As Boolean Implements IEquatable(Of TimeZoneSettingsBySite).Equals
        If other Is Nothing Then Return False
        ' Two settings are equal when they share the site and schedule IDs captured at
        ' construction.
        Return _siteID.Equals(other._siteID) And
               _tzID.Equals(other._tzID)
    End Function

    Public Overloads Overrides Function Equals(ByVal other As Base) As Boolean
        If TypeOf other IsNot TimeZoneSettingsBySite Then Return False
        Return _siteID.Equals(DirectCast(other, TimeZoneSettingsBySite)._siteID) And
               _tzID.Equals(DirectCast(other, TimeZoneSettingsBySite)._tzID)
    End Function

    ''' <summary>
    ''' A setting never equals a bare Guid, since it has no single ID.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal other As Guid) As Boolean
        Return False
    End Function

    Public Overloads Overrides Function Equals(ByVal other As Object) As Boolean
        If Not TypeOf other Is TimeZoneSettingsBySite Then Return False
        Return _siteID.Equals(DirectCast(other, TimeZoneSettingsBySite)._siteID) And
               _tzID.Equals(DirectCast(other, TimeZoneSettingsBySite)._tzID)
    End Function

    Public Overloads Function Equals(ByVal other As DataRow) As Boolean
        If other Is Nothing OrElse other.RowState = DataRowState.Detached Then Return False
        ' The row's Original values are used when it has them, so a modified or deleted row still
        ' matches by the key it was loaded with. Detached rows never match.
        If Not _siteID.Equals(other.Field(Of Guid)("Site_ID", If(other.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Default))) OrElse _
           Not _tzID.Equals(other.Field(Of Guid)("TimeZone_ID", If(other.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Default))) Then Return False
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same two IDs that Equals compares, so equal settings hash alike.
        Return _siteID.GetHashCode Xor _tzID.GetHashCode
    End Function

    Public Shared Operator =(ByVal base1 As TimeZoneSettingsBySite, ByVal base2 As TimeZoneSettingsBySite) As Boolean
        Return base1.Equals(base2)
    End Operator

    Public Shared Operator <>(ByVal base1 As TimeZoneSettingsBySite, ByVal base2 As TimeZoneSettingsBySite) As Boolean
        Return Not base1.Equals(base2)
    End Operator

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        ' Every notification in this class is passed to MTDispatchHelper.BeginInvoke instead of
        ' being raised inline.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

End Class

' Floor exposes the floor-specific columns of a data row, inherited through TogglableDevice, as
' properties that raise change notifications, and sends secure, unsecure and timed-unlock commands
' to each ECU of its parent Bank. Save picks a transaction type from the row state, runs PreSave,
' writes the status row and the floor row, then replaces any earlier pending system transaction
' with one built from the property history. AcceptChanges or RejectChanges then commits or
' discards that pending transaction and clears the history. CheckForChanges compares the row
' version with the last one seen to decide whether to raise notifications again. Each command
' method returns quietly when the database can't be reached, demands a ValvivioPrincipal holding a
' role, and saves an attempt transaction.
#Region "Option Statements"

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region "Imports Statements"

Imports System.Data.Common
Imports System.Threading
Imports Valvivio.DAL
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports Valvivio.Enums
Imports GenericToolBox
Imports System.Security

#End Region

<DataContract()>
Public Class Floor
    Inherits TogglableDevice

#Region "Private Variables"

    ''' <summary>
    ''' Holds the system transaction created by the latest Save. The next Save rejects it, and
    ''' AcceptChanges or RejectChanges clears it, so at most one is pending at a time.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Stays at -1 unless the Bank constructor sets it. With -1, the first CheckForChanges treats
    ''' any row version of 0 or more as newer.
    ''' </summary>
    Private _previousRowVersion As Long = -1

    ''' <summary>
    ''' These args instances are shared by the setters and RaisePropertyChangedEvents, so no new
    ''' args object is built for each notification.
    ''' </summary>
    Private PhysicalFloorNumberEventArgs As New PropertyChangedEventArgs("PhysicalFloorNumber")
    Private DestinationFrontOnModeEventArgs As New PropertyChangedEventArgs("DestinationFrontOnMode")
    Private DestinationRearOnModeEventArgs As New PropertyChangedEventArgs("DestinationRearOnMode")
    Private DestinationFrontOffModeEventArgs As New PropertyChangedEventArgs("DestinationFrontOffMode")
    Private DestinationRearOffModeEventArgs As New PropertyChangedEventArgs("DestinationRearOffMode")

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised by RejectChanges when the row is left detached, so listeners can drop a floor that
    ''' was never stored.
    ''' </summary>
    Friend Event FloorRejectedEvent(sender As Floor)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the parent Bank for this floor.
    ''' </summary>
    ''' <returns>Returns a Bank instance.</returns>
    Public Shadows ReadOnly Property Parent() As Bank
        Get
            ' Save and the command methods go through this to reach Parent.ECUs and Parent.Parent.
            Return CType(MyBase.Parent, Bank)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the PhysicalFloorNumber property for this Floor.
    ''' </summary>
    ''' <value>
    ''' The value, if any, for the Floor number the floor occurs on in the building.
    ''' </value>
    ''' <returns>Returns the value set for the Physical Floor Number. If no value has been set a null reference is returned.</returns>
    ''' <remarks>Physical Floor Number can be used to associate the floor against the correct floor of the building.</remarks>
    <DataMember(Name:="PhysicalFloorNumber")>
    Public Property PhysicalFloorNumber() As Integer?
        Get
            ' Return NULL when the value is NULL
            If Not IsDBNull(_row.Item("PhysicalFloorNumber")) Then
                ' A DBNull column maps to Nothing, so a floor with no number returns an empty
                ' Integer?.
                Return CType(_row.Item("PhysicalFloorNumber"), Integer?)
            Else
                Return Nothing
            End If
        End Get
        Set(value As Integer?)
            ' Records the current value before it is overwritten. Save builds its system
            ' transaction only when this history has entries, and the four Destination setters
            ' don't add to it.
            _propertyHistory.Add("PhysicalFloorNumber", PhysicalFloorNumber, Me, False, "", True, Nothing)
            If value Is Nothing Then
                ' Nothing is stored as DBNull so the getter maps it back to Nothing.
                _row.Item("PhysicalFloorNumber") = DBNull.Value
            Else
                _row.Item("PhysicalFloorNumber") = value
            End If
            OnPropertyChanged(PhysicalFloorNumberEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Destination DestinationFrontOnMode mode for the Floor.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Returns the value for the Front On Mode mode.</returns>
    Public Property DestinationFrontOnMode() As Boolean
        Get
            ' The Bank-and-number constructor sets all four mode columns to False, so reads on a
            ' new floor find a Boolean to convert.
            Return CBool(_row.Item("DestinationFrontOnMode"))
        End Get
        Set(value As Boolean)
            _row.Item("DestinationFrontOnMode") = value
            OnPropertyChanged(DestinationFrontOnModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the rear On Mode for the Floor.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Returns the value for the rear On Mode.</returns>
    Public Property DestinationRearOnMode() As Boolean
        Get
            Return CBool(_row.Item("DestinationRearOnMode"))
        End Get
        Set(value As Boolean)
            _row.Item("DestinationRearOnMode") = value
            OnPropertyChanged(DestinationRearOnModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Destination Front Off Mode for the Floor.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Returns the value for the Front Off Mode.</returns>
    Public Property DestinationFrontOffMode() As Boolean
        Get
            Return CBool(_row.Item("DestinationFrontOffMode"))
        End Get
        Set(value As Boolean)
            _row.Item("DestinationFrontOffMode") = value
            OnPropertyChanged(DestinationFrontOffModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Destination rear Off Mode for the Floor.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Returns the value for the rear Off Mode.</returns>
    Public Property DestinationRearOffMode() As Boolean
        Get
            Return CBool(_row.Item("DestinationRearOffMode"))
        End Get
        Set(value As Boolean)
            _row.Item("DestinationRearOffMode") = value
            OnPropertyChanged(DestinationRearOffModeEventArgs)
        End Set
    End Property

#End Region

#Region "Indexers"

    ''' <summary>
    ''' PhysicalFloorNumber yields an empty string here. Every other name goes to the base indexer.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName
                Case "PhysicalFloorNumber"
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(row As DataRow, parentBank As Bank)
        MyBase.New(row, parentBank)
        ' Sets the baseline that CheckForChanges compares against, so a freshly loaded floor
        ' raises no notifications until its version moves.
        _previousRowVersion = OriginalRowVersion
    End Sub

    Protected Friend Sub New(row As DataRow, parentSite As Site)
        ' This constructor leaves _previousRowVersion at -1.
        MyBase.New(row, parentSite)
    End Sub

    Protected Friend Sub New(parentBank As Bank, number As Integer)
        MyBase.New(DAL.Floor.Create(), parentBank, number)
        ' The D2 format pads to two digits. Number 3 gives the resource text followed by " # 03",
        ' and 120 stays "120".
        _row.Item("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("Floor"), number)

        ' floor
        _row.Item("PhysicalFloorNumber") = number
        ' on behavior
        _row.Item("DestinationFrontOnMode") = False
        _row.Item("DestinationRearOnMode") = False
        ' off behavior
        _row.Item("DestinationFrontOffMode") = False
        _row.Item("DestinationRearOffMode") = False
    End Sub

#End Region

#Region "Methods"

#Region "Public Methods"

    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' An unmodified floor passes without running the base checks. The base result counts only
        ' when WasModified is set.
        Return Not WasModified OrElse MyBase.Validate(validationErrors)
    End Function

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        ' Only a new floor is handed to DAL.Floor.Add, after the base PreSave has run.
        If IsNew Then DAL.Floor.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The DAL removes the row first, then the base Delete runs.
        DAL.Floor.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Because this is Shadows, a call made through a base-typed reference runs the base Save, not
    ''' this one.
    ''' </summary>
    Protected Friend Shadows Sub Save(transaction As DbTransaction)
        If WasModified Then
            ' The type is taken from the row state on entry, before PreSave or any DAL call runs.
            ' Detached means Created, Deleted means Deleted, and anything else means Updated.
            Dim transactionType As New SystemTransactionType

            If _row.RowState = DataRowState.Detached Then
                transactionType = SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                transactionType = SystemTransactionType.Deleted
            Else
                transactionType = SystemTransactionType.Updated
            End If

            ' A deleted row skips PreSave and goes straight to the status and floor writes.
            If _row.RowState <> DataRowState.Deleted Then
                PreSave()
            End If

            SaveStatusRow(transaction)

            DAL.Floor.Save(_row, transaction)

            ' A transaction from an earlier Save that was never accepted is rolled back, so
            ' repeated saves leave only the latest one pending.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If
            If _propertyHistory.Count > 0 Then
                ' The transaction is built from the history collected by the setters. It is
                ' attached to the Bank's parent and saved inside the same database transaction.
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Me.Parent.Parent, "", "")
                _savedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' The base receives this floor's own last-seen version. For example, if the stored value
        ' is 5 and OriginalRowVersion is now 7, all notifications fire and 7 is stored; if the
        ' version is still 7, nothing fires.
        MyBase.CheckForChanges(_previousRowVersion)
        If OriginalRowVersion > _previousRowVersion Then
            RaisePropertyChangedEvents()
        End If
        _previousRowVersion = OriginalRowVersion
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' A detached row was never added, so the DAL is not asked to accept it.
        If _row.RowState <> DataRowState.Detached Then DAL.Floor.AcceptChanges(_row)
        ' The history is cleared so the next Save only records changes made after this commit.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' An unchanged row needs no rollback. A detached row was never added, so it is reported as
        ' rejected at once. Otherwise the base rolls back: if that leaves the row detached, it was
        ' a newly added floor and is reported as rejected; if not, notifications are raised for
        ' the restored values.
        If _row.RowState <> DataRowState.Unchanged Then
            If _row.RowState <> DataRowState.Detached Then
                MyBase.RejectChanges()
                If _row.RowState = DataRowState.Detached Then
                    RaiseEvent FloorRejectedEvent(Me)
                Else
                    RaisePropertyChangedEvents()
                End If
            Else
                RaiseEvent FloorRejectedEvent(Me)
            End If
        End If
        ' History and any pending transaction are discarded in every branch, including the
        ' unchanged case.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Sub TimedUnlock(minutes As Integer)
        ' The steps run in order: connection check, role check, range check, one package per ECU,
        ' then one attempt transaction.
        If Not DatabaseState.CanConnect Then Exit Sub

        ' The principal must be a ValvivioPrincipal and hold the role; OrElse skips the role
        ' check for any other principal type.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanTimed") Then
            Throw New SecurityException(Utils.GetResource("CanTimed"))
        End If

        ' The range 2 to 10080 minutes spans two minutes to seven days. Values outside it throw
        ' before any package is sent.
        If minutes < 2 Or minutes > 10080 Then
            Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
        End If

        For Each ecuItem As ECU In Parent.ECUs
            Comms.CreateFloorTimedUnlockPackage(Me, ecuItem, 1, minutes)
        Next ecuItem

        Dim transaction As New SystemTransaction(SystemTransactionType.UnsecureFloorAttempted, "Timed Unsecure Floor Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
        transaction.Save()
    End Sub

    Public Sub TimedUnlock(untilTime As DateTime)
        If Not DatabaseState.CanConnect Then Exit Sub

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanTimed") Then
            Throw New SecurityException(Utils.GetResource("CanTimed"))
        End If

        ' When ArmedStatus is Unknown, nothing is sent and nothing is thrown.
        If Convert.ToInt32(ArmedStatus) <> Enums.ArmedStatus.Unknown Then
            ' The delta is measured from local Now, so untilTime is read as local time.
            Dim delta As TimeSpan = untilTime.Subtract(Now)

            Dim minutes As Integer = 0
            ' Seconds and smaller units are dropped. A target 1 h 30 min 45 s ahead gives 60 + 30
            ' = 90 minutes, and a time already past gives a negative count, which throws.
            minutes = delta.Days * 24 * 60
            minutes += delta.Hours * 60
            minutes += delta.Minutes

            If minutes >= 2 AndAlso minutes <= 10080 Then
                For Each ecuItem As ECU In Parent.ECUs
                    Comms.CreateFloorTimedUnlockPackage(Me, ecuItem, 1, minutes)
                Next ecuItem

                Dim transaction As New SystemTransaction(SystemTransactionType.UnsecureFloorAttempted, "Timed Unsecure Floor Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
                transaction.Save()
            Else
                Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
            End If
        End If
    End Sub

    Public Sub Unsecure()
        If Not DatabaseState.CanConnect Then Exit Sub

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
            Throw New SecurityException(Utils.GetResource("CanDisarm"))
        End If

        For Each ecuItem As ECU In Parent.ECUs
            ' Unsecure passes 1 and Secure passes 0 to the same package builder.
            ' RevertToTimeZoneAssigned uses the same pairing.
            Comms.CreateFloorSecurePackage(Me, ecuItem, 1)
        Next ecuItem

        Dim transaction As New SystemTransaction(SystemTransactionType.UnsecureFloorAttempted, "Unsecure Floor Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
        transaction.Save()
    End Sub

    Public Sub [Secure]()
        If Not DatabaseState.CanConnect Then Exit Sub

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanArm") Then
            Throw New SecurityException(Utils.GetResource("CanArm"))
        End If

        For Each ecuItem As ECU In Parent.ECUs
            ' A package is queued for every ECU of the parent Bank before the single attempt
            ' transaction is saved.
            Comms.CreateFloorSecurePackage(Me, ecuItem, 0)
        Next ecuItem

        Dim transaction As New SystemTransaction(SystemTransactionType.SecureFloorAttempted, "Secure Floor Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
        transaction.Save()
    End Sub

    Public Sub RevertToTimeZoneAssigned()
        If Not DatabaseState.CanConnect Then Exit Sub

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
        End If

        For Each ecuItem As ECU In Parent.ECUs
            ' When no time zone applies, each ECU gets a secure package, and a separate
            ' transaction is saved for each ECU rather than one in total.
            If Object.Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
                Comms.CreateFloorSecurePackage(Me, ecuItem, 0)

                Dim transaction As New SystemTransaction(SystemTransactionType.SecureFloorAttempted, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
                transaction.Save()
            Else
                ' Status entries without a TimeZoneSetting are skipped, and Find returns the first
                ' entry whose zone ID matches, or Nothing.
                Dim lockOrUnlock As TimeZoneStatus = ecuItem.TimeZonesStatus.ToList.Find(Function(tz) tz.TimeZoneSetting IsNot Nothing AndAlso tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)

                ' A True status sends 1 with an unsecure record, and False sends 0 with a secure
                ' record. An ECU with no matching entry gets no package and no transaction.
                If lockOrUnlock IsNot Nothing AndAlso lockOrUnlock.Status Then
                    Comms.CreateFloorSecurePackage(Me, ecuItem, 1)
                    Dim transaction1 As New SystemTransaction(SystemTransactionType.UnsecureFloorAttempted, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
                    transaction1.Save()
                ElseIf lockOrUnlock IsNot Nothing AndAlso Not lockOrUnlock.Status Then
                    Comms.CreateFloorSecurePackage(Me, ecuItem, 0)
                    Dim transaction2 As New SystemTransaction(SystemTransactionType.SecureFloorAttempted, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), Parent.Parent, "", Nothing)
                    transaction2.Save()
                End If
            End If
        Next ecuItem
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' The base notifications fire first, then the five floor columns. CheckForChanges and
        ' RejectChanges both rely on this to refresh bound views.
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(PhysicalFloorNumberEventArgs)
        OnPropertyChanged(DestinationFrontOnModeEventArgs)
        OnPropertyChanged(DestinationRearOnModeEventArgs)
        OnPropertyChanged(DestinationFrontOffModeEventArgs)
        OnPropertyChanged(DestinationRearOffModeEventArgs)
    End Sub

#End Region

#End Region

End Class

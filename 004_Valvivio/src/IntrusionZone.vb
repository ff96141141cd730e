Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A zone (sensor) of an intrusion panel. Its status is an IntrusionZoneStatus; on a Maxsys or
''' XR550 panel it can be bypassed and unbypassed.
''' </summary>
Public Class IntrusionZone
    Inherits TogglableDevice

    ''' <summary>
    ''' The audit record written by the last Save. A second Save before AcceptChanges rejects it
    ''' first, so only the newest record stays pending, and AcceptChanges or RejectChanges settle it
    ''' together with the zone.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' One shared instance, used by the IsActive setter and by RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly IsActiveEventArgs As New PropertyChangedEventArgs("IsActive")

    Public Overloads ReadOnly Property Parent() As ICU
        Get
            ' Narrows the base Parent to ICU. DirectCast throws InvalidCastException if the parent
            ' is not an ICU.
            Return DirectCast(MyBase.Parent, ICU)
        End Get
    End Property

    Public Property IsActive() As Boolean
        Get
            ' A deleted row cannot be read in its current version, and a null column counts as
            ' inactive, so both give False instead of throwing.
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("IsActive")) Then Return False
            Return CBool(_row("IsActive"))
        End Get
        Set(ByVal value As Boolean)
            ' The old value is recorded before the new one is written, so the audit record built
            ' in Save holds the before value.
            _propertyHistory.Add("IsActive", IsActive, Me, False, "", True, Nothing)
            _row("IsActive") = value
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The zone's state as the panel reports it.
    ''' </summary>
    Public Overrides Property Status() As [Enum]
        Get
            ' A missing status row, a deleted one or a null Status all read as NotSet, so a zone
            ' the panel has not reported on still has a status.
            If StatusRow Is Nothing OrElse StatusRow.RowState = DataRowState.Deleted OrElse IsDBNull(StatusRow("Status")) Then Return IntrusionZoneStatus.NotSet
            Return CType(CInt(StatusRow("Status")), IntrusionZoneStatus)
        End Get
        Set(ByVal value As [Enum])
            MyBase.Status = value
        End Set
    End Property

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ICU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new zone of the panel, named after its number; the first zone starts active.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ICU, ByVal number As Integer)
        ' A fresh row from the DAL; Panel_ID ties it to this panel.
        MyBase.New(DAL.IntrusionZone.Create(), parent, number)
        _row("Panel_ID") = parent.ID
        ' Only zone 1 starts active. For example, a list created with count 3 has zone 1 active
        ' and zones 2 and 3 inactive.
        _row("IsActive") = (number = 1)
        ' D2 pads the number to two digits: number 7 gives the resource text followed by " # 07",
        ' and 123 stays "123".
        _row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("IntrusionZone"), number)
    End Sub

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        ' Runs after the base PreSave; Save calls it only for rows that are not deleted.
        DAL.IntrusionZone.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The row goes to the DAL before the base Delete runs; Save later chooses the audit action
        ' from the row's state.
        DAL.IntrusionZone.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed zone and its status row, with an audit record of its changes.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        ' An unchanged zone writes nothing, not even an audit record.
        If Not WasModified Then Return
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim action As SystemTransactionType
        ' The action is chosen before PreSave runs. A row never added to a table is Detached (a
        ' new zone), a deleted one is Deleted, and anything else counts as an update.
        If _row.RowState = DataRowState.Detached Then
            action = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            action = SystemTransactionType.Deleted
        Else
            action = SystemTransactionType.Updated
        End If

        ' Deleted rows skip PreSave, so they are not handed to DAL.IntrusionZone.Add again.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.IntrusionZone.Save(_row, transaction)
        ' The status row is written in the same transaction as the zone row, so both commit or
        ' roll back together.
        SaveStatusRow(transaction)

        ' There is an audit record only when a setter logged history. DirectCast throws if the
        ' panel's parent is not a Site.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(action, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Notifies only when the row's original version is newer than the given maximum: for
        ' example, 120 against 100 raises the events, and 100 against 100 does not.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' A detached (never added) row has nothing in the DAL table to accept.
        If _row.RowState <> DataRowState.Detached Then DAL.IntrusionZone.AcceptChanges(_row)
        ' The history is cleared so the next save's audit record starts empty.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        ' A detached row, such as a new zone, raises no events after the reject.
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' Adds IsActive to the base notifications.
        OnPropertyChanged(IsActiveEventArgs)
    End Sub

    ''' <summary>
    ''' Bypasses the zone, so the panel ignores it. Needs CanDisarm.
    ''' </summary>
    Public Sub Bypass()
        ' With no database connection the call does nothing at all: no role check, no package and
        ' no record.
        If Not DAL.DatabaseState.CanConnect Then Exit Sub
        ' The principal must be a ValvivioPrincipal; any other principal fails even if it is in
        ' the CanDisarm role.
        If Not (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm")) Then
            Throw New Security.SecurityException(Utils.GetResource("CanDisarm"))
        End If
        ' The package is built before the record is saved, so if it throws no record is written.
        ' The record logs an attempt, not a confirmed bypass.
        Comms.CreateByPassZonePackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.DisArmed, "Bypass Intrusion Zone Attempted", New List(Of Object)(New Object() {Me}), DirectCast(Parent.Parent, Site), "", Nothing)
        st.Save()
    End Sub

    ''' <summary>
    ''' Ends the bypass of the zone. Needs CanArm.
    ''' </summary>
    Public Sub Unbypass()
        ' Same steps as Bypass, but it checks CanArm, builds the unbypass package and records an
        ' Armed attempt.
        If Not DAL.DatabaseState.CanConnect Then Exit Sub
        If Not (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanArm")) Then
            Throw New Security.SecurityException(Utils.GetResource("CanArm"))
        End If
        Comms.CreateUnByPassZonePackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.Armed, "Unbypass Intrusion Zone Attempted", New List(Of Object)(New Object() {Me}), DirectCast(Parent.Parent, Site), "", Nothing)
        st.Save()
    End Sub

End Class

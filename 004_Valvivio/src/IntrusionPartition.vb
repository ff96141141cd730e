Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A partition of a DSC or DMP intrusion panel: a part of the premises armed and disarmed as one.
''' Its armed status is an IntrusionPartitionStatus.
''' </summary>
Public Class IntrusionPartition
    Inherits TogglableDevice

    Private _savedSystemTransaction As SystemTransaction = Nothing

    Public Overloads ReadOnly Property Parent() As ICU
        Get
            Return DirectCast(MyBase.Parent, ICU)
        End Get
    End Property

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Panel)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new partition of the panel, named after its number.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ICU, ByVal number As Integer)
        MyBase.New(DAL.IntrusionPartition.Create(), parent, number)
        _row("Panel_ID") = parent.ID
        _row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("IntrusionPartition"), number)
    End Sub

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.IntrusionPartition.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.IntrusionPartition.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed partition and its status row, with an audit record of its changes.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim action As SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            action = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            action = SystemTransactionType.Deleted
        Else
            action = SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.IntrusionPartition.Save(_row, transaction)
        SaveStatusRow(transaction)

        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(action, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.IntrusionPartition.AcceptChanges(_row)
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
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Arms the partition; withMasterCode arms it with the master user's code where the panel
    ''' takes one (not when left out, as for the package). Needs CanArm.
    ''' </summary>
    Public Sub Arm(Optional ByVal withMasterCode As Boolean = False)
        If Not DAL.DatabaseState.CanConnect Then Exit Sub
        If Not (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanArm")) Then
            Throw New Security.SecurityException(Utils.GetResource("CanArm"))
        End If
        Comms.CreateArmPartitionPackage(Me, withMasterCode)
        Dim st As New SystemTransaction(SystemTransactionType.Armed, "Arm Intrusion Partition Attempted", New List(Of Object)(New Object() {Me}), DirectCast(Parent.Parent, Site), "", Nothing)
        st.Save()
    End Sub

    ''' <summary>
    ''' Disarms the partition. Needs CanDisarm.
    ''' </summary>
    Public Sub Disarm()
        If Not DAL.DatabaseState.CanConnect Then Exit Sub
        If Not (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm")) Then
            Throw New Security.SecurityException(Utils.GetResource("CanDisarm"))
        End If
        Comms.CreateDisarmPartitionPackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.DisArmed, "Disarm Intrusion Partition Attempted", New List(Of Object)(New Object() {Me}), DirectCast(Parent.Parent, Site), "", Nothing)
        st.Save()
    End Sub

End Class

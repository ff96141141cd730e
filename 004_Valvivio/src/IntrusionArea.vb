' Wraps a DataRow for one intrusion area of an ICU panel, exposing IsActive with change tracking
' and persisting through DAL.IntrusionArea. Save classifies the row as created, deleted or updated
' from its RowState, calls PreSave for new or modified rows, writes the row and status row, then
' builds a SystemTransaction from the recorded property history. AcceptChanges or RejectChanges is
' then expected to commit or roll back both the row and that saved transaction, and clears the
' history. Arm and Disarm check connectivity and role, queue a comms package and log a
' transaction.
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.DAL
Imports Valvivio.Enums

Public Class IntrusionArea
    Inherits TogglableDevice


    ''' <summary>
    ''' Shadows the base Parent by casting it to ICU; both constructors take an ICU, so the cast
    ''' matches how instances are built here.
    ''' </summary>
    Public Overloads ReadOnly Property Parent() As ICU
        Get
            Return DirectCast(MyBase.Parent, ICU)
        End Get
    End Property

#Region "Trouble Status Property (for storing ICU-LCM Trouble Status)"

    Private Property TroubleStatus() As [Enum]
        Get
            Return _TroubleStatus
        End Get
        Set(value As [Enum])
            _TroubleStatus = value
        End Set
    End Property
    Private _TroubleStatus As [Enum]

#End Region

#Region "IsActive Property"
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredIsActive")>
    Public Property IsActive As Boolean
        Get
            Return _row("IsActive")
        End Get
        Set(value As Boolean)
            ' The getter is read before the row is overwritten, so the old value is recorded in
            ' the history that Save later turns into a SystemTransaction.
            _propertyHistory.Add("IsActive", IsActive, Me, False, "", True, Nothing)

            _row("IsActive") = value

            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' One shared instance is reused for every IsActive notification.
    ''' </summary>
    Protected Shared ReadOnly IsActiveEventArgs As New Global.System.ComponentModel.PropertyChangedEventArgs("IsActive")
#End Region

    Protected Friend Sub New(row As DataRow, parent As ICU)
        MyBase.New(row, parent)
    End Sub


    ''' <summary>
    ''' Builds a new detached row; only area number 1 starts active. With a resource text R and
    ''' number 3, the name becomes "R # 03" because of the D2 format.
    ''' </summary>
    Protected Friend Sub New(parent As ICU, number As Integer)
        MyBase.New(DAL.IntrusionArea.Create(), parent, number)
        _row("Panel_ID") = parent.ID
        If number = 1 Then
            _row("IsActive") = True
        Else
            _row("IsActive") = False
        End If
        _row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("IntrusionArea"), number)
    End Sub

    Friend Overloads Sub PreSave()
        MyBase.PreSave()
        DAL.IntrusionArea.Add(_row)

    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.IntrusionArea.Delete(_row)
        MyBase.Delete()
    End Sub

    Protected Friend Overloads Sub Save(transaction As Global.System.Data.Common.DbTransaction)
        Dim action As SystemTransactionType = Nothing

        ' A row never added to its table is still Detached, which marks a first save.
        If _row.RowState = DataRowState.Detached Then
            action = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            action = SystemTransactionType.Deleted
        Else
            action = SystemTransactionType.Updated
        End If


        'reject changes before saving
        'in case we are trying again after deadlock
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        ' PreSave adds the row through DAL.IntrusionArea.Add, so it runs only for detached or
        ' modified rows, never for deleted or unchanged ones.
        If _row.RowState <> DataRowState.Deleted AndAlso Not _row.RowState = DataRowState.Unchanged Then
            PreSave()
        End If

        DAL.IntrusionArea.Save(_row, transaction)
        SaveStatusRow(transaction)

        ' The transaction is kept in _savedSystemTransaction so a later AcceptChanges or
        ' RejectChanges can finalize or undo it.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(action, New List(Of Object)(New Object() {Me}), _propertyHistory, DirectCast(Parent.Parent, Site), "Access Control Unit: " & Parent.Name, "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)


        ' Refreshes bindings only when OriginalRowVersion exceeds maxRowVersion; an equal or lower
        ' version does nothing.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Sub RejectChanges()


        ' After the base rollback a row still Detached was never stored, so AreaRejected tells the
        ' owner to drop it; otherwise listeners are refreshed with the restored values.
        If Not _row.RowState = DataRowState.Unchanged Then
            MyBase.RejectChanges()
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent AreaRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

    End Sub

    Friend Overrides Sub AcceptChanges()

        MyBase.AcceptChanges()

        ' A detached row is not passed to the DAL.
        If _row.RowState <> DataRowState.Detached Then
            DAL.IntrusionArea.AcceptChanges(_row)
        End If

        _propertyHistory.Clear()


        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

    End Sub
    Friend Event AreaRejected(item As IntrusionArea)
    Private _savedSystemTransaction As SystemTransaction = Nothing


    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(IsActiveEventArgs)
    End Sub

    ''' <summary>
    ''' Returns silently without a database connection; throws SecurityException when the principal
    ''' is not a ValvivioPrincipal or lacks CanArm. The transaction is saved after the arm package
    ''' is created.
    ''' </summary>
    Public Sub Arm()
        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If


        ' The role alone is not enough; the principal must also be a ValvivioPrincipal.
        If Not (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanArm")) Then
            Throw New Security.SecurityException(Utils.GetResource("CanArm"))
        End If

        Comms.CreateArmAreaPackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.CommandToIntrusionAreaSucceeded, "Arm Intrusion Area Attempted", New List(Of Object)(New Object() {Me}), DirectCast(Parent.Parent, Site), "", Nothing)
        st.Save()
    End Sub

    ''' <summary>
    ''' Same flow as Arm, checking the CanDisarm role and creating the disarm package.
    ''' </summary>
    Public Sub Disarm()
        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If

        If Not (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm")) Then
            Throw New Security.SecurityException(Utils.GetResource("CanDisarm"))
        End If

        Comms.CreateDisarmAreaPackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.DisarmCommandToIntrusionAreaSucceeded, "Disarm Intrusion Area Attempted", New List(Of Object)(New Object() {Me}), DirectCast(Parent.Parent, Site), "", Nothing)
        st.Save()
    End Sub

End Class

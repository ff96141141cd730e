Imports System.ComponentModel
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.Enums

''' <summary>
''' An input of an ACU: its schedule mode (whether the schedule drives the input or the input the
''' schedule) and the auxiliary output it switches. Armed is its normal state, Disarmed shunted.
''' </summary>
Public Class Input
    Inherits TogglableDevice

    ''' <summary>
    ''' Audit record written by the last Save, kept until AcceptChanges or RejectChanges.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _assignedOutput As AuxiliaryOutput

    Protected Shared ReadOnly ModeEventArgs As New PropertyChangedEventArgs("Mode")
    Protected Shared ReadOnly AssignedOutputEventArgs As New PropertyChangedEventArgs("AssignedOutput")

#Region " properties "

    Public Property Mode() As InputTimeZoneMode
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Mode")) Then Return InputTimeZoneMode.TimeZoneToInput
            Return CType(CInt(_row("Mode")), InputTimeZoneMode)
        End Get
        Set(ByVal value As InputTimeZoneMode)
            _propertyHistory.Add("Mode", Mode, Me, False, "", True, Nothing)
            _row("Mode") = value
            OnPropertyChanged(ModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The auxiliary output of the same panel that the input switches; Nothing when none is.
    ''' </summary>
    Public Property AssignedOutput() As AuxiliaryOutput
        Get
            If _assignedOutput Is Nothing AndAlso _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AssignedOutput_ID")) Then
                _assignedOutput = Parent.AuxiliaryOutputs.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("AssignedOutput_ID")))
            End If
            Return _assignedOutput
        End Get
        Set(ByVal value As AuxiliaryOutput)
            _propertyHistory.Add("AssignedOutput", AssignedOutput, Me, False, "", True, Nothing)
            _assignedOutput = value
            _row("AssignedOutput_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            OnPropertyChanged(AssignedOutputEventArgs)
        End Set
    End Property

    Public Shadows ReadOnly Property Parent() As ACU
        Get
            Return CType(MyBase.Parent, ACU)
        End Get
    End Property

#End Region

#Region " Not Externally Creatable "

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new input of the panel, named after its number, driven by its schedule.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ACU, ByVal number As Integer)
        MyBase.New(DAL.Input.Create, parent, number)
        _row("Panel_ID") = parent.ID
        _row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("Input"), number)
        _row("Mode") = InputTimeZoneMode.TimeZoneToInput
    End Sub

#End Region

#Region " Storage "

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Input.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.Input.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed input and its status row, with an audit record of its changes.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' Read before PreSave puts the row into its table.
        Dim transactionType As SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.Input.Save(_row, transaction)
        SaveStatusRow(transaction)

        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(MyBase.Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        MyBase.CheckForChanges(maxRowVersion)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.Input.AcceptChanges({_row})
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        _assignedOutput = Nothing
        OnPropertyChanged(ModeEventArgs)
        OnPropertyChanged(AssignedOutputEventArgs)
    End Sub

#End Region

#Region " public interface "

    ''' <summary>
    ''' Shunts an armed input or unshunts a shunted one: the panel gets the new state of all its
    ''' inputs. Needs CanDisarm to shunt and CanArm to unshunt.
    ''' </summary>
    Public Sub Shunt()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim shunting As Boolean = ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString
        Dim role As String = If(shunting, "CanDisarm", "CanArm")
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole(role) Then
            Throw New SecurityException(Utils.GetResource(role))
        End If
        Comms.CreateInputShuntPackage(Me)
        Dim transaction As New SystemTransaction(If(shunting, SystemTransactionType.DisArmed, SystemTransactionType.Armed), "Shunt Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
        transaction.Save()
    End Sub

    ''' <summary>
    ''' Brings the input back to the state its schedule calls for: armed while the schedule is off,
    ''' shunted while it is on, armed when it has none. Nothing is sent when it is in that state.
    ''' </summary>
    Public Sub RevertToTimeZoneAssigned()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
        End If

        Dim shouldBeArmed As Boolean = True
        If Not Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
            Dim tz As TimeZoneStatus = Parent.TimeZonesStatus.ToList.Find(Function(tz1) tz1.TimeZoneSetting IsNot Nothing AndAlso tz1.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
            If tz Is Nothing Then Return
            shouldBeArmed = Not tz.Status
        End If

        If (ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString) <> shouldBeArmed Then
            Comms.CreateInputShuntPackage(Me)
            Dim transaction As New SystemTransaction(If(shouldBeArmed, SystemTransactionType.Armed, SystemTransactionType.DisArmed), "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
            transaction.Save()
        End If
    End Sub

#End Region

End Class

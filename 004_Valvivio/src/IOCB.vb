Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.Enums

''' <summary>
''' An input or an output of the IOCB cards of an ACU (up to 64 of each), with its timer. Outputs
''' can be toggled and, when an IOCB rule gives them manual pulse control, pulsed.
''' </summary>
Public Class IOCB
    Inherits TogglableDevice

    Private _savedSystemTransaction As SystemTransaction = Nothing

    Protected Shared ReadOnly TimerEventArgs As New PropertyChangedEventArgs("Timer")
    Private TimerValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Timer"}

#Region " properties "

    ''' <summary>
    ''' The IOCB's timer, sent to the panel as one byte.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredTimer", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(0, 255, ErrorMessageResourceName:="RequiredTimer", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Timer() As Integer
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Timer")) Then Return 0
            Return CInt(_row("Timer"))
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, TimerValidationContext)
            _propertyHistory.Add("Timer", Timer, Me, False, "", True, Nothing)
            _row("Timer") = value
            OnPropertyChanged(TimerEventArgs)
        End Set
    End Property

    Public ReadOnly Property Type() As IOCBType
        Get
            Return CType(CInt(_row("Type", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))), IOCBType)
        End Get
    End Property

    Public Shadows ReadOnly Property Parent() As ACU
        Get
            Return CType(MyBase.Parent, ACU)
        End Get
    End Property

    ''' <summary>
    ''' True for an output that an IOCB rule sets to manual pulse control.
    ''' </summary>
    Public ReadOnly Property CanManuallyPulse() As Boolean
        Get
            Return Type = IOCBType.Output AndAlso Not IsNew AndAlso DAL.IOCB.CanManuallyPulse(ID)
        End Get
    End Property

#End Region

#Region " Not Externally Creatable "

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new IOCB input or output of the panel, named after its number.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ACU, ByVal type As IOCBType, ByVal number As Integer)
        MyBase.New(DAL.IOCB.Create, parent, number)
        _row("Panel_ID") = parent.ID
        _row("Type") = type
        _row("Timer") = 0
        _row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource(If(type = IOCBType.Input, "IOCBInput", "IOCBOutput")), number)
    End Sub

#End Region

#Region " Storage "

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.IOCB.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.IOCB.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed IOCB and its status row, with an audit record of its changes.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim transactionType As SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.IOCB.Save(_row, transaction)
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
        If _row.RowState <> DataRowState.Detached Then DAL.IOCB.AcceptChanges({_row})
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
        OnPropertyChanged(TimerEventArgs)
    End Sub

#End Region

#Region " public interface "

    ''' <summary>
    ''' Switches an armed IOCB off or a disarmed one on. Needs CanDisarm or CanArm.
    ''' </summary>
    Public Sub Toggle()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim disarming As Boolean = ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString
        Dim role As String = If(disarming, "CanDisarm", "CanArm")
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole(role) Then
            Throw New SecurityException(Utils.GetResource(role))
        End If
        Comms.CreateIOCBTogglePackage(Me)
        Dim transaction As New SystemTransaction(If(disarming, SystemTransactionType.DisArmed, SystemTransactionType.Armed), "Toggle Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
        transaction.Save()
    End Sub

    ''' <summary>
    ''' Pulses an output under manual pulse control. Needs CanPulse.
    ''' </summary>
    Public Sub Pulse()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanPulse") Then
            Throw New SecurityException(Utils.GetResource("CanPulse"))
        End If
        Comms.CreateIOCBPulsePackage(Me)
        Dim transaction As New SystemTransaction(SystemTransactionType.Pulse, "Pulse Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
        transaction.Save()
    End Sub

    ''' <summary>
    ''' Brings the IOCB back to the state its schedule calls for: on while the schedule is on, off
    ''' otherwise or without one. Nothing is sent when it is in that state.
    ''' </summary>
    Public Sub RevertToTimeZoneAssigned()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
        End If

        Dim shouldBeArmed As Boolean = False
        If Not Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
            Dim tz As TimeZoneStatus = Parent.TimeZonesStatus.ToList.Find(Function(tz1) tz1.TimeZoneSetting IsNot Nothing AndAlso tz1.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
            If tz Is Nothing Then Return
            shouldBeArmed = tz.Status
        End If

        If (ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString) <> shouldBeArmed Then
            Comms.CreateIOCBTogglePackage(Me)
            Dim transaction As New SystemTransaction(If(shouldBeArmed, SystemTransactionType.Armed, SystemTransactionType.DisArmed), "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
            transaction.Save()
        End If
    End Sub

#End Region

End Class

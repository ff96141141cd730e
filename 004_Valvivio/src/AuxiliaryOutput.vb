' Models an auxiliary output on an ACU panel, whose parent is cast to Site, with a validated
' OffName and relay commands. The OffName setter validates the value, records the old value in
' _propertyHistory, writes the row and notifies bindings. Save writes the row and then its status
' row. If history exists, it then creates and saves a SystemTransaction, kept in
' _savedSystemTransaction. A later AcceptChanges or RejectChanges settles that transaction and
' clears the history, so each Save is expected to be followed by one of them. FlipRelay and
' RevertToTimeZoneAssigned check database connectivity and the caller's role before sending a
' relay package and logging an Armed or DisArmed transaction.
Imports System.IO.Ports
Imports System.Text
Imports System.ComponentModel
Imports System.Threading
Imports GTI
Imports Valvivio.Enums
Imports System.Security
Imports GtiDataAccessLayer
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Public Class AuxiliaryOutput
    Inherits TogglableDevice

    ''' <summary>
    ''' Holds the transaction from the last Save until AcceptChanges or RejectChanges settles it. A
    ''' repeated Save rejects the held one before creating another.
    ''' </summary>
    Dim _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' A single shared args instance is reused for every OffName notification.
    ''' </summary>
    Protected Shared ReadOnly OffNameEventArgs As New PropertyChangedEventArgs("OffName")

#Region " properties "

    'Unique = site +panelnumber + aux number
    <Required(ErrorMessageResourceName:="RequiredOffName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), StringLength(50, ErrorMessageResourceName:="LengthOffName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property OffName() As String
        Get
            Return _row("OffName").ToString
        End Get
        Set(ByVal value As String)
            ' ValidateProperty throws when the value breaks the Required or 50-character rule, so
            ' an invalid name never reaches the history or the row.
            Validator.ValidateProperty(value, Me.OffNameValidationContext)
            ' The current value is read before the row is overwritten, so the history keeps the
            ' old name.
            Me._propertyHistory.Add("OffName", Me.OffName, Me, False, "", True, Nothing)
            Me._row("OffName") = value
            Me.OnPropertyChanged(OffNameEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' The setter reuses this per-instance context, while the indexer below builds its own.
    ''' </summary>
    Private OffNameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OffName"}

    Public Shadows ReadOnly Property Parent() As ACU
        Get
            Return CType(MyBase.Parent, ACU)
        End Get
    End Property

#End Region

#Region " IDataErrorInfo "
    ''' <summary>
    ''' Returns an empty string when OffName is valid, or every validation message joined with line
    ''' breaks; other property names go to the base implementation.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                Case "OffName"
                    ' An ArgumentException raised during validation is swallowed, leaving the
                    ' result empty.
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        ' TryValidateProperty collects failures into results instead of throwing.
                        Validator.TryValidateProperty(Me.OffName, context, results)
                        If results.Count > 0 Then
                            Dim compositeResults As New StringBuilder
                            For Each vr As ValidationResult In results
                                compositeResults.AppendLine(vr.ErrorMessage)
                            Next
                            result = compositeResults.ToString
                        End If
                    Catch ex As ArgumentException
                        'ignore
                    End Try
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property

#End Region

#Region " Not Externally Creatable "
    '''<exclude/>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
        MyBase.New(row, parent)
        'Not creatable.
    End Sub

    '''<exclude/>
    Protected Friend Sub New(ByVal parent As ACU, ByVal number As UInt32)
        ' The DAL supplies the row, and the defaults are then written into it.
        MyBase.New(Valvivio.DAL.AuxiliaryOutput.Create, parent, number)
        'If you change any of these defaults, you will also need to change AuxiliaryOutput.Create in the DAL.
        Me._row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("AuxiliaryOutputOn"), number)
        Me._row("Panel_ID") = parent.ID
        ' Format D2 pads the number to two digits, so number 7 gives the resource text followed by
        ' " # 07", while 123 stays "123".
        Me._row("OffName") = String.Format("{0} # {1:D2}", Utils.GetResource("AuxiliaryOutputOff"), number)
    End Sub
#End Region

#Region " Storage "

    ''' <summary>
    ''' Declared Shadows rather than Overrides, so a call made through a base-typed reference runs
    ''' only the base PreSave. The Save below calls this version.
    ''' </summary>
    Protected Shadows Sub PreSave()
        MyBase.PreSave()
        Valvivio.DAL.AuxiliaryOutput.Add(Me._row)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The DAL delete runs before the base class's Delete.
        Valvivio.DAL.AuxiliaryOutput.Delete(Me._row)
        MyBase.Delete()
    End Sub

#End Region

#Region " Friend Shared "

    ''' <summary>
    ''' Shadows the base Save, so only callers holding an AuxiliaryOutput reference reach this
    ''' logic. Unmodified outputs write nothing, not even a transaction.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        'Here we are checking if the record has been modified. If yes, we reject the changes when creating new systemtransaction.
        'If the record has not been modified then we will not insert a new record in the system transaction table.  
        If Me.WasModified Then
            ' A transaction left by an earlier Save that was not accepted is rolled back so it is
            ' not logged twice.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If

            Dim transactionType As SystemTransactionType
            transactionType = Nothing

            ' The type is decided from the row state before PreSave and the DAL save act on the
            ' row: detached gives Created, deleted gives Deleted, and anything else gives Updated.
            If Me._row.RowState = DataRowState.Detached Then
                transactionType = SystemTransactionType.Created
            ElseIf Me._row.RowState = DataRowState.Deleted Then
                transactionType = SystemTransactionType.Deleted
            Else
                transactionType = SystemTransactionType.Updated
            End If

            ' Deleted rows skip PreSave, so they are not added to the DAL table again.
            If Me._row.RowState <> DataRowState.Deleted Then PreSave()
            Valvivio.DAL.AuxiliaryOutput.Save(Me._row, transaction)
            'reminder:  TimeZone.AuxiliaryOutput_ID is the foreign key.  So, I can't save the status until the AuxiliaryOutput has been saved.
            Me.SaveStatusRow(transaction)

            'The entire list of modified columns is tracked in the property history.
            'these are only values relevent to this time period.  Do not compare to Orig values.
            If _propertyHistory.Count > 0 Then
                ' The accumulated property history becomes the transaction's detail, logged
                ' against the ACU's parent site.
                Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
                _savedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

#End Region

#Region " Friend "

    ''' <summary>
    ''' Bound properties are refreshed when this row's stored version is newer than the given
    ''' maximum; for example, 12 against 10 raises the events, while 10 against 10 does not.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        MyBase.CheckForChanges(maxRowVersion)
        If Me.OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' Only rows attached to a table are accepted in the DAL.
        If Me._row.RowState <> DataRowState.Detached Then Valvivio.DAL.AuxiliaryOutput.AcceptChanges(Me._row)
        Me._propertyHistory.Clear()
        'Detaches the systemtransaction entry.
        If _savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.AcceptChanges()
            Me._savedSystemTransaction = Nothing
        End If

    End Sub

#End Region

#Region " base overrides "

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' The reverted row values are pushed to bindings before the history and the pending
        ' transaction are discarded.
        RaisePropertyChangedEvents()

        Me._propertyHistory.Clear()
        'Detaches the systemtransaction entry.
        If _savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.RejectChanges()
            Me._savedSystemTransaction = Nothing
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' Adds OffName to the base notifications so a full refresh includes it.
        OnPropertyChanged(OffNameEventArgs)
    End Sub

#End Region

#Region " public interface "

    ''' <summary>
    ''' Without database connectivity the method returns silently. The required role depends on the
    ''' current state: an armed output needs CanDisarm, and any other state needs CanArm.
    ''' </summary>
    Public Sub FlipRelay()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        If Convert.ToInt32(Me.ArmedStatus) = Enums.ArmedStatus.Armed Then
            If (Not (TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal)) OrElse (Not Thread.CurrentPrincipal.IsInRole("CanDisarm")) Then
                Throw New SecurityException(Utils.GetResource("CanDisarm"))
            End If
        Else
            If (Not (TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal)) OrElse (Not Thread.CurrentPrincipal.IsInRole("CanArm")) Then
                Throw New SecurityException(Utils.GetResource("CanArm"))
            End If
        End If
        ' The package is built before anything is logged, so a failure here leaves no transaction
        ' behind.
        Comms.CreateAuxOutputFlipRelayPackage(Me)
        Dim transaction As SystemTransaction
        ' The log records the requested opposite state as an attempt, not a confirmed change:
        ' armed is logged as DisArmed, and otherwise as Armed.
        If Convert.ToInt32(Me.ArmedStatus) = Enums.ArmedStatus.Armed Then
            'if we are here; then:
            'the aux is armed and the user wants to disarm it.
            transaction = New SystemTransaction(SystemTransactionType.DisArmed, "Flip Relay Attempted", New List(Of Object) From {Me}, CType(Me.Parent.Parent, Site), "", Nothing)
            transaction.Save()
        Else
            'The reverse:  aux is disarmed and the user wants to arm it.
            transaction = New SystemTransaction(SystemTransactionType.Armed, "Flip Relay Attempted", New List(Of Object) From {Me}, CType(Me.Parent.Parent, Site), "", Nothing)
            transaction.Save()
        End If
    End Sub

    ''' <summary>
    ''' Without the CanRevertToSchedule role this throws. With a NotApplicable schedule and a
    ''' disarmed output, it flips the relay and logs Armed; otherwise it follows the assigned time
    ''' zone's status.
    ''' </summary>
    Public Sub RevertToTimeZoneAssigned()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        If TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            Dim transaction As SystemTransaction
            If (Equals(AssignedTimeZone, TimeZone.NotApplicable) And Convert.ToInt32(ArmedStatus) = Enums.ArmedStatus.Disarmed) Then
                Comms.CreateAuxOutputFlipRelayPackage(Me)
                transaction = New SystemTransaction(SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Me.Parent.Parent, Site), "", Nothing)
                transaction.Save()
            Else
                ' Status entries without a TimeZoneSetting are skipped. If no entry matches the
                ' assigned zone, nothing is sent or logged.
                Dim tz As TimeZoneStatus = Me.Parent.TimeZonesStatus.ToList.Find(Function(tz1) tz1.TimeZoneSetting IsNot Nothing AndAlso tz1.TimeZoneSetting.TimeZone.ID = Me.AssignedTimeZone.ID)
                If tz IsNot Nothing Then
                    ' A True status flips the relay and logs DisArmed unless the output is already
                    ' armed; a False status flips it and logs Armed unless it is already disarmed.
                    If tz.Status Then
                        If Convert.ToInt32(ArmedStatus) <> Enums.ArmedStatus.Armed Then
                            Comms.CreateAuxOutputFlipRelayPackage(Me)
                            transaction = New SystemTransaction(SystemTransactionType.DisArmed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Me.Parent.Parent, Site), "", Nothing)
                            transaction.Save()
                        End If
                    Else
                        If Convert.ToInt32(ArmedStatus) <> Enums.ArmedStatus.Disarmed Then
                            Comms.CreateAuxOutputFlipRelayPackage(Me)
                            transaction = New SystemTransaction(SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Me.Parent.Parent, Site), "", Nothing)
                            transaction.Save()
                        End If
                    End If
                End If
            End If
        Else
            Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
        End If
    End Sub
#End Region

End Class

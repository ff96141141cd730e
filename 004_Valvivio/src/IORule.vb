Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

''' <summary>
''' A global IO rule of an ACU: an input of the panel (a door, an input or an IOCB input) drives
''' an output (an auxiliary output or an IOCB output) of an ACU of the site, the output panel.
''' </summary>
Public Class IORule
    Inherits UniqueBase

    ''' <summary>
    ''' Cache of the device resolved from Input_ID; RaisePropertyChangedEvents empties it, so it is
    ''' looked up again after reloads and rejects.
    ''' </summary>
    Private _input As Device
    Private _output As Device
    Private _outputPanel As ACU
    ''' <summary>
    ''' Audit record of the last Save, committed by AcceptChanges and rolled back by RejectChanges
    ''' or a later Save.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Protected Shared ReadOnly InputEventArgs As New PropertyChangedEventArgs("Input")
    Protected Shared ReadOnly OutputEventArgs As New PropertyChangedEventArgs("Output")
    Protected Shared ReadOnly OutputPanelEventArgs As New PropertyChangedEventArgs("OutputPanel")

#Region " properties "

    Public Shadows ReadOnly Property Parent() As ACU
        Get
            Return CType(MyBase.Parent, ACU)
        End Get
    End Property

    ''' <summary>
    ''' The door, input or IOCB input of the panel that drives the rule.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredIORuleInput", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Input() As Device
        Get
            ' Resolved once from the row and then cached; while the ID matches no device, the
            ' lookup is repeated on each read.
            If _input Is Nothing AndAlso _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Input_ID")) Then
                Dim id As Guid = CType(_row("Input_ID"), Guid)
                ' Searched in this order: doors, inputs, IOCB inputs; the first device with the ID
                ' is taken.
                _input = FindDevice(id, Parent.Doors, Parent.Inputs, Parent.IOCBInputs)
            End If
            Return _input
        End Get
        Set(ByVal value As Device)
            ' The old value is taken through the getter, which may first resolve it from the row.
            _propertyHistory.Add("Input", Input, Me, False, "", True, Nothing)
            ' Cache and row are set together, so later reads need no lookup.
            _input = value
            _row("Input_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            OnPropertyChanged(InputEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The ACU whose output the rule drives.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredIORuleOutputPanel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property OutputPanel() As ACU
        Get
            If _outputPanel Is Nothing AndAlso _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("OutputPanel_ID")) Then
                ' Any ACU among the site's panels can be the output panel, including the rule's
                ' own.
                _outputPanel = CType(Parent.Parent, Site).Panels.OfType(Of ACU).FirstOrDefault(Function(p) Object.Equals(p.ID, _row("OutputPanel_ID")))
            End If
            Return _outputPanel
        End Get
        Set(ByVal value As ACU)
            _propertyHistory.Add("OutputPanel", OutputPanel, Me, False, "", True, Nothing)
            _outputPanel = value
            _row("OutputPanel_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            ' An output of the panel left behind no longer belongs to the rule.
            If Output IsNot Nothing AndAlso (value Is Nothing OrElse Not Object.Equals(Output.Parent, value)) Then Output = Nothing
            ' When the output was cleared above, its setter has already added its own history
            ' entry and raised its own event before this one.
            OnPropertyChanged(OutputPanelEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The auxiliary output or IOCB output of the output panel that the rule drives.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredIORuleOutput", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Output() As Device
        Get
            ' The output is only looked up within the output panel, so without one it stays
            ' Nothing even when Output_ID is set.
            If _output Is Nothing AndAlso _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Output_ID")) AndAlso OutputPanel IsNot Nothing Then
                Dim id As Guid = CType(_row("Output_ID"), Guid)
                ' Auxiliary outputs are searched before IOCB outputs.
                _output = FindDevice(id, OutputPanel.AuxiliaryOutputs, OutputPanel.IOCBOutputs)
            End If
            Return _output
        End Get
        Set(ByVal value As Device)
            _propertyHistory.Add("Output", Output, Me, False, "", True, Nothing)
            _output = value
            _row("Output_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            OnPropertyChanged(OutputEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Lists that are Nothing are skipped, and the first list holding the ID decides. For example,
    ''' an ID held only by an IOCB input is missed in Doors and Inputs and returned from IOCBInputs;
    ''' an ID found nowhere gives Nothing.
    ''' </summary>
    Private Shared Function FindDevice(ByVal id As Guid, ByVal ParamArray lists() As IEnumerable(Of Device)) As Device
        For Each list As IEnumerable(Of Device) In lists
            If list Is Nothing Then Continue For
            Dim found As Device = list.FirstOrDefault(Function(d) d.ID.Equals(id))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

#End Region

#Region " Not Externally Creatable "

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new rule of the panel, whose outputs it drives until another output panel is chosen.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(DAL.IORule.Create, parent)
        _row("Panel_ID") = parent.ID
        ' Only the panel IDs are set; Input_ID and Output_ID stay empty until an input and an
        ' output are chosen.
        _row("OutputPanel_ID") = parent.ID
    End Sub

#End Region

#Region " Storage "

    Protected Friend Overrides Sub Delete()
        DAL.IORule.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed rule, with an audit record of its changes.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        ' Without modifications, nothing is written and no audit record is made.
        If Not WasModified Then Return
        ' A pending record from an earlier Save that was not accepted is rolled back, so only this
        ' save's record remains.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim transactionType As Enums.SystemTransactionType
        ' The row state decides the audit type before the row is written: a detached row was never
        ' added, so the rule is new.
        If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        ' PreSave and Add apply only to a rule that stays; a deleted one is written as a delete
        ' alone.
        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
            DAL.IORule.Add(_row)
        End If
        DAL.IORule.Save(_row, transaction)

        ' The audit record lists the changed properties and is written in the same transaction as
        ' the rule.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Raises the change events when the stored row version is past maxRowVersion, so bound
        ' views reread Input, OutputPanel and Output.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        ' Only a rule whose row is still in a table announces its restored values.
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' The caches are emptied before the events are raised, so handlers that read the
        ' properties resolve them afresh from the row.
        _input = Nothing
        _output = Nothing
        _outputPanel = Nothing
        OnPropertyChanged(InputEventArgs)
        OnPropertyChanged(OutputPanelEventArgs)
        OnPropertyChanged(OutputEventArgs)
    End Sub

#End Region

End Class

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' The rule of one IOCB input of an ACU (its primary input): in which mode it drives an IOCB
''' output, optionally combined with a second IOCB input through an operator. The panel keeps one
''' rule for each IOCB input.
''' </summary>
Public Class IOCBRule
    Inherits UniqueBase

    ''' <summary>
    ''' The audit record written by the last Save; it stays pending until AcceptChanges commits it,
    ''' or RejectChanges or the next Save rolls it back.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Validation context naming Mode, so the attributes on Mode are checked against each value the
    ''' setter receives.
    ''' </summary>
    Private ModeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}

    ''' <summary>
    ''' Shared event arguments, one per property, reused by the setters and by
    ''' RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly ModeEventArgs As New PropertyChangedEventArgs("Mode")
    Protected Shared ReadOnly InputOperatorEventArgs As New PropertyChangedEventArgs("InputOperator")
    Protected Shared ReadOnly SecondaryInputEventArgs As New PropertyChangedEventArgs("SecondaryInput")
    Protected Shared ReadOnly OutputEventArgs As New PropertyChangedEventArgs("Output")

#Region " properties "

    Public Shadows ReadOnly Property Parent() As ACU
        Get
            Return CType(MyBase.Parent, ACU)
        End Get
    End Property

    Public ReadOnly Property PrimaryInput() As IOCB
        Get
            ' Looked up by ID among the panel's IOCB inputs on each read, so it follows the list
            ' as it is refreshed; Nothing when the stored ID is not in the list.
            Return FindIOCB(Parent.IOCBInputs, "PrimaryInput_ID")
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredIOCBRuleMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(IOCBRuleMode), ErrorMessageResourceName:="RequiredIOCBRuleMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Mode() As IOCBRuleMode
        Get
            ' A deleted row's current values cannot be read, so a deleted rule or an empty column
            ' reads as NotUsed.
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Mode")) Then Return IOCBRuleMode.NotUsed
            Return CType(CInt(_row("Mode")), IOCBRuleMode)
        End Get
        Set(ByVal value As IOCBRuleMode)
            ' A value that fails the Required or EnumDataType check throws here, before the
            ' history or the row is touched.
            Validator.ValidateProperty(value, ModeValidationContext)
            ' The old value is read before the row is written, so the history keeps what the rule
            ' held before the edit.
            _propertyHistory.Add("Mode", Mode, Me, False, "", True, Nothing)
            _row("Mode") = value
            OnPropertyChanged(ModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' How the second input combines with the primary one; Clear removes the second input.
    ''' </summary>
    Public Property InputOperator() As InputOperator
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("InputOperator")) Then Return InputOperator.NotUsed
            Return CType(CInt(_row("InputOperator")), InputOperator)
        End Get
        Set(ByVal value As InputOperator)
            _propertyHistory.Add("InputOperator", InputOperator, Me, False, "", True, Nothing)
            ' Clear is never stored: the row gets NotUsed, and a second input that is set is
            ' dropped through its own setter. That setter adds a second history entry, so clearing
            ' an operator with a second input set records two changes.
            If value = InputOperator.Clear Then
                _row("InputOperator") = InputOperator.NotUsed
                If SecondaryInput IsNot Nothing Then SecondaryInput = Nothing
            Else
                _row("InputOperator") = value
            End If
            OnPropertyChanged(InputOperatorEventArgs)
        End Set
    End Property

    Public Property SecondaryInput() As IOCB
        Get
            Return FindIOCB(Parent.IOCBInputs, "SecondaryInput_ID")
        End Get
        Set(ByVal value As IOCB)
            _propertyHistory.Add("SecondaryInput", SecondaryInput, Me, False, "", True, Nothing)
            ' Nothing is stored as DBNull, which FindIOCB reads back as no input.
            _row("SecondaryInput_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            OnPropertyChanged(SecondaryInputEventArgs)
        End Set
    End Property

    Public Property Output() As IOCB
        Get
            Return FindIOCB(Parent.IOCBOutputs, "Output_ID")
        End Get
        Set(ByVal value As IOCB)
            _propertyHistory.Add("Output", Output, Me, False, "", True, Nothing)
            _row("Output_ID") = If(value Is Nothing, DBNull.Value, CObj(value.ID))
            OnPropertyChanged(OutputEventArgs)
        End Set
    End Property

    Private Function FindIOCB(ByVal list As IOCBList, ByVal column As String) As IOCB
        ' Nothing when there is no list, the row is deleted or the column is empty; otherwise the
        ' item whose ID equals the stored Guid, or Nothing if none does.
        If list Is Nothing OrElse _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row(column)) Then Return Nothing
        Return list.FirstOrDefault(Function(x) Object.Equals(x.ID, _row(column)))
    End Function

#End Region

#Region " Not Externally Creatable "

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new, unused rule of the primary input, pointing at the output.
    ''' </summary>
    Protected Friend Sub New(ByVal primaryInput As IOCB, ByVal output As IOCB)
        ' The data layer builds the row from both IOCBs, and the rule belongs to the primary
        ' input's panel.
        MyBase.New(DAL.IOCBRule.Create(primaryInput, output), primaryInput.Parent)
        ' Mode and operator are written explicitly, so the new rule starts unused.
        _row("Mode") = IOCBRuleMode.NotUsed
        _row("InputOperator") = InputOperator.NotUsed
    End Sub

#End Region

#Region " Storage "

    Protected Friend Overrides Sub Delete()
        DAL.IOCBRule.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed rule, with an audit record of its changes.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        ' Without modifications nothing is written and no audit record is made.
        If Not WasModified Then Return
        ' A record kept from an earlier Save that was never accepted is rolled back first, so a
        ' repeated Save leaves only one pending record.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim transactionType As SystemTransactionType
        ' A detached row was never added to the table, so the rule is new; the type is fixed
        ' before the row is written.
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' A deleted row is only written as a delete; PreSave and Add are for rows that stay.
        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
            DAL.IOCBRule.Add(_row)
        End If
        DAL.IOCBRule.Save(_row, transaction)

        ' The audit record is made only when the property history holds entries.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' When the stored row version is past maxRowVersion, change events are raised so that
        ' bound views reread the rule. With the default -1 passed by ChildList.CheckForChanges,
        ' any version of 0 or more does so.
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
        ' Only a rule whose row is still in a table announces its restored values; a detached one
        ' raises nothing.
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ModeEventArgs)
        OnPropertyChanged(InputOperatorEventArgs)
        OnPropertyChanged(SecondaryInputEventArgs)
        OnPropertyChanged(OutputEventArgs)
    End Sub

#End Region

End Class

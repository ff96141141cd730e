Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A camera (channel) of a video device, shown by its number on the recorder.
''' </summary>
Public Class Camera
    Inherits Device

    ''' <summary>
    ''' Holds the audit record written by the last Save until AcceptChanges or RejectChanges settles
    ''' it. A repeated Save rejects the pending record first, so at most one record is outstanding
    ''' at a time.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' One shared args object serves every camera, so raising the Type change allocates nothing.
    ''' </summary>
    Protected Shared ReadOnly TypeEventArgs As New PropertyChangedEventArgs("Type")

    Public Property Type() As CameraTypeEnum
        Get
            ' A deleted DataRow throws when its current values are read, so a deleted row, like a
            ' null column, reads as Analog.
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Type")) Then Return CameraTypeEnum.Analog
            Return CType(CInt(_row("Type")), CameraTypeEnum)
        End Get
        Set(ByVal value As CameraTypeEnum)
            ' The old value is recorded before the column is overwritten, so the audit history
            ' keeps what Type was.
            _propertyHistory.Add("Type", Type, Me, False, "", True, Nothing)
            _row("Type") = value
            OnPropertyChanged(TypeEventArgs)
        End Set
    End Property

    Public Shadows ReadOnly Property Parent() As VideoDevice
        Get
            Return CType(MyBase.Parent, VideoDevice)
        End Get
    End Property

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As VideoDevice)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new camera of the device, named after its number.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As VideoDevice, ByVal number As Integer)
        ' The new row stays detached until it is saved, and Save treats that state as a creation.
        MyBase.New(DAL.Camera.Create, parent, number)
        _row("VideoDevice_ID") = parent.ID
        _row("Type") = CameraTypeEnum.Analog
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("Camera"), number)
    End Sub

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Camera.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.Camera.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed camera, with an audit record of its changes.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        ' An unchanged camera writes neither a row nor an audit record.
        If Not WasModified Then Return
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim transactionType As SystemTransactionType
        ' The kind of audit record is read from the row state before PreSave and DAL.Camera.Save
        ' run.
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' A deleted row skips PreSave, so it is never passed to DAL.Camera.Add.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.Camera.Save(_row, transaction)
        SaveStatusRow(transaction)

        ' If no property changes were recorded, no audit record is created.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Events fire only when the stored version is newer. For example, version 12 against a
        ' maximum of 10 raises them, but 10 against 10 does not.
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
        ' A camera that was never saved has no listeners to refresh.
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TypeEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class

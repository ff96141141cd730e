Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A floor mask of a KONE elevator panel (CA150EVKX): whether the panel's floor is connected.
''' </summary>
Public Class KONEMask
    Inherits UniqueBase

    ''' <summary>
    ''' One shared instance, used by the State setter and by RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly StateEventArgs As New PropertyChangedEventArgs("State")

    Public Shadows ReadOnly Property Parent() As ECU
        Get
            ' Narrows the base Parent to ECU. The cast throws InvalidCastException if the parent
            ' is not an ECU.
            Return CType(MyBase.Parent, ECU)
        End Get
    End Property

    ''' <summary>
    ''' The number of the floor the mask is for.
    ''' </summary>
    Public ReadOnly Property FloorNumber() As Integer
        Get
            ' A deleted row can only be read in its Original version, so the floor number comes
            ' from there; any other row uses the default version.
            Return CInt(_row("FloorNumber", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)))
        End Get
    End Property

    ''' <summary>
    ''' Whether the floor is connected (served) or disconnected.
    ''' </summary>
    Public Property State() As State
        Get
            ' The same rule applies to State: a deleted mask reports the state it had before it
            ' was deleted.
            If _row.RowState = DataRowState.Deleted Then Return CType(CInt(_row("State", DataRowVersion.Original)), State)
            Return CType(CInt(_row("State")), State)
        End Get
        Set(ByVal value As State)
            ' The old state is logged before the new one is written.
            _propertyHistory.Add("State", State, Me, False, "", True, Nothing)
            _row("State") = value
            OnPropertyChanged(StateEventArgs)
        End Set
    End Property

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ECU)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Sub New(ByVal parent As ECU, ByVal floorNumber As Integer, ByVal state As State)
        ' A fresh row from the DAL; Panel_ID ties it to the panel.
        MyBase.New(DAL.KONEMask.Create(), parent)
        _row("Panel_ID") = parent.ID
        _row("FloorNumber") = floorNumber
        _row("State") = state
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.KONEMask.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed mask in the transaction.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        ' An unchanged mask writes nothing.
        If Not WasModified Then Return
        ' A deleted mask skips PreSave and Add, so only DAL.KONEMask.Save writes the deletion.
        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
            DAL.KONEMask.Add(_row)
        End If
        DAL.KONEMask.Save(_row, transaction)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Notifies only when the row's original version is newer than the given maximum: for
        ' example, 120 against 100 raises the events, and 100 against 100 does not.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' A detached row, such as a new mask, raises no events after the reject.
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' Adds State to the base notifications.
        OnPropertyChanged(StateEventArgs)
    End Sub

End Class

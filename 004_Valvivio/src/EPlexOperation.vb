' Wraps one data row describing a device transaction and exposes its creation time, operation
' type, status, door and gateway as read-only properties. ID and status are copied from the row
' when the object is built. Status is re-read only when StatusChanged is called, which then queues
' a PropertyChanged notification through MTDispatchHelper. Door and gateway are looked up on first
' access and cached once found. Equality compares only the ID.
Imports System.ComponentModel
Imports System.Security
Imports GenericToolBox

Public Class EPlexOperation
    Inherits Base
    Implements INotifyPropertyChanged, IEquatable(Of EPlexOperation)
#Region " Variables "
    Private _status As Enums.EPlexOperationStatus
    Private _door As EPlexDoor
    Private _gate As Gateway
    Private _id As Long

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
    Protected Shared ReadOnly DateCreatedEventArgs As New PropertyChangedEventArgs("DateCreated")
#End Region 'Variables
#Region " Properties "

    Public ReadOnly Property ID As Long
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property DateCreated As Date
        Get
            ' A detached row or a DBNull value gives Nothing, the default Date; otherwise the
            ' stored UTC time is converted with ConvertDateFromUTCDate.
            Return If((_row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(_row("TransactionDateTime"))), ConvertDateFromUTCDate(CDate(_row("TransactionDateTime"))), Nothing)
        End Get
    End Property
    Public ReadOnly Property Type As Enums.EPlexOperation
        Get
            ' Falls back to 0 when the row is detached or the column is null.
            Return If((_row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(_row("OperationID"))), CType(CInt(_row("OperationID")), Enums.EPlexOperation), 0)
        End Get
    End Property
    Public ReadOnly Property Status As Enums.EPlexOperationStatus
        Get
            Return _status
        End Get
    End Property
    Public ReadOnly Property Door As EPlexDoor
        Get
            ' The search walks the current principal's sites and door groups, matching on the
            ' Guid. The DirectCast needs Thread.CurrentPrincipal to be a ValvivioPrincipal. A miss
            ' leaves _door as Nothing, so the search runs again on the next access.
            If _door Is Nothing AndAlso Not IsDBNull(_row("EPlexDoor_ID")) Then
                _door = (From s In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites, dg In s.DoorGroups
                        Where dg.AssignedDoors IsNot Nothing
                        From e In dg.AssignedDoors
                        Where e.ID = CType(_row("EPlexDoor_ID"), Guid)
                        Select e).FirstOrDefault
            End If
            Return _door
        End Get
    End Property
    Public ReadOnly Property Gateway As Gateway
        Get
            If _gate Is Nothing Then
                ' Only a found gateway is cached; when nothing matches, the search repeats on each
                ' access.
                _gate = (From x In ApplicationSettings.Gateways
                         Where Object.Equals(x.ID, _row("Gateway_ID"))
                         Select x).FirstOrDefault
            End If
            Return _gate
        End Get
    End Property
#End Region 'Properties
#Region " constructor / destructor "

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        ' These are snapshots. Later edits to the row do not show in ID or Status until
        ' StatusChanged re-reads the status.
        _id = CLng(_row("TransactionDeviceID"))
        _status = CType(CInt(_row("TransactionStatusID")), Enums.EPlexOperationStatus)
    End Sub

#End Region 'constructor / destructor
#Region " friend & protected methods "

    Protected Friend Sub StatusChanged()
        _status = CType(CInt(_row("TransactionStatusID")), Enums.EPlexOperationStatus)
        OnPropertyChanged(StatusEventArgs)
    End Sub

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is queued with BeginInvoke rather than raised inline, so handlers may run
        ' after this method returns.
        MTDispatchHelper.BeginInvoke(New Action(Sub() RaiseEvent PropertyChanged(Me, e)))
    End Sub

#End Region 'friend & protected methods
#Region "IEquatable"

    Public Overloads Function Equals(ByVal other As EPlexOperation) As Boolean Implements IEquatable(Of EPlexOperation).Equals
        ' Two instances are equal whenever their IDs match, whatever their rows contain.
        Return ID = other.ID
    End Function
    Public Overloads Overrides Function Equals(ByVal other As Base) As Boolean
        ' TryCast returns Nothing for any other Base type, so such comparisons give False.
        Dim e As EPlexOperation = TryCast(other, EPlexOperation)
        Return e IsNot Nothing AndAlso ID = e.ID
    End Function

#End Region

End Class

' Keeps an observable collection of EPlexOperation objects in step with the data layer. A
' constructor loads the starting items, either all operations or one gateway's, and subscribes to
' the matching shared OperationChanged event. Row actions from that event are routed to add,
' remove or status-update handlers, and a status update raises StatusChanged. Refresh and Delete
' act on the same source, chosen by whether a gateway was passed in. Dispose unsubscribes from
' that event so the shared event stops holding and updating the list.
Imports System.ComponentModel
Imports System.Security
Imports GenericToolBox

Public Class EPlexOperationList
    Inherits HelperClasses.MTObservableCollection(Of EPlexOperation)
    Implements IDisposable
#Region " Variables "
    Protected Shared ReadOnly TotalPendingEventArgs As New PropertyChangedEventArgs("TotalPending")

    Public Event PropertyChanged As PropertyChangedEventHandler
    Public Delegate Sub PropertyChangedEventHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    Public Event StatusChanged As StatusChangedEventHandler
    Public Delegate Sub StatusChangedEventHandler(ByVal Operation As EPlexOperation)


    ''' <summary>
    ''' Holds the gateway when one is passed to the constructor and Nothing otherwise. Refresh,
    ''' Delete and Dispose use it to choose the data source.
    ''' </summary>
    Private _parent As Object
#End Region 'Variables
#Region " constructor / destructor "

    Public Sub New()
        MyBase.New(DAL.EPlexOperation.GetOperations)
        AddHandler DAL.EPlexOperation.OperationChanged, AddressOf OperationChanged
    End Sub
    Public Sub New(ByVal gate As Gateway)
        MyBase.New(DAL.GatewayEPlexOperation.GetOperations(gate))
        _parent = gate
        AddHandler DAL.GatewayEPlexOperation.OperationChanged, AddressOf OperationChanged
    End Sub

#End Region 'constructor / destructors
#Region " Private Methods "

    Private Sub OperationAdded(ByVal row As DataRow)
        ' An ID already in the list is skipped. For example, an Add followed by a Commit for the
        ' same row leaves one item, not two.
        If Me.Items.ToList.FindIndex(Function(x) x.ID = row("TransactionDeviceID")) = -1 Then
            Dim item As New EPlexOperation(row)
            If item IsNot Nothing Then Add(item)
        End If
    End Sub
    Private Sub OperationRemoved(ByVal row As DataRow)
        ' Matches by ID. When no item matches, nothing happens.
        Dim item As EPlexOperation = Me.Items.FirstOrDefault(Function(x) x.ID = row("TransactionDeviceID"))
        If item IsNot Nothing Then Remove(item)
    End Sub
    Private Sub OperationChanged(ByVal e As DataRowChangeEventArgs)
        ' Rows in the Detached or Deleted state are dropped here, before any action is dispatched.
        If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted Then
            Select Case e.Action
                Case DataRowAction.Add, DataRowAction.Commit
                    OperationAdded(e.Row)
                Case DataRowAction.Delete
                    OperationRemoved(e.Row)
                Case DataRowAction.Change
                    ' Resolves to the overload that takes a DataRow, not to this event handler.
                    OperationChanged(e.Row)
            End Select
        End If
    End Sub
    Private Sub OperationChanged(ByVal row As DataRow)
        Dim i As Integer = Me.Items.ToList.FindIndex(Function(x) x.ID = row("TransactionDeviceID"))
        If i >= 0 And i < Items.Count Then
            Dim item As EPlexOperation = Items(i)
            ' Compares the item's cached status with the row's current value. Only a difference
            ' makes the item re-read its status and fire both notifications, so edits to other
            ' columns raise nothing.
            If item.Status <> DirectCast(row("TransactionStatusID"), Enums.EPlexOperation) Then
                item.StatusChanged()
                RaiseEvent StatusChanged(item)
            End If
        End If
    End Sub

#End Region 'Private Methods
#Region " Public Methods "

    ''' <summary>
    ''' Nothing here touches the collection directly. Repopulated rows reach it only through the
    ''' OperationChanged handler.
    ''' </summary>
    Public Sub Refresh()
        If TypeOf _parent Is Gateway Then
            DAL.GatewayEPlexOperation.OperationsPopulate(DirectCast(_parent, Gateway).ID, True)
        Else
            DAL.EPlexOperation.OperationsPopulate(True)
        End If
    End Sub

    Public Sub Delete()
        ' The caller must be a ValvivioPrincipal in the "Master" role. Otherwise a
        ' SecurityException is thrown before anything is deleted.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New SecurityException
        Try
            If TypeOf _parent Is Gateway Then DAL.GatewayEPlexOperation.Delete(DirectCast(_parent, Gateway)) Else DAL.EPlexOperation.Delete()
            ' Once the rows are deleted, a SystemTransaction records the action with this list as
            ' the affected object.
            Dim st As New SystemTransaction(Enums.SystemTransactionType.EPlexOperationDelete,
                                                     "Delete E-Plex Operations", New List(Of Object)({Me}), Nothing, "", Nothing)
            st.Save()
        Catch ex As Exception
            ' Failures are logged and not rethrown, so the caller gets no sign that the deletion
            ' failed.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try
    End Sub

#End Region 'Public Methods
#Region "IDisposable"

    Private disposedValue As Boolean 'To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If TypeOf _parent Is Gateway Then
                    ' This must remove the same shared event that the constructor subscribed to.
                    ' If it did not, the event would keep the list alive and go on updating it.
                    RemoveHandler Valvivio.DAL.GatewayEPlexOperation.OperationChanged, AddressOf OperationChanged
                Else
                    RemoveHandler Valvivio.DAL.EPlexOperation.OperationChanged, AddressOf OperationChanged
                End If
            End If
        End If
        ' The flag is set after the first call, so any later Dispose call does nothing.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

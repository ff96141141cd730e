Imports System.Data.Common
Imports System.Security

''' <summary>
''' The names the installation gives to event types. Names removed from the list are deleted with
''' the next Save; names added unsaved leave again on RejectChanges.
''' </summary>
Public Class CustomTransactionNameList
    Inherits RemovableItemList(Of CustomTransactionName)

    Protected Friend Sub New()
        MyBase.New(LoadNames())
    End Sub

    Private Shared Function LoadNames() As IEnumerable(Of CustomTransactionName)
        DAL.CustomTransactionName.Populate()
        Return (From row As DataRow In DAL.CustomTransactionName.Rows() Select New CustomTransactionName(row)).ToList()
    End Function

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _deletedItems.Count > 0 OrElse Me.Items.Any(Function(x) x.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' A new name for the event type of the device type, named after the event type until it is
    ''' renamed. An event type that has a name already is refused with an ArgumentException.
    ''' </summary>
    Public Function Create(ByVal deviceType As Enums.DeviceType, ByVal transactionType As [Enum]) As CustomTransactionName
        Dim code As Integer = Convert.ToInt32(transactionType)
        If Me.Items.Any(Function(x) x.DeviceType = deviceType AndAlso Convert.ToInt32(x.TransactionType) = code) Then
            Throw New ArgumentException(String.Format("{0} {1} {2}", Utils.GetEnumResource(deviceType), Utils.GetResource("HasEventSettingFor"), Utils.GetEnumResource(transactionType)))
        End If

        Dim deleted As CustomTransactionName = _deletedItems.FirstOrDefault(Function(x) x.DeviceType = deviceType AndAlso Convert.ToInt32(x.TransactionType) = code)
        Dim item As CustomTransactionName
        If deleted IsNot Nothing Then
            ' Bringing back a name removed since the last save withdraws its delete.
            deleted.RejectChanges()
            _deletedItems.Remove(deleted)
            item = deleted
        Else
            item = New CustomTransactionName(DAL.CustomTransactionName.Create(code, deviceType))
            item.Name = Utils.GetEnumResource(transactionType)
        End If
        Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Writes the deleted, new and renamed names in one transaction; needs the Edit-EventSettings
    ''' role.
    ''' </summary>
    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-EventSettings") Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each item As CustomTransactionName In _deletedItems.Concat(Me.Items)
                        item.Save(transaction)
                    Next
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using

        AcceptChanges()
    End Sub

    ''' <summary>
    ''' Reloads the names: those gone from the database leave the list, new ones join it.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        DAL.CustomTransactionName.Populate(keepChanges)

        _refreshing = True
        Try
            For Each item As CustomTransactionName In Me.Items.ToList()
                If item._row.RowState = DataRowState.Detached Then Remove(item)
            Next
            For Each row As DataRow In DAL.CustomTransactionName.Rows().ToList()
                If Not Me.Items.Any(Function(x) x._row Is row) Then Add(New CustomTransactionName(row))
            Next
        Finally
            _refreshing = False
        End Try
    End Sub

End Class

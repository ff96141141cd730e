Imports System.ComponentModel

''' <summary>
''' An action an event setting runs when one of its events comes in: a command, a map, an e-mail or
''' a video. Each kind keeps its row in its own table and is linked to the setting through a link
''' table; the time zone limits when the action runs.
''' </summary>
Public MustInherit Class EventAction
    Inherits UniqueBase

    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")

    ''' <summary>
    ''' Raised when a part of the action other than its own row changes, such as the people an
    ''' e-mail goes to.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    Private _linkRow As DataRow

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

#Region "Properties"

    ''' <summary>
    ''' The time zone the action is bound to; Nothing when it runs at all times.
    ''' </summary>
    Public Property TimeZone() As TimeZone
        Get
            If IsDBNull(_row("TimeZone_ID")) Then Return Nothing
            Return ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
        End Get
        Set(ByVal value As TimeZone)
            _propertyHistory.Add("TimeZone", TimeZone, Me, False, "", True, Nothing)
            _row("TimeZone_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The row that links the action to its setting; a new action gets a new one.
    ''' </summary>
    Friend ReadOnly Property LinkRow() As DataRow
        Get
            If _linkRow Is Nothing Then
                Dim settingsID As Guid = DirectCast(Parent, TransactionSettings).ID
                _linkRow = FindLinkRow(settingsID)
                If _linkRow Is Nothing Then _linkRow = CreateLinkRow(settingsID)
            End If
            Return _linkRow
        End Get
    End Property

#End Region

#Region "Data layer"

    Protected MustOverride Function FindLinkRow(ByVal transactionSettingsID As Guid) As DataRow
    Protected MustOverride Function CreateLinkRow(ByVal transactionSettingsID As Guid) As DataRow
    Protected MustOverride Sub SaveLinkRow(ByVal transaction As Common.DbTransaction)
    ''' <summary>
    ''' Writes the action's own row (and what belongs to it) in the transaction.
    ''' </summary>
    Friend MustOverride Sub Save(ByVal transaction As Common.DbTransaction)

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the action and then its link; a deleted action loses its link first in memory, so
    ''' both deletes reach the database.
    ''' </summary>
    Friend Sub SaveWithLink(ByVal transaction As Common.DbTransaction)
        ' An unsaved action that was removed again has left its table: nothing to write.
        If _row.RowState = DataRowState.Detached Then Return
        PreSave()
        Save(transaction)
        SaveLinkRow(transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.Common.DeleteRow(LinkRow)
        MyBase.Delete()
    End Sub

    Friend Overrides Sub AcceptChanges()
        DAL.Common.AcceptChanges(LinkRow)
        MyBase.AcceptChanges()
    End Sub

    Public Overrides Sub RejectChanges()
        DAL.Common.RejectChanges(LinkRow)
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Sub OnItemChanged()
        RaiseEvent ItemChanged(Me)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub

#End Region

End Class

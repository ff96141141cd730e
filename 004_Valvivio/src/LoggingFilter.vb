Imports System.ComponentModel

''' <summary>
''' The time zone during which the events of a setting are recorded only, not shown.
''' </summary>
Public Class LoggingFilter
    Inherits UniqueBase

    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")

    ''' <summary>
    ''' Raised when the filter's time zone changes.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.LoggingFilter.Create(parentTransactionSettings.ID), parentTransactionSettings)
    End Sub

    ''' <summary>
    ''' Nothing when the events are never recorded only.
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
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        DAL.LoggingFilter.Save(_row, transaction)
    End Sub

    ''' <summary>
    ''' Reloads the setting's filter row; with keepChanges the local edits stay.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        Dim currentRowVersion As Long = OriginalRowVersion
        DAL.LoggingFilter.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
        If _row.RowState <> DataRowState.Detached Then CheckForChanges(currentRowVersion)
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub

End Class

Imports System.ComponentModel
Imports System.Data.Common
Imports System.Threading

''' <summary>
''' An operator's response to an event: the comment he leaves on it, with who wrote it last and
''' when. It is saved with its event (Transaction.Save). The shared functions are the event
''' searches of the response page.
''' </summary>
Public Class TransactionResponse
    Inherits UniqueBase

    Protected Shared ReadOnly CommentEventArgs As New PropertyChangedEventArgs("Comment")
    Protected Shared ReadOnly LastUpdateEventArgs As New PropertyChangedEventArgs("LastUpdate")
    Protected Shared ReadOnly LastUpdateByEventArgs As New PropertyChangedEventArgs("LastUpdateBy")

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Transaction)
        MyBase.New(row, parent)
    End Sub

#Region "Properties"

    Public Property Comment() As String
        Get
            Return If(IsDBNull(_row("Comment")), String.Empty, CStr(_row("Comment")))
        End Get
        Set(ByVal value As String)
            _row("Comment") = value
            OnPropertyChanged(CommentEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' When the response was last saved, in local time; Nothing until it is.
    ''' </summary>
    Public ReadOnly Property LastUpdate() As DateTime?
        Get
            If IsDBNull(_row("LastUpdate")) Then Return Nothing
            Return Utils.ConvertDateFromUTCDate(CDate(_row("LastUpdate")))
        End Get
    End Property

    ''' <summary>
    ''' The user who last saved the response, among the users the signed-in user sees; Nothing until
    ''' it is saved.
    ''' </summary>
    Public ReadOnly Property LastUpdateBy() As ValvivioPrincipal
        Get
            If IsDBNull(_row("LastUpdateBy")) Then Return Nothing
            Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            If current Is Nothing Then Return Nothing
            If current.ID.Equals(_row("LastUpdateBy")) Then Return current
            Return current.Principals.FirstOrDefault(Function(p) p.ID.Equals(_row("LastUpdateBy")))
        End Get
    End Property

#End Region

#Region "Saving"

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        PreSave()
        DAL.TransactionResponse.Save(_row, transaction)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        RaisePropertyChangedEvents()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(CommentEventArgs)
        OnPropertyChanged(LastUpdateEventArgs)
        OnPropertyChanged(LastUpdateByEventArgs)
    End Sub

#End Region

#Region "Searches"

    ''' <summary>
    ''' The events of the signed-in user's sites that match the response page's search: the open
    ''' ones (isNew) or those from fromDate to toDate, of the event class generalType, narrowed to a
    ''' site, panel, device type, device name and event type when given (Guid.Empty, -1 and 0 mean
    ''' any); newest first.
    ''' </summary>
    Public Shared Function GetTransactions(ByVal isNew As Boolean, ByVal fromDate As DateTime?, ByVal toDate As DateTime?, ByVal siteID As Guid, ByVal panelID As Guid,
                                           ByVal deviceType As Enums.DeviceType, ByVal deviceName As String, ByVal transactionType As Enums.TransactionType,
                                           ByVal generalType As Integer) As List(Of Transaction)
        Return DAL.TransactionResponse.GetTransactions(DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal), isNew, fromDate, toDate, siteID, panelID,
                                                       deviceType, deviceName, transactionType, generalType)
    End Function

    ''' <summary>
    ''' Completes every open event (new or on hold) of the site in the signed-in user's name.
    ''' </summary>
    Public Shared Sub ClearAllAlarms(ByVal siteID As Guid)
        DAL.TransactionResponse.ClearAllAlarms(siteID, DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Identity.Name)
    End Sub

#End Region

End Class

Imports System.ComponentModel
Imports System.Windows.Data

''' <summary>
''' Live transactions of one site, or of all the user's sites while no Site is selected, filtered by
''' the selected panel. The column positions are kept here so the status layout can save them.
''' </summary>
Friend Class OnlineTransactionsViewModel
    Implements INotifyPropertyChanged, IDisposable

#Region "Fields"

    Private _selectedSite As Object
    Private _selectedPanel As Object
    Private _selectedTimeZone As TimeZoneInfo = TimeZoneInfo.Local
    Private _showPhoto As Boolean
    Private _transactionList As TransactionList
    Private _transactions As ICollectionView

#End Region

#Region "Constructor"

    Public Sub New()
        LoadTransactions()
    End Sub

#End Region

#Region "Properties"

    Public Property Title As Object

    ''' <summary>
    ''' A Site shows that site's transactions; anything else (the all-sites item, Nothing) shows
    ''' those of every site of the user. The panel selection belongs to the old site and is cleared.
    ''' </summary>
    Public Property SelectedSite As Object
        Get
            Return _selectedSite
        End Get
        Set(value As Object)
            _selectedSite = value
            _selectedPanel = Nothing
            LoadTransactions()
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    ''' <summary>
    ''' A Panel keeps only its transactions; anything else keeps all.
    ''' </summary>
    Public Property SelectedPanel As Object
        Get
            Return _selectedPanel
        End Get
        Set(value As Object)
            _selectedPanel = value
            _transactions.Refresh()
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    ''' <summary>
    ''' The time zone the dates are shown in (see DateTimeConverter).
    ''' </summary>
    Public Property SelectedTimeZone As TimeZoneInfo
        Get
            Return _selectedTimeZone
        End Get
        Set(value As TimeZoneInfo)
            _selectedTimeZone = value
            OnPropertyChanged("SelectedTimeZone")
        End Set
    End Property

    Public Property ShowPhoto As Boolean
        Get
            Return _showPhoto
        End Get
        Set(value As Boolean)
            _showPhoto = value
            OnPropertyChanged("ShowPhoto")
        End Set
    End Property

    ''' <summary>
    ''' The view over the TransactionList (its SourceCollection), highest priority first, newest
    ''' first within a priority.
    ''' </summary>
    Public ReadOnly Property Transactions As ICollectionView
        Get
            Return _transactions
        End Get
    End Property

    ' Column positions in the grid, in the markup's order until the user moves a column.
    Public Property PhotoDisplayIndex As Integer = 0
    Public Property DeviceDisplayIndex As Integer = 1
    Public Property PersonDisplayIndex As Integer = 2
    Public Property CredentialDisplayIndex As Integer = 3
    Public Property TypeDisplayIndex As Integer = 4
    Public Property DateDisplayIndex As Integer = 5
    Public Property PanelDisplayIndex As Integer = 6
    Public Property SiteDisplayIndex As Integer = 7

#End Region

#Region "Methods"

    Private Sub LoadTransactions()
        If _transactionList IsNot Nothing Then _transactionList.Dispose()

        If TypeOf _selectedSite Is Site Then
            _transactionList = New TransactionList(DirectCast(_selectedSite, Site))
        Else
            _transactionList = New TransactionList(DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
        End If

        ' A new list gets its own view, so the filter and sort are set again.
        _transactions = New ListCollectionView(_transactionList)
        _transactions.SortDescriptions.Add(New SortDescription("PriorityNumber", ListSortDirection.Ascending))
        _transactions.SortDescriptions.Add(New SortDescription("Date", ListSortDirection.Descending))
        _transactions.Filter = AddressOf TransactionFilter
        OnPropertyChanged("Transactions")
    End Sub

    Protected Overridable Function TransactionFilter(obj As Object) As Boolean
        Dim trans = TryCast(obj, Transaction)
        If trans Is Nothing Then
            Return False
        End If

        ' A transaction names its panel.
        If TypeOf _selectedPanel Is Panel AndAlso Not String.Equals(trans.Panel, DirectCast(_selectedPanel, Panel).Name) Then
            Return False
        End If

        Return True
    End Function

#End Region

#Region "INotifyPropertyChanged Implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "IDisposable Implementation"

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _transactionList IsNot Nothing Then
                _transactionList.Dispose()
                _transactionList = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

' Keeps the transaction list of one person ready for WPF binding. Assigning Person disposes any
' previous TransactionList, builds a new one for the new person, applies the current Live setting
' to it, listens for its changes and adds a descending Date sort to its default collection view.
' Transactions returns that same default view, so bound controls see the sorted list. Live,
' IncludeNotFoundTransactions, LastRefresh and Refresh all pass through to the current list, and
' without a person they fall back to stored or default values.
Imports System.ComponentModel
Imports System.Windows.Data

Public Class PersonTransactionViewModel
    Implements INotifyPropertyChanged

#Region " Private Variables "

    Private _person As Person
    Private _transactions As TransactionList
    ''' <summary>
    ''' Kept here rather than only on the list, so a Live choice made before a person is set, or
    ''' before the person changes, is applied to each new list at creation.
    ''' </summary>
    Private _live As Boolean

#End Region

#Region " Public Properties "

    Public Property Person As Person
        Get
            Return _person
        End Get
        Set(ByVal value As Person)
            ' The check compares references, so assigning the same person again keeps the existing
            ' list. Nothing is not rejected: a TransactionList is still built for it.
            If _person IsNot value Then

                'remove transactions property changed event
                If _transactions IsNot Nothing Then
                    _transactions.Dispose()
                    _transactions = Nothing
                End If
                _person = value

                'add transaction collection property changed event
                _transactions = New TransactionList(_person)
                ' Without this step a new list would ignore a Live toggle made while the previous
                ' person was shown.
                _transactions.OnlineTransactions(Live)
                AddHandler _transactions.PropertyChanged, AddressOf TransactionsPropertyChanged

                ' Every property that reads from the list is announced, so bindings re-read all of
                ' them for the new person.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Person"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Transactions"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LastRefresh"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeNotFoundTransactions"))

                ' GetDefaultView hands back the same view for the same collection, which is the
                ' one Transactions returns, so this sort appears in the bound view. Each new list
                ' gets a fresh view and therefore one sort description.
                Dim cvs = CollectionViewSource.GetDefaultView(_transactions)
                cvs.SortDescriptions.Add(New SortDescription("Date", ComponentModel.ListSortDirection.Descending))
            End If
        End Set
    End Property

    Public ReadOnly Property Transactions As System.ComponentModel.ICollectionView
        Get
            If _transactions IsNot Nothing Then
                Return CollectionViewSource.GetDefaultView(_transactions)
            End If
            ' Nothing until a person has been assigned.
            Return Nothing
        End Get
    End Property

    Public Property Live As Boolean
        Get
            Return _live
        End Get
        Set(value As Boolean)
            _live = value

            If _transactions IsNot Nothing Then
                _transactions.OnlineTransactions(value)
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Live"))
        End Set
    End Property

    Public Property IncludeNotFoundTransactions() As Boolean
        Get
            ' Reports False while no person is set.
            Return _transactions IsNot Nothing AndAlso _transactions.IncludeNotFoundTransactions
        End Get
        Set(ByVal value As Boolean)
            If _transactions IsNot Nothing Then
                _transactions.IncludeNotFoundTransactions = value
            End If
            ' The event is raised even without a list. In that case the value is dropped and the
            ' getter still reports False.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeNotFoundTransactions"))
        End Set
    End Property

    Public ReadOnly Property LastRefresh() As DateTime
        Get
            If _transactions IsNot Nothing Then
                Return _transactions.LastRefresh
            End If

            ' MinValue means no list exists yet, so no refresh has happened.
            Return DateTime.MinValue
        End Get
    End Property

#End Region

#Region " Private Methods "

    Private Sub TransactionsPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only LastRefresh from the list is forwarded. Other list property changes do not reach
        ' bindings on this view model.
        Select Case e.PropertyName
            Case "LastRefresh"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LastRefresh"))
        End Select
    End Sub

#End Region

#Region " Public Methods "

    Public Sub Refresh()
        If _transactions IsNot Nothing Then
            ' Does nothing before a person is set.
            _transactions.Refresh(False)
        End If
    End Sub

#End Region

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class

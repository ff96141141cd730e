Imports Valvivio.BCL
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Data
Imports Valvivio.ProgressForm
Imports System.ComponentModel
Imports System.Threading
Imports Valvivio.HelperClasses.XPSPrinting
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
Imports Valvivio.HelperClasses

Partial Public Class PersonPage
    Inherits Page
    Implements INotifyPropertyChanged

#Region "Public Commands"

    'On this page we host the following commands: 
    '1. Navigation from person to person (previous/next person)
    '2. Add and remove person
    '3. AddCredentialFromTransaction
    Public Shared SiteChangeCommand As New RoutedCommand

    ''' <summary>
    ''' Shared so markup and other code can refer to the same command instances. The page's
    ''' CommandBinding fields attach the handlers.
    ''' </summary>
    Public Shared AddPersonCommand As New RoutedCommand
    Public Shared RemovePersonCommand As New RoutedCommand
    Public Shared PreviousPersonCommand As New RoutedCommand
    Public Shared NextPersonCommand As New RoutedCommand
    Public Shared AddCredentialFromTransactionCommand As New RoutedCommand
    Public Shared PrintVisitorCardCommand As New RoutedCommand
    Public Shared ScanCommand As New RoutedCommand
    Public Shared OpenMobileBLECredentialsFileCommand As New RoutedCommand
    Public Shared SendToPhoneCommand As New RoutedCommand

#End Region

    'private region
    Private _dialogStylesDictionary As New ResourceDictionary
    ''' <summary>
    ''' The person currently displayed. Its PropertyChanged and Credentials.CollectionChanged
    ''' events are handled by this page only while it is the current person.
    ''' </summary>
    Private _person As Person
    Private _currentPrincipal As ValvivioPrincipal
    Private PersonHasErrors As Boolean
    Private PersonIsDeleted As Boolean

    ''' <summary>
    ''' Shared, so all PersonPage instances read and write the same collections. They are filled
    ''' once by the shared constructor and kept current by the collection-changed handlers.
    ''' </summary>
    Private Shared _credentialsiteVMs As New ObservableCollection(Of CredentialSiteViewModel)
    Private Shared _personfieldVMs As New ObservableCollection(Of Valvivio.PersonOptionalFieldViewModel)
    Private Shared _personsiteVMs As New ObservableCollection(Of Valvivio.PersonSiteViewModel)
    Private Shared _previewfieldVMs As New ObservableCollection(Of Valvivio.PreviewOptionalFieldViewModel)
    ''' <summary>
    ''' One transaction view model for all pages. Assigning its Person switches the whole
    ''' process to that person's activity.
    ''' </summary>
    Private Shared _transactions As New PersonTransactionViewModel
    ''' <summary>
    ''' The page whose handlers keep the shared collections above current.
    ''' </summary>
    Private Shared _subscribedPage As PersonPage

    'Added for Paging Support
    Private _pagingSource As Telerik.Windows.Data.QueryableCollectionView
    ''' <summary>
    ''' Reset whenever the displayed person changes, so no selection or add/delete state carries
    ''' over between people.
    ''' </summary>
    Private _selectedCredential As Credential
    Private _deletingCredential As Boolean
    Private _addingCredential As Boolean

    'listbox filters
    Private _filterText As String

    Private clickSenderPopup As Popup

    'Drag and drop variables needed for the site assignment UI
    Private _startPosition As Point
    Private _isDragging As Boolean

    'Dictionary for valvivio styles
    Private stylesDictionary As New ResourceDictionary

    Private _scanTypes As ScanTypeVM

    ''' <summary>
    ''' Runs once per AppDomain, the first time the type is used, so these shared collections
    ''' reflect the settings and the principal's sites and preferences at that moment.
    ''' Thread.CurrentPrincipal must already be a ValvivioPrincipal by then, or the CType casts
    ''' below throw InvalidCastException.
    ''' </summary>
    Shared Sub New()
        'default sort orders for the view model collections
        CollectionViewSource.GetDefaultView(_credentialsiteVMs).SortDescriptions.Add(New SortDescription("SiteName", System.ComponentModel.ListSortDirection.Ascending))
        CollectionViewSource.GetDefaultView(_personfieldVMs).SortDescriptions.Add(New SortDescription("OptionalFieldName", System.ComponentModel.ListSortDirection.Ascending))
        CollectionViewSource.GetDefaultView(_personsiteVMs).SortDescriptions.Add(New SortDescription("SiteName", System.ComponentModel.ListSortDirection.Ascending))

        'build the view models from the application settings and the current user's sites and preferences
        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
            For Each field As OptionalField In ApplicationSettings.CommonOptionalFields
                Dim fieldVM As New PersonOptionalFieldViewModel(field)
                _personfieldVMs.Add(fieldVM)
            Next
        End If

        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites IsNot Nothing Then
            For Each principalSite As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                _credentialsiteVMs.Add(New CredentialSiteViewModel(principalSite))
                _personsiteVMs.Add(New PersonSiteViewModel(principalSite))
            Next
        End If

        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences IsNot Nothing AndAlso CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields IsNot Nothing Then
            For Each previewField As PreviewOptionalField In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields
                _previewfieldVMs.Add(New PreviewOptionalFieldViewModel(previewField))
            Next
        End If
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        'don't try to do work if we can't connect to the DB. 
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim defaultView As ICollectionView
        'clean up the personVMs when the person changes
        If _person IsNot Nothing Then
            RemoveHandler _person.PropertyChanged, AddressOf PersonPropertyChangedHandler
            If _person.Credentials IsNot Nothing Then RemoveHandler _person.Credentials.CollectionChanged, AddressOf CredentialCollectionChanged
            _selectedCredential = Nothing
            _deletingCredential = False
            _addingCredential = False
        End If

        'store the new person... 
        _person = TryCast(e.NewValue, Person)
        If _person IsNot Nothing Then
            'fill in any details if the person is not transient
            If Not _person.IsNew Then
                ' Only persisted people are reloaded. A new person has nothing stored to read
                ' back.
                _person.Refresh(False)
            End If
            If _person.IsNew Then
                ' A new person is not refreshed, so the CredentialInfo DataContext binding is
                ' re-read here to pick up the new object.
                BindingOperations.GetBindingExpressionBase(CredentialInfo, DataContextProperty).UpdateTarget()
            End If

            'add the credential collection changed handler while the person is not being changed. 
            AddHandler _person.PropertyChanged, AddressOf PersonPropertyChangedHandler
            ' Credentials may be Nothing, in which case no credential changes are tracked for
            ' this person.
            If _person.Credentials IsNot Nothing Then AddHandler _person.Credentials.CollectionChanged, AddressOf CredentialCollectionChanged
            'set the person reference on the person VMs
            For Each v In _personfieldVMs
                v.Person = _person
            Next

            'personsiteVMs
            For Each v In _personsiteVMs
                v.Person = _person
            Next

            For Each v In _previewfieldVMs
                v.Person = _person
            Next

            'Put the credential list in sort by credential number for default
            defaultView = CollectionViewSource.GetDefaultView(_person.Credentials)
            If defaultView IsNot Nothing Then
                defaultView.SortDescriptions.Clear()
                defaultView.SortDescriptions.Add(New SortDescription("CardNumber", System.ComponentModel.ListSortDirection.Ascending))
            End If
            'select the first credential of the sorted list
            SelectedCredential = If(_person.Credentials.Count > 0, defaultView.Cast(Of Object).ElementAtOrDefault(0), Nothing)

            'set the selected photo to the default image (ie. the newest)
            PhotoSelector.SelectedItem = _person.Photos.DefaultImage

            ' Uses the default view so the SiteName sort set in the shared constructor applies
            ' to the grid.
            SiteEnrolmentGridView.ItemsSource = CollectionViewSource.GetDefaultView(_personsiteVMs)

            ' The checkbox's DataContext is set by hand to the person, so its IsChecked
            ' binding is forced to re-read now. An invisible checkbox keeps whatever person it
            ' had before.
            If Me.EnrollInAllSitesCheckBox.IsVisible AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Me.EnrollInAllSitesCheckBox.DataContext = Me._person
                Dim b1 As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(EnrollInAllSitesCheckBox, ToggleButton.IsCheckedProperty)
                If b1 IsNot Nothing Then
                    b1.UpdateTarget()
                End If
            End If

            Me.OptionalFields.ItemsSource = PersonPage.SiteEnrollmentPossiblities

            'start a new transaction when this changes 
            Me._transactions.Person = Me._person
            ' The grid shows sort arrows from DataGridColumn.SortDirection, not from the view.
            ' A column gets an arrow only if its Header equals the sort's PropertyName, so a
            ' header that differs from the property name shows no arrow.
            For Each tf As SortDescription In _transactions.Transactions.SortDescriptions
                Dim dg = tf 'See http://stackoverflow.com/questions/271440/captured-variable-in-a-loop-in-c-sharp
                'sort order from view model collection lives in DataGridColumn, not the View
                Dim dataGridColumn As DataGridColumn = TransactionsGrid.Columns.Where(Function(i) i.Header = dg.PropertyName).FirstOrDefault
                If dataGridColumn IsNot Nothing Then
                    dataGridColumn.SortDirection = dg.Direction
                End If
            Next

            ' Captured once, when the person is shown. Later changes to IsDeleted are not
            ' reflected here.
            PersonIsDeleted = Me._person.IsDeleted

        End If

    End Sub

    ''' <summary>
    ''' These return the shared instances themselves, not copies, so changes made through them
    ''' are visible on every page.
    ''' </summary>
    Public Shared ReadOnly Property CredentialSiteEnrollmentPossibilities() As ObservableCollection(Of CredentialSiteViewModel)
        Get
            Return _credentialsiteVMs
        End Get
    End Property

    Public Shared ReadOnly Property CommonOptionalFields() As ObservableCollection(Of Valvivio.PersonOptionalFieldViewModel)
        Get
            Return _personfieldVMs
        End Get
    End Property

    Friend Shared ReadOnly Property SiteEnrollmentPossiblities() As ObservableCollection(Of Valvivio.PersonSiteViewModel)
        Get
            Return _personsiteVMs
        End Get
    End Property

    Public Shared ReadOnly Property PreviewOptionalFields() As ObservableCollection(Of Valvivio.PreviewOptionalFieldViewModel)
        Get
            Return _previewfieldVMs
        End Get
    End Property

    Public Shared ReadOnly Property Transactions() As PersonTransactionViewModel
        Get
            Return _transactions
        End Get
    End Property


    'Added for Paging Support
#Region "Paging Support"

    ''' <summary>
    ''' Clears the field before disposing, so anything reading PagingSource during disposal gets
    ''' Nothing rather than a disposed view. A Nothing source leaves paging empty.
    ''' PropertyChanged is raised even when the same source is passed again.
    ''' </summary>
    Friend Sub SetPagingSource(ByVal source As IEnumerable)
        If Me._pagingSource IsNot Nothing Then
            ' store the local variable and set the private field to Nothing so
            ' that the PagingSource returns Nothing right away
            Dim myPagingSource As Telerik.Windows.Data.QueryableCollectionView = Me._pagingSource
            Me._pagingSource = Nothing

            ' dispose of the QCV - this will also dispose of the wrapped source
            ' if necessary
            myPagingSource.Dispose()
        End If

        Me._pagingSource = If(source Is Nothing, Nothing, New Telerik.Windows.Data.QueryableCollectionView(source))

        ' Raised on every call so bindings re-read PagingSource after the old view is disposed
        ' or replaced.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PagingSource)))
    End Sub

    Public ReadOnly Property PagingSource() As Telerik.Windows.Data.QueryableCollectionView
        Get
            Return Me._pagingSource
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Subscriptions are made per page instance on collections held in shared settings and on
    ''' the principal. A new page (after a logout or a language switch) takes them over from the
    ''' page it replaces, so only one page receives these changes.
    ''' </summary>
    Private Sub PersonPage_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If _subscribedPage IsNot Nothing Then _subscribedPage.DetachSharedCollectionHandlers()
        _subscribedPage = Me

        'Subscribe to CollectionChanged events on observable collections defined in 
        'Application Settings. Define update methods to update VMs with these changes

        'Common optional fields
        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
            AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf UpdateCommonOptionalFields
        End If

        'Site optional fields
        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
            AddHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFields
        End If


        'when the preference collection or the sites change on the model, we need to update this VM as well. 
        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences IsNot Nothing AndAlso CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields IsNot Nothing Then
            AddHandler CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFieldVMs
        End If
        ' This guard makes the Sites subscription happen once per page instance. The principal
        ' is captured here and not re-read, and its Sites collection must be non-Nothing at
        ' this point.
        If _currentPrincipal Is Nothing Then
            'The following subscription is added to alert the VM collections when a site on the model becomes disabled
            _currentPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
            AddHandler _currentPrincipal.Sites.CollectionChanged, AddressOf PrincipalSitesCollectionChanged
        End If

        _dialogStylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

    Private Sub DetachSharedCollectionHandlers()
        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
            RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf UpdateCommonOptionalFields
        End If
        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
            RemoveHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFields
        End If
        If _currentPrincipal IsNot Nothing Then
            If _currentPrincipal.Preferences IsNot Nothing AndAlso _currentPrincipal.Preferences.PreviewOptionalFields IsNot Nothing Then
                RemoveHandler _currentPrincipal.Preferences.PreviewOptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFieldVMs
            End If
            RemoveHandler _currentPrincipal.Sites.CollectionChanged, AddressOf PrincipalSitesCollectionChanged
        End If
    End Sub

End Class

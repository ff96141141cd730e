' A WPF control for editing one ResponseInstruction, taken from its DataContext. It covers three
' things: the site's employees chosen as contacts with the optional fields each one receives, a
' list of emergency contacts, and the IsEnabled state of its panels. Optional field choices merge
' the application's common fields with the current site's fields. CollectionChanged handlers keep
' that merged list current, and they are attached on load and detached on unload. Picking a person
' or clicking an existing contact opens a detail view. Selections in the grid there are written
' straight to the contact, and OK or Cancel then keeps or reverts them.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Public Class ResponseInstructionSetup

    Private newDetails As New List(Of String)
    ''' <summary>
    ''' Contact shown in the detail view. It is Nothing while LoadOptionalFields changes the grid
    ''' selection, so SelectionChanged ignores those programmatic changes.
    ''' </summary>
    Private currentContact As Contact
    ''' <summary>
    ''' True when currentContact already belongs to the instruction. False means it is a new contact
    ''' that OK still has to add.
    ''' </summary>
    Private inEditMode As Boolean
    ''' <summary>
    ''' Snapshot of the contact's fields when the detail view opened. Cancel restores it; OK in edit
    ''' mode clears it.
    ''' </summary>
    Private originalOptionalFields As New List(Of OptionalField)
    ''' <summary>
    ''' Site whose OptionalFields collection this control is subscribed to, kept so the handler can
    ''' be detached later.
    ''' </summary>
    Private handledSite As Site

    Private _optionalFieldOptions As New ObservableCollection(Of Object)
    ''' <summary>
    ''' If the list is empty, it is rebuilt from the common fields as a new collection. The handler
    ''' is removed and then added again so it stays attached only once.
    ''' </summary>
    Public ReadOnly Property OptionalFieldOptions As ObservableCollection(Of Object)
        Get
            If _optionalFieldOptions.Count = 0 Then
                _optionalFieldOptions = New ObservableCollection(Of Object)(ApplicationSettings.CommonOptionalFields)
                RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
                AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            End If
            Return _optionalFieldOptions
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Loaded removes and re-adds these handlers, so subscribing here as well still leaves a
        ' single subscription per collection.
        AddHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
    End Sub

    Private Sub ResponseInstructionSetup_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RemoveHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        AddHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        UpdatePermissionBindings()
        GetContacts()
    End Sub

    ''' <summary>
    ''' Unloaded detaches every handler Loaded attached, plus the site handler. Loading again
    ''' re-attaches them through Loaded and GetContacts.
    ''' </summary>
    Private Sub ResponseInstructionSetup_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        If handledSite IsNot Nothing Then
            RemoveHandler handledSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            handledSite = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Forces each IsEnabled binding to read its source again, so permission changes show without
    ''' rebinding.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        InstructionsDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        LocationDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        AddContactButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ContactsItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        AddEmergencyContactButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        Dim enumerable As System.Collections.IEnumerable = TryCast(EmergencyContactsGridView.ItemsSource, System.Collections.IEnumerable)

        ' Only rows that currently have a container are refreshed; ContainerFromItem gives Nothing
        ' for items without one, and those are skipped.
        If enumerable IsNot Nothing Then
            For Each element As Object In enumerable
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(EmergencyContactsGridView.ItemContainerGenerator.ContainerFromItem(element), Telerik.Windows.Controls.GridView.GridViewRow)

                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        MapGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Runs only when DataContext is a ResponseInstruction whose parent chain leads through
    ''' TransactionSettings to a Site. Otherwise nothing changes.
    ''' </summary>
    Private Sub GetContacts()
        'Also loads contacts for site employees
        If Me.DataContext Is Nothing Then Exit Sub
        If TypeOf Me.DataContext IsNot ResponseInstruction Then Exit Sub

        Dim currentSite As Site = CType(TryCast(TryCast(Me.DataContext, ResponseInstruction).Parent, TransactionSettings).Parent, Site)

        If currentSite Is Nothing Then Exit Sub

        ' Rebuilds the choices as common fields first, then this site's fields. The subscription
        ' moves from any previous site to this one.
        _optionalFieldOptions.Clear()
        _optionalFieldOptions.AddRange(ApplicationSettings.CommonOptionalFields)
        _optionalFieldOptions.AddRange(currentSite.OptionalFields)
        If handledSite IsNot Nothing Then RemoveHandler handledSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        handledSite = currentSite
        AddHandler currentSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged

        Dim sites As New List(Of Guid)
        sites.Add(currentSite.ID)

        ' The employee list comes from the current thread principal's People, filtered to this one
        ' site and to any employee person type.
        Dim people As PersonList = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People
        Dim searchCriteria As New PersonSearchCriteria(True)
        searchCriteria.SiteIDs = sites
        searchCriteria.AnyEmployeePersonType = True
        Dim employees = people.GetPeople(searchCriteria)
        PeopleGrid.ItemsSource = employees

        ' With no employees nobody can be added, so the add button is hidden and the empty-list
        ' text is shown.
        If employees.Count = 0 Then
            AddContactButton.Visibility = Visibility.Collapsed
            NoContactsText.Visibility = Visibility.Visible
        Else
            ShowContacts()
            AddContactButton.Visibility = Visibility.Visible
            If TryCast(Me.DataContext, ResponseInstruction).Contacts.Count = 0 Then NoContactsText.Visibility = Visibility.Visible Else NoContactsText.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub ResponseInstructionSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        GetContacts()
    End Sub

    ''' <summary>
    ''' Mirrors Add and Remove changes of the subscribed collections into the choices, skipping
    ''' items already present. Other actions such as Reset or Replace are ignored.
    ''' </summary>
    Private Sub OptionalFieldsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Add
                If e.NewItems.Count > 0 Then
                    For Each item In e.NewItems
                        If Not _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Add(item)
                        End If
                    Next
                End If
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove
                If e.OldItems.Count > 0 Then
                    For Each item In e.OldItems
                        If _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Remove(item)
                        End If
                    Next
                End If
        End Select
    End Sub

#Region "Contacts"

    ''' <summary>
    ''' Switches to the person picker for a new contact.
    ''' </summary>
    Private Sub AddContactButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AddContactButton.Click
        HideContacts()
        NoContactsText.Visibility = Visibility.Collapsed
    End Sub

    Private Sub DeleteContactButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim currentContact As Contact = TryCast(CType(sender, Button).DataContext, Contact)

        If currentContact IsNot Nothing Then
            Dim instruction As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)
            If instruction IsNot Nothing Then
                If HelperFunctions.ConfirmDelete(Utils.GetResource("Contact"), currentContact.Person.Name, Nothing, True) Then
                    instruction.Contacts.Remove(currentContact)
                End If
            End If
        End If

        ' Runs even when the delete is declined, so the empty-list text matches the current count.
        If TryCast(Me.DataContext, ResponseInstruction).Contacts.Count = 0 Then NoContactsText.Visibility = Visibility.Visible
    End Sub

    Private Sub ContactList_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim selected As Contact = TryCast(CType(sender, Border).DataContext, Contact)

        If selected Is Nothing Then Return

        ' The clicked contact is already in the instruction, so edits apply to it directly and OK
        ' only needs to keep them.
        inEditMode = True
        LoadOptionalFields(selected)
        HideContacts()
    End Sub

    Private Sub HideContacts()
        ContactGrid.Visibility = Visibility.Visible
        ContactsList.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowContacts()
        ContactGrid.Visibility = Visibility.Collapsed
        ContactsList.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Builds a Contact for the chosen person but does not add it to the instruction; OK does that
    ''' when inEditMode is False.
    ''' </summary>
    Private Sub AddPersonButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim selected As Person = CType(CType(sender, Button).DataContext, Person)
        Dim c As New Contact(CType(Me.DataContext, ResponseInstruction), selected)
        LoadOptionalFields(c)
    End Sub

    ''' <summary>
    ''' Keeps currentContact.OptionalFields in step with the grid selection: newly selected fields
    ''' are added first, then deselected ones removed.
    ''' </summary>
    Private Sub OptionalFieldGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles OptionalFieldGridView.SelectionChanged
        If currentContact Is Nothing Then Exit Sub

        If e.AddedItems IsNot Nothing AndAlso e.AddedItems.Count > 0 Then
            Try
                For Each field In e.AddedItems
                    If TypeOf field Is OptionalField AndAlso Not currentContact.OptionalFields.Contains(CType(field, OptionalField)) Then currentContact.OptionalFields.Add(CType(field, OptionalField))
                Next
            Catch ex As ArgumentOutOfRangeException 'prevent the user from adding more optional fields than the ResponseInstruction can handle.
                ' The new selections are taken back out of the grid so it matches the contact
                ' again. Removals in the same event are not applied, because this branch exits
                ' early.
                MessageBox.Show(ex.Message, Utils.GetResource("ResponseInstructions"), MessageBoxButton.OK, MessageBoxImage.Error)
                For Each field In e.AddedItems
                    CType(OptionalFieldGridView.SelectedItems, ObservableCollection(Of Object)).Remove(field)
                Next
                Exit Sub
            End Try
        End If

        For Each field In e.RemovedItems
            If TypeOf field Is OptionalField Then currentContact.OptionalFields.Remove(CType(field, OptionalField))
        Next
    End Sub

    ''' <summary>
    ''' The contact's fields are reverted to the snapshot. For example, original {A,B} and current
    ''' {B,C}: C is removed and A added back, leaving {B,A}. Opening a new contact collapses
    ''' SearchSection and leaves inEditMode False, so Cancel there skips this block. It only returns
    ''' to the search, and the unsaved contact never enters the instruction.
    ''' </summary>
    Private Sub CancelAddOptionalFieldsButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelAddOptionalFieldsButton.Click
        If inEditMode OrElse SearchSection.Visibility = Visibility.Visible Then
            If currentContact IsNot Nothing Then
                Dim optionalFields As List(Of OptionalField)
                optionalFields = currentContact.OptionalFields.Except(originalOptionalFields).ToList
                For Each field In optionalFields
                    currentContact.OptionalFields.Remove(field)
                Next

                optionalFields = originalOptionalFields.Except(currentContact.OptionalFields).ToList
                For Each field In optionalFields
                    currentContact.OptionalFields.Add(field)
                Next
            End If
            currentContact = Nothing
            inEditMode = False
            ShowContacts()
            If TypeOf Me.DataContext IsNot ResponseInstruction Then
                NoContactsText.Visibility = Visibility.Visible
            ElseIf TryCast(Me.DataContext, ResponseInstruction).Contacts.Count = 0 Then
                NoContactsText.Visibility = Visibility.Visible
            End If
        End If

        SearchSection.Visibility = Visibility.Visible
        ContactDetailSelection.Visibility = Visibility.Collapsed
        OKAddOptionalFieldsButton.Visibility = Visibility.Collapsed
    End Sub

    Private Sub OKAddOptionalFieldsButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKAddOptionalFieldsButton.Click
        If currentContact Is Nothing OrElse currentContact.Person Is Nothing Then Exit Sub

        ' In edit mode the changes were already written to the contact, so clearing the snapshot
        ' commits them.
        If inEditMode Then
            originalOptionalFields.Clear()
            ShowContacts()
        Else
            Dim instruction As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)
            If instruction IsNot Nothing Then
                ' If the Contacts collection throws ArgumentException on Add, its message is shown
                ' and the view still returns to the list.
                Try
                    instruction.Contacts.Add(currentContact)
                Catch ex As ArgumentException
                    MessageBox.Show(ex.Message, Utils.GetResource("ResponseInstructions"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            ShowContacts()
        End If
        currentContact = Nothing


        inEditMode = False
        SearchSection.Visibility = Visibility.Visible
        OKAddOptionalFieldsButton.Visibility = Visibility.Collapsed
        ContactDetailSelection.Visibility = Visibility.Collapsed
        NoContactsText.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' currentContact is cleared before the grid selection changes, so SelectionChanged does not
    ''' write these programmatic selections back to the contact.
    ''' </summary>
    Private Sub LoadOptionalFields(ByVal c As Contact)
        Dim p As Person = c.Person
        ContactDetailSelection.DataContext = Nothing
        currentContact = Nothing

        CType(OptionalFieldGridView.SelectedItems, ObservableCollection(Of Object)).Clear()
        ContactDetailSelection.DataContext = p

        originalOptionalFields.Clear()
        ' Each of the contact's fields is matched by ID to the instance in the choices, so the
        ' grid selects objects that are among its own items. Fields whose ID is not among the
        ' choices are neither selected nor recorded in the snapshot.
        For Each field In c.OptionalFields
            Dim fieldId = field.ID
            For Each fieldOption In _optionalFieldOptions
                ' fieldOption is typed Object, so its ID is read by late binding. Object.Equals
                ' also handles a Nothing ID on either side.
                If Object.Equals(fieldOption.ID, fieldId) Then
                    originalOptionalFields.Add(CType(fieldOption, OptionalField))
                    CType(OptionalFieldGridView.SelectedItems, ObservableCollection(Of Object)).Add(fieldOption)
                    Exit For
                End If
            Next
        Next

        ' Set last, after the selection is built, so that only user changes from here on reach the
        ' contact.
        currentContact = c
        ContactDetailSelection.Visibility = Visibility.Visible
        SearchSection.Visibility = Visibility.Collapsed
        NoContactsText.Visibility = Visibility.Collapsed
        OKAddOptionalFieldsButton.Visibility = Visibility.Visible
    End Sub

#End Region

#Region "Emergency contacts"

    Private Sub AddEmergencyContactButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AddEmergencyContactButton.Click
        Dim instruction As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)

        If instruction Is Nothing Then Exit Sub

        ' Adds a blank entry for the user to fill in the grid.
        instruction.EmergencyContacts.Add(New EmergencyContact(instruction, Nothing))
    End Sub

    Private Sub DeleteEmergencyContactButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim c As EmergencyContact = TryCast(CType(sender, Button).DataContext, EmergencyContact)

        If c Is Nothing Then Exit Sub

        Dim instruction As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)

        If instruction IsNot Nothing Then
            ' The confirmation names the entry by its Number, converted to text.
            If HelperFunctions.ConfirmDelete(Utils.GetResource("EmergencyContact"), CStr(c.Number), Nothing, True) Then
                instruction.EmergencyContacts.Remove(c)
            End If
        End If
    End Sub

    Private Sub DetailsAutoCompleteBox_Initialized(sender As Object, e As System.EventArgs)
        ' Suggestions come from the shared TransactionSettings.DetailsList.
        CType(sender, Telerik.Windows.Controls.RadAutoCompleteBox).ItemsSource = TransactionSettings.DetailsList
    End Sub

    ''' <summary>
    ''' Details is written only when a suggestion is selected; when nothing is selected, Details
    ''' keeps its old value.
    ''' </summary>
    Private Sub DetailsAutoCompleteBox_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim selected As String = CStr(CType(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox).SelectedItem)
        If selected Is Nothing Then Exit Sub
        CType(CType(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox).DataContext, EmergencyContact).Details = selected
    End Sub

#End Region

End Class

' Builds the setup screen for exporting people: the user searches and picks people in a Telerik
' grid and ticks which person, credential, common optional field and site optional field columns
' to include. Search criteria live in the "SearchCriteria" resource, whose property changes are
' debounced by a 400 ms timer before SearchPeople reloads the grid on the UI thread. Choosing a
' site rebuilds the site optional field column list. Parent checkboxes and their child options
' drive each other: a parent sets every child, and the child counts set the parent to True, False
' or indeterminate.
Imports System.Threading
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Valvivio.Classes
Imports Valvivio.Enums
Imports Valvivio.Controls
Imports Telerik.Windows.Data
Imports Valvivio.ResourceTools
Imports Valvivio.Classes.CardTechnologies
Imports Valvivio.CardTechnologies.OSDP
Imports System.ComponentModel

Partial Public Class ExportPeopleSetup
	Implements INotifyPropertyChanged

	Private Delegate Sub UpdateProgressBarDelegate(ByVal dp As System.Windows.DependencyProperty, ByVal value As Object)
	Dim ColumnsNo As Integer
	Dim ExportColumns As New List(Of String)
	''' <summary>
	''' Holds the people gathered for export; it is emptied each time the window loads.
	''' </summary>
	Dim ExportPeople As New ObservableCollection(Of Person)
	Dim ExportSite As Site
	Dim PhotoFolder As String

	Private IsLoading As Boolean
	''' <summary>
	''' Guards creation, restart and disposal of waitTimer, because the timer's Elapsed handler runs
	''' on a thread-pool thread while filter changes arrive on the UI thread.
	''' </summary>
	Private ReadOnly waitTimerLock As New Object

#Region "Public Properties"
	Private Property PersonColumns As ObservableCollection(Of ExportColumn)
	Private Property CredentialColumns As ObservableCollection(Of ExportColumn)
	Private Property CommonOptionalFieldColumns As ObservableCollection(Of ExportColumn)
	Public Property SiteOptionalFieldColumns As ObservableCollection(Of ExportColumn)
	Protected WithEvents waitTimer As System.Timers.Timer
#End Region

#Region "Constructor"
	' C O N S T R U C T O R
	''' <summary>
	'''   Constructor. Calls the InitializeComponent method on the base class.</summary>
	Public Sub New()
		' This call is required by the Designer.
		InitializeComponent()

		' Filter edits are watched here so every change to the search criteria can restart the
		' search delay.
		Dim filters = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
		If filters IsNot Nothing Then
			AddHandler filters.PropertyChanged, AddressOf FilterPropertyChanged
		End If
		CommonOptionalFieldColumns = New ObservableCollection(Of ExportColumn)
		' The site selection handler may already have created this collection, so it is only
		' created here if it is still Nothing.
		If SiteOptionalFieldColumns Is Nothing Then
			SiteOptionalFieldColumns = New ObservableCollection(Of ExportColumn)
		End If
		AddHandler ExportButton.Click, AddressOf ExportButton_Click
	End Sub

	Private Sub SiteFilterComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteFilterComboBox.SelectionChanged

		' The list is detached first so the control is not bound while its collection is cleared
		' and refilled.
		If SiteOptionalFieldsItemsControl IsNot Nothing Then SiteOptionalFieldsItemsControl.ItemsSource = Nothing

		ExportSite = SiteFilterComboBox.SelectedItem
		' With no site selected the old site columns stay in the collection but are no longer
		' shown.
		If ExportSite Is Nothing Then Exit Sub

		If SiteOptionalFieldColumns Is Nothing Then
			SiteOptionalFieldColumns = New ObservableCollection(Of ExportColumn)
		Else
			SiteOptionalFieldColumns.Clear()
		End If

		If SiteOptionalFieldsCheckBox IsNot Nothing Then SiteOptionalFieldsCheckBox.IsChecked = False
		' Column numbers restart at 1 for each site, so the first optional field of any site is
		' column 1.
		Dim ColNo As Integer = 1

		ExportSite.OptionalFields.Refresh(False)
		For Each op As OptionalField In ExportSite.OptionalFields
			' Each column's header list holds only the field name, and the column starts
			' unselected; the field ID goes with it so the export can match values to the field.
			SiteOptionalFieldColumns.Add(New ExportColumn(ColNo, CType(Enums.HeaderType.SiteOptionalFields, Integer), op.Name, New List(Of String)(New String() {op.Name}), False, op.ID))
			ColNo += 1
		Next

		If SiteOptionalFieldsItemsControl IsNot Nothing Then SiteOptionalFieldsItemsControl.ItemsSource = SiteOptionalFieldColumns
	End Sub

#End Region

#Region "Public Routines"

#Region "Form Routines"

	Private Sub ExportPeopleSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		For Each Col In PeopleGridView.Columns
			Col.ClearFilters()
		Next

		PeopleCheckBox.IsChecked = False
		' Setting False first raises Unchecked, which clears all five person options; setting
		' Nothing afterwards leaves the parent box indeterminate without touching them again.
		PeopleCheckBox.IsChecked = Nothing
		PeopleExpander.IsExpanded = True
		PhotoPath.Clear()

		Dim ColNo As Integer = 1
		CommonOptionalFieldColumns.Clear()
		ApplicationSettings.CommonOptionalFields.Refresh(False)
		For Each cop As OptionalField In ApplicationSettings.CommonOptionalFields
			CommonOptionalFieldColumns.Add(New ExportColumn(ColNo, CType(Enums.HeaderType.CommonOptionalFields, Integer), cop.Name, New List(Of String)(New String() {cop.Name}), False, cop.ID))
			ColNo += 1
		Next
		CommonOptionalFieldsItemsControl.ItemsSource = CommonOptionalFieldColumns
		CommonOptionalFieldsCheckBox.IsChecked = False
		CommonOptionalFieldsExpander.IsExpanded = False

		' Site columns are only attached if a site selection already filled them and the control
		' has no source yet.
		If SiteOptionalFieldColumns.Count > 0 AndAlso SiteOptionalFieldsItemsControl.ItemsSource Is Nothing Then SiteOptionalFieldsItemsControl.ItemsSource = SiteOptionalFieldColumns
		SiteOptionalFieldsCheckBox.IsChecked = False
		SiteOptionalFieldsExpander.IsExpanded = False

		CredentialsCheckBox.IsChecked = False
		CredentialExpander.IsExpanded = False

		ExportPeople.Clear()
		ExportProgressBar.Visibility = System.Windows.Visibility.Collapsed
		ExportProgressLabel.Visibility = System.Windows.Visibility.Collapsed

		' IsLoading stops FilterPropertyChanged from starting the delayed search while
		' ClearFilters resets the criteria; SearchPeople is called directly below instead.
		IsLoading = True
		ClearFilters()
		IsLoading = False

		' Refreshing the view runs PersonType_Filter again, so the person type list matches the
		' current user's role.
		CType(sender.FindResource("FilteredPersonTypeCVS"), System.Windows.Data.CollectionViewSource).View.Refresh()
		SearchPeople()
		PeopleGridView.Focus()
	End Sub

	''' <summary>
	''' Clear selections on load
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks>
	''' 2014.08.07
	''' </remarks>
	Private Sub PeopleGridView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles PeopleGridView.Loaded
		' unselect all records
		PeopleGridView.UnselectAll()
	End Sub

	Private Sub AddPhotoPathButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles AddPhotoPathButton.Click

		Try

			' A WinForms folder dialog is used; if the user cancels, PhotoPath keeps its current
			' text.
			Dim fbd As New System.Windows.Forms.FolderBrowserDialog
			If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
				PhotoPath.Text = fbd.SelectedPath
			End If
		Catch ex As Exception
			Dim ErrorString As String = CType(LocalizationExtension.GetResource("PhotoPath", Nothing), String)
			' The full exception is logged, but the user only sees the localized "PhotoPath"
			' message.
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Photo Path", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(ErrorString, CType(LocalizationExtension.GetResource("ExportPeople", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub
#End Region

#Region "Person Options"
	Private Sub ExportImage(ByRef exportPerson As Person, ByVal photoFileName As String)
		' The dialog is never shown; it only parses the given path so SafeFileName gives the bare
		' file name and its extension.
		Dim ImageDialog As New Microsoft.Win32.OpenFileDialog With {.FileName = photoFileName}

		Dim fileExt = IO.Path.GetExtension(ImageDialog.SafeFileName).ToLower
		Dim ext As Enums.ImageExtension
		' The extension is lower-cased and its dot removed before parsing; if it names no
		' ImageExtension member, ext keeps the enum's default value.
		[Enum].TryParse(fileExt.TrimStart("."c), ext)
		Try
			Using fs As New IO.FileStream(ImageDialog.FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
				' The buffer is sized to the whole file, so a 2,048-byte file gives indexes 0 to
				' 2047.
				Dim imgbytes(fs.Length - 1) As Byte
				fs.Read(imgbytes, 0, fs.Length)

				exportPerson.Photos.Add(New ValvivioImage(exportPerson, imgbytes, ImageType.Photo, ext))
			End Using
		Catch ex As IO.IOException
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Export Photo", Environment.NewLine, ex.ToString, ex.StackTrace))
		Catch ex As Exception
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Export Photo", Environment.NewLine, ex.ToString, ex.StackTrace))
		End Try

	End Sub

	Private Sub PeopleCheckBox_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles PeopleCheckBox.Checked
		ChangePeopleOptions(True)
	End Sub

	Private Sub PeopleCheckBox_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles PeopleCheckBox.Unchecked
		ChangePeopleOptions(False)
	End Sub

	Private Sub ChangePeopleOptions(ByVal isSelected As Boolean)
		TypeCheckBox.IsChecked = isSelected
		ActiveCheckBox.IsChecked = isSelected
		ExtendedEntryCheckBox.IsChecked = isSelected
		EmailCheckBox.IsChecked = isSelected
		PhotoCheckBox.IsChecked = isSelected
	End Sub
#End Region

#Region "Credential Options"
	Private Sub CredentialsCheckBox_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CredentialsCheckBox.Checked
		ChangeCredentialOptions(True)
	End Sub

	Private Sub CredentialsCheckBox_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CredentialsCheckBox.Unchecked
		ChangeCredentialOptions(False)
	End Sub

	Private Sub ChangeCredentialOptions(ByVal isSelected As Boolean)
		CredentialNumberCheckBox.IsChecked = isSelected
		PINCheckBox.IsChecked = isSelected
		CredentialNameCheckBox.IsChecked = isSelected
		CredentialTypeCheckBox.IsChecked = isSelected
		GroupsCheckBox.IsChecked = isSelected
		CredentialActiveCheckBox.IsChecked = isSelected
		TemporaryCheckBox.IsChecked = isSelected
		LimitedUsesCheckBox.IsChecked = isSelected
		ValidFromCheckBox.IsChecked = isSelected
		ValidToCheckBox.IsChecked = isSelected
	End Sub
#End Region

#Region "Common Optional Fields Options"
	Private Sub CommonOptionalFieldsCheckBox_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CommonOptionalFieldsCheckBox.Checked

		' Each column is marked selected directly, and the Items refresh makes the item checkboxes
		' show the new values.
		For Each ec As ExportColumn In CommonOptionalFieldsItemsControl.Items
			ec.Selected = True
		Next
		CommonOptionalFieldsItemsControl.Items.Refresh()
	End Sub

	Private Sub CommonOptionalFieldsCheckBox_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CommonOptionalFieldsCheckBox.Unchecked

		For Each ec As ExportColumn In CommonOptionalFieldsItemsControl.Items
			ec.Selected = False
		Next
		CommonOptionalFieldsItemsControl.Items.Refresh()
	End Sub

	Private Sub CommonOptionalFieldCheckBox_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
		Dim SelectedCount As Integer = 0
		For Each ec As ExportColumn In CommonOptionalFieldsItemsControl.Items
			If ec.Selected Then SelectedCount += 1
		Next

		' Case 0 is tested before the full count, so an empty list sets the parent to False; with
		' 5 fields, 2 selected gives indeterminate and 5 gives True.
		Select Case SelectedCount
			Case 0
				CommonOptionalFieldsCheckBox.IsChecked = False
			Case CommonOptionalFieldsItemsControl.Items.Count
				CommonOptionalFieldsCheckBox.IsChecked = True
			Case Else
				CommonOptionalFieldsCheckBox.IsChecked = Nothing
		End Select
	End Sub
#End Region

#Region "Site Optional Fields Options"
	Private Sub SiteOptionalFieldsCheckBox_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SiteOptionalFieldsCheckBox.Checked

		For Each ec As ExportColumn In SiteOptionalFieldsItemsControl.Items
			ec.Selected = True
		Next
		' The refresh redraws the item checkboxes, which show the columns' Selected values.
		SiteOptionalFieldsItemsControl.Items.Refresh()
	End Sub

	Private Sub SiteOptionalFieldCheckBox_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
		Dim SelectedCount As Integer = 0
		For Each ec As ExportColumn In SiteOptionalFieldsItemsControl.Items
			If ec.Selected Then SelectedCount += 1
		Next

		' With 3 site fields, 0 selected unchecks the parent, 3 checks it and 1 or 2 leaves it
		' indeterminate.
		Select Case SelectedCount
			Case 0
				SiteOptionalFieldsCheckBox.IsChecked = False
			Case SiteOptionalFieldsItemsControl.Items.Count
				SiteOptionalFieldsCheckBox.IsChecked = True
			Case Else
				SiteOptionalFieldsCheckBox.IsChecked = Nothing
		End Select
	End Sub

	Private Sub SiteOptionalFieldsCheckBox_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SiteOptionalFieldsCheckBox.Unchecked

		For Each ec As ExportColumn In SiteOptionalFieldsItemsControl.Items
			ec.Selected = False
		Next
		SiteOptionalFieldsItemsControl.Items.Refresh()
	End Sub
#End Region

	Private Sub SetPeopleCheckBox()
		' The count starts at 3, so it runs from 3 to 8: all five options checked gives 8 and a
		' checked parent, and any fewer leaves the parent indeterminate.
		Dim SelectedCount As Integer = 3

		If TypeCheckBox.IsChecked Then SelectedCount += 1
		If ActiveCheckBox.IsChecked Then SelectedCount += 1
		If ExtendedEntryCheckBox.IsChecked Then SelectedCount += 1
		If EmailCheckBox.IsChecked Then SelectedCount += 1
		If PhotoCheckBox.IsChecked Then SelectedCount += 1

		Select Case SelectedCount
			Case 0
				PeopleCheckBox.IsChecked = False
			Case 8
				PeopleCheckBox.IsChecked = True
			Case Else
				PeopleCheckBox.IsChecked = Nothing
		End Select
	End Sub

	Private Sub SetCredentialCheckBox()
		Dim SelectedCount As Integer = 0

		' A Nothing (indeterminate) child is not counted as checked.
		If CredentialNumberCheckBox.IsChecked Then SelectedCount += 1
		If PINCheckBox.IsChecked Then SelectedCount += 1
		If CredentialNameCheckBox.IsChecked Then SelectedCount += 1
		If CredentialTypeCheckBox.IsChecked Then SelectedCount += 1
		If GroupsCheckBox.IsChecked Then SelectedCount += 1
		If CredentialActiveCheckBox.IsChecked Then SelectedCount += 1
		If TemporaryCheckBox.IsChecked Then SelectedCount += 1
		If LimitedUsesCheckBox.IsChecked Then SelectedCount += 1
		If ValidFromCheckBox.IsChecked Then SelectedCount += 1
		If ValidToCheckBox.IsChecked Then SelectedCount += 1

		' All ten options checked gives 10 and a checked parent; for example, 4 checked leaves it
		' indeterminate.
		Select Case SelectedCount
			Case 0
				CredentialsCheckBox.IsChecked = False
			Case 10
				CredentialsCheckBox.IsChecked = True
			Case Else
				CredentialsCheckBox.IsChecked = Nothing
		End Select
	End Sub
#End Region


#Region "Private Routines"
#Region "Filter Buttons"

	Private Sub FilterPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		' Changes made while the window resets its filters are ignored here.
		If IsLoading Then Exit Sub

		SyncLock waitTimerLock
			If waitTimer Is Nothing Then
				' The first change creates a one-shot timer; AutoReset False makes it fire once,
				' 400 ms after the last change.
				waitTimer = New System.Timers.Timer(400)
				AddHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
				Me.waitTimer.BeginInit()
				Me.waitTimer.AutoReset = False
				Me.waitTimer.Enabled = True
				Me.waitTimer.EndInit()
			Else
				' Restarting on each later change moves the deadline, so changes at 0 ms and 300
				' ms start one search at about 700 ms.
				waitTimer.Stop()
				waitTimer.Start()
			End If
		End SyncLock
	End Sub

	Private Sub WaitTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
		' The timer is disposed and set to Nothing under the lock, so the next filter change
		' creates a new one instead of restarting a disposed timer.
		SyncLock waitTimerLock
			waitTimer.Stop()
			RemoveHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
			waitTimer.Close()
			waitTimer.Dispose()
			waitTimer = Nothing
		End SyncLock

		' Elapsed runs off the UI thread, so the search is queued on the Dispatcher, where it may
		' touch the grid.
		Dispatcher.BeginInvoke(
			New Action(
				Sub()
					SearchPeople()
				End Sub), New Object() {})
	End Sub


#End Region

	Private Sub SearchPeople()
		Dim filters = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
		If filters Is Nothing Then Exit Sub

		' Each search loads a new list from CreateReport.GetPeople using the current criteria
		' rather than filtering the old rows.
		Dim PersonList As List(Of Person) = CreateReport.GetPeople(filters)

		Me.PeopleGridView.ItemsSource = PersonList


		' Column filters from earlier results are cleared so they do not hide rows of the new
		' list.
		Me.PeopleGridView.FilterDescriptors.Clear()
	End Sub

	Private Sub ClearSearchButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
		ClearFilters()
	End Sub

	Private Sub ClearFilters()
		' Moving to the first site entry raises SelectionChanged when the index changes, which
		' rebuilds the site optional field columns for that site.
		SiteFilterComboBox.SelectedIndex = 0
		Dim filters = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
		If filters Is Nothing Then Exit Sub

		filters.ClearSearchCriteria()
		' The person type is set to Nothing after the general reset, so no person type restricts
		' the search.
		filters.PersonType = Nothing
	End Sub

	''' <summary>
	''' Filters out non-visitor person types for users limited to viewing visitors
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub PersonType_Filter(sender As System.Object, e As System.Windows.Data.FilterEventArgs)
		' Users in the ViewVisitorsOnly role see only visitor types; if the principal is not a
		' ValvivioPrincipal, every type is accepted.
		Dim currentUser = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
		If currentUser IsNot Nothing AndAlso currentUser.IsInRole("ViewVisitorsOnly") _
			AndAlso Not CType(e.Item, PersonType).IsVisitor Then
			e.Accepted = False
		Else
			e.Accepted = True
		End If
	End Sub

#End Region

	''' <summary>
	''' Raised by nothing in this class; it is here to fulfil INotifyPropertyChanged.
	''' </summary>
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

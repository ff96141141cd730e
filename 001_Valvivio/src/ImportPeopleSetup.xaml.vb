Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data


Partial Public Class ImportPeopleSetup
    Inherits Page
    ''' <summary>
    ''' One ImportColumn per common optional field, bound to OptionalFieldsItemsControl.
    ''' PopulateOptionalFields rebuilds it, CreateColumnMatchOptions matches it against the file
    ''' headers, and CheckCommonOptionalFields reads each column's LabelContent and Type to find the
    ''' value for each row.
    ''' </summary>
    Private OptionalFieldColumns As New ObservableCollection(Of ImportColumn)
    ''' <summary>
    ''' Set in ImportButton_Click before MissingRequiredColumns and CheckImport read it, so both
    ''' apply the credential rules only when this is True.
    ''' </summary>
    Private ImportCredentials As Boolean
    Private ImportCredentialType As CredentialType
    ''' <summary>
    ''' Built by BuildCSVDataTable with one DataColumn per header field, in file order. A header's
    ''' position in ImportFileColumns is therefore also its column index in every row, which every
    ''' FindIndex lookup in this class relies on.
    ''' </summary>
    Private ImportDataTable As DataTable
    ''' <summary>
    ''' Header names in file order. The list is the source for every mapping combo box and the
    ''' lookup table for turning a chosen header back into a column index. ImportButton_Click treats
    ''' an empty list as "no file loaded".
    ''' </summary>
    Private ImportFileColumns As New List(Of String)
    ''' <summary>
    ''' Snapshot of the sites selected when Import is clicked. It is passed to CheckImport, to every
    ''' ImportPerson and to ImportPeople.Save.
    ''' </summary>
    Private ImportSites As List(Of Site)

    ''' <summary>
    ''' Recreated on every import run. Each Check method writes its per-row error lines through
    ''' LogWriter, so the writer has to be open before CheckImport starts.
    ''' </summary>
    Private LogFile As String
    Private LogWriter As StreamWriter

    ''' <summary>
    ''' Overwritten for each person row in CheckPerson, from the file column or from the default
    ''' combo box.
    ''' </summary>
    Private ImportPersonType As PersonType
    ''' <summary>
    ''' True only when a PersonID column is mapped. Only then can consecutive rows be grouped into
    ''' one person with several credentials.
    ''' </summary>
    Private HasPersonID As Boolean
    ''' <summary>
    ''' Last ID seen by IsSamePerson. It is reset to -1 at the start of CheckImport, and
    ''' IsSamePerson uses -2 for rows without a numeric ID, so the first row of a run never counts
    ''' as the same person.
    ''' </summary>
    Private CurrentID As Integer = -1
    Private ExistingPINs As DataTable
    ''' <summary>
    ''' Sticky for the whole run. CheckImport clears it once, then any failing check sets it. After
    ''' that, CheckPerson stops loading photos and building people, and optional fields stop being
    ''' collected.
    ''' </summary>
    Private ImportHasError As Boolean
    ''' <summary>
    ''' Refreshed from Credential.GetHexCredentials at the start of each credential import.
    ''' </summary>
    Private ExistingHexCredentials As New List(Of String)
    ''' <summary>
    ''' Refreshed from Site.GetMasterEPlexHexCredentials at the start of each credential import.
    ''' </summary>
    Private ExistingSiteEplexHexCredentials As New List(Of String)
    ''' <summary>
    ''' People that passed CheckPerson, with the credentials and optional fields attached to them
    ''' during CheckImport. It is cleared before and after every run and handed to ImportPeople.Save
    ''' as one batch.
    ''' </summary>
    Private ImportedPeople As New List(Of ImportPerson)
    ''' <summary>
    ''' Size in bytes above which an imported photo is resized; 0 disables resizing in CheckPhoto.
    ''' </summary>
    Private OriginalPhotoSize As Integer
    ''' <summary>
    ''' Byte size passed to ValvivioImage.ResizeImage; 0 also disables resizing in CheckPhoto.
    ''' </summary>
    Private TargetPhotoSize As Integer

    Private Sub ImportPeopleSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Each unit of the setting is 256 * 1024 = 262,144 bytes. A setting of 4 gives 1,048,576
        ' bytes.
        OriginalPhotoSize = ApplicationSettings.AppSettings.ReducePhotosOverSize * 256 * 1024 'to bytes
        TargetPhotoSize = ApplicationSettings.AppSettings.ReducePhotosToSize * 256 * 1024 'to bytes
        ' Resets every mapping and the file state each time the page is shown, so no earlier
        ' import leaks into this one.
        ClearData()

        'ensures the import page is updated with the correct credentials allowed for the current software registration
        '---------------------------------
        Dim cvs = CType(FindResource("CredentialTypeCVS"), CollectionViewSource)
        ' Refreshing re-runs CredentialTypeViewSource_Filter, so the credential types that depend
        ' on settings or the license match their current state.
        cvs.View.Refresh()
        '---------------------------------

        SiteGridView.SelectAll()
        ' With every site selected by default, an import targets all sites unless the user narrows
        ' the selection.
        SiteGridView.Focus()
    End Sub

    Private Sub SiteGridView_DataLoaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles SiteGridView.DataLoaded
        ' Restores the all-sites default whenever the grid finishes loading its data.
        SiteGridView.SelectAll()
    End Sub

#Region " Private Data Control methods "

    ''' <summary>
    ''' Returns the page to its "no file" state. Default combo boxes go to index 0, which
    ''' MissingRequiredColumns and CheckPerson read as "take this value from the file". Every
    ''' mapping combo box loses its header list. It runs on Loaded and before each Browse.
    ''' </summary>
    Private Sub ClearData()
        If Not ImportDataTable Is Nothing Then ImportDataTable = Nothing
        DefaultPersonTypeComboBox.SelectedIndex = 0
        ImportPersonType = Nothing
        PersonTypeComboBox.ItemsSource = Nothing
        SurnameComboBox.ItemsSource = Nothing
        GivenNameComboBox.ItemsSource = Nothing
        MiddleNameComboBox.ItemsSource = Nothing
        ActiveComboBox.ItemsSource = Nothing
        ExtendedEntryComboBox.ItemsSource = Nothing
        EmailComboBox.ItemsSource = Nothing
        PhotoPathComboBox.ItemsSource = Nothing
        PhotoNameComboBox.ItemsSource = Nothing
        PersonIDComboBox.ItemsSource = Nothing
        CommentComboBox.ItemsSource = Nothing

        DefaultCredentialTypeComboBox.SelectedIndex = 0
        ImportCredentialType = 0
        CredentialTypeComboBox.ItemsSource = Nothing
        BatchComboBox.ItemsSource = Nothing
        CredentialNumberComboBox.ItemsSource = Nothing
        PINComboBox.ItemsSource = Nothing
        CredentialNameComboBox.ItemsSource = Nothing
        CredentialActiveComboBox.ItemsSource = Nothing
        TemporaryComboBox.ItemsSource = Nothing
        LimitedUsesComboBox.ItemsSource = Nothing
        ValidFromComboBox.ItemsSource = Nothing
        ValidToComboBox.ItemsSource = Nothing
        Group1ComboBox.ItemsSource = Nothing
        Group2ComboBox.ItemsSource = Nothing
        Group3ComboBox.ItemsSource = Nothing
        Group4ComboBox.ItemsSource = Nothing
        Group5ComboBox.ItemsSource = Nothing
        Group6ComboBox.ItemsSource = Nothing
        Group7ComboBox.ItemsSource = Nothing
        Group8ComboBox.ItemsSource = Nothing
        Group9ComboBox.ItemsSource = Nothing
        Group10ComboBox.ItemsSource = Nothing

        ' Shows the person mappings first and folds away the credential and optional-field
        ' sections.
        PeopleExpander.IsExpanded = True
        CredentialExpander.IsExpanded = False
        OptionalFieldsExpander.IsExpanded = False

        ' Rebuilds the optional-field rows so none keeps a match from the previous file.
        PopulateOptionalFields()

        ' ImportFileColumns must be empty before BuildCSVDataTable runs, because its
        ' duplicate-header check compares each new header against this list.
        FilePath.Clear()
        ImportFileColumns.Clear()
        ImportedPeople.Clear()

        PreviewGridView.ItemsSource = Nothing
        PreviewGridView.Columns.Clear()
    End Sub


    ''' <summary>
    ''' Reloads the common optional fields, then creates one ImportColumn per field. Each gets a
    ''' 1-based index, the field name as both label and only match candidate, and the field ID. The
    ''' results are bound to the items control.
    ''' </summary>
    Private Sub PopulateOptionalFields()
        OptionalFieldColumns.Clear()
        Dim FieldIndex As Integer = 1
        ' Reloads the collection before enumerating it, so fields added elsewhere appear in the
        ' import.
        ApplicationSettings.CommonOptionalFields.Refresh(False)
        For Each OptionalField As OptionalField In ApplicationSettings.CommonOptionalFields
            OptionalFieldColumns.Add(
                New ImportColumn(FieldIndex,
                                OptionalField.Name,
                                New List(Of String) From {OptionalField.Name},
                                OptionalField.ID)
            )
            FieldIndex += 1
        Next

        OptionalFieldsItemsControl.ItemsSource = OptionalFieldColumns
    End Sub


    ''' <summary>
    ''' KaBa is offered only in Kaba integrated mode, RSA only when an RSA key exists, and CYVORIA
    ''' only under a CYVORIA license. Every other credential type is always listed.
    ''' </summary>
    Private Sub CredentialTypeViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Select Case CType(e.Item, CredentialType)
            Case CredentialType.KaBa
                e.Accepted = ApplicationSettings.AppSettings.KabaIntegratedMode
            Case CredentialType.RSA
                e.Accepted = ApplicationSettings.AppSettings.RSAKeyExists()
            Case CredentialType.CYVORIA
                e.Accepted = SoftwareRegistration.IsCYVORIALicense
            Case Else
                e.Accepted = True
        End Select

    End Sub

#End Region


#Region " Private File Control methods "

    ''' <summary>
    ''' Checks the Add-People role, lets the user pick a CSV, builds the data table, previews up to
    ''' three rows, pre-matches the combo boxes to the headers, and enables Import.
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BrowseButton.Click

        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-People") Then
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Title)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' The filter shows only .csv files, but the extension is checked again below because the
        ' user can still type another name.
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "csv files (*.csv)|*.csv"
        Try
            ' Clears the previous file before the dialog opens, so cancelling also leaves the page
            ' empty.
            ClearData()
            ' Process open file dialog box results 
            If dlg.ShowDialog() Then
                FilePath.Text = dlg.FileName
                ' Compares the last three characters without regard to case: "people.Csv" passes.
                ' For any other extension no table is built, ImportDataTable stays Nothing, and
                ' the next line throws into the Catch below.
                If dlg.FileName.ToString.Substring(dlg.FileName.ToString.Length - 3).ToUpper = "CSV" Then
                    ' BuildCSVDataTable has already shown its own message when it returns False.
                    If Not BuildCSVDataTable(dlg.FileName) Then Exit Sub
                End If

                ' Binds the whole row collection for small files; otherwise only rows 0 to 2 are
                ' copied into a separate list for the preview.
                If ImportDataTable.Rows.Count <= 3 Then
                    PreviewGridView.ItemsSource = ImportDataTable.Rows
                Else
                    Dim SomeRows As New List(Of DataRow)
                    For i = 0 To 2  ' we just want a few rows as a preview
                        SomeRows.Add(ImportDataTable.Rows.Item(i))
                    Next
                    PreviewGridView.ItemsSource = SomeRows
                End If
                ' Runs only after ImportFileColumns is filled, because every combo box is built
                ' from that list.
                CreateColumnMatchOptions()

                ImportButton.IsEnabled = True
            End If
        Catch ex As Exception

            ' The extension decides the message: a .csv that failed gets ErrorImportingFile, and
            ' any other file gets IncorrectCSVFileFormat.
            If dlg.FileName.ToString.Substring(dlg.FileName.ToString.Length - 3).ToUpper = "CSV" Then
                MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorImportingFile", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                MessageBox.Show(CStr(LocalizationExtension.GetResource("IncorrectCSVFileFormat", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Turns the file's first record into the column names, preview grid columns and
    ''' ImportFileColumns, then adds every later record as a row. It returns True on success. On a
    ''' duplicate header, a bad line or any I/O or other error it shows a message and returns False.
    ''' </summary>
    Private Function BuildCSVDataTable(ByVal importFile As String) As Boolean
        ImportDataTable = New DataTable("ImportData")
        Dim SomeLine() As String
        Dim Line() As String
        Dim ImportDataRow As DataRow
        Try


            ' The third argument lets the parser detect the encoding from a byte order mark,
            ' falling back to the system default encoding.
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(importFile, System.Text.Encoding.Default, True)
                parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                parser.SetDelimiters(",")
                ' Quoted fields may contain commas: "Lee, Ann" stays one value.
                parser.HasFieldsEnclosedInQuotes = True

                ' The first record is the header. For an empty file ReadFields returns Nothing,
                ' Line.Length throws, and the general Catch reports ErrorBuildingImportTable.
                Line = parser.ReadFields
                ImportDataRow = ImportDataTable.NewRow
                For i = 0 To Line.Length - 1
                    ' The comparison is exact and case-sensitive, so "Email" and "email" are both
                    ' accepted as separate columns.
                    If ImportFileColumns.Contains(Line(i)) Then
                        PreviewGridView.Columns.Clear()
                        MessageBox.Show(CStr(LocalizationExtension.GetResource("CheckImportFileForDuplicateColumns", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    Dim NewColumn As New Telerik.Windows.Controls.GridViewDataColumn
                    NewColumn.Header = Line(i)
                    ' Binds the preview column by header name, which is also the DataColumn name
                    ' added below.
                    NewColumn.DataMemberBinding = New Binding(Line(i))
                    PreviewGridView.Columns.Add(NewColumn)

                    ImportFileColumns.Add(Line(i))
                    ImportDataTable.Columns.Add(New DataColumn(Line(i)))
                    ' The header pass fills a throwaway row only so that a row exists to remove;
                    ' its contents are never read.
                    ImportDataRow(i) = NewColumn

                Next
                ImportDataTable.Rows.Add(ImportDataRow)
                ' Delete on a row still in the Added state removes it from Rows entirely, so the
                ' table ends up holding only the data lines.
                ImportDataTable.Rows.Item(0).Delete()

                Do While Not parser.EndOfData
                    Try
                        SomeLine = parser.ReadFields
                        ImportDataRow = ImportDataTable.NewRow
                        ' A record with more fields than the header writes past the last column
                        ' and raises IndexOutOfRangeException. A shorter record leaves its
                        ' trailing columns empty.
                        For i = 0 To SomeLine.Length - 1
                            ' Blank or whitespace-only fields are stored as no value, so the later
                            ' IsDBNull checks treat them as missing rather than as spaces.
                            If String.IsNullOrWhiteSpace(SomeLine(i)) Then
                                ImportDataRow(i) = Nothing
                            Else
                                ImportDataRow(i) = SomeLine(i)
                            End If
                        Next
                        ImportDataTable.Rows.Add(ImportDataRow)
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        MessageBox.Show(String.Format(Utils.GetResource("LineIsNotValid"), ex.Message.ToString()), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    Catch ex As System.IndexOutOfRangeException
                        MessageBox.Show(String.Format(Utils.GetResource("LineIsNotValid"), ex.Message.ToString()), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    Catch ex As Exception
                        MessageBox.Show(String.Format(Utils.GetResource("LineIsNotValid"), ex.Message.ToString()), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End Try
                Loop
            End Using
            Return True
        Catch ex As IO.IOException
            MessageBox.Show(ex.Message, CStr(LocalizationExtension.GetResource("ImportPeople", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            FilePath.Clear()
            Return False
        Catch ex As Exception
            Dim ErrorMessage = CStr(LocalizationExtension.GetResource("ErrorBuildingImportTable", Nothing))
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Import Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(ErrorMessage, CStr(LocalizationExtension.GetResource("ImportPeople", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            FilePath.Clear()
            Return False
        End Try
    End Function

#End Region

#Region "Private Import methods"
    ''' <summary>
    ''' Binds the header list and pre-selects a header whose text matches one of the candidates,
    ''' ignoring case. Exit For leaves only the inner loop, so the outer loop keeps scanning and the
    ''' last match in file order wins. With headers "Surname" and "LastName", the box ends on
    ''' "LastName".
    ''' </summary>
    Private Sub PopulateComboBoxes(ByVal importColumns As List(Of String),
                                   ByVal matchComboBox As ComboBox,
                                   Optional ByVal matchValues As List(Of String) = Nothing)
        ' Clearing first drops any earlier selection before the new list is bound.
        matchComboBox.ItemsSource = Nothing
        matchComboBox.ItemsSource = importColumns
        If Not matchValues Is Nothing Then
            For Each col In importColumns
                For Each match In matchValues
                    If match.ToUpper = col.ToUpper Then
                        matchComboBox.SelectedItem = col
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives every mapping combo box the same option list, an empty entry followed by the headers,
    ''' and pre-matches each one by common header spellings. It then lets each optional-field row
    ''' match itself against the headers.
    ''' </summary>
    Private Sub CreateColumnMatchOptions()
        Dim index As Integer

        Dim DropDownOptions = New List(Of String)
        ' The empty entry sits at index 0, so every check in this class reads SelectedIndex > 0 as
        ' "mapped to a file column".
        DropDownOptions.Add("")
        For i = 0 To ImportFileColumns.Count - 1
            DropDownOptions.Add(ImportFileColumns.Item(i).ToString)
        Next

        ' Each call passes the header spellings recognised for that field. Matching ignores case
        ' but not spaces, so "Person Type" and "PersonType" are listed separately.
        Me.PopulateComboBoxes(DropDownOptions, PersonTypeComboBox, New List(Of String) From {"PersonType", "Person Type"})

        Me.PopulateComboBoxes(DropDownOptions, SurnameComboBox, New List(Of String) From {"Surname", "Last Name", "LastName"})

        Me.PopulateComboBoxes(DropDownOptions, GivenNameComboBox, New List(Of String) From {"GivenName", "Given Name", "First Name", "FirstName"})

        Me.PopulateComboBoxes(DropDownOptions, MiddleNameComboBox, New List(Of String) From {"MiddleName", "Middle Name"})

        ' CheckPerson reads this column as inactive only for FALSE, NO or 0; any other value
        ' leaves the person active.
        Me.PopulateComboBoxes(DropDownOptions, ActiveComboBox, New List(Of String) From {"Active", "ArchivedCard", "Archived Card"})

        Me.PopulateComboBoxes(DropDownOptions, ExtendedEntryComboBox, New List(Of String) From {"ExtendedEntry", "Extended Entry"})

        Me.PopulateComboBoxes(DropDownOptions, EmailComboBox, New List(Of String) From {"Email", "Email Address", "EmailAddress"})

        Me.PopulateComboBoxes(DropDownOptions, PhotoPathComboBox, New  _
                              List(Of String) From {"PhotoPath", "Photo Path", "Photo Location", "PhotoLocation", "Photo Folder"})

        Me.PopulateComboBoxes(DropDownOptions, PhotoNameComboBox, New List(Of String) From {"Photo", "PhotoName", "Photo Name"})

        ' Mapping this column sets HasPersonID, which groups consecutive rows with the same ID
        ' into one person.
        Me.PopulateComboBoxes(DropDownOptions, PersonIDComboBox, New List(Of String) From {"PersonID", "Person ID", "ID", "PersonNo", "Person No", "No"})

        Me.PopulateComboBoxes(DropDownOptions, CommentComboBox, New List(Of String) From {"Comment", "CardComment"})


        Me.PopulateComboBoxes(DropDownOptions, CredentialTypeComboBox, New List(Of String) From {"CredentialType", "Credential Type"})

        Me.PopulateComboBoxes(DropDownOptions, BatchComboBox, New List(Of String) From {"Batch", "CardBatch", "Card Batch"})

        Me.PopulateComboBoxes(DropDownOptions, CredentialNumberComboBox, New List(Of String) From {"CredentialNumber", "Credential Number", "CardNumber", "Card Number"})

        Me.PopulateComboBoxes(DropDownOptions, PINComboBox, New List(Of String) From {"PIN", "PINNumber", "PIN Number", "CardPIN"})

        Me.PopulateComboBoxes(DropDownOptions, CredentialNameComboBox, New List(Of String) From {"CredentialName", "CardLocation", "Card Location", "Credential Name"})

        Me.PopulateComboBoxes(DropDownOptions, CredentialActiveComboBox, New List(Of String) From {"CredentialActive", "Credential Active"})

        Me.PopulateComboBoxes(DropDownOptions, TemporaryComboBox, New List(Of String) From {"Temporary"})

        Me.PopulateComboBoxes(DropDownOptions, LimitedUsesComboBox, New List(Of String) From {"LimitedUses", "Limited Uses", "CardLimitedNumber", "Card Limited Number"})

        Me.PopulateComboBoxes(DropDownOptions, ValidFromComboBox, New List(Of String) From {"ValidFrom", "Valid From"})

        Me.PopulateComboBoxes(DropDownOptions, ValidToComboBox, New List(Of String) From {"ValidTo", "Valid To"})

        ' Group columns carry group numbers, which CheckGroup looks up among the site's groups.
        Me.PopulateComboBoxes(DropDownOptions, Group1ComboBox, New List(Of String) From {"Group 1", "Group #1", "Group #01", "Group # 01", "GroupANumber"})

        Me.PopulateComboBoxes(DropDownOptions, Group2ComboBox, New List(Of String) From {"Group 2", "Group #2", "Group #02", "Group # 02", "GroupBNumber"})

        Me.PopulateComboBoxes(DropDownOptions, Group3ComboBox, New List(Of String) From {"Group 3", "Group #3", "Group #03", "Group # 03", "GroupCNumber"})

        Me.PopulateComboBoxes(DropDownOptions, Group4ComboBox, New List(Of String) From {"Group 4", "Group #4", "Group #04", "Group # 04", "GroupDNumber"})

        Me.PopulateComboBoxes(DropDownOptions, Group5ComboBox, New List(Of String) From {"Group 5", "Group #5", "Group #05", "Group # 05", "GroupENumber"})

        Me.PopulateComboBoxes(DropDownOptions, Group6ComboBox, New List(Of String) From {"Group 6", "Group #6", "Group #06", "Group # 06"})

        Me.PopulateComboBoxes(DropDownOptions, Group7ComboBox, New List(Of String) From {"Group 7", "Group #7", "Group #07", "Group # 07"})

        Me.PopulateComboBoxes(DropDownOptions, Group8ComboBox, New List(Of String) From {"Group 8", "Group #8", "Group #08", "Group # 08"})

        Me.PopulateComboBoxes(DropDownOptions, Group9ComboBox, New List(Of String) From {"Group 9", "Group #9", "Group #09", "Group # 09"})

        Me.PopulateComboBoxes(DropDownOptions, Group10ComboBox, New List(Of String) From {"Group 10", "Group #10", "Group #10", "Group # 10"})


        ' The counter runs alongside the For Each so each ImportColumn can be updated by index
        ' with the header list.
        index = 0
        For Each OptionalField In OptionalFieldColumns
            OptionalFieldColumns.Item(index).Update(ImportFileColumns)
            index += 1
        Next

        ' Rebinding makes the items control show the matches Update has just set.
        OptionalFieldsItemsControl.ItemsSource = Nothing
        OptionalFieldsItemsControl.ItemsSource = OptionalFieldColumns

    End Sub

    ''' <summary>
    ''' Checks roles and required mappings, then opens a fresh error log and records the file, sites
    ''' and chosen defaults. CheckImport validates every row under a wait cursor. On any error the
    ''' log is opened for the user; otherwise the collected people are saved.
    ''' </summary>
    Private Sub ImportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ImportButton.Click
        ' The Add-People refusal is reached only by principals holding Master or Administrator
        ' together with CanImport; all others continue to the checks below.
        If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse
            TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanImport") Then
                If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-People") Then
                    MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Title)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
        End If

        ' A principal holding Add-Credentials gets False here and skips the next check. A
        ' principal without it gets the checkbox state, so ticking the box without that role stops
        ' the import at the refusal below.
        ImportCredentials = If(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Credentials"), False, ImportCredentialsCheckBox.IsChecked)

        If ImportCredentials Then
            If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Credentials") Then
                Dim ErrorMessage = CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), LocalizationExtension.GetResource("AddCredentials", Nothing)))
                MessageBox.Show(ErrorMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' At least one site is needed because people and credentials are created per site.
        If SiteGridView.SelectedItems.Count = 0 Then
            MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' An empty header list means no file has been loaded since the last ClearData.
        If ImportFileColumns.Count = 0 Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("PleaseSelectImportFile", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Drops people left over from an earlier run before this run collects new ones.
        ImportedPeople.Clear()
        ' Reassigns the flag from the checkbox, so the later checks use the user's choice.
        ImportCredentials = ImportCredentialsCheckBox.IsChecked

        ' MissingRequiredColumns shows its own message listing what is missing.
        If MissingRequiredColumns() = True Then
            Exit Sub
        End If

        ' One log per calendar day under the common application data folder. FileMode.Create
        ' replaces that day's earlier log, so the file holds only this run.
        LogFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), String.Format("Valvivio\Aurora\Import Error Log {0:dd-MMM-yyyy}.txt", DateTime.Today))
        LogWriter = New IO.StreamWriter(IO.File.Open(LogFile, IO.FileMode.Create))
        LogWriter.WriteLine(String.Format(Utils.GetResource("ImportingPeopleFromFile"), FilePath.Text, DateTime.Now))


        ImportSites = New List(Of Site)
        Dim SiteList As New StringBuilder
        ' Each selected grid item is a Site and is collected both for the import and for the log's
        ' site list.
        For Each m In SiteGridView.SelectedItems
            Dim s As Site = m
            ImportSites.Add(s)
            SiteList.Append(String.Format("{0}, ", s.Name))
        Next
        If SiteList.Length > 0 Then
            ' Removes the trailing ", " left by the last site name.
            SiteList.Remove(SiteList.Length - 2, 2)
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportSites"), SiteList))
        End If
        If ImportCredentials Then
            ' Index 0 means the credential type is read from the file for each row.
            If DefaultCredentialTypeComboBox.SelectedIndex = 0 Then
                LogWriter.WriteLine(Utils.GetResource("CredentialTypeInImportFile"))
            Else
                LogWriter.WriteLine(String.Format("{0}: {1}", LocalizationExtension.GetResource("CredentialType", Nothing), DefaultCredentialTypeComboBox.SelectedItem.ToString))
            End If
        Else
            LogWriter.WriteLine(Utils.GetResource("CredentialsAreNotImported"))
        End If
        If DefaultPersonTypeComboBox.SelectedIndex = 0 Then
            LogWriter.WriteLine(Utils.GetResource("PersonTypeInImportFile"))
        Else
            LogWriter.WriteLine(String.Format("{0}: {1}", Utils.GetResource("PersonType"), DefaultPersonTypeComboBox.SelectedItem.ToString))
        End If

        LogWriter.WriteLine("")


        ' Index 0 is the empty entry, so only a real header choice turns on grouping by person ID.
        If PersonIDComboBox.SelectedIndex > 0 Then
            HasPersonID = True
        Else
            HasPersonID = False
        End If




        ' Disposing the WaitCursor at End Using restores the normal cursor even if CheckImport
        ' throws.
        Using ShowWaitCursor = New WaitCursor
            Me.CheckImport(ImportSites)
        End Using

        ' The log is closed before it is opened so its buffered lines are flushed. The file opens
        ' in whatever program is associated with .txt files.
        If ImportHasError Then
            MessageBox.Show(Utils.GetResource("PleaseCheckLogFile"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            LogWriter.Close()
            Process.Start(LogFile)
        Else
            Using ShowWaitCursor = New WaitCursor
                Try
                    ' Every failure type shows the same SaveError message, and none of the
                    ' exception details reach the user.
                    ImportPeople.Save(ImportedPeople, ImportSites)
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("ImportComplete", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As ValvivioConcurrencyException
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveError", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As SqlException
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveError", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveError", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End Using
        End If

        ' Closing the writer a second time after the error path has no further effect.
        LogWriter.Close()
        ' Frees the collected people once they are saved or abandoned.
        ImportedPeople.Clear()
    End Sub

    ''' <summary>
    ''' Collects every required mapping that is not set into one message, shows it, and returns
    ''' True. It returns False when nothing is missing.
    ''' </summary>
    Private Function MissingRequiredColumns() As Boolean
        Dim Missing As Boolean = False
        Dim MissingColumns As New StringBuilder
        MissingColumns.Append(String.Format("{0}:", LocalizationExtension.GetResource("RequiredFields", Nothing)))
        ' Surname fails here only when nothing at all is selected. Choosing the empty entry
        ' passes, and CheckPerson then logs the surname as missing on every row.
        If SurnameComboBox.SelectedIndex < 0 Then
            MissingColumns.AppendLine()
            MissingColumns.Append(LocalizationExtension.GetResource("Surname", Nothing))
            Missing = True
        End If
        ' GivenName is tested for no selection in the same way; the empty entry still passes this
        ' check.
        If GivenNameComboBox.SelectedItem Is Nothing Then
            MissingColumns.AppendLine()
            MissingColumns.Append(LocalizationExtension.GetResource("GivenName", Nothing))
            Missing = True
        End If
        ' The person type must come from exactly one source: a default type or a file column. With
        ' default index 0 and no column mapped, or with both set, the check fails.
        If (DefaultPersonTypeComboBox.SelectedIndex > 0 AndAlso PersonTypeComboBox.SelectedIndex > 0) _
                OrElse (DefaultPersonTypeComboBox.SelectedIndex = 0 AndAlso PersonTypeComboBox.SelectedIndex <= 0) Then
            MissingColumns.AppendLine()
            MissingColumns.Append(LocalizationExtension.GetResource("ImportPersonTypeError", Nothing))
            Missing = True
        End If

        ' Credential mappings are required only when credentials are imported: credential number,
        ' Group 1, and exactly one source for the credential type.
        If ImportCredentials Then
            If CredentialNumberComboBox.SelectedItem Is Nothing Then
                MissingColumns.AppendLine()
                MissingColumns.Append(LocalizationExtension.GetResource("CredentialNumber", Nothing))
                Missing = True
            End If
            If Group1ComboBox.SelectedItem Is Nothing Then
                MissingColumns.AppendLine()
                MissingColumns.Append(String.Format(LocalizationExtension.GetResource("GroupWithNumber", Nothing), "01"))
                Missing = True
            End If
            ' Same one-source rule as for person type: a default credential type and a mapped
            ' column together are rejected, and so is neither.
            If (DefaultCredentialTypeComboBox.SelectedIndex > 0 AndAlso CredentialTypeComboBox.SelectedIndex > 0) _
                    OrElse (DefaultCredentialTypeComboBox.SelectedIndex = 0 AndAlso CredentialTypeComboBox.SelectedIndex <= 0) Then
                MissingColumns.AppendLine()
                MissingColumns.Append(LocalizationExtension.GetResource("ImportCredentialTypeError", Nothing))
                Missing = True
            End If
        End If

        If Missing Then
            MessageBox.Show(MissingColumns.ToString, CStr(LocalizationExtension.GetResource("ImportPeople", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        Return Missing

    End Function

    ''' <summary>
    ''' Validates every row in file order. It starts a new person or attaches the row to the current
    ''' one, checks the row's credential and the person's optional fields, and writes each problem
    ''' to the log. With no errors it then checks whether ePlex group assignments would exceed lock
    ''' capacity.
    ''' </summary>
    Private Sub CheckImport(ByVal ImportSites As List(Of Site))

        Dim RowIndex As Integer = 2
        Dim SamePerson As Boolean = False
        Dim ImportCredential As ImportCredential
        Dim ImportPerson As ImportPerson = Nothing
        ImportCredential = Nothing
        Dim PersonName As String = String.Empty
        ' Resetting to -1 makes the first row always start a new person.
        CurrentID = -1


        ' Existing credential data is loaded once per run, and only when credentials are being
        ' imported.
        If ImportCredentials Then
            ExistingHexCredentials = Credential.GetHexCredentials
            ExistingSiteEplexHexCredentials = Site.GetMasterEPlexHexCredentials

            If PINComboBox.SelectedIndex > 0 OrElse ApplicationSettings.AppSettings.AutoGeneratePIN Then
                ExistingPINs = Credential.GetPINs((From s As Site In ImportSites Select s.ID).ToList)
            End If

            ' Each selected site's credential count restarts at zero before this run's rows are
            ' validated.
            For Each ImportSite As Site In ImportSites
                ImportSite.NumberOfCredentials = 0
            Next

        End If

        ImportHasError = False


        ' Rows are read in file order, so rows for the same person must be next to each other to
        ' be grouped.
        For Each row As DataRow In ImportDataTable.Rows
            SamePerson = False                              ' set flag for same person (false until determined otherwise)
            ' Without a PersonID column every row is a new person.
            If HasPersonID Then
                If IsSamePerson(row) Then                   '   determines if the current row holds credential information for the same person as the previous row
                    SamePerson = True
                Else
                    ImportPerson = Nothing
                End If
            Else
                ImportPerson = Nothing
            End If

            ' Only the first row of a person goes through CheckPerson. Later rows with the same ID
            ' add credentials to the ImportPerson kept from that first row.
            If Not SamePerson Then                          '   skips checking person data if row contains additional credential data
                PersonName = String.Empty
                ' CheckPerson fills PersonName with " (Given Surname)" for the log lines. It
                ' returns Nothing once any error exists in the run, and then nothing is added to
                ' ImportedPeople.
                ImportPerson = CheckPerson(row, PersonName, RowIndex)
                If ImportPerson IsNot Nothing Then
                    ImportedPeople.Add(ImportPerson)
                End If
            End If

            ' CheckCredential runs for every row, including follow-on rows of the same person. It
            ' receives the name and person from the row that started that person.
            If ImportCredentials Then
                ImportCredential = CheckCredential(row, PersonName, ImportPerson, RowIndex, ImportSites)
                If ImportCredential Is Nothing = False Then
                    ImportPerson.Credentials.Add(ImportCredential)
                End If
            End If

            ' Optional fields are read only from a person's first row; values on follow-on rows
            ' are ignored.
            If Not SamePerson Then                          '   skips checking person data if row contains additional credential data
                Me.CheckCommonOptionalFields(row, PersonName, ImportPerson, RowIndex)
            End If
            RowIndex += 1
        Next
        ' The capacity check runs only for an error-free run that includes at least one person
        ' whose type takes part in ePlex.
        If Not ImportHasError AndAlso ImportedPeople.FirstOrDefault(Function(x) Not x.PersonType.EPlexPersonType = EPlexPersonTypes.NotUsed) IsNot Nothing Then
            ' Continues only if some ePlex person has a credential assigned to at least one ePlex
            ' group at some site.
            If (From ip In ImportedPeople.Where(Function(p) Not p.PersonType.EPlexPersonType = EPlexPersonTypes.NotUsed) _
                            From cred In ip.Credentials
                            From CredSiteGrps In cred.CredentialSiteGroups
                            Where (CredSiteGrps.AssignedGroups.FirstOrDefault(Function(ag) ag.IsEPlex) IsNot Nothing)
                          Select cred).FirstOrDefault IsNot Nothing Then
                ' Yields a credential's site-group entry once for each ePlex group it holds, so an
                ' entry with two ePlex groups is checked twice.
                For Each EPlexSiteGroups In (From ip In ImportedPeople.Where(Function(p) Not p.PersonType.EPlexPersonType = EPlexPersonTypes.NotUsed)
                               From cred In ip.Credentials
                               From credSiteGrps In cred.CredentialSiteGroups
                               From grps In credSiteGrps.AssignedGroups
                               Where grps.IsEPlex
                              Select credSiteGrps)

                    ' Passes the site, that entry's ePlex groups, and the count of ePlex people's
                    ' credentials at the same site that carry any ePlex group. Each returned
                    ' string is one capacity error.
                    Dim Errors = ImportCredential.CheckIfLocksWillGoOver(EPlexSiteGroups.Site,
                                                                         (From grps In EPlexSiteGroups.AssignedGroups.Where(Function(x) x.IsEPlex) Select grps).ToList,
                                                                         (From ip In ImportedPeople.Where(Function(p) Not p.PersonType.EPlexPersonType = EPlexPersonTypes.NotUsed)
                                                                                             From cred In ip.Credentials
                                                                                             From CredSiteGrps In cred.CredentialSiteGroups
                                                                                             Where (CredSiteGrps.Site.ID = EPlexSiteGroups.Site.ID AndAlso
                                                                                                    CredSiteGrps.AssignedGroups.FirstOrDefault(Function(ag) ag.IsEPlex) IsNot Nothing)
                                                                                             Select cred).Count
                                                                        )

                    For Each Errs In Errors
                        ' ImportHasError is False on entry, so the DoorsOverMaxCredential heading
                        ' is written once, before the first capacity error.
                        If ImportHasError = False Then LogWriter.WriteLine(LocalizationExtension.GetResource("DoorsOverMaxCredential", Nothing))
                        LogWriter.WriteLine(String.Format("{0} - {1}", EPlexSiteGroups.Site.Name, Errs))
                        ImportHasError = True
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the row's person ID and returns True when it equals the previous row's ID. Otherwise
    ''' it stores the new ID and returns False. IDs 7, 7, 8 give False, True, False.
    ''' </summary>
    Private Function IsSamePerson(ByVal row As DataRow) As Boolean
        Dim personIDIndex As Integer
        ' Rows with no numeric ID get -2. Two such rows in a row therefore compare equal, and the
        ' second is treated as the same person.
        Dim personID As Integer = -2
        If PersonIDComboBox.SelectedIndex > 0 Then
            ' Finds the first header, in file order, whose text contains the selected header name.
            personIDIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(PersonIDComboBox.SelectedItem, String)))
            ' Blank or non-numeric IDs fail IsNumeric and keep the -2 value.
            If personIDIndex >= 0 AndAlso IsNumeric(row.Item(personIDIndex)) Then personID = row.Item(personIDIndex)
        End If
        If CurrentID = personID Then
            Return True                      'do not add new person
        Else
            CurrentID = personID
            Return False                     'add new person, it is not the same
        End If
    End Function

    ''' <summary>
    ''' Reads the person fields from one row and logs each problem against file row i. PersonName is
    ''' passed ByRef so callers can reuse it in their own log lines. The ImportPerson is built only
    ''' when the run still has no error.
    ''' </summary>
    Private Function CheckPerson(ByVal row As DataRow, ByRef PersonName As String, ByVal i As Integer) As ImportPerson
        Dim FirstName As String = String.Empty
        Dim LastName As String = String.Empty
        Dim ActiveStatus As Boolean
        Dim IsExtEntry As Boolean
        Dim MiddleName As String
        Dim EmailAddress As String
        Dim Comment As String
        Dim PhotoPath As String
        Dim PhotoName As String

        Dim TargetIndex As Integer
        Dim ImageExtension As ImageExtension

        Dim Photo As Byte()
        Dim ImportPerson As ImportPerson = Nothing

        FirstName = String.Empty

        If GivenNameComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(GivenNameComboBox.SelectedItem, String)))
            ' DBNull converts to an empty string, and the name is cut to its first 50 characters.
            If TargetIndex >= 0 Then FirstName = Left(row.Item(TargetIndex).ToString, 50)
        End If
        If String.IsNullOrWhiteSpace(FirstName) = True Then
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, FirstName, Utils.GetResource("Missing"), Utils.GetResource("GivenName")))
            ImportHasError = True
        Else
            PersonName = FirstName
        End If

        If SurnameComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(SurnameComboBox.SelectedValue, String)))
            If TargetIndex >= 0 Then LastName = Left(row.Item(TargetIndex).ToString, 50)
        End If

        If String.IsNullOrWhiteSpace(LastName) = True Then
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, LastName, Utils.GetResource("Missing"), Utils.GetResource("Surname")))
            ImportHasError = True
        Else
            ' Given name "Ann" and surname "Lee" give "Ann Lee"; if only one part exists, it is
            ' used alone.
            If String.IsNullOrWhiteSpace(PersonName) Then PersonName = LastName Else PersonName = String.Concat(PersonName, " ", LastName)
        End If

        ' Wraps the name for the log, giving " (Ann Lee)".
        If Not String.IsNullOrWhiteSpace(PersonName) Then PersonName = String.Concat(" (", PersonName, ")")

        ' Index 0 means "from file". MissingRequiredColumns has already made sure a person type
        ' column is mapped in that case, so SelectedValue has a header to search for.
        If DefaultPersonTypeComboBox.SelectedIndex = 0 Then
            ImportPersonType = Nothing
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(PersonTypeComboBox.SelectedValue, String)))
            ' The file value must equal a person type name exactly, including case, or the type
            ' stays Nothing and an error is logged.
            If TargetIndex >= 0 Then ImportPersonType = (From Pt In ApplicationSettings.PersonTypes
                                                         Where String.Equals(Pt.Name, Left(row.Item(TargetIndex).ToString, 50))).FirstOrDefault
        Else
            ' A default type applies to every row and ignores the file.
            ImportPersonType = CType(DefaultPersonTypeComboBox.SelectedItem, PersonType)
        End If

        If ImportPersonType Is Nothing Then
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, PersonName, Utils.GetResource("Missing"), Utils.GetResource("PersonType")))
            ImportHasError = True
        End If

        MiddleName = Nothing
        ' The middle name is optional: with no mapping it stays Nothing, and a mapped value is cut
        ' to 50 characters.
        If MiddleNameComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(MiddleNameComboBox.SelectedItem, String)))
            If TargetIndex >= 0 Then MiddleName = Left(row.Item(TargetIndex).ToString, 50)
        End If

        ' People are active unless the column holds FALSE, NO or 0 in any case; blank and other
        ' values keep them active.
        ActiveStatus = True
        If ActiveComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(ActiveComboBox.SelectedItem, String)))
            If TargetIndex >= 0 Then
                If Not IsDBNull(row.Item(TargetIndex)) AndAlso (row.Item(TargetIndex).ToString.ToUpper = "FALSE" _
                  Or row.Item(TargetIndex).ToString.ToUpper = "NO" Or row.Item(TargetIndex).ToString.ToUpper = "0") Then
                    ActiveStatus = False
                End If
            End If
        End If

        ' Extended entry is off unless the column holds TRUE, YES or 1 in any case.
        IsExtEntry = False
        If ExtendedEntryComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(ExtendedEntryComboBox.SelectedItem, String)))
            If TargetIndex >= 0 Then
                If Not IsDBNull(row.Item(TargetIndex)) AndAlso (row.Item(TargetIndex).ToString.ToUpper = "TRUE" _
                    Or row.Item(TargetIndex).ToString.ToUpper = "YES" Or row.Item(TargetIndex).ToString.ToUpper = "1") Then
                    IsExtEntry = True
                End If
            End If
        End If

        EmailAddress = Nothing
        If EmailComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(EmailComboBox.SelectedItem, String)))
            If TargetIndex >= 0 Then
                EmailAddress = Left(row.Item(TargetIndex).ToString, 50)
                If Not String.IsNullOrWhiteSpace(EmailAddress) Then
                    ' Validation runs on the address after it has been cut to 50 characters, and a
                    ' blank address is accepted without validation.
                    If Not Utils.ValidateEmailAddresses(EmailAddress) Then
                        LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, PersonName, Utils.GetResource("ProvideValidEmails"), ""))
                        ImportHasError = True
                    End If
                End If
            End If
        End If

        PhotoPath = String.Empty
        PhotoName = String.Empty
        ImageExtension = 0
        Photo = Nothing
        'begin of person's photo settings
        If Not ImportHasError Then
            ' Photos are loaded only while the run has no errors, and only when both the folder
            ' and the file name columns are mapped.
            If PhotoPathComboBox.SelectedIndex > 0 AndAlso PhotoNameComboBox.SelectedIndex > 0 Then
                ' The photo columns are found by exact header equality, not by the containment
                ' match the other fields use.
                TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Equals(PhotoPathComboBox.SelectedItem))
                If TargetIndex >= 0 Then
                    PhotoPath = row.Item(TargetIndex).ToString
                    ' An empty folder or file name in a row means no photo for that person, not an
                    ' error.
                    If PhotoPath.Length > 0 Then
                        Dim DefaultIndex = ImportFileColumns.FindIndex(Function(x) x.Equals(PhotoNameComboBox.SelectedItem))
                        If DefaultIndex >= 0 Then
                            PhotoName = row.Item(DefaultIndex).ToString
                            If PhotoName.Length > 0 Then
                                Dim PhotoFileName = String.Empty
                                ' A backslash is added only when missing: "Photos" plus "a.jpg"
                                ' gives "Photos\a.jpg".
                                If PhotoPath.EndsWith("\") Then PhotoFileName = String.Concat(PhotoPath, PhotoName) Else PhotoFileName = String.Concat(PhotoPath, "\", PhotoName)
                                Me.CheckPhoto(PersonName, PhotoFileName, Photo, ImageExtension, i)

                            End If
                        Else
                            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, PersonName, Utils.GetResource("Missing"), Utils.GetResource("PhotoName")))
                            ImportHasError = True
                        End If
                    End If

                End If
            End If
        End If
        'end of person's photo settings

        Comment = Nothing
        ' The comment is optional and stays Nothing when no column is mapped.
        If CommentComboBox.SelectedIndex > 0 Then
            TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(CommentComboBox.SelectedItem, String)))
            If TargetIndex >= 0 Then Comment = Left(row.Item(TargetIndex).ToString, 2147483645)
        End If

        ' Because ImportHasError covers the whole run, an error on any earlier row stops every
        ' later person from being built.
        If Not ImportHasError Then
          ImportPerson = New ImportPerson(FirstName, LastName, IsExtEntry, ImportPersonType, ImportSites, ActiveStatus,
                                          MiddleName, EmailAddress, Photo, ImageExtension, Comment)
        End If

        ' Nothing signals to CheckImport that this row's person is not to be imported.
        Return ImportPerson
    End Function

    ''' <summary>
    ''' Turns a photo path into bytes and an ImageExtension. Every failure is logged against row i
    ''' and sets ImportHasError instead of throwing.
    ''' </summary>
    Private Sub CheckPhoto(ByVal personName As String, ByVal photoFileName As String, ByRef photo() As Byte, ByRef [extension] As ImageExtension, ByVal i As Integer)
        ' The dialog is never shown; it only supplies SafeFileName, the file name without its
        ' folder.
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.FileName = photoFileName
        ' Lower-cased extension including the dot, or an empty string when the name has none.
        Dim extString As String = Path.GetExtension(dlg.SafeFileName).ToLower

        Try
            If extString.Length > 0 Then
                Dim ext_obj As ImageExtension = -1
                ' Drops the leading dot: ".jpg" becomes "jpg".
                Dim Ext As String = extString.ToLower.Substring(1, IO.Path.GetExtension(dlg.SafeFileName).Length - 1)

                ' Enum.TryParse without the ignore-case argument is case-sensitive, so it succeeds
                ' only when an ImageExtension name matches the lower-case text. The > -1 test
                ' rejects negative results.
                If [Enum].TryParse(Ext, ext_obj) AndAlso CInt(ext_obj) > -1 Then
                    Dim imageFormat = ValvivioImage.GetImageFormat(ext_obj)

                    ' The extension is handed back before the format check, so it is set even when
                    ' the format is then rejected.
                    [extension] = ext_obj

                    ' An extension the enum accepts can still have no image format, and is then
                    ' logged as unsupported.
                    If imageFormat Is Nothing Then
                        LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, Utils.GetResource("Photo") + ":", Utils.GetResource("UnsupportedFileFormat")))
                        ImportHasError = True
                        Exit Sub
                    End If


                    ' Opens the file read-only and still lets other programs read it; a missing or
                    ' locked file raises an IOException handled below.
                    Using fs = New FileStream(dlg.FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                        ' The buffer is sized from the file length, so a file of more than 2 GB
                        ' cannot fit and fails here.
                        Dim imgData = New Byte(fs.Length - 1) {}
                        fs.Read(imgData, 0, CInt(fs.Length))
                        photo = imgData
                    End Using

                    ' Resizes only when both limits are positive and the photo is larger than the
                    ' first limit. With limits of 1,048,576 and 524,288 bytes, a 1.5 MB photo is
                    ' passed to ResizeImage with 524,288 as its target.
                    If photo.Length > Me.OriginalPhotoSize And Me.OriginalPhotoSize > 0 And Me.TargetPhotoSize > 0 Then
                        photo = ValvivioImage.ResizeImage(photo, Me.TargetPhotoSize, imageFormat)
                    End If
                Else
                    LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, Utils.GetResource("Photo") + ":", Utils.GetResource("UnsupportedFileFormat")))
                    ImportHasError = True
                    Exit Sub
                End If

            Else
                ' A file name without an extension is rejected before any file access.
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, Utils.GetResource("Photo") + ":", Utils.GetResource("RequiredImageExtension")))
                ImportHasError = True
                Exit Sub
            End If
        Catch ex As IO.IOException
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, Utils.GetResource("Photo") + ":", ex.Message))
            ImportHasError = True
            Exit Sub
        Catch ex As Exception
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, Utils.GetResource("Photo") + ":", ex.Message))
            ImportHasError = True
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Validates one group column for one site. A positive numeric value must be a group number in
    ''' that site and not already in importGroups, which is shared ByRef across the group columns.
    ''' Group 1 = 3 with Group 2 = 3 logs GroupAlreadyExists.
    ''' </summary>
    Private Sub CheckGroup(ByVal importSite As Site, ByVal row As DataRow, ByVal groupComboBox As ComboBox, ByRef importGroups As List(Of Group), ByVal personName As String, ByVal credentialNumber As String, ByVal i As Integer)
        If groupComboBox.SelectedIndex > 0 Then
            Dim TargetIndex = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(groupComboBox.SelectedValue, String)))
            ' Blank or non-numeric values are skipped without any log entry.
            If TargetIndex >= 0 AndAlso IsNumeric(row.Item(TargetIndex)) Then
                Dim group As Group = Nothing
                ' The implicit conversion rounds fractional text, so "3.7" becomes 4.
                Dim groupNumber As Integer = row.Item(TargetIndex)
                ' Zero and negative numbers mean "no group" and are skipped.
                If groupNumber > 0 Then
                    group = (From Grp In importSite.Groups
                             Where Grp.Number = groupNumber).FirstOrDefault
                    If group Is Nothing Then
                        LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, credentialNumber, Utils.GetResource("GroupNotInSite")))
                        ImportHasError = True
                    ElseIf importGroups.Contains(group) Then
                        LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, credentialNumber, Utils.GetResource("GroupAlreadyExists")))
                        ImportHasError = True
                    Else
                        importGroups.Add(group)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each optional-field row, finds the common optional field with the same name and the file
    ''' column matching the row's Type, ignoring case. Non-empty values are validated and collected.
    ''' The collected list is assigned to the person only if the run still has no error.
    ''' </summary>
    Private Sub CheckCommonOptionalFields(ByVal row As DataRow, ByVal personName As String, ByRef importedPerson As ImportPerson, ByVal i As Integer)
        Dim OptionalFieldList As List(Of ImportOptionalField) = New List(Of ImportOptionalField)
        For OptionalFieldIndex = 0 To OptionalFieldColumns.Count - 1
            For Each OptionalField As OptionalField In ApplicationSettings.CommonOptionalFields
                ' LabelContent was set from OptionalField.Name in PopulateOptionalFields, so this
                ' pairs each row with its field definition.
                If OptionalFieldColumns(OptionalFieldIndex).LabelContent = OptionalField.Name Then
                    'get the first item
                    Dim TargetIndex As Integer = ImportFileColumns.FindIndex(Function(x) x.Equals(OptionalFieldColumns(OptionalFieldIndex).Type, StringComparison.OrdinalIgnoreCase))

                    'determine if match for ComboBox column if match was found
                    If TargetIndex >= 0 Then
                        ' Values are cut to 100 characters before they are validated.
                        Dim Value As String
                        ' IsDBNull is the test for a blank cell, because BuildCSVDataTable stored
                        ' blank fields as no value.
                        If Not IsDBNull(row.Item(TargetIndex)) Then
                            Value = Left(row.Item(TargetIndex).ToString, 100)
                        Else
                            ' Leaving the inner loop on a blank cell moves on to the next
                            ' optional-field row without an error.
                            Exit For                        'we are OK to proceed if the data is null or empty
                        End If

                        ' An empty string is skipped the same way as a blank cell.
                        If Not String.IsNullOrEmpty(Value) Then
                            Me.OptionalFieldHasValidValue(OptionalField, Value, personName, i)
                            ' Once a value fails validation, ImportHasError is set and every later
                            ' optional value in the run is left out too.
                            If Not ImportHasError Then OptionalFieldList.Add(New ImportOptionalField(importedPerson, OptionalField.ID, OptionalField.Name, Value))
                        End If
                    End If

                    ' Stops searching the field definitions once the matching one has been
                    ' handled.
                    Exit For                            'found optional field, exit loop and move to next optional field.
                End If
            Next
        Next

        ' The list is assigned only when the whole run is still error-free, so a person never gets
        ' partial optional fields.
        If Not ImportHasError Then importedPerson.OptionalFields = OptionalFieldList

    End Sub

    ''' <summary>
    ''' Checks that a value can be read as the field's declared type. Failures are logged against
    ''' row i and set ImportHasError; the parsed value itself is discarded.
    ''' </summary>
    Private Sub OptionalFieldHasValidValue(ByVal optionalField As OptionalField,
                                           ByVal value As String,
                                           ByVal personName As String,
                                           ByVal i As Integer)

        Dim ImportValue As Object = Nothing

        ' Selects on the field's declared System.Type, so any type other than String, Double or
        ' Date is logged as invalid.
        Select Case optionalField.ValueType
            ' Text fields accept any value.
            Case GetType(String)
            Case GetType(Double)
                ' Parses with the current culture, so "1,5" and "1.5" are read according to the
                ' machine's regional settings.
                If Not Double.TryParse(value, ImportValue) Then
                    LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, optionalField.Name, Utils.GetResource("ProvideNumberValue")))
                    ImportHasError = True
                End If
            Case GetType(Date)
                ' Dates are also parsed with the current culture, so the accepted day and month
                ' order follows the machine's regional settings.
                If Not Date.TryParse(value, ImportValue) Then
                    LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, optionalField.Name, Utils.GetResource("ProvideDateValue")))
                    ImportHasError = True
                End If
            ' Fields of any other value type are rejected for every row that has a value for them.
            Case Else
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, optionalField.Name, Utils.GetResource("OptionalFieldValueTypeInvalid")))
                ImportHasError = True
        End Select

    End Sub

#End Region

End Class

Imports Valvivio.ResourceTools
Imports System.IO

Partial Public Class ExportPeopleSetup

    ''' <summary>
    ''' Writes the people ticked in the grid to a CSV file the user chooses: one line per credential
    ''' when a credential column is ticked (one line for a person without credentials), otherwise
    ''' one line per person, with the columns ticked on the page. Credential settings, groups and
    ''' site optional fields are those of the site chosen in the site filter. With Photo ticked,
    ''' each person's default photo is also written to the photo folder.
    ''' </summary>
    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs)
        ' One localized title is shared by every message box this export shows.
        Dim title As String = CStr(LocalizationExtension.GetResource("ExportPeople", Nothing))

        ' ExportPeople is refilled from the grid's current selection on every click. With nothing
        ' selected, the export stops before any dialog is shown.
        ExportPeople.Clear()
        For Each selectedPerson As Person In PeopleGridView.SelectedItems
            ExportPeople.Add(selectedPerson)
        Next
        If ExportPeople.Count = 0 Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("PleaseSelectPerson", Nothing)), title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        PhotoFolder = PhotoPath.Text
        ' PhotoFolder is read even when Photo is not ticked, but it must exist only when photos
        ' are written, because ExportPhoto writes into it while the table is built.
        If PhotoCheckBox.IsChecked AndAlso Not Directory.Exists(PhotoFolder) Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("PhotoPath", Nothing)), title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim dialog As New Microsoft.Win32.SaveFileDialog With {.DefaultExt = ".csv", .Filter = "CSV (*.csv)|*.csv"}
        ' GetValueOrDefault treats a cancelled dialog (False) and a closed dialog (Nothing) alike,
        ' and nothing is written.
        If Not dialog.ShowDialog().GetValueOrDefault Then Return

        Try
            Using New WaitCursor
                ' Photos are written while the table is built, before the CSV file is opened, so a
                ' failure writing the CSV comes after the photos are already on disk.
                Dim table As DataTable = BuildExportTable()
                ' Append is False, so an existing file is overwritten; the text is encoded as
                ' UTF-8.
                Using writer As New StreamWriter(dialog.FileName, False, System.Text.Encoding.UTF8)
                    DataTableWriter.WriteDataTable(table, writer, True)
                End Using
            End Using
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ExportComplete", Nothing)), title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' Any exception, from photo writing or CSV writing, is logged with its text and stack
            ' trace, and only a general message is shown.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Export People", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ExportError", Nothing)), title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' One column per ticked option, captioned as the page labels it; ExportColumns keeps the
    ''' captions in order and ColumnsNo their count.
    ''' </summary>
    Private Function BuildExportTable() As DataTable
        ' values holds one getter per column, parallel to ExportColumns: cell i of every row comes
        ' from values(i) and carries caption ExportColumns(i).
        Dim values As New List(Of Func(Of Person, Credential, Object))
        ExportColumns.Clear()

        ' Columns must be added only through this helper, so that the two lists stay the same
        ' length and in step.
        Dim add = Sub(caption As String, value As Func(Of Person, Credential, Object))
                      ExportColumns.Add(caption)
                      values.Add(value)
                  End Sub
        Dim resource = Function(key As String) CStr(LocalizationExtension.GetResource(key, Nothing))

        ' The three name columns are always exported, whatever is ticked.
        add(resource("Surname"), Function(p, c) p.Surname)
        add(resource("MiddleName"), Function(p, c) p.MiddleName)
        add(resource("GivenName"), Function(p, c) p.GivenName)
        If TypeCheckBox.IsChecked Then add(resource("PersonType"), Function(p, c) If(p.Type Is Nothing, Nothing, p.Type.Name))
        If ActiveCheckBox.IsChecked Then add(resource("Active"), Function(p, c) p.IsActive)
        If ExtendedEntryCheckBox.IsChecked Then add(resource("ExtendedEntry"), Function(p, c) p.Accessibility)
        If EmailCheckBox.IsChecked Then add(resource("Email"), Function(p, c) p.Email)
        ' ExportPhoto runs once per output row, so a person with several credential rows has the
        ' same photo file written again for each row.
        If PhotoCheckBox.IsChecked Then add(resource("PhotoName"), Function(p, c) ExportPhoto(p))

        ' The column count is taken before the credential options. withCredentials is True only if
        ' at least one credential or site-setting column follows, e.g. 4 person columns plus PIN
        ' gives 5 > 4.
        Dim credentialColumns As Integer = values.Count
        If CredentialNumberCheckBox.IsChecked Then add(resource("CredentialNumber"), Function(p, c) If(c Is Nothing, Nothing, c.CardNumber))
        If PINCheckBox.IsChecked Then add(resource("PIN"), Function(p, c) If(c Is Nothing, Nothing, c.PINNumber))
        If CredentialNameCheckBox.IsChecked Then add(resource("CredentialName"), Function(p, c) If(c Is Nothing, Nothing, c.Description))
        If CredentialTypeCheckBox.IsChecked Then add(resource("CredentialType"), Function(p, c) If(c Is Nothing, Nothing, c.Type))
        If CredentialActiveCheckBox.IsChecked Then add(resource("Active"), Function(p, c) If(c Is Nothing, Nothing, c.IsActive))
        ' A credential's groups at the export site are joined with ";", e.g. two groups give
        ' "GroupA;GroupB".
        If GroupsCheckBox.IsChecked Then add(resource("Groups"), Function(p, c) SiteSetting(c, Function(s) String.Join(";", From g As Group In s.AssignedGroups Select g.Name)))
        If TemporaryCheckBox.IsChecked Then add(resource("Temporary"), Function(p, c) SiteSetting(c, Function(s) s.IsTemporary))
        If LimitedUsesCheckBox.IsChecked Then add(resource("LimitedUses"), Function(p, c) SiteSetting(c, Function(s) s.LimitedUses))
        If ValidFromCheckBox.IsChecked Then add(resource("ValidFrom"), Function(p, c) SiteSetting(c, Function(s) s.ValidFrom))
        If ValidToCheckBox.IsChecked Then add(resource("ValidTo"), Function(p, c) SiteSetting(c, Function(s) s.ValidTo))
        Dim withCredentials As Boolean = values.Count > credentialColumns

        For Each column As ExportColumn In CommonOptionalFieldColumns.Where(Function(x) x.Selected)
            ' A ticked optional field column whose field is no longer found by ID is skipped, so
            ' it gets neither a caption nor a value.
            Dim field As OptionalField = ApplicationSettings.CommonOptionalFields.FirstOrDefault(Function(f) f.ID = column.OptionalField_ID)
            If field Is Nothing Then Continue For
            ' field is declared inside the loop body, so each lambda captures its own field rather
            ' than the last one.
            add(column.LabelContent, Function(p, c) OptionalFieldValue(p.CommonFields, field))
        Next
        ' Without an export site, no site optional field columns are produced at all.
        If ExportSite IsNot Nothing Then
            For Each column As ExportColumn In SiteOptionalFieldColumns.Where(Function(x) x.Selected)
                Dim field As OptionalField = ExportSite.OptionalFields.FirstOrDefault(Function(f) f.ID = column.OptionalField_ID)
                If field Is Nothing Then Continue For
                add(column.LabelContent, Function(p, c)
                                             ' The person's enrolment at the export site is
                                             ' matched with Object.Equals; a person not enrolled
                                             ' there gets an empty cell.
                                             Dim settings = p.EnrolledSites.FirstOrDefault(Function(s) Object.Equals(s.Site, ExportSite))
                                             Return If(settings Is Nothing, Nothing, OptionalFieldValue(settings.SiteFields, field))
                                         End Function)
            Next
        End If
        ColumnsNo = ExportColumns.Count

        Dim table As New DataTable("ExportPeople")
        For Each caption As String In ExportColumns
            ' Columns are added without names, so the DataTable gives them default names; the page
            ' label is kept only as the Caption.
            table.Columns.Add(New DataColumn With {.Caption = caption})
        Next
        For Each exportPerson As Person In ExportPeople
            ' With credential columns and at least one credential, each credential gets its own
            ' row that repeats the person columns, e.g. 3 credentials give 3 rows. Otherwise a
            ' single Nothing credential gives one row, with its credential cells empty.
            Dim credentials As IEnumerable(Of Credential) = If(withCredentials AndAlso exportPerson.Credentials.Count > 0,
                                                               exportPerson.Credentials.Cast(Of Credential),
                                                               New Credential() {Nothing})
            For Each exportCredential As Credential In credentials
                ' Values of Nothing are stored as DBNull.Value, the empty value DataRow cells use.
                table.Rows.Add((From value In values Select If(value(exportPerson, exportCredential), DBNull.Value)).ToArray)
            Next
        Next
        Return table
    End Function

    ''' <summary>
    ''' A value of the credential's settings at the export site; Nothing without a credential, a
    ''' site, or settings there.
    ''' </summary>
    Private Function SiteSetting(ByVal exportCredential As Credential, ByVal value As Func(Of CredentialSettingsBySite, Object)) As Object
        ' Without a credential or an export site there is no setting to read, so the cell stays
        ' empty.
        If exportCredential Is Nothing OrElse ExportSite Is Nothing Then Return Nothing
        Dim settings As CredentialSettingsBySite = exportCredential.GetSettingsForSite(ExportSite)
        Return If(settings Is Nothing, Nothing, value(settings))
    End Function

    Private Shared Function OptionalFieldValue(ByVal fields As PersonOptionalFieldList, ByVal field As OptionalField) As Object
        ' A person with no optional field list gets an empty cell, as does one with no stored
        ' value for the field.
        If fields Is Nothing Then Return Nothing
        Dim stored As PersonOptionalField = fields.GetPersonOptionalField(field)
        Return If(stored Is Nothing, Nothing, stored.Value)
    End Function

    ''' <summary>
    ''' Writes the person's default photo to the photo folder as "Surname_GivenName_ID.extension"
    ''' and returns that file name; Nothing for a person without a photo.
    ''' </summary>
    Private Function ExportPhoto(ByVal exportPerson As Person) As Object
        Dim photo As ValvivioImage = exportPerson.DefaultPhoto
        If photo Is Nothing OrElse photo.Image Is Nothing Then Return Nothing
        Dim fileName As String = String.Format("{0}_{1}_{2}.{3}", exportPerson.Surname, exportPerson.GivenName, exportPerson.ID, photo.Extension)
        ' Characters not allowed in file names, such as ':' in a surname, are replaced with '_'.
        For Each invalid As Char In Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(invalid, "_"c)
        Next
        ' WriteAllBytes overwrites any existing file of the same name in the photo folder.
        File.WriteAllBytes(Path.Combine(PhotoFolder, fileName), photo.Image)
        ' Only the file name, not the full path, goes into the CSV cell.
        Return fileName
    End Function

End Class

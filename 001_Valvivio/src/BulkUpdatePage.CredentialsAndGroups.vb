Partial Public Class BulkUpdatePage

    Partial Public Class PersonVM

        ''' <summary>
        ''' The person's credential rows, built on first read from the person's credentials and
        ''' kept in step by CredentialsCollectionChanged. The view hides the credentials the last
        ''' search left out, as the page's CredentialFilter decides.
        ''' </summary>
        Public ReadOnly Property Credentials As ComponentModel.ICollectionView
            Get
                If _credentials Is Nothing Then
                    _credentials = New ObjectModel.ObservableCollection(Of CredentialVM)(From c As Credential In _person.Credentials
                                                                                        Select New CredentialVM(c, _page))
                    AddHandler _person.Credentials.CollectionChanged, AddressOf CredentialsCollectionChanged

                    CollectionViewSource.GetDefaultView(_credentials).Filter = AddressOf _page.CredentialFilter
                End If

                Return CollectionViewSource.GetDefaultView(_credentials)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Adds the credentials to the groups ticked for the site chosen in the groups panel, or
    ''' removes them from those groups. False when no site is chosen or nothing was changed.
    ''' </summary>
    Private Function UpdateGroups(addGroups As Boolean, credentialIDs As List(Of Guid)) As Boolean
        Dim selectedSite As Site = TryCast(GroupSitesComboBox.SelectedItem, Site)
        If selectedSite Is Nothing OrElse credentialIDs.Count = 0 Then
            Return False
        End If

        Dim settings As New CredentialBulkUpdateSettings(credentialIDs, FullUpload.IsChecked)
        settings.UpdateSettings.Add(New CredentialGroupsUpdateSetting(selectedSite, _groupCollection.Select(Function(g) g.ID).ToList, addGroups))
        Return CredentialList.BulkUpdate(settings)
    End Function

End Class

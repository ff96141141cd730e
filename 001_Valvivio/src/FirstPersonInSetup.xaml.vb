' Lets the user choose which readers of the Site held in DataContext act as first-person-in
' readers for one time zone. When the DataContext changes, the readers of every ACU panel are
' collected into _siteReaders, the matching TimeZoneSettings is looked up, and the available list
' is filled with site readers not already in its FirstPersonIn list. The TimeZone setter rebuilds
' the same lists for a newly chosen time zone. A CollectionChanged handler on the site's Panels is
' moved from the old site to the new one so panel additions and removals update _siteReaders. The
' button handlers move readers between FirstPersonIn and the available list.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Partial Public Class FirstPersonInSetup
    Inherits UserControl

#Region " Class Members "

    Dim _timeZone As TimeZone
    Dim _timeZoneSettings As TimeZoneSettingsBySite
    ''' <summary>
    ''' Every reader of the current site's ACU panels, the pool the available list is drawn from.
    ''' </summary>
    Dim _siteReaders As New ObservableCollection(Of Reader)
    ''' <summary>
    ''' Bound to AvailableReaders; always site readers minus those in the current FirstPersonIn
    ''' list.
    ''' </summary>
    Dim _availableReadersSource As New ObservableCollection(Of Reader)

#End Region

#Region " Class Properties "

    Friend Property TimeZone() As TimeZone
        Get
            Return _timeZone
        End Get
        Set(ByVal value As TimeZone)
            ' Cleared before the Site check, so with no Site the available list simply stays
            ' empty.
            _availableReadersSource.Clear()
            _timeZone = value

            Dim source As Site = TryCast(DataContext, Site)
            If source Is Nothing Then Return

            ' A null time zone gives no settings; otherwise the first settings entry for that time
            ' zone is used, and no match unbinds both lists.
            _timeZoneSettings = If(_timeZone Is Nothing, Nothing, source.TimeZones.FirstOrDefault(Function(tzs) tzs.TimeZone = _timeZone))
            If _timeZoneSettings Is Nothing Then
                AvailableReaders.ItemsSource = Nothing
                CurrentFPI.ItemsSource = Nothing
                Return
            End If

            CurrentFPI.ItemsSource = _timeZoneSettings.FirstPersonIn

            If _timeZoneSettings.FirstPersonIn IsNot Nothing Then
                ' For example, site readers A, B and C with B already in FirstPersonIn leave A and
                ' C available.
                For Each availableReader In (From r In _siteReaders Select r Where Not _timeZoneSettings.FirstPersonIn.Contains(r))
                    _availableReadersSource.Add(availableReader)
                Next
            End If

            AvailableReaders.ItemsSource = _availableReadersSource
            Return

        End Set
    End Property

#End Region

#Region " Class Methods "

    Private Sub FirstPersonInSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles _
        Me.DataContextChanged

        Dim previousSite As Site = TryCast(e.OldValue, Site)
        ' Detaches from the previous site so its panel changes no longer alter this control's
        ' reader pool.
        If previousSite IsNot Nothing Then RemoveHandler previousSite.Panels.CollectionChanged, AddressOf PanelsCollectionChanged

        'check the db connection 
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            ' Without a database connection the user is warned and the lists keep their old
            ' contents, with no handler attached to the new site.
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing)),
                            CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Hand)
            Exit Sub
        End If

        Try
            Dim currentSite As Site = TryCast(DataContext, Site)
            If currentSite Is Nothing Then
                _siteReaders.Clear()
                Return
            End If

            'gather the site readers
            If _siteReaders Is Nothing Then _siteReaders = New ObservableCollection(Of Reader)
            _siteReaders.Clear()

            ' Only ACU panels carry readers here; other panel types are skipped.
            Dim acus = From pnl In currentSite.Panels Where TypeOf pnl Is ACU
            For Each acuPanel As ACU In acus
                For Each siteReader In acuPanel.Readers
                    _siteReaders.Add(siteReader)
                Next
            Next

            'gather the available readers
            _availableReadersSource.Clear()
            ' The time zone may have been set before this Site arrived, so its settings are looked
            ' up again for the new site.
            If _timeZone IsNot Nothing Then
                'Get the TimeZoneSettings
                _timeZoneSettings = currentSite.TimeZones.FirstOrDefault(Function(tzs) tzs.TimeZone = _timeZone)
                If _timeZoneSettings IsNot Nothing AndAlso _timeZoneSettings.FirstPersonIn IsNot Nothing Then
                    For Each availableReader In (From r In _siteReaders Select r Where Not _timeZoneSettings.FirstPersonIn.Contains(r))
                        _availableReadersSource.Add(availableReader)
                    Next
                End If
            End If

            'Handle adding/removing panels from the site.
            AddHandler currentSite.Panels.CollectionChanged, AddressOf PanelsCollectionChanged

            AvailableReaders.ItemsSource = _availableReadersSource

            'finally bind the current fpi readers
            CurrentFPI.ItemsSource = If(_timeZoneSettings Is Nothing, Nothing, _timeZoneSettings.FirstPersonIn)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub PanelsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are handled; other actions leave _siteReaders unchanged.
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For index = 0 To e.NewItems.Count - 1
                    Dim changedPanel As Panel = e.NewItems(index)
                    If TypeOf changedPanel Is ACU Then
                        For Each panelReader As Reader In CType(changedPanel, ACU).Readers
                            _siteReaders.Add(panelReader)
                        Next
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For index = 0 To e.OldItems.Count - 1
                    Dim changedPanel As Panel = e.OldItems(index)
                    If TypeOf changedPanel Is ACU Then
                        For Each panelReader As Reader In CType(changedPanel, ACU).Readers
                            _siteReaders.Remove(panelReader)
                        Next
                    End If
                Next
        End Select
    End Sub

    Private Sub RemoveReaderFromFPI_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked button sits in a reader row, so its DataContext is that reader.
        Dim selectedReader As Reader = CType(CType(sender, Button).DataContext, Reader)
        If selectedReader Is Nothing Then Exit Sub
        If Not HelperFunctions.ConfirmDeleteType(selectedReader.Name, CStr(LocalizationExtension.GetResource("FirstPersonIn", Nothing))) Then Exit Sub

        ' The reader returns to the available list so it can be added again.
        _timeZoneSettings.FirstPersonIn.Remove(selectedReader)
        'Add reader to available readers.
        _availableReadersSource.Add(selectedReader)
    End Sub

    ''' <summary>
    ''' Selected readers are gathered first and removed from the bound source afterwards, since
    ''' removing them changes SelectedItems while it is being looped over.
    ''' </summary>
    Private Sub AddFPIReader_Click(sender As Object, e As RoutedEventArgs)
        Dim objects As New List(Of Reader)
        For Each o In AvailableReaders.SelectedItems
            If o Is Nothing OrElse _timeZoneSettings Is Nothing Then Continue For
            _timeZoneSettings.FirstPersonIn.Add(DirectCast(o, Reader))
            objects.Add(DirectCast(o, Reader))
        Next

        For Each toRemove In objects
            _availableReadersSource.Remove(toRemove)
        Next

        ' Unchecking the toggle closes the add popup.
        OpenAddFPIReadersPopup.IsChecked = False
    End Sub

    Private Sub CancelFPIReader_Click(sender As Object, e As RoutedEventArgs)
        ' Discards the selection without changing FirstPersonIn.
        AvailableReaders.SelectedItems.Clear()
        OpenAddFPIReadersPopup.IsChecked = False
    End Sub

    Private Sub ClearFPIReaders_Click(sender As Object, e As RoutedEventArgs)
        AvailableReaders.SelectedItems.Clear()
    End Sub

#End Region

End Class

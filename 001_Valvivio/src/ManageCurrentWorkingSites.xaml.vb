' A WPF user control for choosing which enrolled sites the user works with, keeping all selection
' state in a UserWorkingSitesVM held in its resources under that key. Most methods and checkbox
' handlers fetch that resource and forward to it, skipping the call when it is not a
' UserWorkingSitesVM. The control subscribes to the view model's PropertyChanged and re-announces
' its menu image when the all-sites visibility changes. Two converters derive each site's checked
' state and a three-state select-all value. WorkingSitesResources serves localized labels and
' re-announces them when the language changes.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Partial Public Class ManageCurrentWorkingSites
    Inherits UserControl
    Implements ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Backing field for MainWindowReference; it is also copied into the view model whenever the
    ''' property is set.
    ''' </summary>
    Private _mainWindowReference As MainWindow
    Property MainWindowReference As MainWindow
        Get
            Return _mainWindowReference
        End Get
        Set(value As MainWindow)
            _mainWindowReference = value
            ' Pushing the same window into the view model keeps the control and its view model
            ' pointing at one shared window.
            Dim workingSitesVM As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
            If workingSitesVM IsNot Nothing Then
                workingSitesVM.MainWindowReference = _mainWindowReference
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("MainWindowReference"))
        End Set
    End Property

    ''' <summary>
    ''' The icon is orange only for an authenticated ValvivioPrincipal that is not working with all
    ''' sites; every other case gets the default image. Each read builds a new BitmapImage, so
    ''' bindings refresh only when PropertyChanged is raised for this name.
    ''' </summary>
    ReadOnly Property WorkingWithAllSitesMenuImageSource() As System.Windows.Media.Imaging.BitmapImage
        Get

            Dim menuImage As System.Drawing.Bitmap = Nothing
            ' The type test runs before the DirectCast, and AndAlso short-circuits, so the cast
            ' only runs on a ValvivioPrincipal.
            If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso System.Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated AndAlso Not DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.IsWorkingWithAllSites Then
                menuImage = DirectCast(ResourceTools.LocalizationExtension.GetResource("OrangeMenuImage", Nothing), System.Drawing.Bitmap)
            End If

            'Use the default menu image if we didn't already set it based off if we're working with all sites or not
            If menuImage Is Nothing Then
                menuImage = DirectCast(ResourceTools.LocalizationExtension.GetResource("MenuImage", Nothing), System.Drawing.Bitmap)
            End If

            Dim bmp As New BitmapImage
            Using ms As New IO.MemoryStream
                ' Saving the System.Drawing bitmap in its own raw format to memory is how it is
                ' converted into a WPF BitmapImage.
                menuImage.Save(ms, menuImage.RawFormat)
                ' The stream must be rewound after the save, or the decoder would start reading at
                ' the end and find no image data.
                ms.Position = 0
                bmp.BeginInit()
                bmp.StreamSource = ms
                ' OnLoad makes EndInit decode the whole stream at once, so the image stays usable
                ' after End Using disposes the MemoryStream.
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.EndInit()
            End Using
            Return bmp
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the view model, or does nothing if the resource is not a UserWorkingSitesVM.
    ''' </summary>
    Public Sub CheckUserLoggedIn()
        Dim ss As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If ss IsNot Nothing Then ss.CheckUserLoggedIn()
    End Sub

    Public Sub CheckWorkingSites()
        Dim ss As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If ss IsNot Nothing Then ss.CheckWorkingSites()
    End Sub
    ''' <summary>
    ''' RefreshView runs even when the view model lookup fails, so the bound list and labels are
    ''' always re-read after a reset.
    ''' </summary>
    Public Sub ResetWorkingOptions()
        Dim ss As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If ss IsNot Nothing Then ss.ResetWorkingOptions(True)
        RefreshView()
    End Sub
    Public Sub RefreshView()

        ' UpdateTarget makes each target re-read its source on demand, which the list's items and
        ' visibility need after a reset.
        WorkingSitesList.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()

        WorkingSitesList.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        AllSitesTextBlock.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim ss As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        ' The subscription lets the menu image follow the view model's working-with-all-sites
        ' state without the window polling it.
        If ss IsNot Nothing Then AddHandler ss.PropertyChanged, AddressOf WorkingSitesVMPropertyChanged
    End Sub

    'Used to raise the icon change event triggered by the working with all sites property changing
    Private Sub WorkingSitesVMPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' The third argument makes the name match case-insensitive; String.Compare returns 0 only
        ' when the names match.
        If String.Compare(e.PropertyName, "WorkingWithAllSitesVisibility", True) = 0 Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingWithAllSitesMenuImageSource"))
        End If
    End Sub

    ''' <summary>
    ''' The handler reads the checkbox's current IsChecked rather than the event kind, so it covers
    ''' both checking and unchecking; a null state counts as unchecked.
    ''' </summary>
    Private Sub WorkingSiteSelectedCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        Dim wsfVM As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If wsfVM IsNot Nothing Then
            Dim checkBox = DirectCast(sender, CheckBox)
            ' The row's DataContext must be a Site; any other type makes DirectCast throw
            ' InvalidCastException.
            Dim workingSite = DirectCast(checkBox.DataContext, Site)
            'For the specific site that triggered on this, go select it on the VM side or unselect it
            If checkBox.IsChecked.GetValueOrDefault(False) Then
                wsfVM.SelectSite(workingSite)
            Else
                wsfVM.UnselectSite(workingSite)
            End If
            ' Raised after every select or unselect, so bound views see each single-site change.
            wsfVM.RaiseSelectionNotificationChanges()
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as the per-site handler: the checkbox state decides between SelectAll and
    ''' UnselectAll, with null treated as unchecked.
    ''' </summary>
    Private Sub SelectAllWorkingSitesCheckBox_Checked(sender As Object, e As RoutedEventArgs)


        Dim wsfVM As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If wsfVM IsNot Nothing Then
            Dim checkBox = DirectCast(sender, CheckBox)
            If checkBox.IsChecked.GetValueOrDefault(False) Then
                wsfVM.SelectAll()
            Else
                wsfVM.UnselectAll()
            End If
            ' The selected-list notification follows either branch, so bindings on the selection
            ' re-evaluate after a bulk change.
            wsfVM.RaiseSelectedListChanged()
        End If


    End Sub

    Private Sub RootWorkingSitesGrid_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)

        ' Acts only on a visible-to-hidden transition; becoming visible, or any change that leaves
        ' it hidden, does nothing.
        If Not CBool(e.NewValue) AndAlso CBool(e.OldValue) Then
            Dim wsfVM As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
            If wsfVM IsNot Nothing Then
                ' EndEdit runs before ResetWorkingOptions, so pending edits are closed before the
                ' options are reset and the view refreshed.
                wsfVM.EndEdit(True)
                Me.ResetWorkingOptions()
            End If
        End If
    End Sub

    Public Sub LanguageChanged()
        ' DirectCast throws if the resource has another type, so the Nothing check below only
        ' covers a null resource.
        Dim resources As WorkingSitesResources = DirectCast(Me.FindResource("WorkingSitesResources"), WorkingSitesResources)
        If resources IsNot Nothing Then
            resources.LanguageChanged()
        End If
    End Sub

    '''<exclude />
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

Public Class IsSelectedWorkingSite
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        'Multi values are list of selected working sites converted to an observable collection for the UserWorkingSitesVM's TempWorkingSitesSelected, and the site to be tested if it's selected
        Dim b As Boolean = False
        ' Values must arrive in this order, view model then site; any other count or type yields
        ' False.
        If values.Count = 2 AndAlso TypeOf values(0) Is UserWorkingSitesVM AndAlso TypeOf values(1) Is Site Then
            Dim workingSitesVM As UserWorkingSitesVM = DirectCast(values(0), UserWorkingSitesVM)
            Dim currentSite As Site = DirectCast(values(1), Site)
            ' Membership uses Site.Equals, not reference identity; e.g. with sites A and B
            ' selected, testing an equal copy of B gives True.
            If workingSitesVM.TempWorkingSitesSelected.FirstOrDefault(Function(s) s.Equals(currentSite)) IsNot Nothing Then
                b = True
            End If
        End If
        Return b
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Produces a nullable Boolean for a three-state select-all checkbox from the selected-site
''' collection.
''' </summary>
Public Class AllWorkingSitesSelected
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim allSelectedOption As Nullable(Of Boolean)
        allSelectedOption = Nothing
        ' Without a ValvivioPrincipal, or with a value of another type, the result stays Nothing.
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso TypeOf value Is ObservableCollection(Of Site) Then

            Dim currentSitesSelected As ObservableCollection(Of Site) = DirectCast(value, ObservableCollection(Of Site))
            Dim allSites As ValvivioPrincipal = DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            ' The empty case is tested first, so zero selected gives False even when there are
            ' zero enrolled sites.
            If currentSitesSelected.Count = 0 Then
                allSelectedOption = False
            ElseIf currentSitesSelected.Count = allSites.EnrolledSites.Count Then
                allSelectedOption = True
            Else
                allSelectedOption = Nothing
            End If
        End If
        Return allSelectedOption
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

''' <summary>
''' Localized labels for the control; every getter looks its resource up on each read, so a property
''' change is enough to show another language.
''' </summary>
Class WorkingSitesResources
    Inherits ViewModelBase

    ReadOnly Property UserWorkingSiteItem As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("UserWorkingSiteItem", Nothing))
        End Get
    End Property
    ReadOnly Property Edit As String
        Get
            'If we have forced working sites, let the user know that they're trying to sign out of all sites
            Try
                ' With both settings on, the edit button reads as signing out of sites; any
                ' exception while reading settings is swallowed and the plain Edit text is used.
                If (ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) Then Return CStr(ResourceTools.LocalizationExtension.GetResource("SignOutOfSites", Nothing))
            Catch ex As Exception

            End Try
            Return CStr(ResourceTools.LocalizationExtension.GetResource("Edit", Nothing))
        End Get
    End Property
    ReadOnly Property Name As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("Name", Nothing))
        End Get
    End Property
    ReadOnly Property AllSites As String
        Get
            Try
                ' Under the same two settings the all-sites label becomes a prompt to select a
                ' site; exceptions fall back to the AllSites text.
                If (ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) Then Return CStr(ResourceTools.LocalizationExtension.GetResource("PleaseSelectASite", Nothing))
            Catch ex As Exception

            End Try
            Return CStr(ResourceTools.LocalizationExtension.GetResource("AllSites", Nothing))
        End Get
    End Property
    ReadOnly Property Sites As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("Sites", Nothing))
        End Get
    End Property
    ReadOnly Property SiteFilterText As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("SiteFilterText", Nothing))
        End Get
    End Property
    ReadOnly Property SiteSearchPage As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("SiteSearchPage", Nothing))
        End Get
    End Property
    ReadOnly Property Cancel As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("Cancel", Nothing))
        End Get
    End Property
    ReadOnly Property Apply As String
        Get
            Return CStr(ResourceTools.LocalizationExtension.GetResource("Apply", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' One notification per label so every bound text re-reads its resource in the new language.
    ''' </summary>
    Public Sub LanguageChanged()
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("Edit"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserWorkingSiteItem"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("Name"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("AllSites"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("Sites"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("SiteFilterText"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("SiteSearchPage"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("Cancel"))
        RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("Apply"))
    End Sub


    ''' <summary>
    ''' No label can be invalid, so validation always passes.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class

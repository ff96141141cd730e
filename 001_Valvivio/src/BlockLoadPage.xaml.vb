Imports Telerik.Windows.Controls
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class BlockLoadPage
    Private stylesDictionary As New ResourceDictionary
    Private _blockLoadVM As BlockLoadViewModel

    ''' <summary>
    ''' Every read after the first also refreshes the site possibilities. BlockLoad_Click reads this
    ''' property, so Write runs on refreshed data.
    ''' </summary>
    Public ReadOnly Property BlockLoadVM() As BlockLoadViewModel
        Get
            If _blockLoadVM Is Nothing Then
                _blockLoadVM = New BlockLoadViewModel
            Else
                _blockLoadVM.RefreshSitePossibilities()
            End If
            Return _blockLoadVM
        End Get
    End Property

    Private Sub BlockAddingPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Using New WaitCursor
            DataContext = BlockLoadVM
        End Using
        Type.Focus()
    End Sub

    Public Sub New()
        InitializeComponent()
        stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

    Private Sub SiteExpander_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Relies on the CheckBox and SiteExpander sharing one parent in the item template.
        Dim currentControl As Object = e.OriginalSource.parent
        Dim siteExpander As Expander = TryCast(currentControl.FindName("SiteExpander"), Expander)
        If siteExpander IsNot Nothing Then
            siteExpander.IsExpanded = True
        End If

    End Sub

    Private Sub PersonType_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        ' Get current thread security object and cast to application roles object.
        Dim currentPrincipal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        ' Allow visitors only if user is in visitors only group.
        If currentPrincipal IsNot Nothing AndAlso currentPrincipal.IsInRole("ViewVisitorsOnly") AndAlso DirectCast(e.Item, PersonType).IsVisitor = False Then
            e.Accepted = False
        Else
            ' Allow everyone for all others.
            e.Accepted = True
        End If
    End Sub

    Private Sub BlockLoad_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Must be a BlockLoadWindow shown as a dialog. If Write throws, its message is shown,
        ' DialogResult is not set and the window stays open.
        Dim ScreenToClose = Parent
        Try
            BlockLoadVM.Write()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try
        CType(ScreenToClose, BlockLoadWindow).DialogResult = True
    End Sub
End Class

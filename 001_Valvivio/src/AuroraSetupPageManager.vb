Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows

Public Class AuroraSetupPageManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' -1 means no site has been accepted yet. ClearPreviousSiteIndex sets it back to this value.
    ''' </summary>
    Private _previousSiteIndex As Integer = -1

    Private _inSingleSiteMode As Boolean

    Friend Property Owner As Page

    Private Shared InSingleSiteModePropertyChangedEventArgs As _
        New PropertyChangedEventArgs("InSingleSiteMode")

    Public Property InSingleSiteMode() As Boolean
        Get
            Return _inSingleSiteMode
        End Get
        Set(value As Boolean)
            _inSingleSiteMode = value
            RaiseEvent PropertyChanged(Me, InSingleSiteModePropertyChangedEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Handle selection actions.
    ''' After waiting for the user to select "Yes" on whether to 
    ''' change sites without applying changes, the site is changed.
    ''' </summary>
    Friend Sub SitesListing_SelectionChanged(sender As Object,
                                             e As SelectionChangedEventArgs)

        ' Get the sender object as a ComboBox
        Dim SitesComboBox = DirectCast(sender, ComboBox)

        ' SelectionChanged bubbles, so selection events from elements nested inside the combo box
        ' are ignored here.
        If Equals(e.OriginalSource, SitesComboBox) Then
            ' Only process this request if the selection has actually changed.

            If SitesComboBox.SelectedIndex <> _previousSiteIndex Then
                ' Does the user actually have access to the Setup tab
                Dim AccessToSetupTabForSite = True
                ' Owner must be set, and DataContext is read late-bound. The current principal
                ' must be a ValvivioPrincipal, or the CType throws.
                If Owner.DataContext IsNot Nothing Then
                    AccessToSetupTabForSite =
                        CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites _
                        .FirstOrDefault(Function(x) Equals(x.ID, Owner.DataContext.ID)) IsNot Nothing
                End If

                ' Ask only when leaving an accepted site or a site that is new.
                If _previousSiteIndex >= 0 OrElse (Owner.DataContext IsNot Nothing AndAlso Owner.DataContext.Site IsNot Nothing AndAlso Owner.DataContext.Site.IsNew) Then
                    If AccessToSetupTabForSite OrElse
                        (Owner.DataContext IsNot Nothing AndAlso Owner.DataContext.Site IsNot Nothing AndAlso Owner.DataContext.Site.IsNew) Then
                        ' AndAlso skips ConfirmExit when the database cannot connect, and the
                        ' switch is then refused. Owner must implement IAuroraSetupControl.
                        If Not (DAL.DbExtensions.DatabaseState.CanConnect AndAlso
                                    CType(Owner, IAuroraSetupControl).ConfirmExit()) Then
                            ' Changes are not saved and can't be. Reset back to previous selection
                            ' Changing the index back is going to re-run this code so we'll exit out instead

                            SitesComboBox.SelectedIndex = _previousSiteIndex
                            e.Handled = True
                            Exit Sub
                        End If
                    End If
                End If

                ' Recorded before DataContext is replaced, so a later refusal returns to this
                ' site.
                _previousSiteIndex = SitesComboBox.SelectedIndex

                ' Does the user actually have access to the Setup tab
                Dim AccessToSetupTab = False
                If SitesComboBox.SelectedValue IsNot Nothing Then
                    AccessToSetupTab =
                        CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites _
                        .FirstOrDefault(Function(x) Equals(x.ID, SitesComboBox.SelectedValue.ID)) IsNot Nothing
                End If

                If AccessToSetupTab Then
                    ' User has access to the setup tab so let's go ahead and set the Object
                    ' to be borrowed.
                    Owner.DataContext = New SiteViewModel(CType(SitesComboBox.SelectedValue, Site))
                Else
                    Owner.DataContext = Nothing
                End If
            End If

            ' Marked handled even when the index did not change, so outer handlers never see the
            ' combo box's own selection events.
            e.Handled = True
        End If
    End Sub

    Protected Friend Sub ClearPreviousSiteIndex()
        _previousSiteIndex = -1
    End Sub


    Public Event PropertyChanged(sender As Object,
                                 e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

End Class

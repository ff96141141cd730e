' A user control that shows which directory account is linked to the Person or ValvivioPrincipal
' bound as its DataContext. On a DataContext change it subscribes to that object's PropertyChanged
' and reads its SID. It then resolves the SID through a PrincipalContext to a UserPrincipal, wraps
' it in a DSPrincipal and exposes the account name as UserName for the label. The search button
' opens a dialog hosting ADSearch on the same bound object, and the delete button clears the
' object's SID or Name. Each later SID or Name notification from the object re-runs the lookup,
' and SearchMode picks domain or machine accounts.
#Region "Imports"

Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Account
Imports Valvivio.ResourceTools
Imports System.Windows.Controls.Primitives
Imports Valvivio.Utilities

#End Region 'Imports

Partial Public Class ADSearchTextBox
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "Constructors"

    Sub New()
        InitializeComponent()
        ' The label binds UserName on this control, while the control's own DataContext is the
        ' outside Person or ValvivioPrincipal, so the label needs its own context.
        SearchTextBox.DataContext = Me
    End Sub

#End Region 'Constructors

#Region "Fields"

    Public Shared SIDProperty As DependencyProperty = DependencyProperty.Register("SID", GetType(String), GetType(ADSearchTextBox))
    ''' <summary>
    ''' The default is SmartcardIdentity, which FindUserFromSID treats as a machine-account lookup,
    ''' because only User selects the domain.
    ''' </summary>
    Public Shared SearchModeProperty As DependencyProperty = DependencyProperty.Register("SearchMode", GetType(Enums.IdentityType), GetType(ADSearchTextBox), New PropertyMetadata(Enums.IdentityType.SmartcardIdentity)) 'default Value
    Private _userName As String
    Private _person As Person
    Private _valvivioPrincipal As ValvivioPrincipal
    Private _dsPrincipal As DSPrincipal

#End Region 'Fields

#Region "Properties"

    ''' <summary>
    ''' The getter never hands back a blank name. Nothing, "" or "   " all return the NotAssigned
    ''' resource text, so the label always shows something.
    ''' </summary>
    Public Property UserName() As String
        Get
            If String.IsNullOrWhiteSpace(_userName) Then Return GetResource("NotAssigned", Nothing)
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
            ' A blank name also clears the bound SID, so the visible name and SID cannot disagree
            ' after a manual clear.
            If String.IsNullOrWhiteSpace(value) Then
                SID = String.Empty
            End If
            OnPropertyChanged("UserName")
        End Set
    End Property
    ''' <summary>
    ''' WPF bindings write through SetValue directly, so the extra PropertyChanged raised here fires
    ''' only when code calls this setter.
    ''' </summary>
    Public Property SID() As String
        Get
            Return GetValue(SIDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SIDProperty, value)
            OnPropertyChanged("SID")
        End Set
    End Property

    ''' <summary>
    ''' Like ValvivioPrincipal below, the setter moves the PropertyChanged subscription from the old
    ''' object to the new one. Only the current DataContext then triggers lookups, and a replaced
    ''' object stops calling back in.
    ''' </summary>
    Private Property Person() As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            If _person IsNot Nothing Then RemoveHandler _person.PropertyChanged, AddressOf DataContextPropertyChangedHandler
            _person = value
            If _person IsNot Nothing Then AddHandler _person.PropertyChanged, AddressOf DataContextPropertyChangedHandler
        End Set
    End Property
    Private Property ValvivioPrincipal() As ValvivioPrincipal
        Get
            Return _valvivioPrincipal
        End Get
        Set(value As ValvivioPrincipal)
            If _valvivioPrincipal IsNot Nothing Then RemoveHandler _valvivioPrincipal.PropertyChanged, AddressOf DataContextPropertyChangedHandler
            _valvivioPrincipal = value
            If _valvivioPrincipal IsNot Nothing Then AddHandler _valvivioPrincipal.PropertyChanged, AddressOf DataContextPropertyChangedHandler
        End Set
    End Property
    ''' <summary>
    ''' Writes _userName directly rather than through UserName, so clearing the user here leaves SID
    ''' untouched, and then raises UserName so the label refreshes.
    ''' </summary>
    Private Property User As DSPrincipal
        Get
            Return _dsPrincipal
        End Get
        Set(value As DSPrincipal)
            _dsPrincipal = value
            If value IsNot Nothing Then
                _userName = value.Name
            Else
                _userName = String.Empty
            End If
            OnPropertyChanged("UserName")
            OnPropertyChanged("User")
        End Set
    End Property

    Public Property SearchMode() As Enums.IdentityType
        Get
            Return GetValue(SearchModeProperty)
        End Get
        Set(ByVal value As Enums.IdentityType)
            SetValue(SearchModeProperty, value)
            OnPropertyChanged("SearchMode")
        End Set
    End Property
#End Region 'Properties

#Region "Methods"

    Private Sub ADSearcher_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Both holders are reset first, which detaches their handlers, before the new context is
        ' examined. This stops a previous object from driving lookups after the switch.
        Person = Nothing
        ValvivioPrincipal = Nothing
        If DataContext Is Nothing Then Return
        ' GetType matching is exact, so subclasses of Person or ValvivioPrincipal are ignored.
        Select Case DataContext.GetType()
            Case GetType(Person)
                Person = DataContext
                FindUserFromSID(Person)
            Case GetType(ValvivioPrincipal)
                ValvivioPrincipal = DataContext
                FindUserFromSID(ValvivioPrincipal)
        End Select
    End Sub

    ''' <summary>
    ''' Takes Object because it is called with either bound type or with an event sender. Any other
    ''' type leaves tmpSID as Nothing and falls through to clearing the user.
    ''' </summary>
    Private Sub FindUserFromSID(obj As Object)
        Dim tmpSID As String = Nothing
        Select Case obj.GetType()
            Case GetType(Person)
                Dim per As Person = DirectCast(obj, Person)
                tmpSID = per.SID
            Case GetType(ValvivioPrincipal)
                Dim ks As ValvivioPrincipal = DirectCast(obj, ValvivioPrincipal)
                If (ks.IdentitySID IsNot Nothing) Then
                    tmpSID = ks.IdentitySID.ToString()
                End If
        End Select

        If (tmpSID IsNot Nothing) Then
            Try
                ' User mode looks the SID up in the domain, as ADSearch found it there; any other
                ' mode searches local machine accounts.
                Using pc As New PrincipalContext(If(SearchMode = Enums.IdentityType.User, ContextType.Domain, ContextType.Machine))
                    ' FindByIdentity yields Nothing when no account in the chosen context has this
                    ' SID, which clears the user and shows NotAssigned.
                    Dim UP As UserPrincipal = UserPrincipal.FindByIdentity(pc, IdentityType.Sid, tmpSID)
                    If UP IsNot Nothing Then
                        User = New DSPrincipal(UP)
                    Else
                        User = Nothing
                    End If
                End Using
            Catch ex As Exception
                ' Lookup failures are logged and swallowed, and User is cleared.
                ErrorManagement.LogError(ex.ToString())
                User = Nothing
            End Try
        Else
            ' With no SID to resolve, the previously found user is dropped so the label falls back
            ' to the NotAssigned text.
            If UserName IsNot Nothing Then
                User = Nothing
            End If
        End If
    End Sub

    Private Sub DataContextPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' For a ValvivioPrincipal, Remove clears Name rather than IdentitySID, so a Name change
        ' must also trigger a fresh lookup.
        If e.PropertyName = "SID" Or e.PropertyName = "IdentitySID" Or (TypeOf sender Is ValvivioPrincipal AndAlso e.PropertyName = "Name") Then
            ' The sender is the bound object itself, so its own type decides how the SID is read.
            FindUserFromSID(sender)
        End If
    End Sub

    Private Sub ADSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim kw As New ValvivioDialogWindow
        kw.Title = GetResource("ActiveDirectorySearch", Nothing)
        kw.ResizeMode = ResizeMode.NoResize
        kw.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ' The search view is built with the current SearchMode, so it looks in the same kind of
        ' store that FindUserFromSID later resolves against.
        Dim ADS As New ADSearch(SearchMode)
        kw.Content = ADS
        Select Case Me.DataContext.GetType()
            Case GetType(Person)
                ' The dialog shares the bound object as its DataContext. A SID or Name change made
                ' there is reported back through DataContextPropertyChangedHandler, which
                ' refreshes this control.
                kw.DataContext = _person
            Case GetType(ValvivioPrincipal)
                kw.DataContext = _valvivioPrincipal
            Case Else
                ' For any other DataContext type the dialog is built but never shown.
                Exit Sub
        End Select
        kw.ShowDialog()
    End Sub

    ''' <summary>
    ''' Only the field on the bound object is cleared. The display updates when that object raises
    ''' PropertyChanged for SID or Name, which leads FindUserFromSID to find no account.
    ''' </summary>
    Private Sub ADDelete_Click(sender As Object, e As RoutedEventArgs)
        Select Case Me.DataContext.GetType()
            Case GetType(Person)
                _person.SID = Nothing
            Case GetType(ValvivioPrincipal)
                _valvivioPrincipal.Name = Nothing
            Case Else
                Exit Sub
        End Select
    End Sub

    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#End Region 'Methods

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub ADOptionsClose(sender As Object, e As RoutedEventArgs)
        ' The popup and the ADOptions toggle are kept in step. These handlers open and close the
        ' popup, and its Closed handler unchecks the toggle however the popup was dismissed.
        ADOptionsPopup.IsOpen = False
    End Sub
    Private Sub ADOptionsOpen(sender As Object, e As RoutedEventArgs)
        ADOptionsPopup.IsOpen = True
    End Sub
    Private Sub ADOptionsPopup_Closed(sender As Object, e As EventArgs)
        ADOptions.IsChecked = False
    End Sub

#End Region 'Events

End Class

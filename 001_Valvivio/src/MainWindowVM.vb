' Main window state for the interface language and the signed-in user. Four neutral cultures are
' offered. The constructor forces the UI culture to English when the current one is not exactly
' one of them. Setting CurrentCulture applies a culture to the thread and to the localization
' extension, with a fallback when the culture is not offered. The login and working-site
' properties read the thread's current principal on every get, so a view sees a change only after
' CheckUserLoggedIn or CheckWorkingSites raises the notices; UserLoggedIn records each result for
' the next comparison.
Imports System.Threading
Imports Valvivio.ResourceTools


Class MainWindowVM
    Inherits ViewModelBase

    Private _supportedCultures As ObjectModel.ObservableCollection(Of CultureListItem)
    Private _previousCulture As Globalization.CultureInfo
    Private _previousUserLoggedIn As Boolean
    Private _languageHasBeenChanged As Boolean
    Private CurrentCulturePropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("CurrentCulture")
    Public ReadOnly Property LanguageHasBeenChanged() As Boolean
        Get
            Return Me._languageHasBeenChanged
        End Get
    End Property
    Public ReadOnly Property SupportedCultures As ObjectModel.ObservableCollection(Of CultureListItem)
        Get
            Return _supportedCultures
        End Get
    End Property
    Public ReadOnly Property UserLoggedInVisibility As Visibility
        Get
            If UserLoggedIn Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property InvertedUserLoggedInVisibility As Visibility
        Get
            If UserLoggedIn Then Return Visibility.Collapsed Else Return Visibility.Visible
        End Get
    End Property
    Public ReadOnly Property UserLoggedIn As Boolean
        Get
            ' Only identities authenticated by one of the three named schemes count; any other
            ' authenticated type gives False. Each read also records its result.
            If Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated Then
                If Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "ValvivioAuthentication" _
                    OrElse Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "Kerberos" _
                    OrElse Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "NTLM" Then
                    Me._previousUserLoggedIn = True
                    Return True
                End If
            End If
            Me._previousUserLoggedIn = False
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The site icon of the main window while the signed-in user works with at least one site;
    ''' no image otherwise.
    ''' </summary>
    Public ReadOnly Property WorkingSitesImagePath As String
        Get
            ' Returns Nothing, so no image shows, unless the principal is a ValvivioPrincipal that
            ' is authenticated and has at least one site.
            Dim user = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If user Is Nothing OrElse Not user.Identity.IsAuthenticated OrElse user.Sites.Count = 0 Then Return Nothing
            Return "pack://application:,,,/Aurora;component/Images/SiteIcon.png"
        End Get
    End Property
    ''' <summary>
    ''' The signed-in user's working sites, one a line, for the site icon's tooltip.
    ''' </summary>
    Public ReadOnly Property WorkingSiteList As String
        Get
            Dim user = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If user Is Nothing OrElse Not user.Identity.IsAuthenticated Then Return String.Empty
            ' Each site's ToString goes on its own line; a user with no sites gets an empty
            ' string.
            Return String.Join(Environment.NewLine, user.Sites.Select(Function(s) s.ToString))
        End Get
    End Property
    Public Property PreviousCulture As System.Globalization.CultureInfo
        Get
            Return Me._previousCulture
        End Get
        Set(value As System.Globalization.CultureInfo)
            Me._previousCulture = value
        End Set
    End Property
    Public Property CurrentCulture As System.Globalization.CultureInfo
        Get
            Return Threading.Thread.CurrentThread.CurrentUICulture
        End Get
        Set(value As System.Globalization.CultureInfo)
            ' The change is marked and the previous UI culture saved even when a fallback replaces
            ' the requested culture below.
            _languageHasBeenChanged = True
            Me._previousCulture = Threading.Thread.CurrentThread.CurrentUICulture
            ' Matching uses CultureInfo equality, so a specific culture such as fr-CA does not
            ' match the neutral fr and takes the fallback path.
            If Me.SupportedCultures.Where(Function(x) x.Culture.Equals(value)).Count > 0 Then
                System.Threading.Thread.CurrentThread.CurrentUICulture = value
                System.Threading.Thread.CurrentThread.CurrentCulture = value
                Valvivio.ResourceTools.LocalizationExtension.CurrentCulture = value
            Else
                Dim supportedCulture As New Globalization.CultureInfo("en")
                ' The fallback parses the thread's current UI culture, not the requested value.
                ' Example: requesting de-DE while the UI culture is fr-CA gives fr, which is
                ' offered, so French is applied; when that first part is not offered, English is
                ' used.
                Dim parsedCulture = Threading.Thread.CurrentThread.CurrentUICulture.ToString.Split(New Char() {"-"c})
                If parsedCulture.Length > 0 Then
                    Dim temp As New Globalization.CultureInfo(parsedCulture(0))
                    If Me.SupportedCultures.Where(Function(x) x.Culture.Equals(temp)).Count > 0 Then
                        supportedCulture = temp
                    End If
                End If

                System.Threading.Thread.CurrentThread.CurrentUICulture = supportedCulture
                System.Threading.Thread.CurrentThread.CurrentCulture = supportedCulture
                Valvivio.ResourceTools.LocalizationExtension.CurrentCulture = supportedCulture
            End If
            Me.RaisePropertyChangedEvent(Me, CurrentCulturePropertyChanged)
        End Set
    End Property
    Sub New()
        Me._supportedCultures = New ObjectModel.ObservableCollection(Of CultureListItem)
        Me._supportedCultures.Add(New CultureListItem(New Globalization.CultureInfo("en"), "English"))
        Me._supportedCultures.Add(New CultureListItem(New Globalization.CultureInfo("fr"), "Français"))
        Me._supportedCultures.Add(New CultureListItem(New Globalization.CultureInfo("es"), "Español"))
        Me._supportedCultures.Add(New CultureListItem(New Globalization.CultureInfo("pt"), "Português"))
        ' Only the UI culture is reset here, and the thread's formatting culture is left as it
        ' was. For example, en-US is not an exact match, so it becomes en.
        If Me.SupportedCultures.Where(Function(x) x.Culture.Equals(Threading.Thread.CurrentThread.CurrentUICulture)).Count = 0 Then
            System.Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en")
        End If
        ' This is taken after the possible reset, so it holds the culture actually in use.
        Me._previousCulture = Threading.Thread.CurrentThread.CurrentUICulture
        Me._languageHasBeenChanged = False
    End Sub
    Public Sub CheckUserLoggedIn()
        ' The cached field is read before the UserLoggedIn getter overwrites it. The comparison
        ' therefore sets the last recorded state against the current one, and the notices are
        ' raised only when they differ.
        If _previousUserLoggedIn <> UserLoggedIn Then
            Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserLoggedIn"))
            Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserLoggedInVisibility"))
            Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedUserLoggedInVisibility"))
            Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("EnrollNewPeopleInAllSites"))
        End If
        ' The working-site notices are raised on every call, whether or not the login state
        ' changed.
        CheckWorkingSites()
    End Sub
    ''' <summary>
    ''' The site icon and its tooltip read the working sites again.
    ''' </summary>
    Public Sub CheckWorkingSites()
        Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesImagePath"))
        Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSiteList"))
    End Sub
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid = True
        Return valid
    End Function
End Class
''' <summary>
''' Pairs a culture with the name shown for it in the language list.
''' </summary>
Public Class CultureListItem
    Implements IEquatable(Of Globalization.CultureInfo)
    Implements IEquatable(Of CultureListItem)
    Private _culture As Globalization.CultureInfo
    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Public Property Culture As System.Globalization.CultureInfo
        Get
            Return _culture
        End Get
        Set(value As System.Globalization.CultureInfo)
            _culture = value
        End Set
    End Property
    Public Sub New(ByVal culture As Globalization.CultureInfo, ByVal name As String)
        Me.Culture = culture
        Me.Name = name
    End Sub
    Public Overloads Function Equals(ByVal other As System.Globalization.CultureInfo) As Boolean Implements IEquatable(Of System.Globalization.CultureInfo).Equals
        Return Me.Culture.Equals(other)
    End Function
    Public Shared Widening Operator CType(ByVal initialData As Globalization.CultureInfo) As CultureListItem
        ' The culture's display name becomes the item's name; because the conversion is widening,
        ' a CultureInfo can be used wherever an item is expected.
        Return New CultureListItem(initialData, initialData.DisplayName)
    End Operator
    ''' <summary>
    ''' Narrowing, so turning an item back into a culture needs an explicit CType.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal initialData As CultureListItem) As Globalization.CultureInfo
        Return initialData.Culture
    End Operator
    Public Overloads Function Equals(ByVal other As CultureListItem) As Boolean Implements IEquatable(Of CultureListItem).Equals
        ' Two items are equal only when their cultures are equal and their names match ignoring
        ' case.
        If other.Culture.Equals(Me.Culture) And String.Compare(other.Name, Me.Name, True) = 0 Then
            Return True
        Else : Return False
        End If
    End Function

End Class

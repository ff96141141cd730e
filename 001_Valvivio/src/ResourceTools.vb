Imports System.Globalization
Imports System.Resources
Imports System.Runtime.CompilerServices
Imports System.Windows.Markup

Namespace ResourceTools

    ''' <summary>
    ''' Lets code that imports Valvivio.ResourceTools, or names the namespace, call GetResource
    ''' directly; the lookup itself is LocalizationExtension.GetResource.
    ''' </summary>
    Public Module ResourceLookup

        ''' <summary>
        ''' Also called on the key itself: "NoPermission".GetResource.
        ''' </summary>
        <Extension()>
        Public Function GetResource(ByVal key As String, Optional ByVal file As String = Nothing) As Object
            Return LocalizationExtension.GetResource(key, file)
        End Function

        ''' <summary>
        ''' The text stored under an enum value's name: Me.EnumValue.GetEnumResource.
        ''' </summary>
        <Extension()>
        Public Function GetEnumResource(ByVal value As [Enum], Optional ByVal file As String = Nothing) As Object
            Return GetEnumResource(value.ToString, file)
        End Function

        ''' <summary>
        ''' Looks a name up in the library's enum resource file in the current culture, or, when a
        ''' file is named, as GetResource does. Nothing when the name has no text, so callers can try
        ''' another name ("Auto" &amp; 1).
        ''' </summary>
        <Extension()>
        Public Function GetEnumResource(ByVal key As String, Optional ByVal file As String = Nothing) As Object
            If file IsNot Nothing Then Return LocalizationExtension.GetResource(key, file)
            Return Utils.GetEnumResource(key, LocalizationExtension.CurrentCulture)
        End Function

    End Module

    ''' <summary>
    ''' Markup extension behind {ResourceTools:Localization Key} and the shared lookup of the
    ''' client's texts and images. The value is read once, when the markup loads; a language switch
    ''' rebuilds the pages and MainWindow reassigns its own labels.
    ''' </summary>
    Public Class LocalizationExtension
        Inherits MarkupExtension

        Private Shared _currentCulture As CultureInfo

        ''' <summary>
        ''' Raised after CurrentCulture is set, so lists holding looked-up names can read them again.
        ''' </summary>
        Public Shared Event CurrentCultureChanged As EventHandler

        ''' <summary>
        ''' The culture every lookup uses. Until it is set, the UI culture of the calling thread.
        ''' </summary>
        Public Shared Property CurrentCulture As CultureInfo
            Get
                If _currentCulture Is Nothing Then
                    Return Threading.Thread.CurrentThread.CurrentUICulture
                End If
                Return _currentCulture
            End Get
            Set(value As CultureInfo)
                _currentCulture = value
                RaiseEvent CurrentCultureChanged(Nothing, EventArgs.Empty)
            End Set
        End Property

        Private _key As String

        ''' <summary>
        ''' For {Localization Name=Key}.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal key As String)
            _key = key
        End Sub

        ''' <summary>
        ''' The resource key, written {Localization Key} or {Localization Name=Key}. There is no
        ''' property called Key: pages that import this class also use the Key enum of
        ''' System.Windows.Input.
        ''' </summary>
        <ConstructorArgument("key")>
        Public Property Name As String
            Get
                Return _key
            End Get
            Set(value As String)
                _key = value
            End Set
        End Property

        ''' <summary>
        ''' A key found in no resource file shows as the key itself, so the markup never gives an
        ''' empty label.
        ''' </summary>
        Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
            Dim value As Object = GetResource(_key, Nothing)
            If IsMissing(value) Then
                Return _key
            End If
            Return value
        End Function

        ''' <summary>
        ''' Looks a key up in the current culture. A file name picks one resource file:
        ''' "BubbleBarResources" (the menu texts) or "BaseDataValidation" (the library's validation
        ''' texts). Without one, the client's own files are searched first (AuroraResources, then
        ''' BubbleBarResources), then the library's in the order of Utils.GetResource (Resource,
        ''' DataValidation, UIResource); the first non-empty value wins. Texts come back as String,
        ''' images as the stored object. A key found nowhere gives Nothing, which callers test for.
        ''' </summary>
        Public Shared Function GetResource(ByVal key As String, Optional ByVal file As String = Nothing) As Object
            Dim culture As CultureInfo = CurrentCulture

            Select Case file
                Case "BubbleBarResources"
                    Return Lookup(key, culture, My.Resources.BubbleBarResources.ResourceManager)
                Case "BaseDataValidation"
                    Return Lookup(key, culture, Utils.DataValidationResourceManager)
                Case Else
                    Return Lookup(key, culture,
                                  My.Resources.AuroraResources.ResourceManager,
                                  My.Resources.BubbleBarResources.ResourceManager,
                                  Utils.DefaultResourceManager,
                                  Utils.DataValidationResourceManager,
                                  Utils.UIResourceManager)
            End Select
        End Function

        Private Shared Function Lookup(ByVal key As String, ByVal culture As CultureInfo, ByVal ParamArray managers As ResourceManager()) As Object
            ' Nothing has no entry in any file.
            If key Is Nothing Then Return Nothing

            For Each manager In managers
                Dim value As Object = manager.GetObject(key, culture)
                If Not IsMissing(value) Then
                    Return value
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' An empty text counts as missing, as in Utils.GetResource.
        ''' </summary>
        Private Shared Function IsMissing(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0)
        End Function

    End Class

End Namespace

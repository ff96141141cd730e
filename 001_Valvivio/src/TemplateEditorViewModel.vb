' Holds the template editor's state: the template being edited, the active editor mode, and the
' drawing and text settings (colors, line thickness, font, alignment) that bindings read and
' write. Commands route UI actions to private handlers: undo and redo pass through to the
' template, mode changes go through ModeIsValid, which shows a modal error dialog when the mode
' cannot be used, and the alignment commands reset the value before applying it. Lists of card
' templates, layout types and optional fields come from ApplicationSettings, and every setter
' raises its change through ViewModelBase with a shared event-args instance.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Commands
Imports Valvivio.ResourceTools

Friend Class TemplateEditorViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Loaded once in the constructor from the application's dialog style resources; ModeIsValid
    ''' looks up errorMessageStyle in it.
    ''' </summary>
    Private stylesDictionary As New ResourceDictionary

#Region "Primitive Properties"

    ''' <summary>
    ''' Default primary color is fully opaque (alpha 255) with red 40, green 130 and blue 190; the
    ''' secondary color starts transparent.
    ''' </summary>
    Private _color1 As Color = Color.FromArgb(255, 40, 130, 190)
    Private _color2 As Color = Colors.Transparent

    Private _lineThickness As Double = 3

    Private _fontSize As Double = 12
    Private _selectedFontFamily As New FontFamily("Arial")
    Private _selectedFontStyle As FontStyle = FontStyles.Normal
    Private _selectedFontWeight As FontWeight = FontWeights.Normal

    Private _template As AuroraTemplate
    Private _mode As EditorMode

    Private _horizontalTextAlignment As HorizontalAlignment = HorizontalAlignment.Left
    Private _verticalTextAlignment As VerticalAlignment = VerticalAlignment.Top

#End Region

#Region "Commands"

    Public Property Undo As New RelayCommand(Sub() UndoChange())
    Public Property Redo As New RelayCommand(Sub() RedoChange())
    ''' <summary>
    ''' The command argument is handed to ChangeMode as the requested mode; its can-execute test is
    ''' Validate, which returns True for any argument, so the command is always enabled and
    ''' rejection happens inside ChangeMode.
    ''' </summary>
    Public Property ChangeTemplateMode As New RelayCommand(Sub(arg) ChangeMode(arg), Function(arg) Validate(arg))

    Public Property ChangeHorizontalTextAlignment As New RelayCommand(Sub(arg) ChangeHorizontalTextAlign(arg))
    Public Property ChangeVerticalTextAlignment As New RelayCommand(Sub(arg) ChangeVerticalTextAlign(arg))

#End Region

#Region "Properties"

    Public Property Template() As AuroraTemplate
        Get
            Return _template
        End Get
        Set(ByVal value As AuroraTemplate)
            ' Setters assign and notify without comparing, so assigning the same value still
            ' raises a change.
            _template = value
            RaisePropertyChangedEvent(Me, TemplatePropertyChangedEventArgs)
        End Set
    End Property

    Public Property Color1 As Color
        Get
            Return _color1
        End Get
        Set(ByVal value As Color)
            _color1 = value
            RaisePropertyChangedEvent(Me, Color1PropertyChangedEventArgs)

        End Set
    End Property

    Public Property Color2 As Color
        Get
            Return _color2
        End Get
        Set(ByVal value As Color)
            _color2 = value
            RaisePropertyChangedEvent(Me, Color2PropertyChangedEventArgs)
        End Set
    End Property

    Public Property LineThickness As Double
        Get
            Return _lineThickness
        End Get
        Set(ByVal value As Double)
            _lineThickness = value
            RaisePropertyChangedEvent(Me, LineThicknessPropertyChangedEventArgs)
        End Set
    End Property

    Public Property FontSize As Double
        Get
            Return _fontSize
        End Get
        Set(ByVal value As Double)
            _fontSize = value
            RaisePropertyChangedEvent(Me, FontSizePropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectedFontFamily As FontFamily
        Get
            Return _selectedFontFamily
        End Get
        Set(ByVal value As FontFamily)
            _selectedFontFamily = value
            RaisePropertyChangedEvent(Me, FontFamilyPropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectedFontWeight As FontWeight
        Get
            Return _selectedFontWeight
        End Get
        Set(ByVal value As FontWeight)
            _selectedFontWeight = value
            RaisePropertyChangedEvent(Me, FontWeightPropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectedFontStyle As FontStyle
        Get
            Return _selectedFontStyle
        End Get
        Set(ByVal value As FontStyle)
            _selectedFontStyle = value
            RaisePropertyChangedEvent(Me, FontStylePropertyChangedEventArgs)
        End Set
    End Property

    Public Property HorizontalTextAlignment As HorizontalAlignment
        Get
            Return _horizontalTextAlignment
        End Get
        Set(ByVal value As HorizontalAlignment)
            _horizontalTextAlignment = value
            RaisePropertyChangedEvent(Me, HorizontalTextAlignmentPropertyChangedEventArgs)
        End Set
    End Property

    Public Property VerticalTextAlignment As VerticalAlignment
        Get
            Return _verticalTextAlignment
        End Get
        Set(ByVal value As VerticalAlignment)
            _verticalTextAlignment = value
            RaisePropertyChangedEvent(Me, VerticalTextAlignmentPropertyChangedEventArgs)
        End Set
    End Property

    Public Property Mode As EditorMode
        Get
            Return _mode
        End Get
        Set(ByVal value As EditorMode)
            _mode = value
            RaisePropertyChangedEvent(Me, ModePropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The card templates the card editor opens.
    ''' </summary>
    Public ReadOnly Property CardTemplates As CardTemplateList
        Get
            Return ApplicationSettings.GlobalCardTemplates
        End Get
    End Property

    ''' <summary>
    ''' The layout types a card template can have, each once (CardLayout, ReaderLayout and
    ''' VisitorCardLayout are other names of the same three values).
    ''' </summary>
    Public ReadOnly Property CardTemplateTypes As List(Of Enums.CardTemplateType)
        Get
            Return [Enum].GetValues(GetType(Enums.CardTemplateType)).Cast(Of Enums.CardTemplateType)().Distinct().ToList()
        End Get
    End Property

    Public ReadOnly Property CanAddCardTemplates As Boolean
        Get
            ' Role check against the principal on the current thread; the result is not cached, so
            ' each read asks again.
            Return System.Threading.Thread.CurrentPrincipal.IsInRole("Add-CardTemplates")
        End Get
    End Property

    ''' <summary>
    ''' The optional fields a card can show: the common ones and, on reader layouts, the site ones.
    ''' </summary>
    Public ReadOnly Property OptionalFields As OptionalFieldList
        Get
            Return ApplicationSettings.CommonOptionalFields
        End Get
    End Property

    Public ReadOnly Property SiteOptionalFields As OptionalFieldList
        Get
            Return ApplicationSettings.SiteOptionalFields
        End Get
    End Property

#End Region

#Region "Constructors"

    Sub New()
        ' The pack URI resolves the XAML inside the application's own assembly; loading it here
        ' makes the error style available before the first mode change.
        stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

#End Region

#Region "Functions"

    Private Sub ChangeMode(selectedMode As EditorMode)
        ' Validation runs before the toggle test, so even switching the current mode off fails,
        ' with an error dialog, when no template is loaded.
        If ModeIsValid(selectedMode) Then
            ' Picking the mode that is already active toggles it off to None instead of applying
            ' it again.
            If Mode = selectedMode Then
                Mode = EditorMode.None
                Return
            End If
            Mode = selectedMode
        End If
    End Sub

    Private Function ModeIsValid(selectedMode As EditorMode)
        Dim mVar As Boolean = True
        ' Starts with a generic message; later checks overwrite it, so the last failing check
        ' decides the text: with no template and MapLinkPlacement requested, the dialog shows
        ' NoMapsToLinkTo.
        Dim errorString = CStr(LocalizationExtension.GetResource("InvalidEditorMode", Nothing))
        If Me.Template Is Nothing Then
            mVar = False
            errorString = CStr(LocalizationExtension.GetResource("NoTemplateBeingEdited", Nothing))
        End If

        ' And evaluates both sides, so CanCreateMapLnk runs for every requested mode, but only
        ' MapLinkPlacement can fail here.
        If selectedMode = EditorMode.MapLinkPlacement And Not CanCreateMapLnk() Then
            errorString = CStr(LocalizationExtension.GetResource("NoMapsToLinkTo", Nothing))
            mVar = False
        End If

        If Not mVar Then
            Dim message As New ErrorMessage(errorString)
            ' ShowDialog blocks until the user closes the dialog, after which False is returned
            ' and the mode stays as it was.
            Dim View As New ValvivioDialogWindow() With {.Title = CStr(LocalizationExtension.GetResource("Maps", Nothing)), .DataContext = message, .Style = DirectCast(stylesDictionary("errorMessageStyle"), Style)}
            View.ShowDialog()
        End If

        Return mVar


    End Function

    Private Sub ChangeHorizontalTextAlign(newHAlign As HorizontalAlignment)
        ' Passing through Stretch gives observers two notifications, so a listener that reacts
        ' only when the value differs still sees a change when the current alignment is chosen
        ' again.
        HorizontalTextAlignment = HorizontalAlignment.Stretch
        HorizontalTextAlignment = newHAlign
    End Sub

    Private Sub ChangeVerticalTextAlign(newVAlign As VerticalAlignment)
        VerticalTextAlignment = VerticalAlignment.Stretch
        VerticalTextAlignment = newVAlign
    End Sub

    Private Function CanCreateMapLnk() As Boolean
        ' Map links need an AuroraMap template whose site has a map other than the template's own:
        ' a site with 0 maps, or with 1 map that is this template's Map, gives False; a site with
        ' 2 maps gives True. Any other template type gives False.
        If TypeOf Template Is AuroraMap Then
            If Template Is Nothing OrElse DirectCast(Template, AuroraMap).Site Is Nothing Then Return False
            If DirectCast(Template, AuroraMap).Site.Maps.Count = 0 Then Return False
            If DirectCast(Template, AuroraMap).Site.Maps.Count = 1 And DirectCast(Template, AuroraMap).Site.Maps.Contains(DirectCast(Template, AuroraMap).Map) Then Return False
            Return True
        End If
        Return False

    End Function

    Private Sub UndoChange()
        ' Undo and redo history is kept by the template; with no template the command does
        ' nothing.
        If Me.Template IsNot Nothing Then
            Me.Template.Undo()
        End If
    End Sub

    Private Sub RedoChange()
        If Me.Template IsNot Nothing Then
            Me.Template.Redo()
        End If

    End Sub

#End Region

#Region "Data Error Handling"

    ''' <summary>
    ''' Returns True for every property name; ChangeTemplateMode also uses it as its can-execute
    ''' test.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim valid As Boolean = True

        Return valid
    End Function


#End Region

    ''' <summary>
    ''' Cached argument instances reused on each raise; the strings must equal the public property
    ''' names, e.g. SelectedFontFamily rather than FontFamily, for bindings to refresh.
    ''' </summary>
    Protected Shared ReadOnly Color1PropertyChangedEventArgs As New PropertyChangedEventArgs("Color1")
    Protected Shared ReadOnly Color2PropertyChangedEventArgs As New PropertyChangedEventArgs("Color2")
    Protected Shared ReadOnly LineThicknessPropertyChangedEventArgs As New PropertyChangedEventArgs("LineThickness")
    Protected Shared ReadOnly FontSizePropertyChangedEventArgs As New PropertyChangedEventArgs("FontSize")
    Protected Shared ReadOnly FontFamilyPropertyChangedEventArgs As New PropertyChangedEventArgs("SelectedFontFamily")
    Protected Shared ReadOnly FontWeightPropertyChangedEventArgs As New PropertyChangedEventArgs("SelectedFontWeight")
    Protected Shared ReadOnly FontStylePropertyChangedEventArgs As New PropertyChangedEventArgs("SelectedFontStyle")
    Protected Shared ReadOnly ModePropertyChangedEventArgs As New PropertyChangedEventArgs("Mode")
    Protected Shared ReadOnly TemplatePropertyChangedEventArgs As New PropertyChangedEventArgs("Template")
    Protected Shared ReadOnly HorizontalTextAlignmentPropertyChangedEventArgs As New PropertyChangedEventArgs("HorizontalTextAlignment")
    Protected Shared ReadOnly VerticalTextAlignmentPropertyChangedEventArgs As New PropertyChangedEventArgs("VerticalTextAlignment")
End Class

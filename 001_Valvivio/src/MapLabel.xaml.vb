' Provides a label control that swaps its ContentTemplate between an edit template and a display
' template, looked up by resource key. The swap happens on a mouse click, on loss of keyboard
' focus, or when other code calls it directly. A colour property is pushed into Foreground as a
' new brush. A TextBox subclass takes its look from a style loaded out of a packed resource
' dictionary.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Public Class MapLabel
    Inherits ContentControl


#Region "ReadOnly"
    ''' <summary>
    ''' ReadOnly Dependency Property
    ''' </summary>
    Public Shared ReadOnly ReadOnlyProperty As DependencyProperty =
        DependencyProperty.Register("ReadOnly", GetType(Boolean), GetType(MapLabel),
            New UIPropertyMetadata(False, AddressOf ReadOnlyPropertyChanged))

    ''' <summary>
    ''' Gets or sets the ReadOnly property.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return DirectCast(GetValue(ReadOnlyProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ReadOnlyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Handles changes to the ReadOnly property.
    ''' </summary>
    Private Shared Sub ReadOnlyPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "InEditMode"
    ''' <summary>
    ''' InEditMode Dependency Property
    ''' </summary>
    Public Shared ReadOnly InEditModeProperty As DependencyProperty =
        DependencyProperty.Register("InEditMode", GetType(Boolean), GetType(MapLabel),
            New UIPropertyMetadata(True, AddressOf IsInEditModePropertyChanged))

    ''' <summary>
    ''' Gets or sets the InEditMode property.
    ''' </summary>
    Public Property InEditMode As Boolean
        Get
            Return DirectCast(GetValue(InEditModeProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(InEditModeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Handles changes to the InEditMode property.
    ''' </summary>
    Private Shared Sub IsInEditModePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

#Region "ForegroundColor"
    Public Shared ReadOnly ForegroundColorProperty As DependencyProperty =
        DependencyProperty.Register("ForegroundColor", GetType(Color), GetType(MapLabel),
            New UIPropertyMetadata(Colors.White, AddressOf ForegroundColorPropertyChanged))

    Public Property ForegroundColor As Color
        Get
            Return DirectCast(GetValue(ForegroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(ForegroundColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF runs this callback only when the value changes, so the White default is not applied to
    ''' Foreground until ForegroundColor is set to a different colour.
    ''' </summary>
    Private Shared Sub ForegroundColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The callback is registered for MapLabel, so sender is a MapLabel and the implicit
        ' conversion holds.
        Dim map As MapLabel = sender
        ' A new brush is built on each change. Setting Foreground directly afterwards is not
        ' reflected back into ForegroundColor.
        map.Foreground = New SolidColorBrush(DirectCast(e.NewValue, Color))
    End Sub
#End Region

#Region "TargetTemplateType"
    ''' <summary>
    ''' This is a plain backing field, not a dependency property, so it cannot be the target of a
    ''' binding or style setter and raises no change notification.
    ''' </summary>
    Private _TargetTemplateType As Enums.CardTemplateType
    Public Property TargetTemplateType As Enums.CardTemplateType
        Get
            Return _TargetTemplateType
        End Get
        Set(value As Enums.CardTemplateType)
            _TargetTemplateType = value
        End Set
    End Property
#End Region

#Region "UsedToLabelCredentialInfo"
    ''' <summary>
    ''' This is also a plain CLR field, so it is only read and written through code.
    ''' </summary>
    Private _UsedToLabelCredentialInfo As Boolean
    Public Property UsedToLabelCredentialInfo As Boolean
        Get
            Return _UsedToLabelCredentialInfo
        End Get
        Set(value As Boolean)
            _UsedToLabelCredentialInfo = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Content is assigned after InitializeComponent, so the resource looked up under the key Label
    ''' replaces any content set in the XAML.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ' ADDED 1.0.17
        Me.Content = ResourceTools.LocalizationExtension.GetResource("Label", Nothing)
        'End ADDED

    End Sub

    Private Sub OnTextBlockMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' FindResource searches this control's resources, then its ancestors and the application,
        ' and throws if the key is not found.
        Me.ContentTemplate = DirectCast(Me.FindResource("EditModeTemplate"), DataTemplate)
        ' Marking the click handled stops it bubbling up to the control's parents.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Losing keyboard focus, by tabbing or clicking away, returns the label to display mode.
    ''' </summary>
    Private Sub OnTextBoxLostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
        Me.ContentTemplate = DirectCast(Me.FindResource("DisplayModeTemplate"), DataTemplate)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' These let other code drive the same template swap that the mouse and focus handlers perform.
    ''' </summary>
    Public Sub EnterSelectMode()
        Me.ContentTemplate = DirectCast(Me.FindResource("EditModeTemplate"), DataTemplate)
    End Sub
    Public Sub LeaveSelectMode()
        Me.ContentTemplate = DirectCast(Me.FindResource("DisplayModeTemplate"), DataTemplate)
    End Sub

    Private Sub TextBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Key releases in the edit box are marked handled so they do not reach handlers on
        ' ancestor elements.
        e.Handled = True
    End Sub


End Class


Public Class MapLabelTextBox
    Inherits TextBox
    Dim _stylesDictionary As New ResourceDictionary
    Public Sub New()
        ' Each instance loads its own copy of the dictionary from the application's
        ' Resources/StylesDictionary.xaml.
        _stylesDictionary.Source = New Uri("pack://application:,,,/Resources/StylesDictionary.xaml")
        Me.Style = _stylesDictionary("InvisibleEditableTextBox")
        ' Background and Padding are local values, so they override any setters for the same
        ' properties in the style.
        Me.Background = Brushes.Transparent
        Me.Padding = New Thickness(0)
    End Sub
End Class

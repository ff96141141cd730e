' Provides a clickable control that links to another map: it holds a Map reference, shows that
' map's Name as its tooltip and raises MapLinkClicked on mouse-up. Its fill, outline and thickness
' dependency properties are forwarded to the Shape held as its Content. The content must therefore
' already be a Shape before any of those properties changes.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class MapLink
    Inherits UserControl
    Public Event MapLinkClicked As EventHandler
    ''' <summary>
    ''' The property is Friend, so only this assembly can set the link. The setter keeps the tooltip
    ''' in step, but assigning Nothing leaves the previous tooltip in place.
    ''' </summary>
    Friend Property LinkedMap As Map
        Get
            Return _linkedMap
        End Get
        Set(value As Map)
            _linkedMap = value
            If _linkedMap IsNot Nothing Then
                Me.ToolTip = _linkedMap.Name
            End If

        End Set
    End Property
    Private _linkedMap As Map


#Region "LinkedMapPlacement"
    ''' <summary>
    ''' Registered without metadata, so the default is the zero value of LinkedMapPlacement and no
    ''' callback runs. The value is only stored for other code to read.
    ''' </summary>
    Public Shared ReadOnly LinkedMapPlacementProperty As DependencyProperty _
   = DependencyProperty.Register("LinkedMapPlacement", GetType(LinkedMapPlacement), GetType(MapLink))


    Public Property LinkedMapPlacement() As LinkedMapPlacement
        Get
            Return GetValue(LinkedMapPlacementProperty)
        End Get
        Set(ByVal value As LinkedMapPlacement)
            SetValue(LinkedMapPlacementProperty, value)
        End Set
    End Property
#End Region

#Region "ForegroundColor"
    Public Shared ReadOnly ForegroundColorProperty As DependencyProperty =
        DependencyProperty.Register("ForegroundColor", GetType(Color), GetType(MapLink),
            New UIPropertyMetadata(Color.FromArgb(255, 40, 130, 190), AddressOf ForegroundColorPropertyChanged))

    Public Property ForegroundColor As Color
        Get
            Return DirectCast(GetValue(ForegroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(ForegroundColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' As with the other callbacks, this runs only on a change, so the default colour reaches
    ''' Foreground only once the property is set to another value.
    ''' </summary>
    Private Shared Sub ForegroundColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim map As MapLink = sender
        map.Foreground = New SolidColorBrush(DirectCast(e.NewValue, Color))
    End Sub
#End Region

#Region "FillColor"
    Public Shared ReadOnly FillColorProperty As DependencyProperty =
        DependencyProperty.Register("FillColor", GetType(Color), GetType(MapLink),
            New UIPropertyMetadata(Colors.Transparent, AddressOf FillColorPropertyChanged))
    Public Property FillColor As Color
        Get
            Return DirectCast(GetValue(FillColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(FillColorProperty, value)
        End Set
    End Property
    Private Shared Sub FillColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' DirectCast throws InvalidCastException if Content is not a Shape, and a Nothing Content
        ' fails on the next line.
        Dim content As Shape = DirectCast(DirectCast(sender, MapLink).Content, Shape)
        ' The registered defaults are never pushed here at construction, so the shape keeps its
        ' own fill until FillColor changes.
        content.Fill = New SolidColorBrush(e.NewValue)
    End Sub
#End Region


#Region "OutlineColor"
    Public Shared ReadOnly OutlineColorProperty As DependencyProperty =
        DependencyProperty.Register("OutlineColor", GetType(Color), GetType(MapLink),
            New UIPropertyMetadata(Color.FromArgb(255, 40, 130, 190), AddressOf OutlineColorPropertyChanged))
    Public Property OutlineColor As Color
        Get
            Return DirectCast(GetValue(OutlineColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(OutlineColorProperty, value)
        End Set
    End Property
    Private Shared Sub OutlineColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim content As Shape = DirectCast(DirectCast(sender, MapLink).Content, Shape)
        ' Stroke gets a new brush built from the boxed Color in e.NewValue.
        content.Stroke = New SolidColorBrush(e.NewValue)
    End Sub
#End Region

#Region "LineThickness"
    Public Shared ReadOnly LineThicknessProperty As DependencyProperty =
        DependencyProperty.Register("LineThickness", GetType(Double), GetType(MapLink),
            New UIPropertyMetadata(3.0, AddressOf LineThicknessPropertyChanged))
    Public Property LineThickness As Double
        Get
            Return DirectCast(GetValue(LineThicknessProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(LineThicknessProperty, value)
        End Set
    End Property
    Private Shared Sub LineThicknessPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim content As Shape = DirectCast(DirectCast(sender, MapLink).Content, Shape)
        ' e.NewValue is an Object and is converted implicitly to Double for StrokeThickness. For
        ' example, setting LineThickness to 5.0 sets the stroke to 5.0.
        content.StrokeThickness = e.NewValue
    End Sub
#End Region


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' A mouse-up anywhere on the control, the shape included, raises MapLinkClicked with this
    ''' control as sender. The event is not marked handled, so it keeps bubbling.
    ''' </summary>
    Private Sub MapLink_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        RaiseEvent MapLinkClicked(Me, New EventArgs)
    End Sub
End Class

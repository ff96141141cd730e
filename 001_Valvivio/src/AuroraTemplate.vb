' Abstract WPF user control that hosts a layered ink editor. It has background, text and optional
' device InkCanvas layers, plus a Canvas of PlaceableMapItem manipulators that wrap whatever is
' selected on the active layer. Initalize must run before anything else, because nearly every
' member dereferences the layers, root, scale transform and scroll viewer it stores. When the
' InkCanvas selection changes, a snapshot is taken of each selected element's position, writable
' properties and rotation. ClearSelection later compares those snapshots with current values and
' pushes the differences into a StateManager, whose Undoer and Redoer callbacks replay them
' through RestoreState. Dependency properties for mode, colors, thickness, fonts and zoom push
' each change onto the selected items, the drawing attributes or the root scale transform.
Imports Telerik.Windows.Controls
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Partial Public MustInherit Class AuroraTemplate
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the TemplateName setter, after the new name is stored, with this instance as the
    ''' argument.
    ''' </summary>
    Protected Friend Event NameChange(map As AuroraMap)

#Region "Members"
    ''' <summary>
    ''' Element whose Background shows the template background and whose Height and Width are
    ''' resized; only Grid and Border roots get their background read or written. It also hosts the
    ''' grid adorner and is the coordinate space for zoom centering.
    ''' </summary>
    Private _root As FrameworkElement

    ''' <summary>
    ''' Active layer; the CurrentInkCanvas setter keeps it as the only hit-testable layer, so mouse
    ''' input reaches just this one.
    ''' </summary>
    Private _curInkCanvas As InkCanvas
    Private _backgroundLayer As InkCanvas
    Private _deviceLayer As InkCanvas
    Private _textLayer As InkCanvas
    ''' <summary>
    ''' Holds one PlaceableMapItem per selected element or stroke; every loop over its Children
    ''' casts each child to PlaceableMapItem, so nothing else may be added here.
    ''' </summary>
    Private _mainpulatorsContainer As Canvas
    ''' <summary>
    ''' Its ScaleX and ScaleY are set from Zoom by ZoomChangedHandler; PerformZoom reads ScaleX as
    ''' the current zoom.
    ''' </summary>
    Private _scaleTransformer As ScaleTransform

    'Zoom
    Private _templateScrollViewer As ScrollViewer

    ''' <summary>
    ''' Raw encoded image bytes of the template background; the TemplateBackground setter decodes
    ''' them into the root's ImageBrush.
    ''' </summary>
    Private _background As Byte()
    Protected Friend Event MapLinkDeleted As EventHandler(Of MapLinkDeleteEventArgs)
    Protected Friend Event TemplateZoomedIn As EventHandler(Of ZoomEventArgs)
    ''' <summary>
    ''' When True, loading a background grows the root to at least the image size, and clearing it
    ''' sets Height and Width back to NaN so the root sizes automatically.
    ''' </summary>
    Protected _setTemplateSizeToBgImage As Boolean = False

    Private _templateBackgroundExtension As Nullable(Of Valvivio.Enums.ImageExtension)

    ''' <summary>
    ''' Stroke being built by ResizeCurrentItem in the line modes; Reset sets it to Nothing, and
    ''' leaving ContinuousLine records it as a "Created" undo entry.
    ''' </summary>
    Protected st As System.Windows.Ink.Stroke

    ''' <summary>
    ''' Shared by all instances: the size and angle of the last single device selected on the device
    ''' layer, captured in ClearSelection. They default to 120 high, 100 wide, no rotation.
    ''' </summary>
    Protected Shared _previousDeviceHeight As Double = 120
    Protected Shared _previousDeviceWidth As Double = 100
    Protected Shared _previousDeviceAngle As Double = 0

    ''' <summary>
    ''' Drag state used by BeginDrag and ResizeCurrentItem; _mouseStart is the reference point for
    ''' the next incremental mouse delta.
    ''' </summary>
    Protected _draggingMode As Boolean
    Protected _mouseStart As Point
    Private _initialMouseStart As Point
    Protected _itemBeingResized As Object
    ''' <summary>
    ''' Number of stylus points in st that stay fixed; a point beyond this count is the rubber-band
    ''' endpoint that follows the mouse. Reset returns it to 1.
    ''' </summary>
    Protected _continuousLineCount As Integer = 1
    Protected mouseIsDown As Boolean

    ''' <summary>
    ''' Pending zoom anchor in root coordinates; PerformZoom sets it after changing Zoom, and
    ''' TemplateScrollViewer_ScrollChanged uses it once when the extent changes and then clears it.
    ''' </summary>
    Protected _centerOfZoom As Nullable(Of Point)
    ''' <summary>
    ''' Step added or subtracted per zoom action; PerformZoom also uses it as the lowest allowed
    ''' zoom.
    ''' </summary>
    Protected _zoomMagnification As Double = 0.2
    Private _zoomThreshold As Integer = 140
    Private _zoomEnabled As Boolean = True
    ''' <summary>
    ''' Built lazily by AvailableZoomValues and reused afterwards.
    ''' </summary>
    Private _availableZoomValues As List(Of Double)

    ''' <summary>
    ''' Loaded in the constructor; supplies the "TemplateEditingSpaceBackground" brush used when no
    ''' background image is set.
    ''' </summary>
    Protected templateEditorStyles As New ResourceDictionary()

    ''' <summary>
    ''' Created in Initalize over _root; ShowGrid adds it to or removes it from the root's adorner
    ''' layer.
    ''' </summary>
    Protected _gridAdorner As GridAdorner

    Private _showGrid As Boolean
    ''' <summary>
    ''' Undo and redo history; each replay calls back into Undoer or Redoer with the stored momento,
    ''' and both call RestoreState.
    ''' </summary>
    Protected stateWatcher As StateManager = New StateManager(AddressOf Undoer, AddressOf Redoer)

    ''' <summary>
    ''' Snapshots taken when items are selected; ClearSelection diffs against them and then empties
    ''' the list.
    ''' </summary>
    Private _selectedItemPrestates As List(Of PropertyStateMomento)
#End Region
    ''' <summary>
    ''' Only loads styles and forwards undo notifications; the layer fields stay Nothing until
    ''' Initalize is called.
    ''' </summary>
    Public Sub New()
        templateEditorStyles.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")
        AddHandler stateWatcher.PropertyChanged, AddressOf StateWatcherPropertyChanged
    End Sub

    ''' <summary>
    ''' Stores the layers and helpers, clears any earlier undo history and wires the event handlers.
    ''' Most other members throw if they are used before this runs.
    ''' </summary>
    Public Sub Initalize(root As FrameworkElement, backgroundLayer As InkCanvas, textLayer As InkCanvas, mainpulatorsContainer As Canvas, templateScrollViewer As ScrollViewer, rootScaleTransformer As ScaleTransform)
        stateWatcher.Clear()
        _backgroundLayer = backgroundLayer
        _textLayer = textLayer
        _mainpulatorsContainer = mainpulatorsContainer
        _root = root
        _gridAdorner = New GridAdorner(_root)
        _backgroundLayer.DefaultDrawingAttributes.IsHighlighter = False
        _scaleTransformer = rootScaleTransformer
        _templateScrollViewer = templateScrollViewer

        ' Reads the Color1 dependency property, which is the default ARGB 255,40,130,190 unless it
        ' was already set.
        _backgroundLayer.DefaultDrawingAttributes.Color = Color1

        _backgroundLayer.EditingMode = InkCanvasEditingMode.None
        _textLayer.EditingMode = InkCanvasEditingMode.None


        ' Font defaults of the control itself; the SelectedFont* dependency properties are
        ' separate and keep their own defaults.
        Me.FontSize = 12
        Me.FontFamily = New FontFamily("Arial")
        'set default layer
        Me.Layer = EditorLayer.Text

        ' One handler serves every layer and always reads CurrentInkCanvas, not the sender, to
        ' find the selection.
        AddHandler _textLayer.SelectionChanged, AddressOf Template_SelectionChanged
        AddHandler _backgroundLayer.SelectionChanged, AddressOf Template_SelectionChanged

        ' Releasing the left button over the manipulators ends the current selection and restores
        ' the editing mode.
        AddHandler _mainpulatorsContainer.MouseLeftButtonUp, AddressOf MainpulatorsContainer_MouseLeftButtonUp

        ' Scroll changes complete zoom centering; Ctrl+wheel is intercepted before the scroll
        ' viewer scrolls.
        AddHandler _templateScrollViewer.ScrollChanged, AddressOf TemplateScrollViewer_ScrollChanged
        AddHandler _templateScrollViewer.PreviewMouseWheel, AddressOf TemplateScrollViewer_PreviewMouseWheel
    End Sub

    ''' <summary>
    ''' Use this overload for templates that have a device layer; it runs the base initialization
    ''' first, so the text layer is current, and only then adds and wires the device layer.
    ''' </summary>
    Public Sub Initalize(root As Grid, backgroundLayer As InkCanvas, textLayer As InkCanvas, mainpulatorsContainer As Canvas, templateScrollViewer As ScrollViewer, rootScaleTransformer As ScaleTransform, deviceLayer As InkCanvas)
        Me.Initalize(CType(root, FrameworkElement), backgroundLayer, textLayer, mainpulatorsContainer, templateScrollViewer, rootScaleTransformer)
        _deviceLayer = deviceLayer
        _deviceLayer.EditingMode = InkCanvasEditingMode.None
        AddHandler _deviceLayer.SelectionChanged, AddressOf Template_SelectionChanged
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Changing ReadOnly in either direction resets the editor and makes the device layer current,
    ''' or the background layer when there is none.
    ''' </summary>
    Public Shared ReadOnly ReadOnlyProperty As DependencyProperty =
   DependencyProperty.Register("ReadOnly",
   GetType(Boolean), GetType(AuroraTemplate),
   New UIPropertyMetadata(False, AddressOf ReadOnlyPropertyChanged))

    ''' <summary>
    ''' Each font property callback applies its new value to the currently selected text items.
    ''' </summary>
    Public Shared ReadOnly SelectedFontFamilyProperty As DependencyProperty =
   DependencyProperty.Register("SelectedFontFamily",
   GetType(FontFamily), GetType(AuroraTemplate),
   New UIPropertyMetadata(New FontFamily("Arial"), AddressOf OnFontFamilyPropertyChanged))

    Public Shared ReadOnly SelectedFontWeightProperty As DependencyProperty =
   DependencyProperty.Register("SelectedFontWeight",
   GetType(FontWeight), GetType(AuroraTemplate),
   New UIPropertyMetadata(FontWeights.Normal, AddressOf OnFontWeightPropertyChanged))

    Public Shared ReadOnly SelectedFontStyleProperty As DependencyProperty =
   DependencyProperty.Register("SelectedFontStyle",
   GetType(FontStyle), GetType(AuroraTemplate),
   New UIPropertyMetadata(FontStyles.Normal, AddressOf OnFontStylePropertyChanged))

    Public Shared ReadOnly SelectedFontSizeProperty As DependencyProperty =
   DependencyProperty.Register("SelectedFontSize",
   GetType(Double), GetType(AuroraTemplate),
   New UIPropertyMetadata(12.0, AddressOf OnFontSizePropertyChanged))
    'Shapes properties
    Public Shared ReadOnly Color2Property As DependencyProperty =
    DependencyProperty.Register("Color2",
    GetType(Color), GetType(AuroraTemplate),
    New UIPropertyMetadata(Colors.Transparent, AddressOf ConfigureDrawingAttributes))

    ''' <summary>
    ''' Default stroke color for ink, lines and shape outlines.
    ''' </summary>
    Public Shared ReadOnly Color1Property As DependencyProperty =
   DependencyProperty.Register("Color1",
   GetType(Color), GetType(AuroraTemplate),
   New UIPropertyMetadata(Color.FromArgb(255, 40, 130, 190), AddressOf ConfigureDrawingAttributes))

    ''' <summary>
    ''' Used for both the height and the width of the rectangular stylus tip and as the stroke
    ''' thickness of shapes.
    ''' </summary>
    Public Shared ReadOnly LineThicknessProperty As DependencyProperty =
   DependencyProperty.Register("LineThickness",
   GetType(Double), GetType(AuroraTemplate),
   New UIPropertyMetadata(3.0, AddressOf ConfigureDrawingAttributes))

    ''' <summary>
    ''' Alignment changes go to the selected text items through the static callbacks below.
    ''' </summary>
    Public Shared ReadOnly HorizontalTextAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalTextAlignment", GetType(HorizontalAlignment), GetType(AuroraTemplate), New UIPropertyMetadata(HorizontalAlignment.Left, AddressOf HorizontalTextAlignmentPropertyChanged))

    Public Shared ReadOnly VerticalTextAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalTextAlignment", GetType(VerticalAlignment), GetType(AuroraTemplate), New UIPropertyMetadata(VerticalAlignment.Top, AddressOf VerticalTextAlignmentPropertyChanged))


#Region "Font Properties"
    Public Property SelectedFontFamily() As FontFamily
        Get
            Return CType(Me.GetValue(SelectedFontFamilyProperty), FontFamily)
        End Get
        Set(value As FontFamily)
            Me.SetValue(SelectedFontFamilyProperty, value)
        End Set
    End Property

    Public Property SelectedFontWeight() As FontWeight
        Get
            Return CType(Me.GetValue(SelectedFontWeightProperty), FontWeight)
        End Get
        Set(value As FontWeight)
            Me.SetValue(SelectedFontWeightProperty, value)
        End Set
    End Property

    Public Property SelectedFontStyle() As FontStyle
        Get
            Return CType(Me.GetValue(SelectedFontStyleProperty), FontStyle)
        End Get
        Set(value As FontStyle)
            Me.SetValue(SelectedFontStyleProperty, value)
        End Set
    End Property

    Public Property SelectedFontSize() As Double
        Get
            Return DirectCast(Me.GetValue(SelectedFontSizeProperty), Double)
        End Get
        Set(value As Double)
            Me.SetValue(SelectedFontSizeProperty, value)
        End Set
    End Property
#End Region

    'Shape Properties
    Public Property Color1() As Color
        Get
            Return CType(Me.GetValue(Color1Property), Color)
        End Get
        Set(value As Color)
            Me.SetValue(Color1Property, value)
        End Set
    End Property

    Public Property Color2() As Color
        Get
            Return CType(Me.GetValue(Color2Property), Color)
        End Get
        Set(value As Color)
            Me.SetValue(Color2Property, value)
        End Set
    End Property

    Public Property LineThickness() As Double
        Get
            Return DirectCast(Me.GetValue(LineThicknessProperty), Double)
        End Get
        Set(value As Double)
            Me.SetValue(LineThicknessProperty, value)
        End Set
    End Property

    Public Property HorizontalTextAlignment As HorizontalAlignment
        Get
            Return CType(Me.GetValue(HorizontalTextAlignmentProperty), HorizontalAlignment)
        End Get
        Set(value As HorizontalAlignment)
            Me.SetValue(HorizontalTextAlignmentProperty, value)
            ' PropertyChanged fires only when the value is set through this wrapper; bindings and
            ' SetValue go straight to the dependency property and skip it, although the callback
            ' still applies the alignment.
            RaisePropertyChanged(HorizontalTextAlignmentEventArgs)
        End Set
    End Property

    Public Property VerticalTextAlignment As VerticalAlignment
        Get
            Return CType(Me.GetValue(VerticalTextAlignmentProperty), VerticalAlignment)
        End Get
        Set(value As VerticalAlignment)
            Me.SetValue(VerticalTextAlignmentProperty, value)
            RaisePropertyChanged(VerticalTextAlignmentEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Static dependency property callback; it forwards to the instance only when the sender is an
    ''' AuroraTemplate.
    ''' </summary>
    Private Shared Sub HorizontalTextAlignmentPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au = TryCast(sender, AuroraTemplate)
        If au IsNot Nothing Then
            au.ChangeTextHorizontalAlignment(CType(e.NewValue, HorizontalAlignment))
        End If
    End Sub

    ''' <summary>
    ''' Only items whose type is exactly ContentControl or MapLabel are changed, so other
    ''' ContentControl subclasses keep their alignment. A manipulator that holds only a map label is
    ''' updated through SelectedMapLabel.
    ''' </summary>
    Private Sub ChangeTextHorizontalAlignment(halign As HorizontalAlignment)
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(ContentControl) OrElse item.SelectedItem.GetType() Is GetType(MapLabel) Then
                    DirectCast(item.SelectedItem, ContentControl).HorizontalContentAlignment = halign
                End If
            ElseIf item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.HorizontalContentAlignment = halign
            End If
        Next
    End Sub

    Private Shared Sub VerticalTextAlignmentPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au = TryCast(sender, AuroraTemplate)
        If au IsNot Nothing Then
            au.ChangeTextVerticalAlignment(CType(e.NewValue, VerticalAlignment))
        End If
    End Sub

    ''' <summary>
    ''' Vertical counterpart of ChangeTextHorizontalAlignment, with the same exact-type rule.
    ''' </summary>
    Private Sub ChangeTextVerticalAlignment(valign As VerticalAlignment)
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(ContentControl) OrElse item.SelectedItem.GetType() Is GetType(MapLabel) Then
                    DirectCast(item.SelectedItem, ContentControl).VerticalContentAlignment = valign
                End If
            ElseIf item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.VerticalContentAlignment = valign
            End If
        Next
    End Sub

    Public Property [ReadOnly]() As Boolean
        Get
            Return DirectCast(Me.GetValue(ReadOnlyProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(ReadOnlyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Reset clears the selection, commits pending edits and turns off ink editing on every layer;
    ''' Mode itself is not changed here.
    ''' </summary>
    Private Shared Sub ReadOnlyPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = DirectCast(sender, AuroraTemplate)
        au.Reset()
        If au._deviceLayer IsNot Nothing Then
            au.CurrentInkCanvas = au._deviceLayer
        Else
            au.CurrentInkCanvas = au._backgroundLayer
        End If
    End Sub

    ''' <summary>
    ''' Enforces a single interactive layer by switching hit testing off everywhere and back on for
    ''' the new value. The value must not be Nothing, because the last line dereferences it.
    ''' </summary>
    Protected Property CurrentInkCanvas() As InkCanvas
        Get
            Return _curInkCanvas
        End Get
        Set
            _backgroundLayer.IsHitTestVisible = False
            _textLayer.IsHitTestVisible = False
            If _deviceLayer IsNot Nothing Then
                _deviceLayer.IsHitTestVisible = False
            End If
            _curInkCanvas = Value
            _curInkCanvas.IsHitTestVisible = True
        End Set
    End Property

    ''' <summary>
    ''' Setting Mode runs ModeChangedHandler, which switches the layer and the tool; this wrapper
    ''' adds the PropertyChanged notification.
    ''' </summary>
    Public Property Mode() As EditorMode
        Get
            Return CType(Me.GetValue(ModeProperty), EditorMode)
        End Get
        Set(ByVal value As EditorMode)
            Me.SetValue(ModeProperty, value)
            RaisePropertyChanged(ModeChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Cached event arguments, one per property name, reused for every notification.
    ''' </summary>
    Private TemplateNameChangedEventArgs As New PropertyChangedEventArgs("TemplateName")
    Private LayerChangedEventArgs As New PropertyChangedEventArgs("Layer")
    Private ModeChangedEventArgs As New PropertyChangedEventArgs("Mode")
    Private EditorLayerChangedEventArgs As New PropertyChangedEventArgs("EditorLayer")
    Private ZoomThresholdChangedEventArgs As New PropertyChangedEventArgs("ZoomThreshold")
    Private ZoomEnabledChangedEventArgs As New PropertyChangedEventArgs("ZoomEnabled")
    Private CanUndoChangedEventArgs As New PropertyChangedEventArgs("CanUndo")
    Private CanRedoChangedEventArgs As New PropertyChangedEventArgs("CanRedo")
    Private SnapToGridChangedEventArgs As New PropertyChangedEventArgs("SnapToGrid")
    Private ShowGridChangedEventArgs As New PropertyChangedEventArgs("ShowGrid")
    Private BackgroundBrushEventArgs As New PropertyChangedEventArgs("BackgroundBrush")
    Private HorizontalTextAlignmentEventArgs As New PropertyChangedEventArgs("HorizontalTextAlignment")
    Private VerticalTextAlignmentEventArgs As New PropertyChangedEventArgs("VerticalTextAlignment")

    ''' <summary>
    ''' Sets the layer and then the matching selection mode. The Mode change runs
    ''' ModeChangedHandler, which sets the same layer again and turns on Select editing for it.
    ''' </summary>
    Public Property EditorLayer As EditorLayer
        Get
            Return Layer

        End Get
        Set(value As EditorLayer)
            Layer = value
            Select Case value
                Case EditorLayer.Background
                    Mode = EditorMode.SelectBackground

                Case EditorLayer.Device
                    Mode = EditorMode.SelectDevices

                Case EditorLayer.Text
                    Mode = EditorMode.SelectTextElements
            End Select
            RaisePropertyChanged(EditorLayerChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The getter derives the layer from which canvas is current; when the device layer does not
    ''' exist, anything other than text reports Background, including before Initalize. The setter
    ''' resets first, so switching layers always drops and commits the selection.
    ''' </summary>
    Protected Property Layer As EditorLayer
        Get
            If _curInkCanvas Is _backgroundLayer Then
                Return EditorLayer.Background
            ElseIf _curInkCanvas Is _textLayer Then
                Return EditorLayer.Text
            ElseIf _deviceLayer Is Nothing Then
                Return EditorLayer.Background
            Else
                Return EditorLayer.Device
            End If
        End Get
        Set(value As EditorLayer)
            Reset()
            Select Case value
                Case EditorLayer.Background
                    CurrentInkCanvas = _backgroundLayer
                Case EditorLayer.Device
                    CurrentInkCanvas = _deviceLayer
                Case EditorLayer.Text
                    CurrentInkCanvas = _textLayer

            End Select
        End Set
    End Property

    ''' <summary>
    ''' Ignored while ReadOnly. Setting bytes decodes them into an ImageBrush on the root; setting
    ''' Nothing restores the default editing brush.
    ''' </summary>
    Protected Property TemplateBackground() As Byte()
        Get
            Return _background
        End Get
        Set(value As Byte())
            If Not Me.ReadOnly Then
                _background = value

                If _background IsNot Nothing Then 'draw new background
                    ' CacheOption OnLoad makes the bitmap read all its data during EndInit, so the
                    ' MemoryStream can be disposed by the Using block right after.
                    Dim bgImageSource As New BitmapImage()
                    Using ms As New System.IO.MemoryStream(_background)
                        bgImageSource.BeginInit()
                        bgImageSource.StreamSource = ms
                        bgImageSource.CacheOption = BitmapCacheOption.OnLoad
                        bgImageSource.EndInit()
                    End Using

                    'resize template to bg image size
                    If _setTemplateSizeToBgImage Then
                        ' The root never shrinks, and an automatic (NaN) size counts as 0. For
                        ' example, a 600 by 800 root with a 500 by 1024 image becomes 600 high and
                        ' 1024 wide.
                        _root.Height = Math.Max(bgImageSource.Height, If(Double.IsNaN(_root.Height), 0, _root.Height))
                        _root.Width = Math.Max(bgImageSource.Width, If(Double.IsNaN(_root.Width), 0, _root.Width))
                    End If
                    Dim ib As New ImageBrush()
                    ib.ImageSource = bgImageSource
                    ' Roots other than Grid or Border keep their current background.
                    If TypeOf _root Is Grid Then
                        CType(_root, Grid).Background = ib
                    ElseIf TypeOf _root Is Border Then
                        CType(_root, Border).Background = ib
                    End If

                Else 'otherwise reset to initial bg
                    ' AuroraMap instances fall back to the styled editing-space brush; other
                    ' subclasses fall back to plain white.
                    If TypeOf Me Is AuroraMap Then
                        If TypeOf _root Is Grid Then
                            CType(_root, Grid).Background = CType(templateEditorStyles("TemplateEditingSpaceBackground"), Brush)
                        ElseIf TypeOf _root Is Border Then
                            CType(_root, Border).Background = CType(templateEditorStyles("TemplateEditingSpaceBackground"), Brush)
                        End If
                    Else
                        If TypeOf _root Is Grid Then
                            CType(_root, Grid).Background = Brushes.White
                        ElseIf TypeOf _root Is Border Then
                            CType(_root, Border).Background = Brushes.White
                        End If
                    End If

                    'reset template size, which yields the defaults
                    If _setTemplateSizeToBgImage Then
                        ' NaN sets the root back to automatic sizing.
                        _root.Height = Double.NaN
                        _root.Width = Double.NaN
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given alongside the background bytes; nothing here derives it from the image data.
    ''' </summary>
    Public Property TemplateBackgroundExtension As Nullable(Of Valvivio.Enums.ImageExtension)
        Get
            Return _templateBackgroundExtension
        End Get
        Set(value As Nullable(Of Valvivio.Enums.ImageExtension))
            _templateBackgroundExtension = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns White when the root is neither a Grid nor a Border. RestoreState replays
    ''' undo entries against this property by name through reflection.
    ''' </summary>
    Public Property BackgroundBrush() As Brush
        Get
            Dim b As Brush = Brushes.White
            If TypeOf _root Is Grid Then
                b = CType(_root, Grid).Background
            ElseIf TypeOf _root Is Border Then
                b = CType(_root, Border).Background
            End If
            Return b
        End Get
        Set(value As Brush)
            If TypeOf _root Is Grid Then
                CType(_root, Grid).Background = value
            ElseIf TypeOf _root Is Border Then
                CType(_root, Border).Background = value
            End If
            RaisePropertyChanged(BackgroundBrushEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' NameChange is raised only through this wrapper, after the dependency property has been
    ''' updated.
    ''' </summary>
    Public Property TemplateName() As String
        Get
            Return CType(Me.GetValue(TemplateNameProperty), String)
        End Get
        Set(value As String)
            Me.SetValue(TemplateNameProperty, value)
            RaiseEvent NameChange(Me)
        End Set
    End Property
    Public Property ZoomThreshold() As Integer
        Get
            Return _zoomThreshold
        End Get
        Set(value As Integer)
            _zoomThreshold = value
            RaisePropertyChanged(ZoomThresholdChangedEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Upper bound for PerformZoom and for the AvailableZoomValues list.
    ''' </summary>
    Protected ReadOnly Property MaxZoomInValue() As Double
        Get
            Return 2.0
        End Get
    End Property
    ''' <summary>
    ''' The ZoomChangedHandler callback applies the value to the root scale transform.
    ''' </summary>
    Public Property Zoom() As Double
        Get
            Return DirectCast(Me.GetValue(ZoomProperty), Double)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(ZoomProperty, value)
            RaisePropertyChanged(New PropertyChangedEventArgs("Zoom"))
        End Set
    End Property
    ''' <summary>
    ''' Built once as 0.2, 0.4 and so on up to 2.0, ten entries, by stepping percentages from 20 to
    ''' MaxZoomInValue times 100 by 20.
    ''' </summary>
    Public ReadOnly Property AvailableZoomValues As List(Of Double)
        Get
            If _availableZoomValues Is Nothing Then

                _availableZoomValues = New List(Of Double)
                For i = 20 To (MaxZoomInValue * 100) Step 20
                    _availableZoomValues.Add(i / 100)
                Next
            End If
            Return _availableZoomValues
        End Get
    End Property
    ''' <summary>
    ''' When False, PerformZoom returns at once and ZoomChangedHandler forces any new zoom back to
    ''' 1.
    ''' </summary>
    Public Property ZoomEnabled() As Boolean
        Get
            Return _zoomEnabled
        End Get
        Set(value As Boolean)
            _zoomEnabled = value
            RaisePropertyChanged(ZoomEnabledChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Before Initalize the value is not even stored. Afterwards the root must be in a visual tree
    ''' that has an adorner layer, because the lookup result is used directly.
    ''' </summary>
    Public Property ShowGrid As Boolean
        Get
            Return _showGrid
        End Get
        Set(value As Boolean)
            If _root Is Nothing Then
                Exit Property
            End If

            _showGrid = value
            Dim adornerLayer As Documents.AdornerLayer = Documents.AdornerLayer.GetAdornerLayer(_root)
            If _showGrid Then
                adornerLayer.Add(_gridAdorner)
            Else
                adornerLayer.Remove(_gridAdorner)
            End If
            RaisePropertyChanged(ShowGridChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' No change callback; BeginDrag and ResizeCurrentItem read it to round positions to
    ''' GridAdorner.GridIntervalValue.
    ''' </summary>
    Public Property SnapToGrid As Boolean
        Get
            Return CBool(Me.GetValue(SnapToGridProperty))
        End Get
        Set(value As Boolean)
            Me.SetValue(SnapToGridProperty, value)
            RaisePropertyChanged(SnapToGridChangedEventArgs)
        End Set
    End Property

#End Region

#Region "Zoom"
    ''' <summary>
    ''' One zoom step; PerformZoom uses only the sign of its argument.
    ''' </summary>
    Public Sub IncreaseZoom()
        PerformZoom(1)
    End Sub
    Public Sub DecreaseZoom()
        PerformZoom(-1)
    End Sub
#End Region

#Region "Undo/Redo"
    ''' <summary>
    ''' Replays the last entry through Undoer.
    ''' </summary>
    Public Sub Undo()
        stateWatcher.Undo()
    End Sub

    ''' <summary>
    ''' Replays the next entry through Redoer and then reports both CanUndo and CanRedo to bindings.
    ''' </summary>
    Public Sub Redo()
        stateWatcher.Redo()

        RaisePropertyChanged(CanUndoChangedEventArgs)
        RaisePropertyChanged(CanRedoChangedEventArgs)
    End Sub

    Public ReadOnly Property CanUndo() As Boolean
        Get
            Return stateWatcher.CanUndo
        End Get
    End Property

    Public ReadOnly Property CanRedo() As Boolean
        Get
            Return stateWatcher.CanRedo
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Does nothing while ReadOnly. It records the root size and brush before and after the change
    ''' so that one undo step reverts both.
    ''' </summary>
    Public Sub ChangeTemplateBackground(value As Byte(), ext As Nullable(Of Valvivio.Enums.ImageExtension))
        If Not Me.ReadOnly Then
            Dim orgHeight As Double = _root.Height
            Dim orgWidth As Double = _root.Width
            Dim orgBytes As Byte() = _background
            Dim orgBrush As Brush = Nothing

            If TypeOf _root Is Grid Then
                orgBrush = CType(_root, Grid).Background
            ElseIf TypeOf _root Is Border Then
                orgBrush = CType(_root, Border).Background
            End If

            Me.TemplateBackground = value
            Me.TemplateBackgroundExtension = ext

            ' Both momentos go into a single StateManager entry; the second one is replayed
            ' through the BackgroundBrush property by reflection.
            stateWatcher.Add(New PropertyStateMomento() {
                             New PropertyStateMomento(_root, Nothing, {"Height", "Width"}, {orgHeight, orgWidth},
                                                      {_root.Height, _root.Width}),
                             New PropertyStateMomento(Me, Nothing, {"BackgroundBrush"}, {orgBrush},
                                                      {If(TypeOf _root Is Grid, CType(_root, Grid).Background, CType(_root, Border).Background)})
                                })
        End If
    End Sub

#Region "mode change handlers"
    ''' <summary>
    ''' While the template is editable, it commits a pending continuous line, moves to the layer
    ''' that the new mode needs, and then configures that tool. While ReadOnly, it forces Mode back
    ''' to None.
    ''' </summary>
    Private Shared Sub ModeChangedHandler(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = DirectCast(sender, AuroraTemplate)
        Dim newMode As EditorMode = CType(e.NewValue, EditorMode)
        If Not au.ReadOnly Then


            ' This must run before the layer switch below, because that switch calls Reset and
            ' sets st to Nothing. When no line was drawn, the momento refers to Nothing and
            ' RestoreState skips it.
            If e.OldValue = EditorMode.ContinuousLine And newMode <> EditorMode.ContinuousLine Then
                au.stateWatcher.Add(au.st, au.CurrentInkCanvas, {"Created"}, Nothing, Nothing)
            End If

            'handle layer switch
            Select Case newMode
                ' The device modes require the device-layer overload of Initalize; without it the
                ' CurrentInkCanvas setter receives Nothing. None only resets and keeps the current
                ' layer; every other mode works on the background layer.
                Case EditorMode.DevicePlacement, EditorMode.MapLinkPlacement, EditorMode.SelectDevices
                    au.Layer = EditorLayer.Device
                Case EditorMode.LabelPlacement, EditorMode.SelectTextElements
                    au.Layer = EditorLayer.Text
                Case EditorMode.None
                    au.Reset()
                Case Else
                    au.Layer = EditorLayer.Background
            End Select


            Select Case newMode
                Case EditorMode.Pencil, EditorMode.LineMode, EditorMode.ContinuousLine
                    ' Reset has set every layer's EditingMode to None. Only Pencil uses the
                    ' built-in ink tool; the line modes keep None because ResizeCurrentItem builds
                    ' their strokes by hand.
                    au._backgroundLayer.DefaultDrawingAttributes.Color = au.Color1
                    If newMode = EditorMode.Pencil Then
                        au._backgroundLayer.EditingMode = InkCanvasEditingMode.Ink
                    End If
                Case EditorMode.SelectDevices
                    au._deviceLayer.EditingMode = InkCanvasEditingMode.Select

                Case EditorMode.SelectBackground
                    au._backgroundLayer.EditingMode = InkCanvasEditingMode.Select

                Case EditorMode.SelectTextElements
                    au._textLayer.EditingMode = InkCanvasEditingMode.Select

                ' Replaces any background image with a solid Color1 brush. _background is written
                ' directly so that the setter's default-brush and resize logic does not run, and
                ' both momentos are recorded as one undo step.
                Case EditorMode.Bucket
                    Dim newBrush As Brush = New SolidColorBrush(au.Color1)
                    Dim bgState As New PropertyStateMomento(au, Nothing, {"TemplateBackground"}, {au._background}, {Nothing})
                    Dim bgBrush As New PropertyStateMomento(au, Nothing, {"BackgroundBrush"}, {au.BackgroundBrush}, {newBrush})
                    au._background = Nothing
                    au.BackgroundBrush = newBrush
                    au.stateWatcher.Add({bgState, bgBrush})
                Case EditorMode.PhotoPlacement

                    ' Re-enters this handler, which fully switches to the background layer in
                    ' Select mode before the rest of this case runs; the mode that remains
                    ' afterwards is SelectBackground, not PhotoPlacement.
                    au.Mode = EditorMode.SelectBackground
                    Dim ti As New TemplateImage
                    Dim p As New Microsoft.Win32.OpenFileDialog

                    'set defaults
                    p.FileName = "Photo"
                    p.DefaultExt = ".jpg"
                    p.Filter = "All images|*.jpg;*.jpeg;*.jpe;*.bmp;*.gif;*.ico;*.png;*.tif;*.tiff;*.hpd;*.jxr;*.wdp|JPEG image|*.jpg;*.jpeg;*.jpe|Windows BMP image|*.bmp|GIF image|*.gif|PNG image|*.png|TIFF image|*.tif;*.tiff|JPEG XR|*.hpd;*.jxr;*.wdp"
                    p.FilterIndex = 0
                    p.Multiselect = False

                    Dim source As New BitmapImage()

                    'show selection dialog
                    If p.ShowDialog() Then
                        If p.FileNames.Count > 0 Then
                            ' Takes the lower-case extension without its dot, for example
                            ' "C:\pics\Logo.PNG" gives "png".
                            Dim sExt As String = System.IO.Path.GetExtension(p.FileNames(0).ToLower).Substring(1, System.IO.Path.GetExtension(p.FileNames(0)).Length - 1)

                            ' The extension is passed by reference through a property, so whatever
                            ' TryParse writes, including the enum default on failure, is copied
                            ' back into ti.Extension.
                            [Enum].TryParse(sExt, ti.Extension)

                            Dim imageFormat As System.Drawing.Imaging.ImageFormat = ValvivioImage.GetImageFormat(ti.Extension)

                            'read in values
                            Using photoSize As MemoryStream = ValvivioImage.ResizeBitmapToFitDimensions(p.FileNames(0), imageFormat, au._root.Height, au._root.Width)
                                ' OnLoad caching again lets the helper's stream be disposed at the
                                ' end of the Using block.
                                source.BeginInit()
                                source.StreamSource = photoSize
                                source.CacheOption = BitmapCacheOption.OnLoad
                                source.EndInit()
                            End Using


                            'set control values
                            ti.Source = source
                            ti.Stretch = Stretch.Fill

                            'set width and height on object, this will trigger the resize to adjust and fit to the background automatically
                            ti.Height = source.Height
                            ' The image starts at the pixel size of the loaded bitmap; the check
                            ' below clamps it to the root size, and only for GIFs.
                            ti.Width = source.Width

                            'only resize gifs
                            If imageFormat Is System.Drawing.Imaging.ImageFormat.Gif AndAlso
                            (source.Width > au._root.Width Or source.Height > au._root.Height) Then
                                ti.Height = au._root.Height
                                ti.Width = au._root.Width

                            End If
                            ' Makes the photo the target of later BeginDrag and ResizeCurrentItem
                            ' calls.
                            au._itemBeingResized = ti

                            'add to ink canvas
                            au.CurrentInkCanvas.Children.Add(ti)
                            InkCanvas.SetLeft(ti, 0.0)
                            InkCanvas.SetTop(ti, 0.0)
                            ' Centering the transform origin matches the RotateTransform setup
                            ' that CreatePlaceableMapItem applies.
                            ti.RenderTransformOrigin = New Point(0.5, 0.5)

                            'select it
                            au.SelectElement(ti)

                            ' Selection runs Template_SelectionChanged first, so the manipulator
                            ' exists before the creation is logged for undo.
                            au.stateWatcher.Add(ti, au.CurrentInkCanvas, {"Created"}, Nothing, Nothing)
                        End If
                    End If
                Case Else
                    'do nothing
            End Select

        Else
            'we have set read only to true on this template and an attempt to change mode has been made
            'automatically reset to default mode
            If au.GetValue(ModeProperty) <> EditorMode.None Then
                ' Setting None re-enters this handler, which finds None already set and does
                ' nothing more, so there is no loop.
                au.SetValue(ModeProperty, EditorMode.None)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any of the three shape properties rebuilds the whole background ink attribute set from both
    ''' Color1 and LineThickness. Then only the property that changed is pushed to the selected
    ''' items.
    ''' </summary>
    Private Shared Sub ConfigureDrawingAttributes(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = DirectCast(sender, AuroraTemplate)

        Dim da As New DrawingAttributes
        With da
            .Color = au.Color1
            .IsHighlighter = False
            .IgnorePressure = True
            .StylusTip = StylusTip.Rectangle
            .Height = au.LineThickness
            .Width = au.LineThickness
        End With
        au._backgroundLayer.DefaultDrawingAttributes = da

        'configure selection in real time
        If e.Property Is Color1Property Then
            au.ConfigureSelecetdItemsColor1()
        ElseIf e.Property Is Color2Property Then
            au.ConfigureSelecetdItemsColor2()
        ElseIf e.Property Is LineThicknessProperty Then
            au.ConfigureSelecetdItemsLineThickness()
        End If

    End Sub
#Region "Configure Selected Item"

    ''' <summary>
    ''' Chooses by the runtime type of each selected item. The exact-type ContentControl test comes
    ''' after MapLabel, so labels get ForegroundColor rather than Foreground. Manipulators holding
    ''' only a map label are updated through SelectedMapLabel.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsColor1()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            Dim sb As New SolidColorBrush(Color1)
            If item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(Shape) Or item.SelectedItem.GetType().IsSubclassOf(GetType(Shape)) Then
                    Dim s As Shape = DirectCast(item.SelectedItem, Shape)
                    s.Stroke = sb
                ElseIf item.SelectedItem.GetType() Is GetType(MapLink) Then
                    DirectCast(item.SelectedItem, MapLink).OutlineColor = Color1
                    DirectCast(item.SelectedItem, MapLink).Foreground = sb
                ElseIf TypeOf item.SelectedItem Is ValvivioBarcode Then
                    DirectCast(item.SelectedItem, ValvivioBarcode).Foreground = sb
                    ' The barcode's inner control is colored too; UpdateLayout forces a fresh
                    ' measure and arrange so the change shows at once.
                    DirectCast(DirectCast(item.SelectedItem, ValvivioBarcode).Barcode, Control).Foreground = sb
                    DirectCast(item.SelectedItem, ValvivioBarcode).UpdateLayout()
                    DirectCast(DirectCast(item.SelectedItem, ValvivioBarcode).Barcode, UIElement).UpdateLayout()
                ElseIf TypeOf item.SelectedItem Is RadBarcodeQR Then
                    DirectCast(item.SelectedItem, RadBarcodeQR).Foreground = sb
                    DirectCast(item.SelectedItem, RadBarcodeQR).UpdateLayout()
                ElseIf TypeOf item.SelectedItem Is RadBarcodePDF417 Then
                    DirectCast(item.SelectedItem, RadBarcodePDF417).Foreground = sb
                    DirectCast(item.SelectedItem, RadBarcodePDF417).UpdateLayout()
                ElseIf item.SelectedItem.GetType() Is GetType(Ink.Stroke) Then
                    Dim s As Ink.Stroke = DirectCast(item.SelectedItem, Ink.Stroke)
                    ' Strokes are recolored through their own DrawingAttributes, which leaves the
                    ' layer defaults alone.
                    s.DrawingAttributes.Color = Color1
                ElseIf TypeOf item.SelectedItem Is MapLabel Then
                    DirectCast(item.SelectedItem, MapLabel).ForegroundColor = Color1
                ElseIf (item.SelectedItem.GetType() Is GetType(ContentControl)) Then
                    DirectCast(item.SelectedItem, ContentControl).Foreground = sb
                End If
            ElseIf item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.ForegroundColor = Color1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Color2 is a fill or background color, so only shapes, map links and barcodes are affected;
    ''' strokes and text are skipped.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsColor2()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(Shape) Or item.SelectedItem.GetType().IsSubclassOf(GetType(Shape)) Then
                    Dim s As Shape = DirectCast(item.SelectedItem, Shape)
                    s.Fill = New SolidColorBrush(Color2)
                ElseIf TypeOf item.SelectedItem Is MapLink Then
                    DirectCast(item.SelectedItem, MapLink).FillColor = Color2
                ElseIf TypeOf item.SelectedItem Is ValvivioBarcode Then
                    DirectCast(item.SelectedItem, ValvivioBarcode).Background = New SolidColorBrush(Color2)
                    DirectCast(DirectCast(item.SelectedItem, ValvivioBarcode).Barcode, Control).Background = New SolidColorBrush(Color2)
                    DirectCast(item.SelectedItem, ValvivioBarcode).UpdateLayout()
                    DirectCast(DirectCast(item.SelectedItem, ValvivioBarcode).Barcode, UIElement).UpdateLayout()
                ElseIf TypeOf item.SelectedItem Is RadBarcodeQR Then
                    DirectCast(item.SelectedItem, RadBarcodeQR).Background = New SolidColorBrush(Color2)
                    DirectCast(item.SelectedItem, RadBarcodeQR).UpdateLayout()
                ElseIf TypeOf item.SelectedItem Is RadBarcodePDF417 Then
                    DirectCast(item.SelectedItem, RadBarcodePDF417).Background = New SolidColorBrush(Color2)
                    DirectCast(item.SelectedItem, RadBarcodePDF417).UpdateLayout()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Strokes take the thickness as both tip height and tip width, matching
    ''' ConfigureDrawingAttributes.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsLineThickness()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(Shape) Or item.SelectedItem.GetType().IsSubclassOf(GetType(Shape)) Then
                    Dim s As Shape = DirectCast(item.SelectedItem, Shape)
                    s.StrokeThickness = LineThickness
                ElseIf item.SelectedItem.GetType() Is GetType(MapLink) Then
                    DirectCast(item.SelectedItem, MapLink).LineThickness = LineThickness
                ElseIf item.SelectedItem.GetType() Is GetType(Ink.Stroke) Then
                    Dim s As Ink.Stroke = DirectCast(item.SelectedItem, Ink.Stroke)
                    s.DrawingAttributes.Height = LineThickness
                    s.DrawingAttributes.Width = LineThickness
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Label manipulators take precedence. For a plain ContentControl, the layout is forced and the
    ''' manipulator is resized to the new ActualHeight and ActualWidth, so its resize handles stay
    ''' aligned with the re-measured text.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontSize()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.FontSize = SelectedFontSize
            ElseIf item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(ContentControl) Then
                    Dim d As ContentControl = DirectCast(item.SelectedItem, ContentControl)
                    d.FontSize = Me.SelectedFontSize

                    d.UpdateLayout()
                    ' For example, text measured 16 high at size 12 grows to about 32 at size 24,
                    ' and the manipulator follows it.
                    item.Height = d.ActualHeight
                    item.Width = d.ActualWidth
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as the font size: apply the value, force layout, then size the manipulator from
    ''' the measured item.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontFamily()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.FontFamily = Me.SelectedFontFamily
            ElseIf item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(ContentControl) Then
                    Dim d As ContentControl = DirectCast(item.SelectedItem, ContentControl)
                    d.FontFamily = Me.SelectedFontFamily

                    'When you change text properties, the control on which you are changing the property will jump into edit mode.
                    'This results in a bug where you will be unable to change the size using the resize thumb.
                    'To address this, we size the map objects based on the width/height of the selected item so we make sure new width/height is set on the parent
                    d.UpdateLayout()
                    item.Height = d.ActualHeight
                    item.Width = d.ActualWidth
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Bold and normal text measure differently, so the manipulator is resized after the layout
    ''' pass.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontWeight()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.FontWeight = Me.SelectedFontWeight
            ElseIf item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(ContentControl) Then
                    Dim d As ContentControl = DirectCast(item.SelectedItem, ContentControl)
                    d.FontWeight = Me.SelectedFontWeight

                    'When you change text properties, the control on which you are changing the property will jump into edit mode.
                    'This results in a bug where you will be unable to change the size using the resize thumb.
                    'To address this, we size the map objects based on the width/height of the selected item so we make sure new width/height is set on the parent
                    d.UpdateLayout()
                    item.Height = d.ActualHeight
                    item.Width = d.ActualWidth
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Italic changes the measured width, so the manipulator is resized after the layout pass.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontStyle()
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            If item.SelectedMapLabel IsNot Nothing Then
                item.SelectedMapLabel.FontStyle = Me.SelectedFontStyle
            ElseIf item.SelectedItem IsNot Nothing Then
                If item.SelectedItem.GetType() Is GetType(ContentControl) Then
                    Dim d As ContentControl = DirectCast(item.SelectedItem, ContentControl)
                    d.FontStyle = Me.SelectedFontStyle

                    'When you change text properties, the control on which you are changing the property will jump into edit mode.
                    'This results in a bug where you will be unable to change the size using the resize thumb.
                    'To address this, we size the map objects based on the width/height of the selected item so we make sure new width/height is set on the parent
                    d.UpdateLayout()
                    item.Height = d.ActualHeight
                    item.Width = d.ActualWidth
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Static callbacks that forward each font change to the matching ConfigureSelecetdItems method
    ''' on the instance.
    ''' </summary>
    Private Shared Sub OnFontSizePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = TryCast(sender, AuroraTemplate)
        au.ConfigureSelecetdItemsFontSize()
    End Sub

    Private Shared Sub OnFontFamilyPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = DirectCast(sender, AuroraTemplate)
        au.ConfigureSelecetdItemsFontFamily()
    End Sub

    Private Shared Sub OnFontWeightPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = DirectCast(sender, AuroraTemplate)
        au.ConfigureSelecetdItemsFontWeight()
    End Sub

    Private Shared Sub OnFontStylePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = CType(sender, AuroraTemplate)
        au.ConfigureSelecetdItemsFontStyle()
    End Sub
#End Region
#End Region


    ''' <summary>
    ''' Attached to every manipulator by CreatePlaceableMapItem. Setting Color1 and the other
    ''' properties runs their callbacks, so the copied format reaches every currently selected item
    ''' as well as future drawing.
    ''' </summary>
    Private Sub FormatCopied(sender As Object, e As TextFormatEventArgs)
        'config shapes
        Me.Color1 = e.Color1.Color
        ' For text-only sources, only the color and the four font properties are taken; line
        ' thickness and fill are left as they are.
        If e.TextOnlyElements Then
            'configure text
            Me.SelectedFontFamily = e.FontFamily
            Me.SelectedFontWeight = e.FontWeight
            Me.SelectedFontStyle = e.FontStyle
            Me.SelectedFontSize = e.FontSize
        Else
            'config shapes
            Dim da As New DrawingAttributes
            With da
                .Color = e.Color1.Color
                .IsHighlighter = False
                .IgnorePressure = True
                .StylusTip = StylusTip.Rectangle
                .Height = e.LineThickness
                .Width = e.LineThickness
            End With
            ' Set directly here; the Color2 and LineThickness assignments below rebuild the same
            ' attributes again only if their values actually change.
            _backgroundLayer.DefaultDrawingAttributes = da

            Me.Color2 = e.Color2.Color
            Me.LineThickness = e.LineThickness
        End If
    End Sub

    ''' <summary>
    ''' Dependency property callbacks fire only on change, so this re-pushes all seven current
    ''' settings to the selection even when nothing has changed.
    ''' </summary>
    Public Sub ApplyCurrentFormatConfiguration()
        ConfigureSelecetdItemsColor1()
        ConfigureSelecetdItemsColor2()
        ConfigureSelecetdItemsLineThickness()
        ConfigureSelecetdItemsFontSize()
        ConfigureSelecetdItemsFontFamily()
        ConfigureSelecetdItemsFontWeight()
        ConfigureSelecetdItemsFontStyle()
    End Sub

    '<summary>
    ' Sets the general attributes associated with a map item
    ' across all map items regardless of original template base
    '</summary>   
    Protected Sub SetShapeAttributes(shape As Shape)
        ' New shapes take the current outline, fill and thickness; Stretch.Fill makes the geometry
        ' scale with the element's size.
        shape.Stroke = New SolidColorBrush(Color1)
        shape.Fill = New SolidColorBrush(Color2)
        shape.Stretch = Stretch.Fill
        shape.StrokeThickness = Me.LineThickness
    End Sub

    '<summary>
    ' Clears selected items and formatting
    '</summary>   
    Protected Sub Reset()
        ' ClearSelection commits pending edits to undo first. Every layer then stops accepting ink
        ' or selection until a mode handler sets its EditingMode again, and any line in progress
        ' is dropped.
        ClearSelection()
        'set general state after selection of item
        _backgroundLayer.EditingMode = InkCanvasEditingMode.None
        _textLayer.EditingMode = InkCanvasEditingMode.None
        If _deviceLayer IsNot Nothing Then
            _deviceLayer.EditingMode = InkCanvasEditingMode.None
        End If
        _continuousLineCount = 1
        st = Nothing
    End Sub

    '<summary>
    ' Removes all elements on the template grid
    '</summary>   
    Protected Sub ClearTemplate()
        ' Reset runs before the history is cleared, so any undo entry that ClearSelection adds is
        ' discarded as well.
        Me.Reset()
        Me.stateWatcher.Clear()
        ' Ignored while ReadOnly; otherwise it applies the default brush, which the lines below
        ' then override.
        TemplateBackground = Nothing
        TemplateBackgroundExtension = Nothing

        ' An enabled template shows the styled editing-space brush; a disabled one shows no
        ' background at all.
        If Me.IsEnabled Then
            If TypeOf _root Is Grid Then
                CType(_root, Grid).Background = CType(templateEditorStyles("TemplateEditingSpaceBackground"), Brush)
            ElseIf TypeOf _root Is Border Then
                CType(_root, Border).Background = CType(templateEditorStyles("TemplateEditingSpaceBackground"), Brush)
            End If
        Else
            If TypeOf _root Is Grid Then
                CType(_root, Grid).Background = Nothing
            ElseIf TypeOf _root Is Border Then
                CType(_root, Border).Background = Nothing
            End If
        End If

        ' Removes all content from every layer; with the history cleared, none of it can be
        ' restored by undo.
        If _deviceLayer IsNot Nothing Then
            _deviceLayer.Children.Clear()
        End If
        _textLayer.Children.Clear()
        _backgroundLayer.Strokes.Clear()
        _backgroundLayer.Children.Clear()
    End Sub

    '<summary>
    ' Starts a drag from the current mouse position
    '</summary>   
    Protected Sub BeginDrag()
        'set drag flag
        Me._draggingMode = True

        'set current location
        _mouseStart = Mouse.GetPosition(CurrentInkCanvas)
        ' Both points start at the cursor on the active layer; _mouseStart moves with each
        ' ResizeCurrentItem call, while _initialMouseStart keeps the origin of the drag.
        _initialMouseStart = Mouse.GetPosition(CurrentInkCanvas)
        ' Floors the points to the grid cell corner, so with an interval of 10 a press at (37, 52)
        ' starts at (30, 50). GridAdorner.GridIntervalValue must be non-zero.
        If (SnapToGrid And _itemBeingResized IsNot Nothing) Then
            'Capture points based on grid interval to allow magnet like drag when in snap to grid mode
            _mouseStart.X = Math.Floor(_mouseStart.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            _mouseStart.Y = Math.Floor(_mouseStart.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            _initialMouseStart.X = Math.Floor(_initialMouseStart.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            _initialMouseStart.Y = Math.Floor(_initialMouseStart.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

            ' Collapses the new item to 1 by 1 at the snapped corner, so the drag grows it from
            ' the grid point to the right and down.
            _itemBeingResized.Height = 1
            _itemBeingResized.Width = 1
            InkCanvas.SetLeft(_itemBeingResized, _mouseStart.X)
            InkCanvas.SetTop(_itemBeingResized, _mouseStart.Y)
        End If
    End Sub

    ''' <summary>
    ''' Applies the mouse movement since _mouseStart. In shape modes it resizes _itemBeingResized
    ''' from its bottom-right corner; in line modes, or with no item, it updates the rubber-band
    ''' stroke st. It then advances _mouseStart so the next delta is incremental.
    ''' </summary>
    Protected Sub ResizeCurrentItem()
        ' The size before resizing is kept so that snap mode can tell whether the item actually
        ' changed.
        Dim w As Double
        Dim h As Double
        If _itemBeingResized IsNot Nothing Then
            w = _itemBeingResized.Width
            h = _itemBeingResized.Height
        End If
        Dim _mousePosition As Point = Mouse.GetPosition(CurrentInkCanvas)
        ' The delta is measured in the active layer's coordinates, so it stays correct at any zoom
        ' level.
        Dim mouseDistanceTraveled = Point.Subtract(_mousePosition, _mouseStart)
        ' Perform resize logic

        If Me.Mode <> EditorMode.LineMode And Me.Mode <> EditorMode.ContinuousLine And _itemBeingResized IsNot Nothing Then
            'Size item initally after drag is release
            Valvivio.ResizeThumb.ResizeElement(_itemBeingResized, SnapToGrid, CurrentInkCanvas, mouseDistanceTraveled.X, mouseDistanceTraveled.Y, HorizontalAlignment.Right, VerticalAlignment.Bottom)
        Else
            ' The first call of a line starts st at the cursor. With snap it is rounded to the
            ' nearest grid point, unlike the flooring in BeginDrag: with an interval of 10, (37,
            ' 52) becomes (40, 50).
            If st Is Nothing Then
                Dim stp As New System.Windows.Input.StylusPointCollection
                Dim startPoint = Mouse.GetPosition(CurrentInkCanvas)

                'Can't edit existing line so we create a new one to update the drawing object
                'when size changes
                If Not SnapToGrid Then
                    stp.Add(New StylusPoint(startPoint.X, startPoint.Y))
                Else
                    Dim x As Double = (Math.Round(startPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                    Dim y As Double = (Math.Round(startPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                    stp.Add(New StylusPoint(x, y))
                End If
                st = New System.Windows.Ink.Stroke(stp)

                ' Cloning keeps later color changes on the stroke from altering the layer's
                ' default attributes.
                st.DrawingAttributes = CurrentInkCanvas.DefaultDrawingAttributes.Clone()
                st.DrawingAttributes.Color = Color1
            End If

            ' Drops the previous moving endpoint before adding the new one. With a count of 1, [A]
            ' becomes [A,B] and then [A,C]; once the count is 2, [A,B,C] keeps A and B and
            ' replaces only C.
            If st.StylusPoints.Count > _continuousLineCount Then
                st.StylusPoints.RemoveAt(st.StylusPoints.Count - 1)
            End If

            If Not SnapToGrid Then
                st.StylusPoints.Add(New StylusPoint(_mousePosition.X, _mousePosition.Y))
            Else
                ' With snap the moving endpoint is rounded to the nearest grid point.
                Dim x As Double = (Math.Round(_mousePosition.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                Dim y As Double = (Math.Round(_mousePosition.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                Dim xOffSet As Double = (Math.Round(mouseDistanceTraveled.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                Dim yOffSet As Double = (Math.Round(mouseDistanceTraveled.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)

                Dim p As StylusPoint() = st.StylusPoints.ToArray()
                st.StylusPoints.Add(New StylusPoint(x, y))
            End If
        End If

        ' With snap on during a shape resize, _mouseStart moves only when the item's size actually
        ' changed. Movements smaller than one grid cell therefore add up until the item jumps by a
        ' cell.
        If SnapToGrid Then
            'check mouse drag conditions
            If (Me.Mode <> EditorMode.LineMode And Me.Mode <> EditorMode.ContinuousLine And _itemBeingResized IsNot Nothing) Then
                If ((h <> _itemBeingResized.Height) Or (w <> _itemBeingResized.Width)) Then
                    'Re-calibrate mouse position to match item resizing when snap to grid is active        
                    _mouseStart = Mouse.GetPosition(CurrentInkCanvas)
                    _mouseStart.X = (Math.Round(_mouseStart.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                    _mouseStart.Y = (Math.Round(_mouseStart.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                End If
            End If
        Else
            ' Without snap, the reference point follows the mouse on every call.
            _mouseStart = Mouse.GetPosition(CurrentInkCanvas)
        End If
    End Sub

    ''' <summary>
    ''' Turns an InkCanvas selection into manipulators. It commits the old selection, wraps each
    ''' selected element or stroke in a PlaceableMapItem, snapshots its state for later diffing, and
    ''' then clears the InkCanvas selection so the manipulators own all further interaction.
    ''' </summary>
    Private Sub Template_SelectionChanged(sender As Object, e As EventArgs)
        'add members for log of prestate momentos for selection subchanges
        If _selectedItemPrestates Is Nothing Then
            _selectedItemPrestates = New List(Of PropertyStateMomento)
        End If

        Dim s As System.Windows.Rect = CurrentInkCanvas.GetSelectionBounds()
        ' An empty selection gives Rect.Empty, whose height is negative infinity, so this block
        ' runs only when something is selected. That matters because the Select call at the end
        ' clears the selection again.
        If Not Double.IsInfinity(s.Height) Then

            ' Commits and detaches any previous manipulators and empties the snapshot list before
            ' new snapshots are added.
            ClearSelection()
            For Each element As FrameworkElement In CurrentInkCanvas.GetSelectedElements()
                'Create placeableMapItem
                Dim newMapItem As PlaceableMapItem = CreatePlaceableMapItem(element)

                ' The label leaves select mode while it is measured and snapshotted, and enters it
                ' again further down.
                If TypeOf element Is MapLabel Then
                    CType(element, MapLabel).LeaveSelectMode()
                End If


                'Set placement
                Canvas.SetTop(newMapItem, InkCanvas.GetTop(element))
                Canvas.SetLeft(newMapItem, InkCanvas.GetLeft(element))

                'Set control to visible to update renderings
                newMapItem.Visibility = System.Windows.Visibility.Visible

                ' Position snapshot; ClearSelection recognises it because its first property name
                ' is "Top", with Left as the second value.
                _selectedItemPrestates.Add(New PropertyStateMomento(element, CurrentInkCanvas, {"Top", "Left"}, {InkCanvas.GetTop(element), InkCanvas.GetLeft(element)}, Nothing))

                ' Reflection snapshot of every public writable property, so that any property
                ' changed while selected can be diffed and undone.
                Dim properties = element.GetType().GetProperties()

                Dim pinfo = (From ip As PropertyInfo In properties Order By Name Where ip.CanWrite Select ip)

                Dim propertyNames As New List(Of String)()
                Dim originalValues As New List(Of Object)()
                For Each p In pinfo
                    propertyNames.Add(p.Name)
                    originalValues.Add(p.GetValue(element, Nothing))
                Next
                _selectedItemPrestates.Add(New PropertyStateMomento(element, CurrentInkCanvas, propertyNames.ToArray(), originalValues.ToArray(), Nothing))

                'compensate for rotate property
                _selectedItemPrestates.Add(New PropertyStateMomento(element.RenderTransform, element, {"Angle"}, {CType(element.RenderTransform, RotateTransform).Angle}, Nothing))

                If TypeOf element Is MapLabel Then
                    CType(element, MapLabel).EnterSelectMode()
                End If

                'Add placement control to items on canvas
                _mainpulatorsContainer.Children.Add(newMapItem)

                newMapItem.UpdateLayout()
            Next

            ' Moving a stroke changes its points in place, so a clone of the whole stroke is kept
            ' as the "Stroke" snapshot.
            For Each element As Ink.Stroke In CurrentInkCanvas.GetSelectedStrokes()
                Dim newMapItem As PlaceableMapItem = CreateInkPlaceableMapItem(element)

                'Set placement
                Canvas.SetTop(newMapItem, element.GetBounds.TopLeft.Y)
                Canvas.SetLeft(newMapItem, element.GetBounds.TopLeft.X)

                'Set control to visible to update renderings
                newMapItem.Visibility = System.Windows.Visibility.Visible

                _selectedItemPrestates.Add(New PropertyStateMomento(element, CurrentInkCanvas, {"Stroke"}, {element.Clone()}, Nothing))

                'Add placement control to items on canvas
                _mainpulatorsContainer.Children.Add(newMapItem)
                newMapItem.UpdateLayout()
            Next
        End If

        ' Runs for every manipulator on each selection change, including ones left from an empty
        ' selection event.
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            item.AdjustTextElement()
        Next

        ' Clears the ink selection and blocks the layer's hit testing, so clicks go to the
        ' manipulators. The container is raised to the layer's Z-index while it holds items and
        ' set back to 0 otherwise.
        CurrentInkCanvas.Select(New List(Of UIElement))
        'deselect the ink canvas
        CurrentInkCanvas.IsHitTestVisible = False
        _mainpulatorsContainer.SetValue(Canvas.ZIndexProperty, If(_mainpulatorsContainer.Children.Count > 0, CurrentInkCanvas.GetValue(Canvas.ZIndexProperty), 0))
    End Sub

    ''' <summary>
    ''' Builds a manipulator over the element. Any transform other than a RotateTransform is
    ''' replaced by a centered one, which discards it. Non-label items pass their current angle to
    ''' the manipulator.
    ''' </summary>
    Private Function CreatePlaceableMapItem(element As FrameworkElement) As PlaceableMapItem


        Dim newMapItem As New PlaceableMapItem()
        newMapItem.SelectedItemParent = CurrentInkCanvas
        newMapItem.SelectedItem = element
        newMapItem.Height = element.ActualHeight
        newMapItem.Width = element.ActualWidth

        If element.RenderTransform Is Nothing OrElse element.RenderTransform.GetType IsNot GetType(RotateTransform) Then
            element.RenderTransform = New RotateTransform()
            element.RenderTransformOrigin = New Point(0.5, 0.5)
        End If

        If element.GetType IsNot GetType(MapLabel) Then
            Dim currentRotation As Double = CType(element.RenderTransform, RotateTransform).Angle
            newMapItem.RotateAngle = currentRotation
        End If

        ' ClearSelection removes this handler again when the manipulator is released.
        AddHandler newMapItem.FormatCopied, AddressOf FormatCopied

        Return newMapItem
    End Function

    ''' <summary>
    ''' Strokes get a manipulator sized to their bounding box, with no rotation.
    ''' </summary>
    Private Function CreateInkPlaceableMapItem(element As Ink.Stroke) As PlaceableMapItem
        Dim newMapItem As New PlaceableMapItem()
        newMapItem.SelectedItemParent = CurrentInkCanvas
        newMapItem.SelectedItem = element
        newMapItem.Height = element.GetBounds().BottomLeft.Y - element.GetBounds().TopLeft.Y
        newMapItem.Width = element.GetBounds().TopRight.X - element.GetBounds().TopLeft.X
        AddHandler newMapItem.FormatCopied, AddressOf FormatCopied
        Return newMapItem
    End Function


    '<summary>
    '   Select a specific ink canvas element and add it to the mainpulator container.
    '</summary>
    Protected Sub SelectElement(element As UIElement)
        ' Selecting on the InkCanvas raises SelectionChanged, which builds the manipulator; focus
        ' is set within this control's focus scope.
        Dim elements As List(Of UIElement) = New List(Of UIElement)
        elements.Add(element)
        CurrentInkCanvas.Select(elements)
        FocusManager.SetFocusedElement(Me, element)
    End Sub

    Protected Sub SelectElements(elementsToSelect As List(Of UIElement))
        ' The list must not be empty, since its first element receives focus.
        CurrentInkCanvas.Select(elementsToSelect)
        FocusManager.SetFocusedElement(Me, elementsToSelect(0))
    End Sub

    Protected Sub ClearSelection()
        ' Central commit point. It diffs every manipulator's target against the selection-time
        ' snapshots, records all differences as one undo step, and then detaches and removes the
        ' manipulators.
        ThumbGroup.DetachAllGroupedThumbs()
        ' When exactly one item is selected on the device layer and its type derives from
        ' AuroraDeviceStatus, its size and angle become the shared defaults for the next device.
        If Me.Layer = EditorLayer.Device And _mainpulatorsContainer.Children.Count = 1 Then
            'set previous device height/width to last selected value
            Dim mi = TryCast(_mainpulatorsContainer.Children(0), PlaceableMapItem)
            If mi.SelectedItem IsNot Nothing AndAlso mi.SelectedItem.GetType().IsSubclassOf(GetType(AuroraDeviceStatus)) Then
                _previousDeviceHeight = mi.Height
                _previousDeviceWidth = mi.Width
                _previousDeviceAngle = mi.RotateAngle
            End If
            RemoveHandler mi.FormatCopied, AddressOf FormatCopied
        End If

        ' Differences from every selected item go into one StateManager entry, so a single undo
        ' reverts the whole group.
        Dim batchedState As New List(Of PropertyStateMomento)

        'create new log of prestate momentos, if the property change has occured on that object
        For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
            Dim selectedMapObject As Object = item.SelectedItem

            RemoveHandler item.FormatCopied, AddressOf FormatCopied

            ' Manipulators that hold only a map label are diffed through that label, which first
            ' leaves select mode.
            If selectedMapObject Is Nothing Then
                selectedMapObject = item.SelectedMapLabel
                If selectedMapObject IsNot Nothing Then
                    DirectCast(selectedMapObject, MapLabel).LeaveSelectMode()
                End If
            End If

            'if there are sub selection state changes like device to device move track them
            If selectedMapObject IsNot Nothing AndAlso Not TypeOf selectedMapObject Is Ink.Stroke AndAlso _selectedItemPrestates IsNot Nothing AndAlso _selectedItemPrestates.Count > 0 Then
                ' Snapshots are matched to this object with Object.Equals. First requires a rotate
                ' snapshot for the object's transform, which Template_SelectionChanged records for
                ' every selected element.
                Dim sameElementSubPrestates = (From prestate As PropertyStateMomento In _selectedItemPrestates Select prestate Where Object.Equals(prestate.ObjectEffected, selectedMapObject))
                Dim subRotateState As PropertyStateMomento = _selectedItemPrestates.First(Function(pstate As PropertyStateMomento) Object.Equals(pstate.ObjectEffected, selectedMapObject.RenderTransform))
                ' Devices are recorded against the device itself so that RestoreState calls
                ' ChangeRotation; other elements are recorded against their RotateTransform so
                ' that Angle is set through reflection.
                If subRotateState IsNot Nothing AndAlso subRotateState.OriginalValues(0) <> DirectCast(selectedMapObject.RenderTransform, RotateTransform).Angle Then
                    If selectedMapObject.GetType().IsSubclassOf(GetType(AuroraDeviceStatus)) Then
                        'handle rotate angle differently for devices
                        batchedState.Add(New PropertyStateMomento(selectedMapObject, Nothing, subRotateState.PropertyNames, subRotateState.OriginalValues, {DirectCast(selectedMapObject.RenderTransform, RotateTransform).Angle}))
                    Else
                        batchedState.Add(New PropertyStateMomento(selectedMapObject.RenderTransform, Nothing, subRotateState.PropertyNames, subRotateState.OriginalValues, {DirectCast(selectedMapObject.RenderTransform, RotateTransform).Angle}))
                    End If
                End If
                'handle top/left prestate comparisons
                If Not sameElementSubPrestates Is Nothing AndAlso sameElementSubPrestates.Count > 0 Then
                    For Each ptm In sameElementSubPrestates
                        If ptm.PropertyNames.Count > 0 Then
                            'determine what has changed (left or top)
                            If ptm.PropertyNames(0) = "Top" Then 'This version of the state momento format branches top and left together
                                ' These hold the current position, which becomes the new values of
                                ' the momento; for example a snapshot of Top 40 and Left 10 after
                                ' a drag to Top 60 records {40,10} to {60,10}.
                                Dim oldTop As Double
                                Dim oldLeft As Double
                                If Not TypeOf selectedMapObject Is Ink.Stroke Then
                                    oldTop = InkCanvas.GetTop(selectedMapObject)
                                    oldLeft = InkCanvas.GetLeft(selectedMapObject)
                                Else
                                    oldTop = DirectCast(selectedMapObject, Ink.Stroke).GetBounds.TopLeft.Y
                                    oldLeft = DirectCast(selectedMapObject, Ink.Stroke).GetBounds.TopLeft.X
                                End If

                                If (ptm.OriginalValues(0) <> oldTop) Or (ptm.OriginalValues(1) <> oldLeft) Then
                                    batchedState.Add(New PropertyStateMomento(selectedMapObject, ptm.Parent, ptm.PropertyNames, ptm.OriginalValues, {oldTop, oldLeft}))
                                End If
                            ElseIf ptm.PropertyNames(0) = "Angle" Then
                                ' Compared with the manipulator's RotateAngle rather than the
                                ' element's transform.
                                If ptm.OriginalValues(0) <> item.RotateAngle Then
                                    batchedState.Add(New PropertyStateMomento(selectedMapObject, Nothing, {"Angle"}, ptm.OriginalValues, {item.RotateAngle}))
                                End If
                            Else
                                ' Walks the names and OriginalValues in step, using i as the
                                ' shared index. Only properties whose value differs are recorded,
                                ' so a Width change from 100 to 150 is kept while an unchanged Tag
                                ' is dropped.
                                Dim i = 0
                                Dim so As New List(Of Object)
                                Dim snew As New List(Of Object)
                                Dim sn As New List(Of String)
                                For Each prop In ptm.PropertyNames
                                    'there are some special cases where hit testing gets into a infinite death spiral, don't restore that
                                    If prop = "IsHitTestVisible" Then
                                        i = i + 1
                                        Continue For
                                    End If

                                    Dim originalValue As Object = ptm.OriginalValues(i)
                                    Dim currentValue = selectedMapObject.GetType().GetProperty(prop).GetValue(selectedMapObject, Nothing)
                                    'if the values are both null or the objects are the same, don't record them
                                    If originalValue IsNot Nothing AndAlso currentValue IsNot Nothing AndAlso _
                                        Not originalValue.Equals(currentValue) Then
                                    ElseIf originalValue IsNot Nothing And currentValue Is Nothing Then
                                    ElseIf Not (originalValue Is Nothing And currentValue IsNot Nothing) Then
                                        i = i + 1
                                        Continue For
                                    End If

                                    sn.Add(prop)
                                    so.Add(originalValue)
                                    snew.Add(currentValue)
                                    i = i + 1
                                Next
                                ' A momento is made only when at least one property changed.
                                If sn.Count > 0 Then batchedState.Add(New PropertyStateMomento(selectedMapObject, ptm.Parent, sn.ToArray, so.ToArray, snew.ToArray))
                            End If
                        End If
                    Next
                End If
            ElseIf selectedMapObject IsNot Nothing AndAlso _selectedItemPrestates IsNot Nothing AndAlso _selectedItemPrestates.Count > 0 Then
                'restore strokes
                Dim prestate As PropertyStateMomento = _selectedItemPrestates.First(Function(pstate As PropertyStateMomento) Object.Equals(pstate.ObjectEffected, selectedMapObject))
                If prestate IsNot Nothing Then batchedState.Add(New PropertyStateMomento(selectedMapObject, prestate.Parent, {"Stroke"}, prestate.OriginalValues.ToArray(), {DirectCast(selectedMapObject, Ink.Stroke).Clone()}))
            End If

            'detach item
            item.Detach()
        Next

        'the initial property changes that are not sub changed are not picked up by the selection changed logic
        'so, we add them afterwards
        If batchedState.Count > 0 Then stateWatcher.Add(batchedState.ToArray())

        If _selectedItemPrestates IsNot Nothing Then _selectedItemPrestates.Clear()

        ' Removing all manipulators and setting the Z-index back to 0 puts the container below the
        ' layers again.
        _mainpulatorsContainer.Children.Clear()
        _mainpulatorsContainer.SetValue(Canvas.ZIndexProperty, 0)
    End Sub

    ''' <summary>
    ''' Undo replays OriginalValues; Redoer below replays NewValues.
    ''' </summary>
    Private Sub Undoer(e As StateMomentoEventArgs)
        RestoreState(e.StateMomento.PropertyStates, True)
    End Sub
    Private Sub Redoer(e As StateMomentoEventArgs)
        RestoreState(e.StateMomento.PropertyStates, False)
    End Sub
    ''' <summary>
    ''' Replays a batch of momentos. The selection is cleared first so that no manipulator holds
    ''' stale positions while objects move.
    ''' </summary>
    Private Sub RestoreState(propertyStates As PropertyStateMomento(), undo As Boolean)
        ClearSelection()

        For Each propertyState As PropertyStateMomento In propertyStates
            Dim restoreValues() As Object
            Dim removeValues() As Object
            ' Picks the value set to apply according to the direction of the replay.
            If undo = True Then
                restoreValues = propertyState.OriginalValues
                removeValues = propertyState.NewValues
            Else
                restoreValues = propertyState.NewValues
                removeValues = propertyState.OriginalValues
            End If

            Dim _state As String
            ' Momentos with no object are skipped, such as a deleted label-only manipulator or a
            ' continuous line that was never drawn.
            If Not propertyState Is Nothing AndAlso Not propertyState.ObjectEffected Is Nothing Then
                Dim top As Double = 0
                Dim left As Double = 0
                Dim originalBounds As New Rect(0, 0, 0, 0)
                Dim newBounds As New Rect(0, 0, 0, 0)
                For i As Integer = 0 To propertyState.PropertyNames.Length - 1
                    _state = propertyState.PropertyNames(i)
                    Select Case _state
                        ' Undoing a creation removes the object from its parent InkCanvas and
                        ' redoing puts it back. Strokes use the Strokes collection, where the
                        ' Contains guards prevent double adds or removes, and a parent that is not
                        ' an InkCanvas is ignored.
                        Case "Created"
                            If propertyState.Parent IsNot Nothing AndAlso TypeOf (propertyState.Parent) Is InkCanvas Then
                                If Not TypeOf propertyState.ObjectEffected Is Ink.Stroke Then
                                    If undo Then
                                        CType(propertyState.Parent, InkCanvas).Children.Remove(propertyState.ObjectEffected)
                                    Else
                                        CType(propertyState.Parent, InkCanvas).Children.Add(propertyState.ObjectEffected)
                                    End If
                                Else
                                    Dim instroke As Ink.Stroke = CType(propertyState.ObjectEffected, Ink.Stroke)
                                    If undo Then
                                        If (CType(propertyState.Parent, InkCanvas).Strokes.Contains(instroke)) Then
                                            CType(propertyState.Parent, InkCanvas).Strokes.Remove(instroke)
                                        End If
                                    Else
                                        If Not (CType(propertyState.Parent, InkCanvas).Strokes.Contains(instroke)) Then
                                            CType(propertyState.Parent, InkCanvas).Strokes.Add(instroke)
                                        End If
                                    End If
                                End If
                            End If

                        ' Exact mirror of "Created": undo re-adds the object and redo removes it
                        ' again.
                        Case "Deleted"
                            'readd the item
                            If propertyState.Parent IsNot Nothing AndAlso TypeOf (propertyState.Parent) Is InkCanvas Then
                                If Not TypeOf propertyState.ObjectEffected Is Ink.Stroke Then
                                    If undo Then
                                        CType(propertyState.Parent, InkCanvas).Children.Add(propertyState.ObjectEffected)
                                    Else
                                        CType(propertyState.Parent, InkCanvas).Children.Remove(propertyState.ObjectEffected)
                                    End If
                                Else
                                    Dim instroke As Ink.Stroke = CType(propertyState.ObjectEffected, Ink.Stroke)
                                    If undo Then
                                        If Not (CType(propertyState.Parent, InkCanvas).Strokes.Contains(instroke)) Then
                                            CType(propertyState.Parent, InkCanvas).Strokes.Add(instroke)
                                        End If
                                    Else
                                        If (CType(propertyState.Parent, InkCanvas).Strokes.Contains(instroke)) Then
                                            CType(propertyState.Parent, InkCanvas).Strokes.Remove(instroke)
                                        End If
                                    End If
                                End If
                            End If
                        ' Elements move through the InkCanvas.Left attached property; strokes are
                        ' moved by MoveInkThumb, since they have no attached position.
                        Case "Left"
                            If Not TypeOf propertyState.ObjectEffected Is Ink.Stroke Then
                                InkCanvas.SetLeft(propertyState.ObjectEffected, CDbl(restoreValues(i)))
                            Else
                                MoveInkThumb.MoveStrokeAlongX(CType(propertyState.ObjectEffected, Ink.Stroke), CDbl(restoreValues(i)))
                            End If
                        Case "Top"
                            If Not TypeOf propertyState.ObjectEffected Is Ink.Stroke Then
                                InkCanvas.SetTop(propertyState.ObjectEffected, CDbl(restoreValues(i)))
                            Else
                                MoveInkThumb.MoveStrokeAlongY(CType(propertyState.ObjectEffected, Ink.Stroke), CDbl(restoreValues(i)))
                            End If

                        ' Any other name is set through reflection on a public property of that
                        ' name; names with no matching property are silently ignored.
                        Case Else
                            Dim properties As PropertyInfo()
                            If Not TypeOf propertyState.ObjectEffected Is Ink.Stroke Then
                                properties = propertyState.ObjectEffected.GetType().GetProperties()
                            Else
                                properties = CType(propertyState.ObjectEffected, Ink.Stroke).DrawingAttributes.GetType.GetProperties()
                            End If
                            Dim pinfo = (From Element As PropertyInfo In properties Where Element.Name = _state).FirstOrDefault()

                            If Not TypeOf propertyState.ObjectEffected Is Ink.Stroke Then
                                ' Device angles are applied both to the RotateTransform and
                                ' through ChangeRotation, matching how ClearSelection recorded
                                ' them against the device.
                                If (_state <> "Angle" OrElse Not propertyState.ObjectEffected.GetType().IsSubclassOf(GetType(AuroraDeviceStatus))) Then
                                    If pinfo IsNot Nothing Then pinfo.SetValue(propertyState.ObjectEffected, restoreValues(i), Nothing)
                                Else 'handle rotate angle differently for devices
                                    DirectCast(propertyState.ObjectEffected.RenderTransform, RotateTransform).Angle = CDbl(restoreValues(i))
                                    DirectCast(propertyState.ObjectEffected, AuroraDeviceStatus).ChangeRotation(CDbl(restoreValues(i)))
                                End If
                            Else
                                ' A "Stroke" momento stores a whole stroke, so the stroke now on
                                ' the canvas is swapped for the stored clone.
                                Dim baseStroke As System.Windows.Ink.Stroke = CType(propertyState.ObjectEffected, Ink.Stroke)
                                Dim newStroke As System.Windows.Ink.Stroke = CType(restoreValues(i), Ink.Stroke)
                                Dim ic As InkCanvas = CType(propertyState.Parent, InkCanvas)
                                If ic.Strokes.Contains(baseStroke) Then
                                    ic.Strokes.Remove(baseStroke)
                                End If
                                If Not ic.Strokes.Contains(newStroke) Then
                                    ic.Strokes.Add(newStroke)
                                End If

                                ' The canvas now holds a different Stroke instance, so every undo
                                ' and redo momento that pointed at the old stroke is retargeted to
                                ' it. Without this, later steps would act on a stroke that is no
                                ' longer on the canvas.
                                Dim undoQueue = (From stMomento As StateMomento In stateWatcher.UndoItems, s As PropertyStateMomento In stMomento.PropertyStates Where Object.Equals(s.ObjectEffected, baseStroke) Select s)
                                Dim redoQueue = (From stMomento As StateMomento In stateWatcher.RedoItems, s As PropertyStateMomento In stMomento.PropertyStates Where Object.Equals(s.ObjectEffected, baseStroke) Select s)

                                If Not undoQueue Is Nothing AndAlso undoQueue.Count > 0 Then
                                    For Each ssm In undoQueue
                                        ssm.ObjectEffected = newStroke
                                    Next
                                End If

                                If Not redoQueue Is Nothing AndAlso redoQueue.Count > 0 Then
                                    For Each ssm In redoQueue
                                        ssm.ObjectEffected = newStroke
                                    Next
                                End If

                            End If
                    End Select
                Next

                'utilize a render clean
                If TypeOf propertyState.ObjectEffected Is FrameworkElement Then
                    CType(propertyState.ObjectEffected, FrameworkElement).InvalidateVisual()
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Ends the current selection, then gives the active layer its input back in the editing mode
    ''' that Mode implies: Ink for Pencil, Select for the selection modes, and None otherwise, as in
    ''' ModeChangedHandler.
    ''' </summary>
    Private Sub MainpulatorsContainer_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ClearSelection()

        CurrentInkCanvas.IsHitTestVisible = True
        CurrentInkCanvas.EditingMode = InkCanvasEditingMode.None
        Select Case Me.Mode
            Case EditorMode.Pencil, EditorMode.LineMode, EditorMode.ContinuousLine
                If (Me.Mode = EditorMode.Pencil) Then
                    CurrentInkCanvas.EditingMode = InkCanvasEditingMode.Ink
                End If
            Case EditorMode.SelectDevices, EditorMode.SelectBackground, EditorMode.SelectTextElements
                CurrentInkCanvas.EditingMode = InkCanvasEditingMode.Select
            Case Else
        End Select
    End Sub

#Region "zoom/pan"
    ''' <summary>
    ''' Only Ctrl+wheel zooms, and only the sign of Delta matters. Marking the event handled stops
    ''' the scroll viewer from also scrolling.
    ''' </summary>
    Private Sub TemplateScrollViewer_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
        If ZoomEnabled AndAlso (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) Then
            _centerOfZoom = Mouse.GetPosition(_root)
            PerformZoom(e.Delta)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Applies the zoom to both axes and clears the pending center, which PerformZoom sets again
    ''' afterwards. When zoom is disabled, any value other than 1 is forced back to 1; that change
    ''' re-enters this handler, sees 1 and stops.
    ''' </summary>
    Private Shared Sub ZoomChangedHandler(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim au As AuroraTemplate = DirectCast(sender, AuroraTemplate)
        If au.ZoomEnabled Then
            au._scaleTransformer.ScaleX = CType(e.NewValue, Double)
            au._scaleTransformer.ScaleY = CType(e.NewValue, Double)
            au._centerOfZoom = Nothing
        Else
            If e.NewValue <> 1 Then 'Exempt from disable throw
                au.Zoom = 1
            End If
        End If
    End Sub

    '+ for zoom in, - for zoom out
    Private Sub PerformZoom(delta As Integer)
        ' Steps the current ScaleX by 0.2 and accepts the result only within 0.2 to 2.0. From 1.0,
        ' zooming in gives 1.2; from 0.2, zooming out gives 0.0, which is rejected. A ScaleX of 0
        ' is treated as a base, giving 0.2 or 1.2.
        If Not ZoomEnabled Then Exit Sub
        Dim newZoomScaleX As Double
        Dim newZoomScaleY As Double
        If _scaleTransformer.ScaleX = 0 Then
            If delta < 0 Then
                newZoomScaleX = _zoomMagnification
                newZoomScaleY = _zoomMagnification
            Else
                newZoomScaleX = 1 + _zoomMagnification
                newZoomScaleY = 1 + _zoomMagnification
            End If
        Else
            If delta < 0 Then
                newZoomScaleX = _scaleTransformer.ScaleX - _zoomMagnification
                newZoomScaleY = _scaleTransformer.ScaleY - _zoomMagnification
            Else
                newZoomScaleX = _scaleTransformer.ScaleX + _zoomMagnification
                newZoomScaleY = _scaleTransformer.ScaleY + _zoomMagnification
            End If
        End If

        If _scaleTransformer IsNot Nothing And newZoomScaleX >= _zoomMagnification And newZoomScaleX <= MaxZoomInValue Then
            'Round to correct values
            Dim zoomSetPoint = Math.Round((newZoomScaleX * 100))
            newZoomScaleX = zoomSetPoint / 100
            newZoomScaleY = zoomSetPoint / 100
            Me.Zoom = newZoomScaleX
            ' Setting Zoom cleared the center, so it is set afterwards to the viewport center in
            ' root coordinates. This replaces the mouse position stored by the wheel handler.
            Dim centerOfViewport As New Point(_templateScrollViewer.ViewportWidth / 2, _templateScrollViewer.ViewportHeight / 2)
            _centerOfZoom = _templateScrollViewer.TranslatePoint(centerOfViewport, _root)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the extent changed, meaning the scale was applied, and a center is pending.
    ''' It shifts the offsets by the distance from that center to the mouse, scaled by the
    ''' extent-to-root ratio, then clears the center.
    ''' </summary>
    Private Sub TemplateScrollViewer_ScrollChanged(sender As Object, e As System.Windows.Controls.ScrollChangedEventArgs)
        Dim offsetChanged As Boolean = If(e.ExtentHeightChange <> 0 Or e.ExtentWidthChange <> 0, True, False)
        If offsetChanged And _centerOfZoom.HasValue Then
            Dim xDelta As Double
            Dim yDelta As Double
            Dim zoomIn = e.ExtentHeightChange > 0
            Dim zoomPoint As Nullable(Of Point) = Nothing
            zoomPoint = Mouse.GetPosition(_root)
            xDelta = zoomPoint.Value.X - _centerOfZoom.Value.X
            yDelta = zoomPoint.Value.Y - _centerOfZoom.Value.Y

            ' For example, a center x of 400 and a mouse x of 500 give xDelta 100; with an extent
            ' of 1200 over an actual width of 1000, the horizontal offset grows by 120.
            Dim tempX As Double = _templateScrollViewer.HorizontalOffset + xDelta * (e.ExtentWidth / _root.ActualWidth)
            Dim tempY As Double = _templateScrollViewer.VerticalOffset + yDelta * (e.ExtentHeight / _root.ActualHeight)
            ' A NaN offset, which appears when the root has no measured size, is not applied.
            If Not (Double.IsNaN(tempX) OrElse Double.IsNaN(tempY)) Then
                _templateScrollViewer.ScrollToHorizontalOffset(tempX)
                _templateScrollViewer.ScrollToVerticalOffset(tempY)
            End If

            If Me.ReadOnly Then
                ' Read-only templates report the zoom direction, taken as inward when the extent
                ' height grew.
                RaiseEvent TemplateZoomedIn(Me, New ZoomEventArgs(zoomIn))
            End If

            _centerOfZoom = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Delete removes every selected item, each logged as a separate "Deleted" undo entry, and map
    ''' links also raise MapLinkDeleted. Plus and minus zoom, and Ctrl+Z and Ctrl+Y go straight to
    ''' stateWatcher.
    ''' </summary>
    Private Sub AuroraTemplate_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.Delete Then
            For Each item As PlaceableMapItem In _mainpulatorsContainer.Children
                'add delete for placeable map items
                If item.SelectedItem IsNot Nothing AndAlso item.SelectedItem.GetType() Is GetType(MapLink) Then
                    RaiseEvent MapLinkDeleted(Me, New MapLinkDeleteEventArgs(item.SelectedItem))
                End If

                ' One undo entry per item, so undoing a multi-item delete takes one undo per item;
                ' a label-only manipulator logs a Nothing object, which RestoreState skips.
                stateWatcher.Add(item.SelectedItem, CurrentInkCanvas, {"Deleted"}, Nothing, Nothing)

                item.DetachAndDelete()
            Next
            'clear selection and all grouped controls
            _mainpulatorsContainer.Children.Clear()
            ' The container is emptied directly rather than through ClearSelection, so no property
            ' diff is recorded for the deleted items.
            e.Handled = True
        ElseIf e.Key = Key.OemPlus Or e.Key = Key.Add Then
            Me.IncreaseZoom()
            e.Handled = True
        ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then
            Me.DecreaseZoom()
            e.Handled = True
        ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Z Then
            stateWatcher.Undo()
            e.Handled = True
        ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Y Then
            stateWatcher.Redo()
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Any property name other than CanUndo is reported as CanRedo.
    ''' </summary>
    Private Sub StateWatcherPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "CanUndo" Then
            RaisePropertyChanged(CanUndoChangedEventArgs)
        Else
            RaisePropertyChanged(CanRedoChangedEventArgs)
        End If
    End Sub

#Region "CanvasProperyConstants"
    ''' <summary>
    ''' Read by BeginDrag and ResizeCurrentItem only; there is no change callback.
    ''' </summary>
    Public Shared ReadOnly SnapToGridProperty As DependencyProperty = DependencyProperty.Register("SnapToGrid", GetType(Boolean), GetType(AuroraTemplate), New UIPropertyMetadata(False))
    ' Using a DependencyProperty as the backing store for Zoom.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ZoomProperty As DependencyProperty = DependencyProperty.Register("Zoom", GetType(Double), GetType(AuroraTemplate), New UIPropertyMetadata(1.0, AddressOf ZoomChangedHandler))

    ' Using a DependencyProperty as the backing store for Mode.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly ModeProperty As DependencyProperty = DependencyProperty.Register("Mode", GetType(EditorMode), GetType(AuroraTemplate), New UIPropertyMetadata(EditorMode.None, AddressOf ModeChangedHandler))


    ''' <summary>
    ''' No callback; NameChange is raised only by the CLR TemplateName setter, so bindings that set
    ''' this property do not raise it.
    ''' </summary>
    Public Shared ReadOnly TemplateNameProperty As DependencyProperty = DependencyProperty.Register("TemplateName", GetType(String), GetType(AuroraTemplate), New UIPropertyMetadata(""))

#End Region

#Region "INotifyPropertyChanged Implementation"
    ' Declare the PropertyChanged event.
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Create the OnPropertyChanged method to raise the event.
    Protected Sub RaisePropertyChanged(e As PropertyChangedEventArgs)
        ' Every notification in this class goes through here, using the cached event argument
        ' instances.
        RaiseEvent PropertyChanged(Me, e)
    End Sub

#End Region
End Class

' Wraps a selected canvas element in a rotatable editing control and lets the user restyle it.
' Setting SelectedItem picks a template for ink strokes or for other elements. AdjustTextElement
' then lifts a MapLabel off its InkCanvas into rootElement and moves the label's rotation onto
' this control; Detach reverses that through ApplyTransformationsToMapLabel, and DetachAndDelete
' removes the element instead. The RotateTransform created in the constructor is shared by
' RotateAngle and the change handler, which keeps status controls or the stroke angle in step.
' Context menu handlers change z-order or package the item's colours, thickness or font for the
' FormatCopied event.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PlaceableMapItem
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Variable declarations and controls"
    Friend Event FormatCopied As EventHandler(Of TextFormatEventArgs) 'used to inform the template editor to copy a control's format, it will intern propogate this event to the sources control
    ''' <summary>
    ''' Holds the element being edited. It is Nothing after Detach or DetachAndDelete.
    ''' </summary>
    Private _selectedItem As Object
    ''' <summary>
    ''' Set in AdjustTextElement and written back to the label in Detach, because the label is
    ''' forced to be hit-testable while it is being edited.
    ''' </summary>
    Private originalHitTestVisibility As Boolean   'keeps track of the controls original visiblity mode
    ''' <summary>
    ''' Must be set before AdjustTextElement, Detach or DetachAndDelete run, because each of them
    ''' reads or changes this canvas's collections.
    ''' </summary>
    Private _SelectedItemParent As System.Windows.Controls.InkCanvas 'refers to inkcanvas to which the control belongs
    Private templateEditorStyles As New ResourceDictionary() 'actual template which will present the control
    ''' <summary>
    ''' Angle kept for ink strokes only; RotateAngle returns the transform's angle for every other
    ''' item.
    ''' </summary>
    Private _rotateAngle As Double 'angle of rotation

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Built once and reused instead of being created for each notification.
    ''' </summary>
    Private CanvasLocationPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CanvasLocation") 'sent to the event handler when this control is moved
    Private RotationPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Rotation") 'sent to the event handler when this control is rotated

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths




#End Region

#Region "Properties"
    Public Property SelectedItemParent() As System.Windows.Controls.InkCanvas
        Get
            Return Me._SelectedItemParent
        End Get
        Set(ByVal value As System.Windows.Controls.InkCanvas)
            _SelectedItemParent = value
        End Set
    End Property

    'which control should currently be active?
    Friend Property SelectedItem() As Object
        Get
            Return Me._selectedItem
        End Get
        Set(ByVal value As Object)
            ' A Stroke gets the ink template with a 1-unit minimum size and a disabled context
            ' menu. Any other item gets the general template, and AdjustStatusIndicatorControls
            ' applies the current rotation or minimum size to it straight away.
            Me._selectedItem = value
            If (value.GetType() Is GetType(Windows.Ink.Stroke)) Then
                Me.Template = DirectCast(templateEditorStyles.Item("PlacableInkItemTemplate"), System.Windows.Controls.ControlTemplate)
                Me.MinHeight = 1
                Me.MinWidth = 1
                Me.ContextMenu.IsEnabled = False
            Else
                Me.Template = DirectCast(templateEditorStyles.Item("PlacableItemTemplate"), System.Windows.Controls.ControlTemplate)
                Me.AdjustStatusIndicatorControls()
                Me.ContextMenu.IsEnabled = True
            End If
        End Set
    End Property

    Friend ReadOnly Property SelectedMapLabel() As MapLabel
        Get
            ' Returns Nothing when rootElement holds no child or a child that isn't a MapLabel.
            Return TryCast(Me.rootElement.Child, MapLabel)
        End Get
    End Property

    Friend Property RotateAngle() As Double
        Get
            If (TypeOf (Me.SelectedItem) Is System.Windows.Ink.Stroke) Then
                Return Me._rotateAngle
            Else
                ' Depends on the constructor having set RenderTransform to a RotateTransform; any
                ' other transform makes this cast throw.
                Return DirectCast(Me.RenderTransform, System.Windows.Media.RotateTransform).Angle
            End If
        End Get
        Set(ByVal value As Double)
            DirectCast(Me.RenderTransform, System.Windows.Media.RotateTransform).Angle = value
            If (TypeOf (Me.SelectedItem) Is System.Windows.Ink.Stroke) Then
                Me._rotateAngle = value
            End If
        End Set
    End Property
#End Region

#Region "Public Methods"
    'necessary for adjusting the textContent element.
    Sub AdjustTextElement()
        ' Does nothing unless a MapLabel is selected. The label leaves the canvas and becomes
        ' rootElement's child, so it moves and rotates with this control until Detach puts it
        ' back.
        If (_selectedItem IsNot Nothing AndAlso _selectedItem.GetType() Is GetType(MapLabel)) Then
            SelectedItemParent.Children.Remove(_selectedItem)
            DirectCast(_selectedItem, MapLabel).EnterSelectMode()
            rootElement.Child = _selectedItem
            rootElement.IsHitTestVisible = True
            ' Saves the hit-test setting the label had before it is forced to True, so Detach can
            ' restore it.
            originalHitTestVisibility = rootElement.Child.IsHitTestVisible
            rootElement.Child.IsHitTestVisible = True

            ' A label without a RotateTransform is given one centred on itself, so the cast below
            ' can't fail.
            If _selectedItem.RenderTransform Is Nothing Or _selectedItem.RenderTransform.GetType IsNot GetType(Windows.Media.RotateTransform) Then
                _selectedItem.RenderTransform = New Windows.Media.RotateTransform
                _selectedItem.RenderTransformOrigin = New Windows.Point(0.5, 0.5)
            End If
            ' Moves the rotation from the label to this control. For example, a label at 30
            ' degrees leaves this control at 30 and the label at 0, so the angle isn't applied
            ' twice.
            RotateAngle = DirectCast(_selectedItem.RenderTransform, System.Windows.Media.RotateTransform).Angle
            DirectCast(_selectedItem.RenderTransform, System.Windows.Media.RotateTransform).Angle = 0

            ' Clearing the fixed size lets the label size itself to its content inside
            ' rootElement.
            _selectedItem.SetValue(WidthProperty, DependencyProperty.UnsetValue)
            _selectedItem.SetValue(HeightProperty, DependencyProperty.UnsetValue)
        End If
    End Sub

    ''' <summary>
    ''' Removes children from the canvas, and disposes of selectedItem
    ''' </summary>
    Public Sub Detach()
        ' For a MapLabel this reverses AdjustTextElement. The transform has to be applied and the
        ' canvas position read while rootElement still holds the label and SelectedItemParent is
        ' still set, because both are cleared below.
        If rootElement.Child IsNot Nothing AndAlso rootElement.Child.GetType() Is GetType(MapLabel) Then
            Me.ApplyTransformationsToMapLabel()
            Dim mapLabelObject As MapLabel = DirectCast(rootElement.Child, MapLabel)
            mapLabelObject.IsHitTestVisible = Me.originalHitTestVisibility
            Me.rootElement.Child = Nothing
            Me.SelectedItemParent.Children.Add(mapLabelObject)
        End If
        ' Any child left in rootElement gets its saved hit-test setting back. Once a label has
        ' been moved out, the child is Nothing and this step is skipped.
        If (Me.rootElement.Child IsNot Nothing) Then Me.rootElement.Child.IsHitTestVisible = Me.originalHitTestVisibility
        Me._rotateAngle = 0
        Me.SelectedItemParent = Nothing
        Me._selectedItem = Nothing
        Me.Template = Nothing
    End Sub

    Protected Friend Sub ApplyTransformationsToMapLabel()
        ' Requires rootElement.Child to be a MapLabel and SelectedItemParent to be set; otherwise
        ' the cast or TranslatePoint fails.
        Dim mapLabelObject As MapLabel = DirectCast(rootElement.Child, MapLabel)
        mapLabelObject.LeaveSelectMode()
        ' The angle is read before this control's rotation is reset to 0, so it can be passed on
        ' to the label.
        Dim angle As Double = Me.RotateAngle
        Me.RotateAngle = 0
        If mapLabelObject.RenderTransform Is Nothing Or mapLabelObject.RenderTransform.GetType IsNot GetType(Windows.Media.RotateTransform) Then
            mapLabelObject.RenderTransform = New Windows.Media.RotateTransform
            mapLabelObject.RenderTransformOrigin = New Windows.Point(0.5, 0.5)
        End If
        DirectCast(mapLabelObject.RenderTransform, System.Windows.Media.RotateTransform).Angle = angle
        Dim pointLocation As New Windows.Point(0, 0)
        ' Converts rootElement's top-left corner into canvas coordinates and uses it as the
        ' label's InkCanvas position once it returns to the canvas.
        pointLocation = Me.rootElement.TranslatePoint(pointLocation, Me.SelectedItemParent)
        System.Windows.Controls.InkCanvas.SetLeft(mapLabelObject, pointLocation.X)
        System.Windows.Controls.InkCanvas.SetTop(mapLabelObject, pointLocation.Y)
    End Sub

    ''' <summary>
    ''' Remove children from the Canvas, and finally dispose of selectedItem and remove references.
    ''' </summary>
    Public Sub DetachAndDelete()
        ' Falls back to rootElement's child when no item is selected. Strokes live in the canvas's
        ' Strokes collection and other elements in Children, so each kind is removed from its own
        ' collection.
        Dim controlledElement As Object = GetControlledElement()
        If (controlledElement.GetType() IsNot GetType(Windows.Ink.Stroke)) Then
            Me.SelectedItemParent.Children.Remove(controlledElement)
        Else
            Me.SelectedItemParent.Strokes.Remove(controlledElement)
        End If
        ' A MapLabel that was moved into rootElement is dropped from there too, so no reference to
        ' the deleted label stays on this control.
        If (Me.rootElement.Child IsNot Nothing AndAlso Me.rootElement.Child.GetType() Is GetType(MapLabel)) Then Me.rootElement.Child = Nothing
        Me.SelectedItemParent = Nothing
        Me._selectedItem = Nothing
        Me._rotateAngle = 0
        Me.Template = Nothing
    End Sub

    Sub New()
        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.RenderTransform = New System.Windows.Media.RotateTransform
        Me.RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
        Me.MinHeight = 5
        Me.Width = 5
        ' Both templates chosen in the SelectedItem setter are looked up in this dictionary by
        ' key.
        Me.templateEditorStyles.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")
        ' Every change of angle on the shared transform runs AdjustStatusIndicatorControls.
        AddHandler Me.RenderTransform.Changed, AddressOf Me.OnOrientationChanged
    End Sub

    Private Function GetControlledElement() As Object
        If Me._selectedItem Is Nothing Then
            Return Me.rootElement.Child
        Else
            Return Me._selectedItem
        End If
    End Function

    Private Sub OnOrientationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.AdjustStatusIndicatorControls()
    End Sub

    Private Sub AdjustStatusIndicatorControls()
        ' An AuroraDeviceStatus item gets the control's current angle; any other non-stroke item
        ' gets a 2-unit minimum size. For a stroke, the current angle is added to _rotateAngle
        ' instead.
        If Not (TypeOf (Me.SelectedItem) Is System.Windows.Ink.Stroke) Then
            Dim deviceStatus As AuroraDeviceStatus = TryCast(Me.SelectedItem, AuroraDeviceStatus)
            If Not (deviceStatus Is Nothing) Then
                deviceStatus.ChangeRotation(DirectCast(Me.RenderTransform, System.Windows.Media.RotateTransform).Angle)
            Else
                Me.MinHeight = 2
                Me.MinWidth = 2
            End If
        Else
            Me._rotateAngle += DirectCast(Me.RenderTransform, System.Windows.Media.RotateTransform).Angle
        End If
    End Sub

#Disable Warning BC42301 ' XML comment block must be immediately preceded by a language construct
#End Region


#Region "On click methods"
    Private Sub bringForward_Click(sender As Object, e As RoutedEventArgs)
        If (Not TypeOf (Me.SelectedItem) Is Windows.Ink.Stroke) Then
            ' ZIndex comes back as Object, and the late-bound addition works on it. An item with
            ' the default index 0 moves to 1 here, or to -1 in moveBack_Click. Strokes are skipped
            ' because they aren't elements with a ZIndex.
            Dim zIndex = Me.SelectedItem.GetValue(Canvas.ZIndexProperty)
            zIndex += 1
            Me.SelectedItem.SetValue(Canvas.ZIndexProperty, zIndex)
        End If
    End Sub

    Private Sub moveBack_Click(sender As Object, e As RoutedEventArgs)
        If (Not TypeOf (Me.SelectedItem) Is Windows.Ink.Stroke) Then
            Dim zIndex = Me.SelectedItem.GetValue(Canvas.ZIndexProperty)
            zIndex -= 1
            Me.SelectedItem.SetValue(Canvas.ZIndexProperty, zIndex)
        End If
    End Sub

    Private Sub copyFormat_Click(sender As Object, e As RoutedEventArgs)
        ' Only strokes, shapes, content controls and MapLabels have a format that can be copied;
        ' for anything else no event is raised.
        If Me.SelectedItem IsNot Nothing AndAlso
            (TypeOf Me.SelectedItem Is Windows.Ink.Stroke Or
            TypeOf Me.SelectedItem Is Windows.Shapes.Shape Or
            Me.SelectedItem.GetType().IsSubclassOf(GetType(Windows.Shapes.Shape)) Or
            TypeOf Me.SelectedItem Is Windows.Controls.ContentControl Or
            TypeOf Me.SelectedItem Is MapLabel) Then

            Dim eventArgs As New TextFormatEventArgs

            If (TypeOf Me.SelectedItem Is Windows.Ink.Stroke) Then
                eventArgs.Color1 = New System.Windows.Media.SolidColorBrush(DirectCast(Me.SelectedItem, Windows.Ink.Stroke).DrawingAttributes.Color)
                ' A stroke's line thickness is taken from the height of its drawing attributes.
                eventArgs.LineThickness = DirectCast(Me.SelectedItem, Windows.Ink.Stroke).DrawingAttributes.Height

            ElseIf Me.SelectedItem.GetType() Is GetType(Windows.Shapes.Shape) Or Me.SelectedItem.GetType().IsSubclassOf(GetType(Windows.Shapes.Shape)) Then
                eventArgs.Color1 = DirectCast(Me.SelectedItem, Windows.Shapes.Shape).Stroke
                eventArgs.Color2 = DirectCast(Me.SelectedItem, Windows.Shapes.Shape).Fill
                eventArgs.LineThickness = DirectCast(Me.SelectedItem, Windows.Shapes.Shape).StrokeThickness

            ElseIf (TypeOf Me.SelectedItem Is MapLink) Then
                Dim link As Windows.Controls.ContentControl = DirectCast(Me.SelectedItem, Windows.Controls.ContentControl)
                Dim lineShape As Windows.Shapes.Shape = DirectCast(link.Content, Windows.Shapes.Shape)
                eventArgs.Color1 = lineShape.Stroke
                eventArgs.Color2 = lineShape.Fill
                eventArgs.LineThickness = lineShape.StrokeThickness

            ElseIf TypeOf Me.SelectedItem Is Windows.Controls.ContentControl Then
                eventArgs.Color1 = DirectCast(Me.SelectedItem, Windows.Controls.ContentControl).Foreground
                eventArgs.FontSize = DirectCast(Me.SelectedItem, Windows.Controls.ContentControl).FontSize
                eventArgs.FontFamily = DirectCast(Me.SelectedItem, Windows.Controls.ContentControl).FontFamily
                eventArgs.FontWeight = DirectCast(Me.SelectedItem, Windows.Controls.ContentControl).FontWeight
                eventArgs.FontStyle = DirectCast(Me.SelectedItem, Windows.Controls.ContentControl).FontStyle
                ' TextOnlyElements marks the font-based formats, as opposed to the stroke, fill
                ' and thickness formats of the branches above.
                eventArgs.TextOnlyElements = True
            ElseIf (TypeOf Me.SelectedItem Is MapLabel) Then
                eventArgs.Color1 = DirectCast(Me.SelectedItem, MapLabel).Foreground
                eventArgs.FontSize = DirectCast(Me.SelectedItem, MapLabel).FontSize
                eventArgs.FontFamily = DirectCast(Me.SelectedItem, MapLabel).FontFamily
                eventArgs.FontWeight = DirectCast(Me.SelectedItem, MapLabel).FontWeight
                eventArgs.FontStyle = DirectCast(Me.SelectedItem, MapLabel).FontStyle
                eventArgs.TextOnlyElements = True
            End If

            ' The event is raised even when the item is a MapLabel that no branch above matched,
            ' in which case the arguments carry only their default values.
            RaiseEvent FormatCopied(Me, eventArgs)
        End If
    End Sub

#End Region

End Class

''' <summary>
''' Carries a copied format. Color1 holds the stroke colour of shapes and strokes or the foreground
''' of text, and Color2 holds the fill of shapes.
''' </summary>
Public Class TextFormatEventArgs
    Inherits EventArgs

    Public Property FontFamily As Windows.Media.FontFamily
    Public Property FontSize As Double
    Public Property Color1 As Media.SolidColorBrush
    Public Property Color2 As Media.SolidColorBrush
    Public Property FontWeight As System.Windows.FontWeight
    Public Property FontStyle As System.Windows.FontStyle
    Public Property LineThickness As Double
    Public Property TextOnlyElements As Boolean

    Public Sub New()

    End Sub

    ''' <summary>
    ''' LineThickness and TextOnlyElements are not set here, so they keep their defaults of 0 and
    ''' False.
    ''' </summary>
    Public Sub New(ByVal font As Windows.Media.FontFamily, ByVal size As Double, ByVal colour1 As System.Windows.Media.SolidColorBrush, ByVal colour2 As System.Windows.Media.SolidColorBrush,
                   ByVal fweight As System.Windows.FontWeight, ByVal fstyle As System.Windows.FontStyle)
        Me.FontFamily = font
        Me.FontSize = size
        Me.Color1 = colour1
        Me.Color2 = colour2
        Me.FontWeight = fweight
        Me.FontStyle = fstyle
    End Sub
End Class

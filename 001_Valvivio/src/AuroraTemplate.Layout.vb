Imports System.IO
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports System.Xml.Serialization
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Barcode

''' <summary>
''' The parts both templates share: placing and drawing with the mouse, and writing the layers to a
''' template's Contents (a SerializableTemplate) and reading them back.
''' </summary>
Partial Public MustInherit Class AuroraTemplate

    ''' <summary>
    ''' The canvases in drawing order. The device layer is there only on maps.
    ''' </summary>
    Protected ReadOnly Property Layers As IEnumerable(Of InkCanvas)
        Get
            Return {_backgroundLayer, _deviceLayer, _textLayer}.Where(Function(l) l IsNot Nothing)
        End Get
    End Property

    Protected ReadOnly Property BackgroundLayer As InkCanvas
        Get
            Return _backgroundLayer
        End Get
    End Property

    Protected ReadOnly Property DeviceLayer As InkCanvas
        Get
            Return _deviceLayer
        End Get
    End Property

    Protected ReadOnly Property TextLayer As InkCanvas
        Get
            Return _textLayer
        End Get
    End Property

#Region "Placement"

    ''' <summary>
    ''' The item a placing mode puts down at the mouse, sized afterwards by the drag. Nothing for
    ''' the modes that draw strokes or place nothing.
    ''' </summary>
    Protected Overridable Function CreateItemForMode(ByVal editorMode As EditorMode) As FrameworkElement
        Select Case editorMode
            Case EditorMode.SquarePlacement
                Dim r As New Rectangle
                SetShapeAttributes(r)
                Return r
            Case EditorMode.CirclePlacement
                Dim c As New Ellipse
                SetShapeAttributes(c)
                Return c
            Case EditorMode.TrianglePlacement
                Dim t As New Polygon
                t.Points = New PointCollection({New Point(0, 1), New Point(0.5, 0), New Point(1, 1)})
                SetShapeAttributes(t)
                Return t
            Case EditorMode.LabelPlacement
                Dim l As New MapLabel
                l.ForegroundColor = Color1
                l.FontFamily = SelectedFontFamily
                l.FontSize = SelectedFontSize
                l.FontWeight = SelectedFontWeight
                l.FontStyle = SelectedFontStyle
                l.HorizontalContentAlignment = HorizontalTextAlignment
                l.VerticalContentAlignment = VerticalTextAlignment
                Return l
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Left button down: puts the mode's item on the current layer at the mouse and starts the drag
    ''' that sizes it; the line modes start their stroke instead.
    ''' </summary>
    Protected Sub BeginPlacement()
        If Me.ReadOnly OrElse CurrentInkCanvas Is Nothing Then Exit Sub
        mouseIsDown = True

        Dim item As FrameworkElement = CreateItemForMode(Mode)
        If item IsNot Nothing Then
            Dim position As Point = Mouse.GetPosition(CurrentInkCanvas)
            item.RenderTransformOrigin = New Point(0.5, 0.5)
            CurrentInkCanvas.Children.Add(item)
            InkCanvas.SetLeft(item, position.X)
            InkCanvas.SetTop(item, position.Y)
            _itemBeingResized = item
            BeginDrag()
        ElseIf Mode = EditorMode.LineMode OrElse Mode = EditorMode.ContinuousLine Then
            _itemBeingResized = Nothing
            BeginDrag()
        End If
    End Sub

    ''' <summary>
    ''' Mouse move: sizes the item being placed, or moves the free end of the line. A continuous
    ''' line follows the mouse between clicks too.
    ''' </summary>
    Protected Sub ContinuePlacement()
        If Not _draggingMode Then Exit Sub
        If Not (mouseIsDown OrElse Mode = EditorMode.ContinuousLine) Then Exit Sub

        ResizeCurrentItem()
        If st IsNot Nothing AndAlso Not CurrentInkCanvas.Strokes.Contains(st) Then
            CurrentInkCanvas.Strokes.Add(st)
        End If
    End Sub

    ''' <summary>
    ''' Left button up: a placed item or a straight line becomes one undo step. A continuous line
    ''' fixes its point and goes on; it is recorded when the mode changes.
    ''' </summary>
    Protected Sub EndPlacement()
        mouseIsDown = False
        If Not _draggingMode Then Exit Sub

        Select Case Mode
            Case EditorMode.LineMode
                If st IsNot Nothing Then
                    If Not CurrentInkCanvas.Strokes.Contains(st) Then CurrentInkCanvas.Strokes.Add(st)
                    stateWatcher.Add(st, CurrentInkCanvas, {"Created"}, Nothing, Nothing)
                End If
                st = Nothing
                _draggingMode = False
            Case EditorMode.ContinuousLine
                If st IsNot Nothing Then
                    If Not CurrentInkCanvas.Strokes.Contains(st) Then CurrentInkCanvas.Strokes.Add(st)
                    _continuousLineCount = st.StylusPoints.Count
                End If
            Case Else
                If _itemBeingResized IsNot Nothing Then
                    If AcceptPlacedItem(DirectCast(_itemBeingResized, FrameworkElement)) Then
                        stateWatcher.Add(_itemBeingResized, CurrentInkCanvas, {"Created"}, Nothing, Nothing)
                    Else
                        CurrentInkCanvas.Children.Remove(DirectCast(_itemBeingResized, UIElement))
                    End If
                End If
                _itemBeingResized = Nothing
                _draggingMode = False
        End Select
    End Sub

    ''' <summary>
    ''' Asked once an item has been drawn: False takes it off again (a map link with no map
    ''' chosen, a barcode with no options).
    ''' </summary>
    Protected Overridable Function AcceptPlacedItem(ByVal item As FrameworkElement) As Boolean
        Return item IsNot Nothing
    End Function

    ''' <summary>
    ''' Adds an element at a point of a layer as one undo step (drops and device placement).
    ''' </summary>
    Protected Sub PlaceElement(ByVal element As FrameworkElement, ByVal layer As InkCanvas, ByVal position As Point)
        element.RenderTransformOrigin = New Point(0.5, 0.5)
        layer.Children.Add(element)
        InkCanvas.SetLeft(element, position.X)
        InkCanvas.SetTop(element, position.Y)
        stateWatcher.Add(element, layer, {"Created"}, Nothing, Nothing)
    End Sub

#End Region

#Region "Serialization"

    ''' <summary>
    ''' Writes every layer into a SerializableTemplate. Pictures placed on the template are kept in
    ''' its Images, and their items name the image by ID; images no longer shown leave the template.
    ''' </summary>
    Protected Function SerializeLayers(ByVal owner As Template, ByVal unit As Enums.MeasurementUnit, ByVal templateType As Enums.CardTemplateType) As Byte()
        ClearSelection()

        Dim layout As New SerializableTemplate
        layout.Unit = unit
        layout.CardTemplateType = templateType

        Dim brush As SolidColorBrush = TryCast(BackgroundBrush, SolidColorBrush)
        If brush IsNot Nothing Then layout.BackgroundColor = brush.Color

        Dim usedImages As New List(Of ValvivioImage)
        If owner.BackgroundImage IsNot Nothing Then usedImages.Add(owner.BackgroundImage)

        For Each layer As InkCanvas In Layers
            For Each element As FrameworkElement In layer.Children.OfType(Of FrameworkElement)()
                If TypeOf element Is TemplateImage Then
                    Dim picture As ValvivioImage = ImageOf(owner, DirectCast(element, TemplateImage))
                    usedImages.Add(picture)
                    layout.MapItems.Add(New TemplateItem(element, picture.ID))
                Else
                    layout.MapItems.Add(New TemplateItem(element))
                End If
            Next
        Next

        If _backgroundLayer.Strokes.Count > 0 Then
            Using ms As New MemoryStream()
                _backgroundLayer.Strokes.Save(ms)
                layout.SerializedBackground = Convert.ToBase64String(ms.ToArray())
            End Using
        End If

        For Each picture As ValvivioImage In owner.Images.ToList()
            If Not usedImages.Contains(picture) Then owner.Images.Remove(picture)
        Next

        Dim serializer As New XmlSerializer(GetType(SerializableTemplate))
        Using writer As New MemoryStream()
            serializer.Serialize(writer, layout)
            Return writer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The template's image for a placed picture: the one it was loaded from, or a new PNG image of
    ''' the template for a picture placed since.
    ''' </summary>
    Private Shared Function ImageOf(ByVal owner As Template, ByVal element As TemplateImage) As ValvivioImage
        Dim picture As ValvivioImage = TryCast(element.Tag, ValvivioImage)
        If picture IsNot Nothing AndAlso owner.Images.Contains(picture) Then Return picture

        Dim encoder As New PngBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(DirectCast(element.Source, BitmapSource)))
        Using ms As New MemoryStream()
            encoder.Save(ms)
            picture = New ValvivioImage(owner, ms.ToArray(), Enums.ImageType.Template, Enums.ImageExtension.png)
        End Using
        owner.Images.Add(picture)
        element.Tag = picture
        Return picture
    End Function

    ''' <summary>
    ''' Reads a template's Contents back onto the layers. Returns Nothing when there are none.
    ''' </summary>
    Protected Function DeserializeLayers(ByVal owner As Template) As SerializableTemplate
        If owner Is Nothing OrElse owner.Contents Is Nothing OrElse owner.Contents.Length = 0 Then Return Nothing

        Dim layout As SerializableTemplate
        Dim serializer As New XmlSerializer(GetType(SerializableTemplate))
        Using reader As New MemoryStream(owner.Contents)
            layout = DirectCast(serializer.Deserialize(reader), SerializableTemplate)
        End Using

        If Not String.IsNullOrEmpty(layout.SerializedBackground) Then
            Using ms As New MemoryStream(Convert.FromBase64String(layout.SerializedBackground))
                _backgroundLayer.Strokes.Add(New StrokeCollection(ms))
            End Using
        End If

        For Each item As TemplateItem In layout.MapItems
            Dim layer As InkCanvas = Nothing
            Dim element As FrameworkElement = CreateElement(owner, item, layer)
            If element Is Nothing OrElse layer Is Nothing Then Continue For

            If item.Height > 0 Then element.Height = item.Height
            If item.Width > 0 Then element.Width = item.Width
            element.RenderTransformOrigin = New Point(0.5, 0.5)
            element.RenderTransform = New RotateTransform(item.Rotation)
            element.SetValue(System.Windows.Controls.Panel.ZIndexProperty, item.ZIndex)
            layer.Children.Add(element)
            InkCanvas.SetLeft(element, item.CanvasLocation.X)
            InkCanvas.SetTop(element, item.CanvasLocation.Y)
            If TypeOf element Is AuroraDeviceStatus Then
                DirectCast(element, AuroraDeviceStatus).ChangeRotation(item.Rotation)
            End If
        Next

        Return layout
    End Function

    ''' <summary>
    ''' Rebuilds one saved item and names the layer it goes on. The templates add their own kinds
    ''' (devices and links on maps, fields and barcodes on cards) and hand the rest back here.
    ''' </summary>
    Protected Overridable Function CreateElement(ByVal owner As Template, ByVal item As TemplateItem, ByRef layer As InkCanvas) As FrameworkElement
        Select Case item.ContentType
            Case GetType(MapLabel).Name
                Dim label As New MapLabel
                label.Content = item.Content
                label.ForegroundColor = item.Foreground
                ApplyFont(label, item)
                label.TargetTemplateType = item.TargetCardTemplateType
                label.UsedToLabelCredentialInfo = item.UsedToLabelCredentialInfo
                label.ReadOnly = Me.ReadOnly
                layer = _textLayer
                Return label

            Case GetType(TemplateImage).Name, GetType(Image).Name
                Dim picture As ValvivioImage = owner.Images.FirstOrDefault(Function(i) i.ID = item.DeviceID)
                If picture Is Nothing OrElse picture.Image Is Nothing Then Return Nothing
                Dim ti As New TemplateImage
                ti.Source = ImageSourceConverter.ImageFromBytes(picture.Image)
                ti.Stretch = Stretch.Fill
                ti.Extension = picture.Extension
                ti.Tag = picture
                layer = _backgroundLayer
                Return ti
        End Select

        If Not String.IsNullOrEmpty(item.BarcodeType) Then
            Dim barcode As FrameworkElement = CreateBarcode(item)
            layer = _backgroundLayer
            Return barcode
        End If

        If String.IsNullOrEmpty(item.Content) Then Return Nothing
        Dim saved As Object = XamlReader.Parse(item.Content)
        If TypeOf saved Is Shape Then
            layer = _backgroundLayer
        Else
            layer = _textLayer
        End If
        Return TryCast(saved, FrameworkElement)
    End Function

    ''' <summary>
    ''' A saved barcode: the PDF417 and QR controls stand alone, the linear ones sit in a
    ''' ValvivioBarcode. Their text is "flag~field IDs", as the barcode options give it.
    ''' </summary>
    Private Shared Function CreateBarcode(ByVal item As TemplateItem) As FrameworkElement
        Dim text As String = String.Format("{0}~{1}", item.IsSiteBarcodeOptFieldIDs, item.BarcodeOptFieldIDs)
        Dim result As FrameworkElement

        Select Case item.BarcodeType
            Case GetType(RadBarcodePDF417).Name
                Dim pdf As New RadBarcodePDF417
                pdf.Text = text
                result = pdf
            Case GetType(RadBarcodeQR).Name
                Dim qr As New RadBarcodeQR
                qr.Version = item.BarcodeVersion
                qr.Text = text
                result = qr
            Case Else
                Dim barcodeType As Type = GetType(RadBarcodeQR).Assembly.GetType("Telerik.Windows.Controls." & item.BarcodeType)
                If barcodeType Is Nothing Then Return Nothing
                Dim linear As BarcodeBase = DirectCast(Activator.CreateInstance(barcodeType), BarcodeBase)
                linear.Text = item.Content
                linear.RenderChecksum = item.RenderChecksum
                linear.ShowChecksum = item.ShowChecksum
                linear.Foreground = New SolidColorBrush(item.Foreground)
                linear.Background = New SolidColorBrush(item.Background)
                result = New ValvivioBarcode(item.IsSiteBarcodeOptFieldIDs, item.BarcodeOptFieldIDs, linear, item.HideBarCodeText)
        End Select

        DirectCast(result, Control).Foreground = New SolidColorBrush(item.Foreground)
        DirectCast(result, Control).Background = New SolidColorBrush(item.Background)
        Return result
    End Function

    ''' <summary>
    ''' Font, colour and alignment of a saved text item.
    ''' </summary>
    Protected Shared Sub ApplyFont(ByVal control As Control, ByVal item As TemplateItem)
        If item.FontSize > 0 Then control.FontSize = item.FontSize
        control.FontFamily = item.SelectedFontFamily
        control.FontWeight = item.SelectedFontWeight
        control.FontStyle = item.SelectedFontStyle
        control.HorizontalContentAlignment = item.HorizontalTextAlignment
        control.VerticalContentAlignment = item.VerticalTextAlignment
        If TypeOf control IsNot MapLabel Then control.Foreground = New SolidColorBrush(item.Foreground)
    End Sub

    ''' <summary>
    ''' Empties the layers and shows the saved background (image, fill colour), ready for
    ''' DeserializeLayers.
    ''' </summary>
    Protected Sub ShowBackground(ByVal owner As Template, ByVal layout As SerializableTemplate)
        Dim picture As ValvivioImage = If(owner Is Nothing, Nothing, owner.BackgroundImage)
        If picture IsNot Nothing AndAlso picture.Image IsNot Nothing Then
            TemplateBackground = picture.Image
            TemplateBackgroundExtension = picture.Extension
        ElseIf layout IsNot Nothing AndAlso layout.BackgroundColor.A > 0 Then
            BackgroundBrush = New SolidColorBrush(layout.BackgroundColor)
        End If
    End Sub

    ''' <summary>
    ''' Saves the shown background image as the template's BackgroundImage when it changed.
    ''' </summary>
    Protected Sub StoreBackground(ByVal owner As Template)
        Dim current As ValvivioImage = owner.BackgroundImage
        If _background Is Nothing Then
            If current IsNot Nothing Then
                owner.BackgroundImage = Nothing
                owner.Images.Remove(current)
            End If
        ElseIf current Is Nothing OrElse current.Image IsNot _background Then
            Dim ext As Enums.ImageExtension = If(TemplateBackgroundExtension.HasValue, TemplateBackgroundExtension.Value, Enums.ImageExtension.png)
            Dim picture As New ValvivioImage(owner, _background, Enums.ImageType.Template, ext)
            owner.BackgroundImage = picture
            If current IsNot Nothing Then owner.Images.Remove(current)
        End If
    End Sub

#End Region

End Class

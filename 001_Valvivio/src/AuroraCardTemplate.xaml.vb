Imports System.ComponentModel
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Barcode
Imports Valvivio.Enums

''' <summary>
''' A card template: the card editor's surface (theCardTemplate) and, read-only and filled with a
''' person's data, the card the print preview prints. Fields, labels and texts sit on the text layer;
''' shapes, lines, pictures, the person's photo and barcodes on the background layer. The card's
''' size is kept in inches and drawn at 96 units to the inch.
''' </summary>
Partial Public Class AuroraCardTemplate

    Private _cardTemplate As CardTemplate
    Private _unit As MeasurementUnit = MeasurementUnit.Inches
    Private _loadedUnit As MeasurementUnit = MeasurementUnit.Inches

    ''' <summary>
    ''' WPF units to the inch.
    ''' </summary>
    Friend Const UnitsPerInch As Double = 96.0

    Private Shared ReadOnly CardTemplateChangedEventArgs As New PropertyChangedEventArgs("CardTemplate")
    Private Shared ReadOnly CardTemplateTypeChangedEventArgs As New PropertyChangedEventArgs("CardTemplateType")
    Private Shared ReadOnly UnitChangedEventArgs As New PropertyChangedEventArgs("Unit")
    Private Shared ReadOnly HeightChangedEventArgs As New PropertyChangedEventArgs("Height")
    Private Shared ReadOnly WidthChangedEventArgs As New PropertyChangedEventArgs("Width")

    Public Sub New()
        InitializeComponent()
        Initalize(TemplateRoot, BackgroundInkCanvas, TextInkCanvas, ManipulatorsContainer, TemplateScrollViewer, RootScaleTransform)

        AddHandler TemplateRoot.MouseLeftButtonDown, AddressOf TemplateRoot_MouseLeftButtonDown
        AddHandler TemplateRoot.MouseMove, AddressOf TemplateRoot_MouseMove
        AddHandler TemplateRoot.MouseLeftButtonUp, AddressOf TemplateRoot_MouseLeftButtonUp
        AddHandler TemplateRoot.Drop, AddressOf TemplateRoot_Drop
        ShowSize()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' The card template shown, or Nothing.
    ''' </summary>
    Public ReadOnly Property CardTemplate As CardTemplate
        Get
            Return _cardTemplate
        End Get
    End Property

    ''' <summary>
    ''' The card's layout type (card, reader or visitor layout). Changing it leaves items of the old
    ''' layout on the card until CleanupTemplateType takes them off.
    ''' </summary>
    Public Property CardTemplateType As CardTemplateType
        Get
            Return If(_cardTemplate Is Nothing, CardTemplateType.Global, _cardTemplate.CardTemplateType)
        End Get
        Set(value As CardTemplateType)
            If _cardTemplate Is Nothing OrElse _cardTemplate.CardTemplateType = value Then Exit Property
            stateWatcher.Add(_cardTemplate, Nothing, {"CardTemplateType"}, {_cardTemplate.CardTemplateType}, {value})
            _cardTemplate.CardTemplateType = value
            RaisePropertyChanged(CardTemplateTypeChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The card's height in inches.
    ''' </summary>
    Public ReadOnly Property CardHeight As Double
        Get
            Return If(_cardTemplate Is Nothing, 0, _cardTemplate.Height)
        End Get
    End Property

    ''' <summary>
    ''' The card's width in inches.
    ''' </summary>
    Public ReadOnly Property CardWidth As Double
        Get
            Return If(_cardTemplate Is Nothing, 0, _cardTemplate.Width)
        End Get
    End Property

    ''' <summary>
    ''' The unit the editor shows the size in; saved with the layout.
    ''' </summary>
    Public ReadOnly Property Unit As MeasurementUnit
        Get
            Return _unit
        End Get
    End Property

    ''' <summary>
    ''' True while the card template has edits that are not saved.
    ''' </summary>
    Public ReadOnly Property ChangesWereMade As Boolean
        Get
            Return _cardTemplate IsNot Nothing AndAlso (CanUndo OrElse _cardTemplate.WasModified OrElse _unit <> _loadedUnit)
        End Get
    End Property

#End Region

#Region "Loading and saving"

    ''' <summary>
    ''' Shows a card template, or an empty surface for Nothing. The undo history starts empty.
    ''' </summary>
    Public Sub Load(ByVal template As CardTemplate)
        ' A read-only template takes no background, so the read-only state is lifted while the
        ' card is built.
        Dim wasReadOnly As Boolean = Me.ReadOnly
        If wasReadOnly Then Me.ReadOnly = False

        ClearTemplate()
        _cardTemplate = template
        _unit = MeasurementUnit.Inches

        If _cardTemplate IsNot Nothing Then
            Dim layout As SerializableTemplate = DeserializeLayers(_cardTemplate)
            If layout IsNot Nothing Then _unit = layout.Unit
            _loadedUnit = _unit
            ShowBackground(_cardTemplate, layout)
            If _cardTemplate.BackgroundImage Is Nothing AndAlso (layout Is Nothing OrElse layout.BackgroundColor.A = 0) Then
                BackgroundBrush = Brushes.White
            End If
            TemplateName = _cardTemplate.Name
        Else
            TemplateName = String.Empty
        End If
        ShowSize()

        If wasReadOnly Then
            Me.ReadOnly = True
            For Each label As MapLabel In TextLayer.Children.OfType(Of MapLabel)()
                label.ReadOnly = True
            Next
        End If

        stateWatcher.Clear()
        RaisePropertyChanged(CardTemplateChangedEventArgs)
        RaisePropertyChanged(CardTemplateTypeChangedEventArgs)
        RaisePropertyChanged(UnitChangedEventArgs)
        RaisePropertyChanged(HeightChangedEventArgs)
        RaisePropertyChanged(WidthChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Writes the layers, unit, type and background picture into the card template and saves it.
    ''' </summary>
    Public Sub Save()
        If _cardTemplate Is Nothing Then Exit Sub
        StoreBackground(_cardTemplate)
        _cardTemplate.Contents = SerializeLayers(_cardTemplate, _unit, _cardTemplate.CardTemplateType)
        _cardTemplate.Save()
        _loadedUnit = _unit
        stateWatcher.Clear()
    End Sub

    ''' <summary>
    ''' Drops the unsaved edits; a card template never saved leaves the surface.
    ''' </summary>
    Public Sub RejectChanges()
        If _cardTemplate Is Nothing Then Exit Sub
        Dim wasNew As Boolean = _cardTemplate.IsNew
        _cardTemplate.RejectChanges()
        Load(If(wasNew, Nothing, _cardTemplate))
    End Sub

    ''' <summary>
    ''' Reloads the card templates. The one shown is read again unless it has unsaved edits; one
    ''' deleted meanwhile leaves the surface empty.
    ''' </summary>
    Public Sub Refresh()
        ApplicationSettings.GlobalCardTemplates.Refresh(True)
        If _cardTemplate Is Nothing OrElse _cardTemplate.IsNew Then Exit Sub

        If Not ApplicationSettings.GlobalCardTemplates.Contains(_cardTemplate) Then
            Load(Nothing)
        ElseIf Not ChangesWereMade Then
            _cardTemplate.Refresh(False)
            Load(_cardTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Asks what to do with unsaved edits: Yes saves, No drops them, Cancel stays. True when the
    ''' card template may be left.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        If Not ChangesWereMade Then Return True

        Select Case MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("UnsavedChangesPrompt", Nothing)),
                                    CStr(ResourceTools.LocalizationExtension.GetResource("UnsavedChangesTitle", Nothing)),
                                    MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            Case MessageBoxResult.Yes
                Try
                    Save()
                Catch ex As Exception
                    ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                    MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing)),
                                    CStr(ResourceTools.LocalizationExtension.GetResource("CardTemplate", Nothing)),
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End Try
                Return True
            Case MessageBoxResult.No
                RejectChanges()
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

#Region "Card properties"

    Public Sub ChangeCardTemplateName(ByVal name As String)
        If _cardTemplate Is Nothing OrElse _cardTemplate.Name = name Then Exit Sub
        stateWatcher.Add(_cardTemplate, Nothing, {"Name"}, {_cardTemplate.Name}, {name})
        _cardTemplate.Name = name
        TemplateName = name
    End Sub

    ''' <summary>
    ''' The height in inches.
    ''' </summary>
    Public Sub ChangeCardHeight(ByVal value As Double)
        If _cardTemplate Is Nothing OrElse value <= 0 OrElse _cardTemplate.Height = value Then Exit Sub
        stateWatcher.Add({New PropertyStateMomento(_cardTemplate, Nothing, {"Height"}, {_cardTemplate.Height}, {value}),
                          New PropertyStateMomento(TemplateRoot, Nothing, {"Height"}, {TemplateRoot.Height}, {value * UnitsPerInch})})
        _cardTemplate.Height = value
        ShowSize()
        RaisePropertyChanged(HeightChangedEventArgs)
    End Sub

    ''' <summary>
    ''' The width in inches.
    ''' </summary>
    Public Sub ChangeCardWidth(ByVal value As Double)
        If _cardTemplate Is Nothing OrElse value <= 0 OrElse _cardTemplate.Width = value Then Exit Sub
        stateWatcher.Add({New PropertyStateMomento(_cardTemplate, Nothing, {"Width"}, {_cardTemplate.Width}, {value}),
                          New PropertyStateMomento(TemplateRoot, Nothing, {"Width"}, {TemplateRoot.Width}, {value * UnitsPerInch})})
        _cardTemplate.Width = value
        ShowSize()
        RaisePropertyChanged(WidthChangedEventArgs)
    End Sub

    ''' <summary>
    ''' The unit is part of the layout, so a change counts as an edit until saved; the size itself
    ''' stays.
    ''' </summary>
    Public Sub ChangeCardUnit(ByVal value As MeasurementUnit)
        If _cardTemplate Is Nothing OrElse _unit = value Then Exit Sub
        _unit = value
        RaisePropertyChanged(UnitChangedEventArgs)
    End Sub

    Public Sub ChangeCardDnyamicResize(ByVal value As Boolean)
        If _cardTemplate Is Nothing OrElse _cardTemplate.ResizeDynamicContentToFit = value Then Exit Sub
        stateWatcher.Add(_cardTemplate, Nothing, {"ResizeDynamicContentToFit"}, {_cardTemplate.ResizeDynamicContentToFit}, {value})
        _cardTemplate.ResizeDynamicContentToFit = value
    End Sub

    ''' <summary>
    ''' After a change of layout type, takes off the items meant for another layout: reader layout
    ''' items (site fields, credential dates, site barcodes) and visitor layout items (arrival and
    ''' departure). Items for the card layout fit every type. Each removal is an undo step.
    ''' </summary>
    Public Sub CleanupTemplateType(ByVal previousType As CardTemplateType)
        If previousType = CardTemplateType Then Exit Sub
        ClearSelection()

        For Each layer As InkCanvas In Layers
            For Each element As FrameworkElement In layer.Children.OfType(Of FrameworkElement)().ToList()
                Dim target As CardTemplateType = New TemplateItem(element).TargetCardTemplateType
                If target <> CardTemplateType.Global AndAlso target <> CardTemplateType Then
                    stateWatcher.Add(element, layer, {"Deleted"}, Nothing, Nothing)
                    layer.Children.Remove(element)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sizes the surface to the card; with no card the standard card size is shown.
    ''' </summary>
    Private Sub ShowSize()
        TemplateRoot.Height = If(CardHeight > 0, CardHeight, 2.125) * UnitsPerInch
        TemplateRoot.Width = If(CardWidth > 0, CardWidth, 3.375) * UnitsPerInch
    End Sub

#End Region

#Region "Mouse and drops"

    Private Sub TemplateRoot_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Me.ReadOnly OrElse _cardTemplate Is Nothing Then Exit Sub
        If Mode = EditorMode.BarCodePlacement Then
            PlaceBarcode(Mouse.GetPosition(CurrentInkCanvas))
        Else
            BeginPlacement()
            If _draggingMode Then TemplateRoot.CaptureMouse()
        End If
    End Sub

    Private Sub TemplateRoot_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ContinuePlacement()
    End Sub

    Private Sub TemplateRoot_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        EndPlacement()
        TemplateRoot.ReleaseMouseCapture()
    End Sub

    ''' <summary>
    ''' The person's photo is drawn like a shape; it shows the photo only on a printed card.
    ''' </summary>
    Protected Overrides Function CreateItemForMode(ByVal editorMode As EditorMode) As FrameworkElement
        If editorMode = EditorMode.PersonPhotoPlacement Then
            Return New PersonImage With {.Stretch = Stretch.Fill, .Source = PlaceholderPhoto()}
        End If
        Return MyBase.CreateItemForMode(editorMode)
    End Function

    ''' <summary>
    ''' The picture a person's photo shows until the card is filled: a grey outline of a head and
    ''' shoulders in a 3 by 4 frame.
    ''' </summary>
    Private Shared Function PlaceholderPhoto() As ImageSource
        Dim frame As New Rect(0, 0, 90, 120)
        Dim figure As New DrawingGroup With {.ClipGeometry = New RectangleGeometry(frame)}
        figure.Children.Add(New GeometryDrawing(Brushes.LightGray, New Pen(Brushes.Gray, 2), New RectangleGeometry(frame)))
        figure.Children.Add(New GeometryDrawing(Brushes.Gray, Nothing, New EllipseGeometry(New Point(45, 45), 20, 25)))
        figure.Children.Add(New GeometryDrawing(Brushes.Gray, Nothing, New EllipseGeometry(New Point(45, 122), 38, 42)))
        figure.Freeze()
        Return New DrawingImage(figure)
    End Function

    ''' <summary>
    ''' Asks for the barcode's type and fields and puts it at the point, in the size chosen.
    ''' </summary>
    Private Sub PlaceBarcode(ByVal position As Point)
        Dim options As New BarcodeOptionsViewModel(CardTemplateType = CardTemplateType.ReaderLayout)
        Dim styles As New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}
        Dim window As New ValvivioDialogWindow With {.Title = CStr(ResourceTools.LocalizationExtension.GetResource("Barcode", Nothing)),
                                                   .DataContext = options,
                                                   .Style = TryCast(styles("BarcodeOptionsStyle"), Style)}
        window.ShowDialog()
        If options.WasCancelled Then Exit Sub

        Dim barcode As FrameworkElement
        If options.BarcodeType Is GetType(RadBarcodePDF417) Then
            barcode = options.BarcodePDF417
        ElseIf options.BarcodeType Is GetType(RadBarcodeQR) Then
            barcode = options.BarcodeQR
        Else
            Dim linear As ValvivioBarcode = options.Barcode
            linear.Barcode.RenderChecksum = options.IncludeChecksum
            linear.Barcode.ShowChecksum = options.ShowChecksum
            barcode = linear
        End If
        If barcode Is Nothing Then Exit Sub

        DirectCast(barcode, Control).Foreground = New SolidColorBrush(Color1)
        DirectCast(barcode, Control).Background = New SolidColorBrush(Color2)
        If options.WPFHeight > 0 Then barcode.Height = options.WPFHeight
        If options.WPFWidth > 0 Then barcode.Width = options.WPFWidth
        PlaceElement(barcode, CurrentInkCanvas, position)
    End Sub

    ''' <summary>
    ''' Fields and labels dragged from the editor's lists land on the text layer where dropped.
    ''' Field formats bring the field's name (an OptionalField for optional fields); label formats
    ''' bring the label's text.
    ''' </summary>
    Private Sub TemplateRoot_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        If Me.ReadOnly OrElse _cardTemplate Is Nothing Then Exit Sub

        Dim element As FrameworkElement = Nothing
        For Each format As String In e.Data.GetFormats()
            element = CreateDroppedElement(format, e.Data.GetData(format))
            If element IsNot Nothing Then Exit For
        Next
        If element Is Nothing Then Exit Sub

        If TypeOf element Is Control Then
            With DirectCast(element, Control)
                .FontFamily = SelectedFontFamily
                .FontSize = SelectedFontSize
                .FontWeight = SelectedFontWeight
                .FontStyle = SelectedFontStyle
                .HorizontalContentAlignment = HorizontalTextAlignment
                .VerticalContentAlignment = VerticalTextAlignment
            End With
        End If
        EditorLayer = EditorLayer.Text
        PlaceElement(element, TextLayer, e.GetPosition(TextLayer))
        e.Handled = True
    End Sub

    Private Function CreateDroppedElement(ByVal format As String, ByVal data As Object) As FrameworkElement
        Select Case format
            Case "personFieldFormat", "CredentialFieldFormat", "visitFieldFormat"
                Return CreateDynamicField(CStr(data))
            Case "optionalFieldFormat", "siteOptionalFieldFormat"
                Dim field As OptionalField = TryCast(data, OptionalField)
                If field Is Nothing Then Return Nothing
                Return New ContentControl With {.DataContext = field, .Content = field.Name, .Foreground = New SolidColorBrush(Color1)}
            Case "personFieldLabelFormat", "CredentialFieldLabelFormat", "visitFieldLabelFormat",
                 "optionalFieldLabelFormat", "siteOptionalFieldLabelFormat"
                Dim label As New MapLabel
                label.Content = If(TypeOf data Is OptionalField, DirectCast(data, OptionalField).Name, CStr(data))
                label.ForegroundColor = Color1
                label.UsedToLabelCredentialInfo = (format = "CredentialFieldLabelFormat")
                If format = "visitFieldLabelFormat" Then
                    label.TargetTemplateType = CardTemplateType.VisitorCardLayout
                ElseIf format = "siteOptionalFieldLabelFormat" Then
                    label.TargetTemplateType = CardTemplateType.ReaderLayout
                End If
                Return label
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' A field filled from the person, credential or visit when the card is printed; the editor
    ''' shows the field's localized name.
    ''' </summary>
    Private Function CreateDynamicField(ByVal type As String) As ContentControl
        Dim shown As Object = ResourceTools.LocalizationExtension.GetResource(type, Nothing)
        Dim field As New CardTemplateDynamicField(If(TypeOf shown Is String, CStr(shown), type), type)
        Return New ContentControl With {.DataContext = field, .Content = field.Name, .Foreground = New SolidColorBrush(Color1)}
    End Function

#End Region

#Region "Saved items"

    ''' <summary>
    ''' Fields, optional fields and the person's photo are rebuilt here; the rest as on any template.
    ''' </summary>
    Protected Overrides Function CreateElement(ByVal owner As Template, ByVal item As TemplateItem, ByRef layer As InkCanvas) As FrameworkElement
        If item.ContentType = GetType(PersonImage).Name Then
            layer = BackgroundLayer
            Return New PersonImage With {.Stretch = Stretch.Fill, .Source = PlaceholderPhoto()}
        End If

        If item.OptFieldID <> Guid.Empty Then
            Dim field As OptionalField = ApplicationSettings.CommonOptionalFields.Concat(ApplicationSettings.SiteOptionalFields).FirstOrDefault(Function(f) f.ID = item.OptFieldID)
            If field Is Nothing Then Return Nothing
            Dim fieldControl As New ContentControl With {.DataContext = field, .Content = field.Name}
            ApplyFont(fieldControl, item)
            layer = TextLayer
            Return fieldControl
        End If

        If String.IsNullOrEmpty(item.Content) AndAlso String.IsNullOrEmpty(item.BarcodeType) AndAlso Not String.IsNullOrEmpty(item.ContentType) _
           AndAlso item.ContentType <> GetType(MapLabel).Name AndAlso item.ContentType <> GetType(TemplateImage).Name AndAlso item.ContentType <> GetType(Image).Name Then
            Dim dynamicField As ContentControl = CreateDynamicField(item.ContentType)
            ApplyFont(dynamicField, item)
            layer = TextLayer
            Return dynamicField
        End If

        Return MyBase.CreateElement(owner, item, layer)
    End Function

#End Region

#Region "Printing"

    ''' <summary>
    ''' Fills the card for one person: fields take the values of the person, the credential and the
    ''' visit, optional fields the person's values, the photo the person's default photo and
    ''' barcodes the person's values of their fields (separated by spaces). With
    ''' ResizeDynamicContentToFit a filled text too wide for its box is shrunk to fit. Site optional
    ''' fields take the person's values of the given site.
    ''' </summary>
    Friend Sub ShowPersonData(ByVal person As Person, ByVal credential As Credential, ByVal visit As Visit, ByVal site As Site)
        For Each control As ContentControl In TextLayer.Children.OfType(Of ContentControl)().Where(Function(c) TypeOf c IsNot MapLabel)
            If TypeOf control.DataContext Is CardTemplateDynamicField Then
                control.Content = CardFieldValue(DirectCast(control.DataContext, CardTemplateDynamicField).Type, person, credential, visit)
            ElseIf TypeOf control.DataContext Is OptionalField Then
                control.Content = OptionalFieldValue(person, DirectCast(control.DataContext, OptionalField).ID, site)
            Else
                Continue For
            End If
            If _cardTemplate IsNot Nothing AndAlso _cardTemplate.ResizeDynamicContentToFit Then FitText(control)
        Next

        For Each photo As PersonImage In BackgroundLayer.Children.OfType(Of PersonImage)()
            photo.DataContext = person
            photo.Source = If(person Is Nothing OrElse person.DefaultPhoto Is Nothing OrElse person.DefaultPhoto.Image Is Nothing,
                              Nothing, ImageSourceConverter.ImageFromBytes(person.DefaultPhoto.Image))
        Next

        For Each element As FrameworkElement In BackgroundLayer.Children.OfType(Of FrameworkElement)()
            If TypeOf element Is ValvivioBarcode Then
                Dim linear As ValvivioBarcode = DirectCast(element, ValvivioBarcode)
                linear.Barcode.Text = BarcodeValue(person, linear.OptionalFieldIDs, site)
            ElseIf TypeOf element Is RadBarcodePDF417 OrElse TypeOf element Is RadBarcodeQR Then
                Dim code As BarcodeBase = DirectCast(element, BarcodeBase)
                Dim parts As String() = code.Text.Split("~"c)
                code.Text = BarcodeValue(person, parts(parts.Length - 1), site)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The value a field type prints. The names of the person, the credential's number and
    ''' dates, the visit's arrival and departure; any other type is read from the property of that
    ''' name on the person, the credential or the visit, in that order.
    ''' </summary>
    Friend Shared Function CardFieldValue(ByVal type As String, ByVal person As Person, ByVal credential As Credential, ByVal visit As Visit) As String
        Select Case type
            Case "FirstName"
                Return If(person Is Nothing, String.Empty, person.GivenName)
            Case "LastName"
                Return If(person Is Nothing, String.Empty, person.Surname)
            Case "VisitorName"
                Return If(person Is Nothing, String.Empty, person.Name)
            Case "ArrivalTime"
                Return If(visit Is Nothing, String.Empty, visit.Arrival.ToString())
            Case "DepartureTime"
                Return If(visit Is Nothing OrElse Not visit.Departure.HasValue, String.Empty, visit.Departure.Value.ToString())
        End Select

        For Each source As Object In {person, credential, visit}
            If source Is Nothing Then Continue For
            Dim prop As Reflection.PropertyInfo = source.GetType().GetProperty(type)
            If prop IsNot Nothing AndAlso prop.GetIndexParameters().Length = 0 Then
                Dim value As Object = prop.GetValue(source, Nothing)
                Return If(value Is Nothing, String.Empty, value.ToString())
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' The person's value of a field; of a site field, the value of the site given.
    ''' </summary>
    Private Shared Function OptionalFieldValue(ByVal person As Person, ByVal fieldID As Guid, ByVal site As Site) As String
        If person Is Nothing Then Return String.Empty
        Dim value As PersonOptionalField = person.CommonFields.FirstOrDefault(
            Function(f) f.OptionalFieldID = fieldID AndAlso (f.SiteID = Guid.Empty OrElse (site IsNot Nothing AndAlso f.SiteID = site.ID)))
        Return If(value Is Nothing OrElse value.Value Is Nothing, String.Empty, value.Value)
    End Function

    ''' <summary>
    ''' The person's values of the fields whose IDs the barcode lists, separated by spaces.
    ''' </summary>
    Private Shared Function BarcodeValue(ByVal person As Person, ByVal fieldIDs As String, ByVal site As Site) As String
        Dim values As New List(Of String)
        For Each id As String In If(fieldIDs, String.Empty).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim fieldID As Guid
            If Guid.TryParse(id, fieldID) Then values.Add(OptionalFieldValue(person, fieldID, site))
        Next
        Return String.Join(" ", values)
    End Function

    ''' <summary>
    ''' Shrinks the font until the text fits the width of its box.
    ''' </summary>
    Private Shared Sub FitText(ByVal control As ContentControl)
        If Double.IsNaN(control.Width) OrElse control.Width <= 0 Then Exit Sub
        control.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Do While control.DesiredSize.Width > control.Width AndAlso control.FontSize > 1
            control.FontSize -= 0.5
            control.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Loop
    End Sub

#End Region

End Class

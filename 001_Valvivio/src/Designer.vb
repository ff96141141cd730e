' Flattens WPF elements placed on an InkCanvas design surface into plain values that XmlSerializer
' can write and read. SerializableTemplate holds the background, measurement unit, template type
' and a list of TemplateItem records. The main TemplateItem constructor first reads position,
' rotation, size and z-order from any element. It then branches on the element's DataContext or
' runtime type to capture device links, label text and fonts, map links, barcode settings,
' optional or dynamic fields, and falls back to XAML text for anything else. Two EventArgs classes
' carry a map link or a zoom direction, and a converter shows a scale factor as a percentage.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Linq
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup
Imports System.Xml.Serialization
Imports System.Text
Imports System.Globalization
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ImageEditor
Imports Telerik.Windows.Controls.Barcode
Imports Telerik.Windows.Zip
Imports System.Data
Imports System.Windows.Data
Imports System.Xml.XPath
Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' XmlRoot fixes the root element name, so saved XML stays readable if the class is renamed.
''' </summary>
<XmlRoot("SerializableTemplate")> _
Public Class SerializableTemplate

    ''' <summary>
    ''' Starts as an empty list so items can be added to a new template without a null check; the
    ''' public setter also lets the whole list be replaced.
    ''' </summary>
    Private _MapItems As New List(Of TemplateItem)
    <XmlArray()> _
    Public Property MapItems As List(Of TemplateItem)
        Get
            Return _MapItems
        End Get
        Set(value As List(Of TemplateItem))
            _MapItems = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a single string element beside BackgroundColor; nothing in this class reads or
    ''' builds its contents.
    ''' </summary>
    Private _SerializedBackground As String
    <XmlElement("SerializedBackground")> _
    Public Property SerializedBackground As String
        Get
            Return _SerializedBackground
        End Get
        Set(value As String)
            _SerializedBackground = value
        End Set
    End Property

    ''' <summary>
    ''' Color is a structure, so an unset value serializes as the default color with all four
    ''' channels zero.
    ''' </summary>
    Private _BackgroundColor As System.Windows.Media.Color
    <XmlElement("BackgroundColor")> _
    Public Property BackgroundColor As System.Windows.Media.Color
        Get
            Return _BackgroundColor
        End Get
        Set(value As System.Windows.Media.Color)
            _BackgroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other members, Unit is written as an attribute on the root element rather than as
    ''' a child element.
    ''' </summary>
    Private _Unit As Enums.MeasurementUnit
    <XmlAttribute("Unit")> _
    Public Property Unit As Enums.MeasurementUnit
        Get
            Return _Unit
        End Get
        Set(value As Enums.MeasurementUnit)
            _Unit = value
        End Set
    End Property

    Private _CardTemplateType As Enums.CardTemplateType
    <XmlElement("CardTemplateType")> _
    Public Property CardTemplateType As Enums.CardTemplateType
        Get
            Return _CardTemplateType
        End Get
        Set(value As Enums.CardTemplateType)
            _CardTemplateType = value
        End Set
    End Property


End Class

''' <summary>
''' Only the members that fit the element's kind are filled in; all others keep their defaults
''' (Guid.Empty, 0, False or Nothing). The Xml attributes drive XmlSerializer, which also needs the
''' parameterless constructor near the end of the class.
''' </summary>
<Serializable()> _
Public Class TemplateItem

    ''' <summary>
    ''' Holds the InkCanvas Left and Top attached values; if the element never had them set, the
    ''' attached properties' NaN default is stored.
    ''' </summary>
    Private _CanvasLocation As System.Windows.Point
    <XmlElement("CanvasLocation")> _
    Public Property CanvasLocation As System.Windows.Point
        Get
            Return _CanvasLocation
        End Get
        Set(value As System.Windows.Point)
            _CanvasLocation = value
        End Set
    End Property

    Private _DeviceID As Guid
    <XmlElement("DeviceID")> _
    Public Property DeviceID As Guid
        Get
            Return _DeviceID
        End Get
        Set(value As Guid)
            _DeviceID = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Guid.Empty when the captured device has no parent.
    ''' </summary>
    Private _ParentID As Guid
    <XmlElement("ParentID")> _
    Public Property ParentID As Guid
        Get
            Return _ParentID
        End Get
        Set(value As Guid)
            _ParentID = value
        End Set
    End Property

    ''' <summary>
    ''' Angle of a RotateTransform in degrees; 0 whenever the element's RenderTransform is any other
    ''' transform type.
    ''' </summary>
    Private _Rotation As Double
    <XmlElement("Rotation")> _
    Public Property Rotation As Double
        Get
            Return _Rotation
        End Get
        Set(value As Double)
            _Rotation = value
        End Set
    End Property

    Private _Height As Double
    <XmlElement("Height")> _
    Public Property Height As Double
        Get
            Return _Height
        End Get
        Set(value As Double)
            _Height = value
        End Set
    End Property

    Private _Width As Double
    <XmlElement("Width")> _
    Public Property Width As Double
        Get
            Return _Width
        End Get
        Set(value As Double)
            _Width = value
        End Set
    End Property

    Private _ZIndex As Integer
    <XmlElement("ZIndex")> _
    Public Property ZIndex As Integer
        Get
            Return _ZIndex
        End Get
        Set(value As Integer)
            _ZIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as the element's type name and is replaced by the DataContext's type name for devices
    ''' and optional fields, or by the dynamic field's Type string.
    ''' </summary>
    Private _ContentType As String
    <XmlElement("ContentType")> _
    Public Property ContentType As String
        Get
            Return _ContentType
        End Get
        Set(value As String)
            _ContentType = value
        End Set
    End Property

    ''' <summary>
    ''' Its meaning depends on the element kind: label text, XAML of a link's content, barcode text,
    ''' a placeholder's type name, or XAML of the whole element.
    ''' </summary>
    Private _Content As String
    <XmlElement("Content")> _
    Public Property Content As String
        Get
            Return _Content
        End Get
        Set(value As String)
            _Content = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by some branches of the capturing constructor; otherwise it keeps the enum's zero
    ''' value.
    ''' </summary>
    Private _TargetCardTemplateType As Enums.CardTemplateType
    <XmlElement("TargetCardTemplateType")> _
    Public Property TargetCardTemplateType As Enums.CardTemplateType
        Get
            Return _TargetCardTemplateType
        End Get
        Set(value As Enums.CardTemplateType)
            _TargetCardTemplateType = value
        End Set
    End Property

    Private _UsedToLabelCredentialInfo As Boolean
    ''' <summary>
    ''' 27574 - This property is used to identify CardTemplateDynamicFields that are used to simply 'label'
    ''' CredentialInfo items, thus the CredentialInfo (Badge)views/Cards should remap the TemplateItem contect
    ''' to reflect the actual CredentialInfo value listed.
    ''' </summary>
    <XmlElement("UsedToLabelCredentialInfo")> _
    Public Property UsedToLabelCredentialInfo As Boolean
        Get
            Return _UsedToLabelCredentialInfo
        End Get
        Set(value As Boolean)
            _UsedToLabelCredentialInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Left at the all-zero default when the source brush is not captured.
    ''' </summary>
    Private _Foreground As System.Windows.Media.Color
    <XmlElement("Foreground")> _
    Public Property Foreground As System.Windows.Media.Color
        Get
            Return _Foreground
        End Get
        Set(value As System.Windows.Media.Color)
            _Foreground = value
        End Set
    End Property

    Private _Background As System.Windows.Media.Color
    <XmlElement("Background")> _
    Public Property Background As System.Windows.Media.Color
        Get
            Return _Background
        End Get
        Set(value As System.Windows.Media.Color)
            _Background = value
        End Set
    End Property

    Private _FontSize As Double
    <XmlElement("FontSize")> _
    Public Property FontSize As Double
        Get
            Return _FontSize
        End Get
        Set(value As Double)
            _FontSize = value
        End Set
    End Property

    Private _FontFamily As String
    <XmlElement("FontFamily")> _
    Public Property FontFamily As String
        Get
            Return _FontFamily
        End Get
        Set(value As String)
            _FontFamily = value
        End Set
    End Property

    ''' <summary>
    ''' One-letter code: "I" for italic, "O" for oblique, "N" for everything else.
    ''' </summary>
    Private _FontStyle As String
    <XmlElement("FontStyle")> _
    Public Property FontStyle As String
        Get
            Return _FontStyle
        End Get
        Set(value As String)
            _FontStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the stored code back to a WPF style; Nothing or any unknown code gives Normal, so only
    ''' Italic and Oblique survive a round trip as themselves.
    ''' </summary>
    Public ReadOnly Property SelectedFontStyle As System.Windows.FontStyle
        Get
            Select Case FontStyle
                Case "I"
                    Return FontStyles.Italic
                Case "O"
                    Return FontStyles.Oblique
                Case Else
                    Return FontStyles.Normal
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Inverse of SelectedFontStyle, used while capturing labels and content controls.
    ''' </summary>
    Private Function ConvertFontStyle(ctrl As ContentControl) As String

        Select Case ctrl.FontStyle
            Case FontStyles.Italic
                Return "I"
            Case FontStyles.Oblique
                Return "O"
            Case Else
                Return "N"
        End Select


    End Function

    ''' <summary>
    ''' Code "B", "EB" or "N"; weights other than Bold and ExtraBold, such as SemiBold, are stored
    ''' as "N" and come back as Normal.
    ''' </summary>
    Private _FontWeight As String
    <XmlElement("FontWeight")> _
    Public Property FontWeight As String
        Get
            Return _FontWeight
        End Get
        Set(value As String)
            _FontWeight = value
        End Set
    End Property

    Public ReadOnly Property SelectedFontWeight As System.Windows.FontWeight
        Get
            Select Case FontWeight
                Case "B"
                    Return FontWeights.Bold
                Case "EB"
                    Return FontWeights.ExtraBold
                Case Else
                    Return FontWeights.Normal
            End Select
        End Get

    End Property

    ''' <summary>
    ''' Inverse of SelectedFontWeight; the result is one of the three codes that SelectedFontWeight
    ''' recognises.
    ''' </summary>
    Private Function ConvertWeight(ctrl As ContentControl) As String
        Select Case ctrl.FontWeight
            Case FontWeights.Bold
                Return "B"
            Case FontWeights.ExtraBold
                Return "EB"
            Case Else
                Return "N"
        End Select
    End Function

    ''' <summary>
    ''' WPF's FontFamily constructor accepts a comma-separated fallback list, so the joined names
    ''' from ConvertSelectedFontFamily can be passed straight back; an empty or Nothing value falls
    ''' back to Arial.
    ''' </summary>
    Public ReadOnly Property SelectedFontFamily As System.Windows.Media.FontFamily
        Get
            If Not String.IsNullOrEmpty(FontFamily) Then
                Return New System.Windows.Media.FontFamily(FontFamily)
            End If
            Return New System.Windows.Media.FontFamily("Arial")
        End Get
    End Property

    ''' <summary>
    ''' Joins every localized family name with ", ": names {"Arial", "Helvetica"} give "Arial,
    ''' Helvetica", a single name gets no separator, and no names give an empty string, which
    ''' SelectedFontFamily then maps to Arial.
    ''' </summary>
    Private Function ConvertSelectedFontFamily(ctrl As ContentControl) As String
        Dim sb As New StringBuilder
        Dim fontnames = ctrl.FontFamily.FamilyNames.Values
        For i As Integer = 0 To fontnames.Count - 1

            If i < fontnames.Count - 1 Then
                sb.Append(String.Format("{0}, ", fontnames(i)))
            Else
                sb.Append(String.Format("{0}", fontnames(i)))
            End If

        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Filled from HorizontalContentAlignment of labels and other content controls.
    ''' </summary>
    Private _HorizontalTextAlignment As HorizontalAlignment
    <XmlElement("HorizontalTextAlignment")> _
    Public Property HorizontalTextAlignment As HorizontalAlignment
        Get
            Return _HorizontalTextAlignment
        End Get
        Set(value As HorizontalAlignment)
            _HorizontalTextAlignment = value
        End Set
    End Property

    Private _VerticalTextAlignment As VerticalAlignment
    <XmlElement("VerticalTextAlignment")> _
    Public Property VerticalTextAlignment As VerticalAlignment
        Get
            Return _VerticalTextAlignment
        End Get
        Set(value As VerticalAlignment)
            _VerticalTextAlignment = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the main constructor first and then overwrites DeviceID, so the given id wins over any
    ''' device id found in the DataContext.
    ''' </summary>
    Public Sub New(initialData As FrameworkElement, id As Guid)
        Me.New(initialData)
        Me.DeviceID = id
    End Sub

    Public Sub New(initialData As FrameworkElement)
        ' Font codes are set before any branch runs, so element kinds that capture no font still
        ' hold valid codes.
        Me.FontStyle = "N"
        Me.FontWeight = "N"

        Dim canvasleft As Double = InkCanvas.GetLeft(initialData)
        Dim canvastop As Double = InkCanvas.GetTop(initialData)
        Me.CanvasLocation = New System.Windows.Point(canvasleft, canvastop)

        ' The type check is an exact match, so a rotation inside a TransformGroup is recorded as
        ' 0.
        Me.Rotation = If(initialData.RenderTransform.GetType() Is GetType(RotateTransform), DirectCast(initialData.RenderTransform, RotateTransform).Angle, 0)
        Me.ContentType = initialData.GetType().Name
        Me.Height = initialData.ActualHeight
        Me.Width = initialData.ActualWidth
        ' Panel.ZIndex is read as a boxed Integer and unboxed with CInt.
        Me.ZIndex = CInt(initialData.GetValue(System.Windows.Controls.Panel.ZIndexProperty))

        ' The order of the branches matters: a Device DataContext is tested first, so any element
        ' bound to a device is stored as a device reference. MapLabel is cast to ContentControl
        ' below, so it must come before the general ContentControl branch, or it would lose its
        ' label fields.
        If TypeOf (initialData.DataContext) Is Device Then
            Dim dev As Device = TryCast(initialData.DataContext, Device)
            Me.DeviceID = dev.ID
            If dev.Parent IsNot Nothing Then
                Me.ParentID = dev.Parent.ID
            End If
            ' Replaces the element type name with the device's type name.
            Me.ContentType = initialData.DataContext.GetType().Name
        ElseIf TypeOf (initialData) Is MapLabel Then
            Me.Content = CType(initialData, MapLabel).Content
            Me.Foreground = CType(initialData, MapLabel).ForegroundColor
            Me.FontSize = CType(initialData, MapLabel).FontSize
            Me.FontWeight = ConvertWeight(CType(initialData, ContentControl))
            Me.FontStyle = ConvertFontStyle(CType(initialData, ContentControl))
            Me.FontFamily = ConvertSelectedFontFamily(CType(initialData, ContentControl))
            Me.HorizontalTextAlignment = CType(initialData, MapLabel).HorizontalContentAlignment
            Me.VerticalTextAlignment = CType(initialData, MapLabel).VerticalContentAlignment
            Me.TargetCardTemplateType = CType(initialData, MapLabel).TargetTemplateType
            Me.UsedToLabelCredentialInfo = CType(initialData, MapLabel).UsedToLabelCredentialInfo
        ElseIf TypeOf (initialData) Is MapLink Then
            ' LinkedMap must be set on the link, because its ID and Name are read directly.
            Me.LinkID = CType(initialData, MapLink).LinkedMap.ID
            Me.LinkName = CType(initialData, MapLink).LinkedMap.Name
            Me.LinkedMapPlacement = CType(initialData, MapLink).LinkedMapPlacement
            ' The link's visual content is stored as a XAML string produced by XamlWriter.
            Me.Content = XamlWriter.Save(CType(initialData, MapLink).Content)
        ElseIf TypeOf (initialData) Is ValvivioBarcode OrElse TypeOf (initialData) Is BarcodeBase OrElse TypeOf (initialData) Is RadBarcodePDF417 OrElse TypeOf (initialData) Is RadBarcodeQR Then
            Select Case initialData.GetType
                Case GetType(ValvivioBarcode)
                    Dim bc As ValvivioBarcode = CType(initialData, ValvivioBarcode)

                    ' For this wrapper the field IDs and site flag come from its own properties
                    ' instead of being parsed from the text.
                    Me.BarcodeOptFieldIDs = bc.OptionalFieldIDs
                    Me.IsSiteBarcodeOptFieldIDs = bc.SiteOptionalFields
                    ' A True site flag picks ReaderLayout, and False picks CardLayout; the same
                    ' rule repeats in each barcode case.
                    If Me.IsSiteBarcodeOptFieldIDs Then
                        Me.TargetCardTemplateType = Enums.CardTemplateType.ReaderLayout
                    Else
                        Me.TargetCardTemplateType = Enums.CardTemplateType.CardLayout
                    End If
                    ' Foreground and Background must be SolidColorBrush here; CType throws
                    ' InvalidCastException for any other brush.
                    Me.Foreground = CType(bc.Foreground, SolidColorBrush).Color
                    Me.Background = CType(bc.Background, SolidColorBrush).Color
                    Me.renderchecksum = bc.Barcode.RenderChecksum
                    Me.showchecksum = bc.Barcode.ShowChecksum
                    Me.Height = bc.ActualHeight
                    Me.Width = bc.ActualWidth
                    ' Records the inner barcode's type name, not the wrapper's.
                    Me.BarcodeType = bc.Barcode.GetType.Name
                    Me.Content = bc.Barcode.Text
                    Me.HideBarCodeText = bc.HideBarCodeText


                Case GetType(BarcodeBase)
                    Dim bc As BarcodeBase = CType(initialData, BarcodeBase)

                    ' Text is split on "~". "True~abc,def" gives the site flag True and the IDs
                    ' "abc,def", while "abc" gives the IDs "abc" and False. In "True~a~b" only "a"
                    ' is kept. If the part before "~" is not a Boolean, TryParse sets the flag to
                    ' False.
                    Dim ct As String() = bc.Text.Split("~"c)


                    If ct.Length > 1 Then
                        Me.BarcodeOptFieldIDs = ct(1)
                        Boolean.TryParse(ct(0), Me.IsSiteBarcodeOptFieldIDs)
                    Else
                        Me.BarcodeOptFieldIDs = ct(0)
                        Me.IsSiteBarcodeOptFieldIDs = False
                    End If

                    If Me.IsSiteBarcodeOptFieldIDs Then
                        Me.TargetCardTemplateType = Enums.CardTemplateType.ReaderLayout
                    Else
                        Me.TargetCardTemplateType = Enums.CardTemplateType.CardLayout
                    End If
                    Me.Foreground = CType(bc.Foreground, SolidColorBrush).Color
                    Me.Background = CType(bc.Background, SolidColorBrush).Color
                    ' Here the element is the barcode itself, so its own type name is stored.
                    Me.BarcodeType = initialData.GetType.Name
                    Me.Content = bc.Text

                ' Same "~" parsing and layout choice as the BarcodeBase case.
                Case GetType(RadBarcodePDF417)
                    Dim bc As RadBarcodePDF417 = CType(initialData, RadBarcodePDF417)

                    Dim ct As String() = bc.Text.Split("~"c)

                    If ct.Length > 1 Then
                        Me.BarcodeOptFieldIDs = ct(1)
                        Boolean.TryParse(ct(0), Me.IsSiteBarcodeOptFieldIDs)
                    Else
                        Me.BarcodeOptFieldIDs = ct(0)
                        Me.IsSiteBarcodeOptFieldIDs = False
                    End If
                    If Me.IsSiteBarcodeOptFieldIDs Then
                        Me.TargetCardTemplateType = Enums.CardTemplateType.ReaderLayout
                    Else
                        Me.TargetCardTemplateType = Enums.CardTemplateType.CardLayout
                    End If
                    Me.Foreground = CType(bc.Foreground, SolidColorBrush).Color
                    Me.Background = CType(bc.Background, SolidColorBrush).Color
                    Me.BarcodeType = initialData.GetType.Name
                    Me.Content = bc.Text

                ' Same "~" parsing, plus the QR version number.
                Case GetType(RadBarcodeQR)
                    Dim bc As RadBarcodeQR = CType(initialData, RadBarcodeQR)

                    Me.BarcodeOptFieldIDs = bc.Text

                    Dim ct As String() = bc.Text.Split("~"c)

                    If ct.Length > 1 Then
                        Me.BarcodeOptFieldIDs = ct(1)
                        Boolean.TryParse(ct(0), Me.IsSiteBarcodeOptFieldIDs)
                    Else
                        Me.BarcodeOptFieldIDs = ct(0)
                        Me.IsSiteBarcodeOptFieldIDs = False
                    End If
                    If Me.IsSiteBarcodeOptFieldIDs Then
                        Me.TargetCardTemplateType = Enums.CardTemplateType.ReaderLayout
                    Else
                        Me.TargetCardTemplateType = Enums.CardTemplateType.CardLayout
                    End If
                    Me.Foreground = CType(bc.Foreground, SolidColorBrush).Color
                    Me.Background = CType(bc.Background, SolidColorBrush).Color
                    Me.BarcodeType = initialData.GetType.Name
                    Me.Content = bc.Text
                    ' Only QR barcodes set this; other kinds keep 0.
                    Me.BarcodeVersion = bc.Version

            End Select


        ElseIf TypeOf (initialData) Is ContentControl Then
            Dim ctl As ContentControl = TryCast(initialData, ContentControl)
            Me.HorizontalTextAlignment = ctl.HorizontalContentAlignment
            Me.VerticalTextAlignment = ctl.VerticalContentAlignment
            ' Optional fields keep their ID, and the field's type name replaces the element's type
            ' name.
            If TypeOf (ctl.DataContext) Is OptionalField Then
                Dim fld As OptionalField = TryCast(ctl.DataContext, OptionalField)
                Me.OptFieldID = fld.ID
                Me.ContentType = fld.GetType().Name
                ' TryCast means a non-solid brush leaves Foreground at its current value instead
                ' of throwing.
                Dim fldBrush As SolidColorBrush = TryCast(DirectCast(initialData, ContentControl).Foreground, SolidColorBrush)
                If fldBrush IsNot Nothing Then
                    Me.Foreground = fldBrush.Color
                End If
                Me.FontSize = DirectCast(initialData, ContentControl).FontSize
                ' Non-global fields target ReaderLayout, while global ones keep the default
                ' target.
                If fld.IsGlobal = False Then
                    Me.TargetCardTemplateType = Enums.CardTemplateType.ReaderLayout
                End If
            ElseIf TypeOf (ctl.DataContext) Is DeviceNamePlaceholder Then
                ' Links the item to the placeholder's device: Content holds the placeholder's type
                ' name and ContentType holds the device's type name.
                Dim dnp As DeviceNamePlaceholder = CType(ctl.DataContext, DeviceNamePlaceholder)
                Dim dev As Device = dnp.Device
                Me.DeviceID = dev.ID
                If dev.Parent IsNot Nothing Then
                    Me.ParentID = dev.Parent.ID
                End If
                Me.Content = initialData.DataContext.GetType.Name
                Me.ContentType = dev.GetType().Name
            ElseIf TypeOf ctl.DataContext Is System.Windows.Controls.Image Then

            ElseIf TypeOf (ctl.DataContext) Is CardTemplateDynamicField Then
                Dim dynamicVal As String = CType(ctl.DataContext, CardTemplateDynamicField).Type
                Me.ContentType = dynamicVal

                ' The comparisons ignore case, so "validfrom" matches. ValidFrom and ValidTo
                ' target ReaderLayout and set the label flag. ArrivalTime and DepartureTime target
                ' VisitorCardLayout. CardNumber and Description set only the flag, and any other
                ' type keeps just ContentType.
                If String.Compare(dynamicVal, "ValidFrom", True) = 0 OrElse String.Compare(dynamicVal, "ValidTo", True) = 0 Then
                    Me.TargetCardTemplateType = Enums.CardTemplateType.ReaderLayout
                    Me.UsedToLabelCredentialInfo = True
                ElseIf String.Compare(dynamicVal, "ArrivalTime", True) = 0 OrElse String.Compare(dynamicVal, "DepartureTime", True) = 0 Then
                    Me.TargetCardTemplateType = Enums.CardTemplateType.VisitorCardLayout
                ElseIf String.Compare(dynamicVal, "CardNumber", True) = 0 OrElse String.Compare(dynamicVal, "Description", True) = 0 Then
                    Me.UsedToLabelCredentialInfo = True
                End If
            Else
                ' Any other content control is stored as the XAML of the whole element.
                Me.Content = XamlWriter.Save(initialData)
            End If

            ' Runs for every content control after the DataContext branch, so it overwrites the
            ' FontSize and Foreground set earlier for optional fields, from the same sources.
            Me.FontSize = ctl.FontSize
            Me.FontFamily = ConvertSelectedFontFamily(ctl)
            Me.FontWeight = ConvertWeight(ctl)
            Me.FontStyle = ConvertFontStyle(ctl)

            Dim scb As SolidColorBrush = TryCast(ctl.Foreground, SolidColorBrush)
            If scb IsNot Nothing Then
                Me.Foreground = scb.Color
            End If
        Else
            ' Elements of any other kind are kept only as XAML text, along with the common
            ' geometry fields.
            Me.Content = XamlWriter.Save(initialData)
        End If


    End Sub

    ''' <summary>
    ''' LinkID, LinkName and LinkedMapPlacement are filled only from a MapLink.
    ''' </summary>
    Private _LinkID As Guid
    <XmlElement("LinkID")> _
    Public Property LinkID As Guid
        Get
            Return _LinkID
        End Get
        Set(value As Guid)
            _LinkID = value
        End Set
    End Property

    Private _LinkName As String
    <XmlElement("LinkName")> _
    Public Property LinkName As String
        Get
            Return _LinkName
        End Get
        Set(value As String)
            _LinkName = value
        End Set
    End Property

    Private _LinkedMapPlacement As LinkedMapPlacement
    <XmlElement("LinkedMapPlacement")> _
    Public Property LinkedMapPlacement As LinkedMapPlacement
        Get
            Return _LinkedMapPlacement
        End Get
        Set(value As LinkedMapPlacement)
            _LinkedMapPlacement = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only when a content control's DataContext is an OptionalField.
    ''' </summary>
    Private _OptFieldID As Guid
    <XmlElement("OptFieldID")> _
    Public Property OptFieldID As Guid
        Get
            Return _OptFieldID
        End Get
        Set(value As Guid)
            _OptFieldID = value
        End Set
    End Property

    ''' <summary>
    ''' Either the text after the first "~" of the barcode text, the whole text when there is no
    ''' "~", or the wrapper's own OptionalFieldIDs.
    ''' </summary>
    Private _BarcodeOptFieldIDs As String
    <XmlElement("BarcodeOptFieldIDs")> _
    Public Property BarcodeOptFieldIDs As String
        Get
            Return _BarcodeOptFieldIDs
        End Get
        Set(value As String)
            _BarcodeOptFieldIDs = value
        End Set
    End Property

    ''' <summary>
    ''' Comes from the "flag~" prefix of barcode text, or from SiteOptionalFields for
    ''' ValvivioBarcode, and picks ReaderLayout when True.
    ''' </summary>
    Private _IsSiteBarcodeOptFieldIDs As Boolean
    <XmlElement("IsSiteBarcodeOptFieldIDs")> _
    Public Property IsSiteBarcodeOptFieldIDs As Boolean
        Get
            Return _IsSiteBarcodeOptFieldIDs
        End Get
        Set(value As Boolean)
            _IsSiteBarcodeOptFieldIDs = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the runtime type name of the barcode class that rendered the element.
    ''' </summary>
    Private _BarcodeType As String
    <XmlElement("BarcodeType")> _
    Public Property BarcodeType As String
        Get
            Return _BarcodeType
        End Get
        Set(value As String)
            _BarcodeType = value
        End Set
    End Property

    Private _BarcodeVersion As Integer
    <XmlElement("BarcodeVersion")> _
    Public Property BarcodeVersion As Integer
        Get
            Return _BarcodeVersion
        End Get
        Set(value As Integer)
            _BarcodeVersion = value
        End Set
    End Property

    ''' <summary>
    ''' RenderChecksum and ShowChecksum are captured only from a ValvivioBarcode's inner barcode.
    ''' </summary>
    Private _RenderChecksum As Boolean
    <XmlElement("RenderChecksum")> _
    Public Property RenderChecksum As Boolean
        Get
            Return _RenderChecksum
        End Get
        Set(value As Boolean)
            _RenderChecksum = value
        End Set
    End Property

    Private _ShowChecksum As Boolean
    <XmlElement("ShowChecksum")> _
    Public Property ShowChecksum As Boolean
        Get
            Return _ShowChecksum
        End Get
        Set(value As Boolean)
            _ShowChecksum = value
        End Set
    End Property

    ''' <summary>
    ''' Captured only from a ValvivioBarcode.
    ''' </summary>
    Private _HideBarCodeText As Boolean
    <XmlElement("HideBarCodeText")> _
    Public Property HideBarCodeText As Boolean
        Get
            Return _HideBarCodeText
        End Get
        Set(value As Boolean)
            _HideBarCodeText = value
        End Set
    End Property

    ''' <summary>
    ''' Parameterless constructor for XmlSerializer; it sets the same "N" codes that the capturing
    ''' constructor starts with.
    ''' </summary>
    Public Sub New()
        Me.FontStyle = "N"
        Me.FontWeight = "N"
    End Sub

End Class

''' <summary>
''' Carries the map link that a delete event refers to.
''' </summary>
Public Class MapLinkDeleteEventArgs
    Inherits EventArgs

    Private _mapLink As MapLink
    Public Property MapLink As MapLink
        Get
            Return _mapLink
        End Get
        Set(value As MapLink)
            _mapLink = value
        End Set
    End Property

    Public Sub New(mlink As MapLink)
        Me.MapLink = mlink
    End Sub

End Class

''' <summary>
''' Carries the zoom direction passed in by the raiser, with True stored as ZoomedIn.
''' </summary>
Public Class ZoomEventArgs

    Inherits EventArgs

    Private _ZoomedIn As Boolean
    Public Property ZoomedIn As Boolean
        Get
            Return _ZoomedIn
        End Get
        Set(value As Boolean)
            _ZoomedIn = value
        End Set
    End Property

    Public Sub New(inDirection As Boolean)
        Me.ZoomedIn = inDirection
    End Sub

End Class

Public Class ScalePercentageConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' The value is multiplied by 100 through late binding and formatted with the current culture,
    ''' so 1.25 becomes "125"; the culture argument is not used.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return (value * 100).ToString()
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Parses the text with the current culture and divides by 100, so "150" becomes 1.5; text
        ' that is not a number makes Double.Parse throw FormatException.
        Return (Double.Parse(CType(value, String)) / 100)
    End Function
End Class

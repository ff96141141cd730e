' Provides WPF building blocks that are used together. The first is an Image subclass that can
' offer a context menu to hide its picture, or to replace it with one chosen in a modal dialog for
' the Person in its DataContext. It also has a static helper that sizes an image control to a root
' element while keeping the image's aspect ratio. The second is a name/type pair for template
' fields. The third is a ContentControl that shows a Telerik barcode and can hide the barcode's
' text through an implicit Viewbox style. The barcode control's style dictionary is loaded in
' every constructor, so it is in place before any property setter reads the hidden-text style from
' it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.IO

Public Class PersonImage
    Inherits Controls.Image

#Region "DP - ContextMenu / HideItem / ContextMenu_ChangeImage / PersonImage"

    Private _showContextMenu As Boolean

    Public Property ShowContextMenu As Boolean
        Get
            Return _showContextMenu
        End Get
        Set(ByVal value As Boolean)
            _showContextMenu = value

            ' The menu is built only when the value is true and no ContextMenu exists yet, so
            ' repeated true assignments never add duplicate items. Setting false leaves an
            ' existing menu in place.
            If _showContextMenu Then
                If ContextMenu Is Nothing Then
                    ContextMenu = New Controls.ContextMenu
                    Dim cmHideItem As New MenuItem
                    Dim cmChangeImage As New MenuItem()

                    cmHideItem.Name = "HideImage"
                    cmHideItem.Header = ResourceTools.LocalizationExtension.GetResource("HideImage", Nothing)
                    AddHandler cmHideItem.Click, AddressOf Me.ContextMenu_HideItem_Click

                    cmChangeImage.Name = "ChangeImage"
                    cmChangeImage.Header = ResourceTools.LocalizationExtension.GetResource("ChangeImage", Nothing)
                    AddHandler cmChangeImage.Click, AddressOf Me.ContextMenu_ChangeImage_Click

                    ContextMenu.Items.Add(cmHideItem)
                    ContextMenu.Items.Add(cmChangeImage)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded on the first change-image click and then reused for later dialogs from this control.
    ''' </summary>
    Dim stylesDictionary As ResourceDictionary

    Sub ContextMenu_HideItem_Click(sender As Object, e As EventArgs)

        ' Only the displayed bitmap is cleared; the Person in DataContext keeps its photo data.
        MyBase.Source = Nothing
        MyBase.InvalidateVisual()
    End Sub

    Sub ContextMenu_ChangeImage_Click(sender As Object, e As EventArgs)
        ' Does nothing unless DataContext is a Person, because the dialog's view model needs that
        ' Person.
        If TypeOf DataContext Is Person Then
            If stylesDictionary Is Nothing Then
                stylesDictionary = New ResourceDictionary()
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If
            Dim vm As New ChangePersonImage
            vm.Person = CType(DataContext, Person)
            vm.SelectedImage = CType(DataContext, Person).DefaultPhoto
            Dim window As New ValvivioDialogWindow()
            window.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ChoosePhoto", Nothing))
            window.DataContext = vm
            window.Style = CType(stylesDictionary("ChangePersonImageStyle"), Style)
            window.Height = 500
            window.Width = 500
            window.SizeToContent = SizeToContent.Manual
            ' ShowDialog blocks until the dialog closes, and the result is then read back from vm.
            window.ShowDialog()
            If vm.WasCancelled = False AndAlso vm.SelectedImage IsNot Nothing Then
                '' set new image
                Dim newImage As New BitmapImage
                Using stream As New MemoryStream(vm.SelectedImage.Image)
                    newImage.BeginInit()
                    newImage.StreamSource = stream
                    ' OnLoad makes EndInit read the whole stream, so the bitmap stays usable after
                    ' the Using block disposes the MemoryStream.
                    newImage.CacheOption = BitmapCacheOption.OnLoad
                    newImage.EndInit()
                End Using
                MyBase.Source = newImage
                MyBase.InvalidateVisual()
            End If
        End If

    End Sub


    Public Sub New()
    End Sub
#End Region

    Public Shared Sub ResizeImageControl(ByVal item As PersonImage, ByVal root As FrameworkElement)
        Dim c As Double

        ' The differences are item size minus root size. As a result, ow and h below start out
        ' equal to the root's actual width and height.
        Dim hDiff As Double = (-1 * (root.ActualHeight - item.ActualHeight))
        Dim w As Double = (-1 * (root.ActualWidth - item.ActualWidth))
        Dim ow As Double = item.ActualWidth

        'default: not restricted by root
        ow = ow - w
        Dim h As Double = (item.ActualHeight - hDiff)

        c = item.ActualHeight / item.ActualWidth ' aspect ratio
        Dim Ec As Double = h / ow
        ' A case is chosen by comparing the root's height/width ratio with the item's ratio. For
        ' example, take an item 100 wide by 200 high (c = 2) and a root of 300 by 300 (Ec = 1,
        ' hDiff = -100). The first branch fits to height, giving ow = 150 and h = 300. Otherwise
        ' the else branch fits to width with h = ow * c.
        If (Ec < c And Not hDiff = 0) Or (Ec > c And w = 0) Then
            ow = h / c
            w = item.ActualWidth - ow
        Else
            h = ow * c
            hDiff = item.ActualHeight - h
            'handles width restriction
        End If
        ' Recomputing from w and hDiff gives back the size chosen by whichever branch ran.
        ow = item.ActualWidth - w

        h = (item.ActualHeight - hDiff)

        ' An infinite MinWidth counts as a lower bound of 0, and an infinite computed size falls
        ' back to MinWidth. The assigned size is never below a finite minimum.
        item.Width = (Math.Max(If(Double.IsInfinity(item.MinWidth), 0, item.MinWidth), If((Double.IsInfinity(ow)), item.MinWidth, ow)))
        item.Height = (Math.Max(If((Double.IsInfinity(item.MinHeight)), 0, item.MinHeight), If(Double.IsInfinity(h), item.MinHeight, h)))
    End Sub
End Class

''' <summary>
''' Holds a field's name and type as plain strings.
''' </summary>
Public Class CardTemplateDynamicField
#Region "Public Properties"
    Public Property Name As String
    Public Property Type As String
#End Region

#Region "Methods"
    Public Sub New(ByVal name As String, ByVal type As String)
        Me.Name = name
        Me.Type = type
    End Sub

    Public Overrides Function ToString() As String
        ' Whitespace-only names fall back to Object.ToString, which returns the type name.
        If Not String.IsNullOrWhiteSpace(Me.Name) Then
            Return Me.Name
        End If
        Return MyBase.ToString()
    End Function
#End Region
End Class

Public Class ValvivioBarcode
    Inherits ContentControl

#Region "Private Member Variables"
    Private _barcode As Telerik.Windows.Controls.Barcode.BarcodeBase
    Private _optionalFieldIDs As String
    Private _hideBarCodeText As Boolean
    ''' <summary>
    ''' Each constructor sets its Source, and the hidden-text style is looked up in it by key.
    ''' </summary>
    Private _stylesDictionary As New System.Windows.ResourceDictionary
    Private _siteOptionalFields As Boolean
#End Region

#Region "Public Properties"
    Public Property Barcode As Telerik.Windows.Controls.Barcode.BarcodeBase
        Get
            Return (_barcode)
        End Get
        Set(ByVal value As Telerik.Windows.Controls.Barcode.BarcodeBase)
            _barcode = value
            ' The barcode is also the control's displayed content.
            MyBase.Content = value
            If _hideBarCodeText AndAlso value IsNot Nothing Then
                ' The indexer assigns rather than adds, so it replaces an existing Viewbox entry
                ' instead of throwing.
                CType(value, System.Windows.FrameworkElement).Resources(GetType(Windows.Controls.Viewbox)) = _stylesDictionary("hiddenBarcodeTextStyle")
            End If
        End Set
    End Property
    Public Property OptionalFieldIDs As String
        Get
            Return _optionalFieldIDs
        End Get
        Set(ByVal value As String)
            _optionalFieldIDs = value
        End Set
    End Property
    Public Property HideBarCodeText As Boolean
        Get
            Return _hideBarCodeText
        End Get
        Set(ByVal value As Boolean)
            _hideBarCodeText = value
            If Barcode Is Nothing Then
                ' A barcode set later gets the style from the Barcode setter.
            ElseIf _hideBarCodeText Then
                ' The key is the Viewbox type, so the style applies as an implicit style to
                ' Viewboxes inside the barcode. Adding the same key twice
                ' throws, so this may only run while the style is absent.
                CType(Barcode, System.Windows.FrameworkElement).Resources.Add(GetType(Windows.Controls.Viewbox), _stylesDictionary("hiddenBarcodeTextStyle"))
            Else
                ' Clear removes every resource on the barcode, not just the hidden-text style.
                CType(Barcode, System.Windows.FrameworkElement).Resources.Clear()
            End If
        End Set
    End Property
    Public Property SiteOptionalFields As Boolean
        Get
            Return _siteOptionalFields
        End Get
        Set(ByVal value As Boolean)
            _siteOptionalFields = value
        End Set
    End Property
#End Region

#Region "Methods"
    Public Sub New(ByVal isSiteOptionalFields As Boolean, ByVal ids As String, ByVal bcode As Telerik.Windows.Controls.Barcode.BarcodeBase, ByVal hideBarcodeText As Boolean)
        ' The chained constructor loads the dictionary and sets the barcode as content before the
        ' style is read here.
        Me.New(isSiteOptionalFields, ids, bcode)
        ' The field is set directly rather than through the property, so the style is added
        ' exactly once below.
        _hideBarCodeText = hideBarcodeText
        If hideBarcodeText Then
            CType(Barcode, System.Windows.FrameworkElement).Resources.Add(GetType(Windows.Controls.Viewbox), _stylesDictionary("hiddenBarcodeTextStyle"))
        End If
    End Sub

    Public Sub New(ByVal isSiteOptionalFields As Boolean, ByVal ids As String, ByVal bcode As Telerik.Windows.Controls.Barcode.BarcodeBase)
        ' The parameterless constructor loads the same dictionary.
        _stylesDictionary.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")
        ' Text starts visible; the four-argument constructor overrides this after chaining.
        _hideBarCodeText = False
        _optionalFieldIDs = ids
        _barcode = bcode
        MyBase.Content = _barcode
        _siteOptionalFields = isSiteOptionalFields
    End Sub

    Public Sub New()
        ' The barcode and flags start at their defaults, and properties set later can read styles
        ' from the already loaded dictionary.
        _stylesDictionary.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")
    End Sub
#End Region

End Class

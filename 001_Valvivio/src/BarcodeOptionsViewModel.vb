' Collects a user's choice of barcode symbology and optional fields for a dialog, and builds a
' preview control encoding that choice. BarcodeType selects which getter produces content: PDF417
' and QR go through BarcodePDF417 and BarcodeQR, and every other listed type goes through Barcode,
' which wraps a Telerik control in a ValvivioBarcode. Each getter reads the IsSelected flags of
' either the common or the site optional-field list, chosen by IsSiteOptionalFields, and joins the
' selected IDs with spaces. Height and Width share one stored size with WPFHeight and WPFWidth,
' scaled by unitModifier and by 96. OkChoice clears the cached controls, rebuilds them, and closes
' the dialog only when a type and at least one field are chosen.
Imports System.ComponentModel
Imports System.Text
Imports BaseClassLibrary
Imports PDF417ClassLibrary
Imports QRClassLibrary
Imports System.Windows
Imports Valvivio.ResourceTools


''' <summary>
''' Dialog view model that keeps the checksum and text-visibility flags consistent with one another,
''' and raises PropertyChanged so bound views re-read derived values after a change.
''' </summary>
Friend Class BarcodeOptionsViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Command bound to the dialog's OK action; it runs OkChoice, which validates and then closes.
    ''' </summary>
    Public Property Ok As Commands.RelayCommand = New Commands.RelayCommand(AddressOf OkChoice)

    ''' <summary>
    ''' Cached result of Barcode; it is reused until BarcodeType no longer matches its control type
    ''' or OkChoice sets it to Nothing.
    ''' </summary>
    Private _barcode As ValvivioBarcode
    Private _barcodeType As Type
    Private _barcodeTypeOptions As List(Of ListItem)
    Private _optionalFieldOptions As List(Of ListItem)
    Private _siteOptionalFieldOptions As List(Of ListItem)
    Private _isSiteOptionalFields As Boolean
    Private _canUseSiteOptionalFields As Boolean
    Private _message As String
    Private _barcodePDF417 As Telerik.Windows.Controls.RadBarcodePDF417
    Private _barcodeQR As Telerik.Windows.Controls.RadBarcodeQR
    ''' <summary>
    ''' Starts True, so a new dialog includes a checksum but does not show it.
    ''' </summary>
    Private _includeChecksum As Boolean = True
    Private _showChecksum As Boolean
    Private _height As Double
    Private _width As Double
    ''' <summary>
    ''' Starts as AThous, where unitModifier is 1, so Height and Width first read the stored values
    ''' unchanged.
    ''' </summary>
    Private _unit As Enums.MeasurementUnit = Enums.MeasurementUnit.AThous
    Private _hideBarCodeText As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Shared event-args instances reused for the properties raised most often; other properties
    ''' build new args on each change.
    ''' </summary>
    Private Shared BarcodePropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("Barcode")
    Private Shared BarcodeTypePropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("BarcodeType")
    Private Shared MessagePropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("Message")
    Private Shared HeightPropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("Height")
    Private Shared WidthPropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("Width")
    Private Shared WPFHeightPropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("WPFHeight")
    Private Shared WPFWidthPropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("WPFWidth")

    Public Property HideBarCodeText As Boolean
        Get
            Return _hideBarCodeText
        End Get
        Set(value As Boolean)
            _hideBarCodeText = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HideBarCodeText"))
            ' Hidden text and a shown checksum are not kept together: hiding the text clears
            ' ShowChecksum, and ShowChecksum's setter does the reverse.
            If _hideBarCodeText And _showChecksum Then
                _showChecksum = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowChecksum"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each read while the type is PDF417 builds a new control from the current selections, so
    ''' nothing here is cached between reads.
    ''' </summary>
    Public ReadOnly Property BarcodePDF417 As Telerik.Windows.Controls.RadBarcodePDF417
        Get
            ' For any other type the last built control, or Nothing, is returned; OkChoice sets it
            ' to Nothing before validating so an older control cannot pass the checks.
            If BarcodeType Is GetType(Telerik.Windows.Controls.RadBarcodePDF417) Then
                _barcodePDF417 = New Telerik.Windows.Controls.RadBarcodePDF417
                Dim sb As StringBuilder = New StringBuilder()
                ' The text starts with the site flag and a tilde, e.g. site fields off with IDs 3
                ' and 7 selected gives "False~3 7 ", trimmed to "False~3 7"; OkChoice reads the
                ' part after the first tilde.
                sb.Append(String.Format("{0}~", _isSiteOptionalFields))
                If Not (_isSiteOptionalFields) Then
                    For Each fieldOptionItem As ListItem In OptionalFieldOptions
                        If fieldOptionItem.IsSelected Then
                            sb.Append(CType(fieldOptionItem.Value, OptionalField).ID.ToString + " ")
                        End If
                    Next fieldOptionItem
                Else
                    For Each fieldOptionItem As ListItem In SiteOptionalFieldOptions
                        If fieldOptionItem.IsSelected Then
                            sb.Append(CType(fieldOptionItem.Value, OptionalField).ID.ToString + " ")
                        End If
                    Next fieldOptionItem
                End If
                ' Text encoding mode is set before the text is assigned, so the control encodes
                ' the flag-plus-IDs string as text.
                _barcodePDF417.EncodingMode = PDF417ClassLibrary.EncodingMode.Text
                _barcodePDF417.Text = sb.ToString.Trim
            End If
            Return _barcodePDF417
        End Get
    End Property

    ''' <summary>
    ''' Same construction as BarcodePDF417, for QR: same "flag~IDs" text, rebuilt on every read
    ''' while the type is QR.
    ''' </summary>
    Public ReadOnly Property BarcodeQR As Telerik.Windows.Controls.RadBarcodeQR
        Get
            If BarcodeType Is GetType(Telerik.Windows.Controls.RadBarcodeQR) Then
                _barcodeQR = New Telerik.Windows.Controls.RadBarcodeQR
                Dim sb As StringBuilder = New StringBuilder()
                sb.Append(String.Format("{0}~", _isSiteOptionalFields))
                If Not (_isSiteOptionalFields) Then
                    For Each fieldOptionItem As ListItem In OptionalFieldOptions
                        If fieldOptionItem.IsSelected Then
                            sb.Append(CType(fieldOptionItem.Value, OptionalField).ID.ToString + " ")
                        End If
                    Next fieldOptionItem
                Else
                    For Each fieldOptionItem As ListItem In SiteOptionalFieldOptions
                        If fieldOptionItem.IsSelected Then
                            sb.Append(CType(fieldOptionItem.Value, OptionalField).ID.ToString + " ")
                        End If
                    Next fieldOptionItem
                End If
                ' Fixes byte mode and version 10 instead of leaving them to the control's
                ' defaults.
                _barcodeQR.Mode = QRClassLibrary.Modes.CodeMode.Byte
                _barcodeQR.Version = 10
                _barcodeQR.Text = sb.ToString.Trim
            End If
            Return _barcodeQR
        End Get
    End Property


    ''' <summary>
    ''' Builds the wrapped control for every listed type except PDF417 and QR; the Select Case has
    ''' no branch for those two, so the cached value is returned as it is.
    ''' </summary>
    Public ReadOnly Property Barcode As ValvivioBarcode
        Get
            If BarcodeType IsNot Nothing Then
                ' Rebuilds only when nothing is cached or the type changed, so changing field
                ' selections alone does not refresh the preview until OkChoice sets the cache to
                ' Nothing.
                If _barcode Is Nothing OrElse BarcodeType IsNot _barcode.Barcode.GetType Then

                    Dim barcodeTelerik As Telerik.Windows.Controls.Barcode.BarcodeBase = Nothing
                    ' Maps the chosen Type to a new instance of that exact Telerik class; Select
                    ' Case on a Type compares with equality.
                    Select Case BarcodeType

                        Case GetType(Telerik.Windows.Controls.RadBarcode11)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode11
                        Case GetType(Telerik.Windows.Controls.RadBarcode128)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode128
                        Case GetType(Telerik.Windows.Controls.RadBarcode128A)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode128A
                        Case GetType(Telerik.Windows.Controls.RadBarcode128B)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode128B
                        Case GetType(Telerik.Windows.Controls.RadBarcode128C)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode128C
                        Case GetType(Telerik.Windows.Controls.RadBarcode25Interleaved)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode25Interleaved
                        Case GetType(Telerik.Windows.Controls.RadBarcode25Standard)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode25Standard
                        Case GetType(Telerik.Windows.Controls.RadBarcode39)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode39
                        Case GetType(Telerik.Windows.Controls.RadBarcode39Extended)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode39Extended
                        Case GetType(Telerik.Windows.Controls.RadBarcode93)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode93
                        Case GetType(Telerik.Windows.Controls.RadBarcode93Extended)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcode93Extended
                        Case GetType(Telerik.Windows.Controls.RadBarcodeCodebar)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeCodebar
                        Case GetType(Telerik.Windows.Controls.RadBarcodeEAN13)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeEAN13
                        Case GetType(Telerik.Windows.Controls.RadBarcodeEAN8)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeEAN8
                        Case GetType(Telerik.Windows.Controls.RadBarcodeMSI)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeMSI
                        Case GetType(Telerik.Windows.Controls.RadBarcodePostnet)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodePostnet
                        Case GetType(Telerik.Windows.Controls.RadBarcodeUPCA)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeUPCA
                        Case GetType(Telerik.Windows.Controls.RadBarcodeUPCE)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeUPCE
                        Case GetType(Telerik.Windows.Controls.RadBarcodeUPCSupplement2)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeUPCSupplement2
                        Case GetType(Telerik.Windows.Controls.RadBarcodeUPCSupplement5)
                            barcodeTelerik = New Telerik.Windows.Controls.RadBarcodeUPCSupplement5
                    End Select
                    ' Stays Nothing for a type with no branch, and then no ValvivioBarcode is
                    ' created.
                    If barcodeTelerik IsNot Nothing Then
                        ' Gives the control the fixed sample content 12345, converted to its
                        ' string form, rather than the field IDs; the IDs go to the
                        ' ValvivioBarcode constructor.
                        barcodeTelerik.Text = 12345
                        barcodeTelerik.RestrictAspectRatio = True
                        Dim sb As StringBuilder = New StringBuilder()
                        If Not (_isSiteOptionalFields) Then
                            For Each fieldOptionItem As ListItem In OptionalFieldOptions
                                If fieldOptionItem.IsSelected Then
                                    sb.Append(CType(fieldOptionItem.Value, OptionalField).ID.ToString + " ")
                                End If
                            Next fieldOptionItem
                        Else
                            For Each fieldOptionItem As ListItem In SiteOptionalFieldOptions
                                If fieldOptionItem.IsSelected Then
                                    sb.Append(CType(fieldOptionItem.Value, OptionalField).ID.ToString + " ")
                                End If
                            Next fieldOptionItem
                        End If
                        ' Unlike the PDF417 and QR paths, the site flag is passed as a separate
                        ' argument and not prefixed with a tilde, and HideBarCodeText is read at
                        ' build time.
                        _barcode = New ValvivioBarcode(_isSiteOptionalFields, sb.ToString.Trim, barcodeTelerik, HideBarCodeText)
                    End If
                End If
            End If
            ' Returns Nothing while BarcodeType is Nothing or is PDF417 or QR with nothing cached.
            Return _barcode
        End Get
    End Property


    Public Property BarcodeType As Type
        Get
            Return _barcodeType
        End Get
        Set(value As Type)
            _barcodeType = value
            ' Raising Barcode as well makes bound views re-read it, which rebuilds the control for
            ' the new type.
            RaiseEvent PropertyChanged(Me, BarcodeTypePropertyChanged)
            RaiseEvent PropertyChanged(Me, BarcodePropertyChanged)
        End Set
    End Property

    ''' <summary>
    ''' Built once with 22 entries; the PDF417 and QR entries are served by their own getters, the
    ''' other 20 by Barcode.
    ''' </summary>
    Public ReadOnly Property BarcodeTypeOptions As List(Of ListItem)
        Get
            If _barcodeTypeOptions Is Nothing Then
                _barcodeTypeOptions = New List(Of ListItem)
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode11), "RadBarcode11", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode128), "RadBarcode128", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode128A), "RadBarcode128A", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode128B), "RadBarcode128B", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode128C), "RadBarcode128C", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode25Interleaved), "RadBarcode25Interleaved", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode25Standard), "RadBarcode25Standard", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode39), "RadBarcode39", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode39Extended), "RadBarcode39Extended", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode93), "RadBarcode93", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcode93Extended), "RadBarcode93Extended", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeCodebar), "RadBarcodeCodebar", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeEAN13), "RadBarcodeEAN13", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeEAN8), "RadBarcodeEAN8", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeMSI), "RadBarcodeMSI", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodePDF417), "RadBarcodePDF417", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodePostnet), "RadBarcodePostnet", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeQR), "RadBarcodeQR", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeUPCA), "RadBarcodeUPCA", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeUPCE), "RadBarcodeUPCE", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeUPCSupplement2), "RadBarcodeUPCSupplement2", ""))
                _barcodeTypeOptions.Add(New ListItem(GetType(Telerik.Windows.Controls.RadBarcodeUPCSupplement5), "RadBarcodeUPCSupplement5", ""))

            End If
            Return _barcodeTypeOptions
        End Get
    End Property
    ''' <summary>
    ''' Built once from ApplicationSettings.CommonOptionalFields; the same ListItem objects hold the
    ''' IsSelected state that every barcode getter reads, so selections survive later reads.
    ''' </summary>
    Public ReadOnly Property OptionalFieldOptions As List(Of ListItem)
        Get
            If _optionalFieldOptions Is Nothing Then
                _optionalFieldOptions = New List(Of ListItem)
                For Each optionalFieldItem As OptionalField In ApplicationSettings.CommonOptionalFields
                    _optionalFieldOptions.Add(New ListItem(optionalFieldItem, "", ""))
                Next
            End If
            Return _optionalFieldOptions
        End Get
    End Property

    ''' <summary>
    ''' Site counterpart of OptionalFieldOptions, built once from
    ''' ApplicationSettings.SiteOptionalFields; read only while IsSiteOptionalFields is True.
    ''' </summary>
    Public ReadOnly Property SiteOptionalFieldOptions As List(Of ListItem)
        Get
            If _siteOptionalFieldOptions Is Nothing Then
                _siteOptionalFieldOptions = New List(Of ListItem)
                For Each optionalFieldItem As OptionalField In ApplicationSettings.SiteOptionalFields
                    _siteOptionalFieldOptions.Add(New ListItem(optionalFieldItem, "", ""))
                Next
            End If
            Return _siteOptionalFieldOptions

        End Get
    End Property

    ''' <summary>
    ''' Chooses which of the two field lists the getters read; the selections in the other list are
    ''' kept but ignored.
    ''' </summary>
    Public Property IsSiteOptionalFields As Boolean
        Get
            Return _isSiteOptionalFields
        End Get
        Set(value As Boolean)
            _isSiteOptionalFields = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSiteOptionalFields"))
        End Set
    End Property

    ''' <summary>
    ''' Fixed by the constructor argument; there is no setter, so it does not change while the
    ''' dialog is open.
    ''' </summary>
    Public ReadOnly Property DisplaySiteOptionalFields As Boolean
        Get
            Return _canUseSiteOptionalFields
        End Get
    End Property

    Public Property IncludeChecksum As Boolean
        Get
            Return _includeChecksum
        End Get
        Set(value As Boolean)
            _includeChecksum = value
            ' Turning the checksum off also turns ShowChecksum off, because a checksum cannot be
            ' shown if it is not included.
            If Not _includeChecksum Then
                _showChecksum = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowChecksum"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' ShowChecksum True implies IncludeChecksum True and HideBarCodeText False; the setter
    ''' enforces both and raises the change for each flag it alters.
    ''' </summary>
    Public Property ShowChecksum As Boolean
        Get
            Return _showChecksum
        End Get
        Set(value As Boolean)
            _showChecksum = value
            ' Clearing ShowChecksum changes no other flag; only setting it True forces the other
            ' two.
            If _showChecksum Then
                If Not _includeChecksum Then
                    _includeChecksum = True
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeChecksum"))
                End If
                If _hideBarCodeText Then
                    _hideBarCodeText = False
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HideBarCodeText"))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Factor between the stored size and WPF units: a stored 2 reads as WPFHeight 192.
    ''' </summary>
    Private wpfUnitModifier As Double = 96.0

    ''' <summary>
    ''' Reads and writes the same _height field as Height, but through the 96 factor instead of
    ''' unitModifier, so both views stay in step without any change event between them.
    ''' </summary>
    Public Property WPFHeight As Double
        Get
            Return _height * wpfUnitModifier
        End Get
        Set(value As Double)
            ' Setting WPFHeight to 192 stores 2, which Height then reads as 2 under AThous.
            _height = value / wpfUnitModifier
        End Set
    End Property

    Public Property WPFWidth As Double
        Get
            Return _width * wpfUnitModifier
        End Get
        Set(value As Double)
            _width = value / wpfUnitModifier
        End Set
    End Property

    ''' <summary>
    ''' The stored value is divided by the modifier for the current Unit. Example: in Millimeters
    ''' the modifier is 0.03937, so setting Height to 10 stores 0.3937, and WPFHeight then reads
    ''' 37.7952.
    ''' </summary>
    Public Property Height As Double
        Get
            Return _height / unitModifier
        End Get
        Set(value As Double)
            _height = value * unitModifier
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Height for _width: the setter multiplies by unitModifier and the getter divides by
    ''' it.
    ''' </summary>
    Public Property Width As Double
        Get
            Return _width / unitModifier
        End Get
        Set(value As Double)
            _width = value * unitModifier
        End Set
    End Property

    ''' <summary>
    ''' Changing the unit leaves _height and _width as they are and only changes how Height and
    ''' Width read them.
    ''' </summary>
    Public Property Unit As Enums.MeasurementUnit
        Get
            Return _unit
        End Get
        Set(value As Enums.MeasurementUnit)
            ' Height and Width are re-raised because their readings change with the modifier, e.g.
            ' a stored 0.3937 reads 10 in Millimeters and 0.3937 in AThous.
            _unit = value
            RaiseEvent PropertyChanged(Me, HeightPropertyChanged)
            RaiseEvent PropertyChanged(Me, WidthPropertyChanged)
        End Set
    End Property

    ''' <summary>
    ''' Factor from the displayed unit to the stored size: 1 for AThous, otherwise the 0.03937
    ''' default.
    ''' </summary>
    Private ReadOnly Property unitModifier As Double
        Get
            Const inchModifier As Double = 0.03937
            Dim modifier As Double = inchModifier

            ' The ThousandthInches case assigns nothing, so it keeps the default set above.
            Select Case Unit

                ' AThous is the stored unit itself, so Height and Width equal the stored values.
                Case Enums.MeasurementUnit.AThous
                    modifier = 1

                Case Enums.MeasurementUnit.ThousandthInches

                Case Enums.MeasurementUnit.Millimeters
                    ' The inch factor per millimetre, which is 0.03937.
                    modifier = inchModifier

            End Select

            Return modifier

        End Get
    End Property

    ''' <summary>
    ''' Validation text shown by the dialog; only OkChoice sets it, and a successful OK leaves the
    ''' previous message unchanged.
    ''' </summary>
    Public Property Message As String
        Get
            Return _message
        End Get
        Private Set(value As String)
            _message = value
            RaiseEvent PropertyChanged(Me, MessagePropertyChanged)
        End Set
    End Property

    ''' <summary>
    ''' The flag only controls DisplaySiteOptionalFields; IsSiteOptionalFields still starts False
    ''' whatever is passed.
    ''' </summary>
    Public Sub New(canUseSiteOptionalFields As Boolean)
        _canUseSiteOptionalFields = canUseSiteOptionalFields
    End Sub

    ''' <summary>
    ''' Validates the current choice and closes the dialog only when it passes; on failure it sets
    ''' Message and leaves the dialog open.
    ''' </summary>
    Private Sub OkChoice()
        Dim OKToClose As Boolean = True
        ' Clearing all three caches makes the getters below rebuild from the current type and
        ' selections instead of returning a control built earlier.
        _barcode = Nothing
        _barcodePDF417 = Nothing
        _barcodeQR = Nothing
        ' The checks use And, not AndAlso, so all three getters run; with a valid type exactly one
        ' of them returns a control.
        If BarcodeType Is Nothing OrElse ((Barcode Is Nothing And BarcodePDF417 Is Nothing And BarcodeQR Is Nothing)) Then
            Message = LocalizationExtension.GetResource("BarcodeTypeMissing", Nothing)
            OKToClose = False
        ElseIf (Barcode IsNot Nothing AndAlso String.IsNullOrWhiteSpace(Barcode.OptionalFieldIDs)) OrElse
               (BarcodePDF417 IsNot Nothing AndAlso String.IsNullOrWhiteSpace(BarcodePDF417.Text.Substring(BarcodePDF417.Text.IndexOf("~"c) + 1))) OrElse
               (BarcodeQR IsNot Nothing AndAlso String.IsNullOrWhiteSpace(BarcodeQR.Text.Substring(BarcodeQR.Text.IndexOf("~"c) + 1))) Then
            ' Reached when a control was built but its field part is blank: OptionalFieldIDs for
            ' the wrapped barcode, or the text after the first tilde for PDF417 and QR, e.g.
            ' "False~" leaves an empty string.
            Message = LocalizationExtension.GetResource("BarcodeOptionalFieldMissing", Nothing)
            OKToClose = False
        End If

        ' CloseChoice runs only after both checks pass.
        If OKToClose Then
            CloseChoice()
        End If

    End Sub

End Class

Imports System.IO

Namespace ThirdParty.CSSN

''' <summary>
''' Scanning common to the SS800 drivers: the card is scanned to a temporary file whose contents
''' become ScannedImage. Disposing releases the scanner.
''' </summary>
Public MustInherit Class SS800
    Inherits Scanner
    Implements IDisposable

    Private _scannedImage As Byte()

    ''' <summary>
    ''' The scanned card as stored in the file, or Nothing before a scan.
    ''' </summary>
    Public ReadOnly Property ScannedImage As Byte()
        Get
            Return _scannedImage
        End Get
    End Property

#Region " Methods "

    ''' <summary>
    ''' Scans the card to a temporary file and lets the driver read it before the file is deleted.
    ''' Any status below 1 from the scanner counts as failure.
    ''' </summary>
    Public Sub Scan()
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".bmp")

        CScan.ScanToFile(fileName)
        If CScan.LastErrorStatus < 1 Then
            Throw New Exception(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerScanFailed", Nothing)))
        End If

        Try
            _scannedImage = File.ReadAllBytes(fileName)
            ReadCard(fileName)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the driver's data from the scanned file.
    ''' </summary>
    Protected MustOverride Sub ReadCard(fileName As String)

    Public Sub Dispose() Implements IDisposable.Dispose
        CScanEx.UnInit()
    End Sub

#End Region

End Class

''' <summary>
''' Driver's licence scanner: the state is detected from the scanned card, its fields are read
''' through the SDK's IIdData and its face image becomes ScannedPhoto.
''' </summary>
Public Class SS800R
    Inherits SS800

    Private _idData As NetScanW.IIdData
    Private _scannedPhoto As Byte()

    Public ReadOnly Property ScannedPhoto As Byte()
        Get
            Return _scannedPhoto
        End Get
    End Property

    Public ReadOnly Property GivenName As String
        Get
            Return _idData.NameFirst
        End Get
    End Property

    Public ReadOnly Property MiddleName As String
        Get
            Return _idData.NameMiddle
        End Get
    End Property

    Public ReadOnly Property Surname As String
        Get
            Return _idData.NameLast
        End Get
    End Property

    Public ReadOnly Property Address As String
        Get
            Return _idData.Address
        End Get
    End Property

    Public ReadOnly Property City As String
        Get
            Return _idData.City
        End Get
    End Property

    Public ReadOnly Property County As String
        Get
            Return _idData.County
        End Get
    End Property

    Public ReadOnly Property DateOfBirth As String
        Get
            Return _idData.DateOfBirth
        End Get
    End Property

    Public ReadOnly Property Eyes As String
        Get
            Return _idData.Eyes
        End Get
    End Property

    Public ReadOnly Property Hair As String
        Get
            Return _idData.Hair
        End Get
    End Property

    Public ReadOnly Property Height As String
        Get
            Return _idData.Height
        End Get
    End Property

    Public ReadOnly Property LicenseNumber As String
        Get
            Return _idData.Id
        End Get
    End Property

    Public ReadOnly Property Sex As String
        Get
            Return _idData.Sex
        End Get
    End Property

    Public ReadOnly Property State As String
        Get
            Return _idData.State
        End Get
    End Property

    Public ReadOnly Property Weight As String
        Get
            Return _idData.Weight
        End Get
    End Property

    Public ReadOnly Property ZipCode As String
        Get
            Return _idData.Zip
        End Get
    End Property

    Protected Overrides Sub ReadCard(fileName As String)
        Dim angle As Integer
        Dim faceFile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".jpg")

        _idData = CType(CreateObject("NetScanW.IdData"), NetScanW.IIdData)
        Dim state As Integer = _idData.AutoDetectStateEx(fileName, angle)
        If _idData.ProcState(fileName, state) < 1 Then
            Throw New Exception(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerScanFailed", Nothing)))
        End If
        _idData.RefreshData()

        ' A card without a face image leaves ScannedPhoto as Nothing.
        If _idData.GetFaceImage(fileName, faceFile, state) > 0 AndAlso File.Exists(faceFile) Then
            _scannedPhoto = File.ReadAllBytes(faceFile)
            File.Delete(faceFile)
        End If
    End Sub

End Class

''' <summary>
''' Business card scanner: only the card image is kept; its fields are read late-bound from the
''' SDK's business card component, which 001 holds no interface for.
''' </summary>
Public Class SS800NR
    Inherits SS800

    Private _card As Object

    Public ReadOnly Property GivenName As String
        Get
            Return _card.NameFirst
        End Get
    End Property

    Public ReadOnly Property MiddleName As String
        Get
            Return _card.NameMiddle
        End Get
    End Property

    Public ReadOnly Property Surname As String
        Get
            Return _card.NameLast
        End Get
    End Property

    Public ReadOnly Property Address As String
        Get
            Return _card.Address
        End Get
    End Property

    Public ReadOnly Property City As String
        Get
            Return _card.City
        End Get
    End Property

    Public ReadOnly Property Company As String
        Get
            Return _card.Company
        End Get
    End Property

    Public ReadOnly Property Country As String
        Get
            Return _card.Country
        End Get
    End Property

    Public ReadOnly Property Email As String
        Get
            Return _card.Email
        End Get
    End Property

    Public ReadOnly Property Fax As String
        Get
            Return _card.Fax
        End Get
    End Property

    Public ReadOnly Property State As String
        Get
            Return _card.State
        End Get
    End Property

    Public ReadOnly Property Telephone As String
        Get
            Return _card.Phone
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Return _card.Title
        End Get
    End Property

    Public ReadOnly Property Website As String
        Get
            Return _card.WebSite
        End Get
    End Property

    Public ReadOnly Property ZipCode As String
        Get
            Return _card.Zip
        End Get
    End Property

    Protected Overrides Sub ReadCard(fileName As String)
        _card = CreateObject("NetScanW.BizCard")
        If _card.ProcessImage(fileName) < 1 Then
            Throw New Exception(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerScanFailed", Nothing)))
        End If
    End Sub

End Class

End Namespace

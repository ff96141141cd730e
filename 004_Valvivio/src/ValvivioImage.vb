Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' A picture kept in the database: a person's photo or signature, a user's or site's picture, a
''' device image or a card template graphic. The contents are the file's bytes; Extension names
''' the file format.
''' </summary>
Public Class ValvivioImage
    Inherits UniqueBase

    Protected Shared ReadOnly ImageEventArgs As New PropertyChangedEventArgs("Image")
    Protected Shared ReadOnly TypeEventArgs As New PropertyChangedEventArgs("Type")
    Protected Shared ReadOnly ExtensionEventArgs As New PropertyChangedEventArgs("Extension")

#Region "Constructors"
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new image of the owner (parentObject), not saved until the owner's image list is.
    ''' </summary>
    Public Sub New(ByVal parentObject As Object, ByVal contents As Byte(), ByVal imageType As Enums.ImageType, ByVal extension As Enums.ImageExtension)
        Me.New(parentObject, contents, imageType, extension, Nothing)
    End Sub

    ''' <summary>
    ''' As above, with the row made in workingTable (the images of a detached person).
    ''' </summary>
    Protected Friend Sub New(ByVal parentObject As Object, ByVal contents As Byte(), ByVal imageType As Enums.ImageType, ByVal extension As Enums.ImageExtension, ByVal workingTable As DataTable)
        MyBase.New(DAL.ValvivioImage.Create(workingTable), parentObject)
        _row("Contents") = contents
        _row("Type") = imageType
        _row("Extension") = extension
    End Sub
#End Region

#Region "Properties"
    Friend ReadOnly Property ImageRow As DataRow
        Get
            Return _row
        End Get
    End Property

    ''' <summary>
    ''' The file's bytes.
    ''' </summary>
    Public Property Image As Byte()
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Contents")) Then Return Nothing
            Return DirectCast(_row("Contents"), Byte())
        End Get
        Set(ByVal value As Byte())
            If value Is Nothing OrElse value.Length = 0 OrElse Not IsContentValid(value) Then Throw New ArgumentException(Utils.GetDataValidationResource("InvalidImage"), "value")
            _propertyHistory.Add("Image", Nothing, Me, False, "", False, Nothing)
            _row("Contents") = value
            OnPropertyChanged(ImageEventArgs)
        End Set
    End Property

    Public Property Type As Enums.ImageType
        Get
            Return CType(_row("Type"), Enums.ImageType)
        End Get
        Set(ByVal value As Enums.ImageType)
            _propertyHistory.Add("Type", Type, Me, False, "", True, Nothing)
            _row("Type") = value
            OnPropertyChanged(TypeEventArgs)
        End Set
    End Property

    Public ReadOnly Property Extension As Enums.ImageExtension
        Get
            Return CType(_row("Extension"), Enums.ImageExtension)
        End Get
    End Property
#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes the image when it is new, changed or deleted.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        PreSave()
        DAL.ValvivioImage.Save(_row, transaction, _row.Table)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.ValvivioImage.Delete(_row)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ImageEventArgs)
        OnPropertyChanged(TypeEventArgs)
        OnPropertyChanged(ExtensionEventArgs)
    End Sub
#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' True when the bytes are a picture that can be read.
    ''' </summary>
    Public Shared Function IsContentValid(ByVal contents As Byte()) As Boolean
        If contents Is Nothing OrElse contents.Length = 0 Then Return False
        Try
            Using stream As New MemoryStream(contents)
                Using picture As Image = Drawing.Image.FromStream(stream)
                    Return picture.Width > 0 AndAlso picture.Height > 0
                End Using
            End Using
        Catch ex As ArgumentException
            Return False
        Catch ex As OutOfMemoryException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The format to write a picture of the extension in; Nothing for formats that cannot be
    ''' written (hdp, jxr, wdp).
    ''' </summary>
    Public Shared Function GetImageFormat(ByVal extension As Enums.ImageExtension) As ImageFormat
        Select Case extension
            Case Enums.ImageExtension.jpg, Enums.ImageExtension.jpeg, Enums.ImageExtension.jpe
                Return ImageFormat.Jpeg
            Case Enums.ImageExtension.bmp
                Return ImageFormat.Bmp
            Case Enums.ImageExtension.gif
                Return ImageFormat.Gif
            Case Enums.ImageExtension.ico
                Return ImageFormat.Icon
            Case Enums.ImageExtension.png
                Return ImageFormat.Png
            Case Enums.ImageExtension.tif, Enums.ImageExtension.tiff, Enums.ImageExtension.MultiPageTiff
                Return ImageFormat.Tiff
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Scales the picture down, keeping its proportions, until its file in the format is no larger
    ''' than targetSize bytes. Returns Nothing (and logs why) when the picture cannot be read.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal contents As Byte(), ByVal targetSize As Integer, ByVal format As ImageFormat) As Byte()
        If contents Is Nothing Then Return Nothing
        If contents.Length <= targetSize Then Return contents
        If format Is Nothing Then format = ImageFormat.Jpeg
        Try
            Using stream As New MemoryStream(contents)
                Using original As Image = Drawing.Image.FromStream(stream)
                    Dim scale As Double = Math.Sqrt(targetSize / CDbl(contents.Length))
                    Dim result As Byte() = contents
                    Do
                        Dim width As Integer = Math.Max(1, CInt(original.Width * scale))
                        Dim height As Integer = Math.Max(1, CInt(original.Height * scale))
                        result = ScaleImage(original, width, height, format)
                        scale *= 0.9
                    Loop While result.Length > targetSize AndAlso scale > 0.01
                    Return result
                End Using
            End Using
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The picture in the file, scaled down (never up) to fit within width by height, written in
    ''' the format.
    ''' </summary>
    Public Shared Function ResizeBitmapToFitDimensions(ByVal fileName As String, ByVal format As ImageFormat, ByVal height As Double, ByVal width As Double) As MemoryStream
        If format Is Nothing Then format = ImageFormat.Png
        Using original As Image = Drawing.Image.FromFile(fileName)
            Dim scale As Double = 1
            If width > 0 AndAlso height > 0 Then scale = Math.Min(1, Math.Min(width / original.Width, height / original.Height))
            Dim result As Byte() = ScaleImage(original, Math.Max(1, CInt(original.Width * scale)), Math.Max(1, CInt(original.Height * scale)), format)
            Return New MemoryStream(result)
        End Using
    End Function

    Private Shared Function ScaleImage(ByVal original As Image, ByVal width As Integer, ByVal height As Integer, ByVal format As ImageFormat) As Byte()
        Using scaled As New Bitmap(width, height)
            Using graphics As Graphics = Drawing.Graphics.FromImage(scaled)
                graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                graphics.DrawImage(original, 0, 0, width, height)
            End Using
            Using output As New MemoryStream
                scaled.Save(output, format)
                Return output.ToArray
            End Using
        End Using
    End Function
#End Region

End Class

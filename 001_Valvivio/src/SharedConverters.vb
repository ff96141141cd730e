Imports System.Globalization
Imports System.IO

' Converters the pages look up by key in Resources/StylesDictionary.xaml, and the two image
' converters MainPage and AboutPage create in code.

''' <summary>
''' Turns True into False and back; anything that is not True gives True.
''' </summary>
Public Class InvertedBooleanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Not (TypeOf value Is Boolean AndAlso CBool(value))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not (TypeOf value Is Boolean AndAlso CBool(value))
    End Function
End Class

''' <summary>
''' True only for a Boolean True; Nothing or any other value gives False. The parameter only
''' names, for the reader, the settings the bound value stands for.
''' </summary>
Public Class IsBooleanlyTrueConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return TypeOf value Is Boolean AndAlso CBool(value)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' An enum value shows its localized description; any other value is looked up as a resource
''' key and shows as itself when no file has it.
''' </summary>
Public Class LocalizationConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        If TypeOf value Is [Enum] Then Return Utils.GetEnumResource(DirectCast(value, [Enum]))
        Dim text As Object = ResourceTools.LocalizationExtension.GetResource(value.ToString(), Nothing)
        Return If(text, value.ToString())
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Shows the text as it is and, on the way back, cuts it to the length given as the parameter:
''' with 10, "12345678901" is stored as "1234567890".
''' </summary>
Public Class MaxLengthStringConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim text As String = TryCast(value, String)
        Dim maxLength As Integer = CInt(parameter)
        If text IsNot Nothing AndAlso text.Length > maxLength Then Return text.Substring(0, maxLength)
        Return text
    End Function
End Class

''' <summary>
''' An empty or missing text collapses its element; any other text shows it.
''' </summary>
Public Class StringIsNullOrEmptyToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Bound to a list group: a group with no items collapses.
''' </summary>
Public Class DataObjectCountToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim group = TryCast(value, CollectionViewGroup)
        Return If(group Is Nothing OrElse group.ItemCount = 0, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Shows a System.Drawing image (as the resource files hold them) in WPF; no image gives none.
''' </summary>
Public Class ImageSourceConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim picture = TryCast(value, System.Drawing.Image)
        If picture Is Nothing Then Return Nothing
        Using stream As New MemoryStream
            picture.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
            Return ImageFromBytes(stream.ToArray())
        End Using
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' OnLoad decodes the whole image at once, so the bytes are not held afterwards.
    ''' </summary>
    Friend Shared Function ImageFromBytes(ByVal bytes As Byte()) As BitmapImage
        Dim image As New BitmapImage
        Using stream As New MemoryStream(bytes)
            image.BeginInit()
            image.CacheOption = BitmapCacheOption.OnLoad
            image.StreamSource = stream
            image.EndInit()
        End Using
        Return image
    End Function
End Class

''' <summary>
''' Shows the stored custom logo (its file bytes); no bytes give no image.
''' </summary>
Public Class EnterpriseLogoImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim bytes = TryCast(value, Byte())
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Return ImageSourceConverter.ImageFromBytes(bytes)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Gives the parameter as a number whatever the bound value, for sizes fixed in the markup.
''' </summary>
Public Class DoubleParameterConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Double.Parse(CStr(parameter), CultureInfo.InvariantCulture)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' An enum member's name with its first letter in capitals ("ToString_Cap"): cardOnly gives
''' CardOnly.
''' </summary>
Public Class EnumNameConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Dim text As String = value.ToString()
        If text.Length = 0 Then Return text
        Return Char.ToUpper(text(0)) & text.Substring(1)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Shows a time stored in UTC in local time (Utils.ConvertDateFromUTCDate).
''' </summary>
Public Class LocalDateTimeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not TypeOf value Is Date Then Return value
        Return Utils.ConvertDateFromUTCDate(CDate(value))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Bound to the Visibility of a label beside the element: while the label is collapsed the
''' element spans the number of columns given as the parameter, otherwise one.
''' </summary>
Public Class VisibilityToColumnSpanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Collapsed Then Return CInt(parameter)
        Return 1
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

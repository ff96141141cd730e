' Turns an SMTP settings object into a Boolean that is True when its authentication type is
' anything other than Anonymous. A null value yields Nothing, and the conversion runs one way
' only.
Imports System.Globalization
Imports System.Windows.Data
Imports Telerik.Windows.Controls

Public Class AnonymousConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' A value that is not an SMTP object makes CType throw an InvalidCastException.
        If value IsNot Nothing Then Return CType(value, SMTP).AuthenticationType <> Enums.SMTPAuthenticationType.Anonymous

        Return Nothing

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Namespace Converters
''' <summary>
''' Converter for ChannelContent visibility
''' </summary>
Public Class ChannelVisibilityConverter
    Implements IValueConverter

#Region "Methods - public"

    ''' <summary>
    ''' The convert.
    ''' </summary>
    ''' <param name="value">
    ''' The value.
    ''' </param>
    ''' <param name="targetType">
    ''' The target type.
    ''' </param>
    ''' <param name="parameter">
    ''' The parameter.
    ''' </param>
    ''' <param name="culture">
    ''' The culture.
    ''' </param>
    ''' <returns>
    ''' The <see cref="Object"/>.
    ''' </returns>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type,
        ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
        Implements IValueConverter.Convert

        'check if value was passed
        If (value IsNot Nothing) Then
            'visible only when the value is True
            If value = True Then
                ' Only a value that compares equal to True shows the content. Any other value,
                ' including False, collapses it.
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            ' A null value also collapses the content, so nothing is shown and no layout space is
            ' kept when the binding has no value.
            Return Visibility.Collapsed
        End If
    End Function

    ''' <summary>
    ''' The convert back.
    ''' </summary>
    ''' <param name="value">
    ''' The value.
    ''' </param>
    ''' <param name="targetType">
    ''' The target type.
    ''' </param>
    ''' <param name="parameter">
    ''' The parameter.
    ''' </param>
    ''' <param name="culture">
    ''' The culture.
    ''' </param>
    ''' <returns>
    ''' The <see cref="Object"/>.
    ''' </returns>
    ''' <exception cref="NotImplementedException">
    ''' </exception>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type,
        ByVal parameter As Object, ByVal culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack
        ' The converter works one way only. Using it in a TwoWay binding throws here as soon as
        ' the target pushes a value back.
        Throw New NotImplementedException
    End Function

#End Region

End Class
End Namespace

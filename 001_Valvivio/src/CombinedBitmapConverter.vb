Partial Public Class CombinedBitmapConverter

    ''' <summary>
    ''' The status picture is shown only; a picture is never turned back into the image and status.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class

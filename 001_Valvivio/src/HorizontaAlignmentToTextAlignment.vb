' Converts a WPF HorizontalAlignment into a TextAlignment, so a binding can align text to match an
' element's horizontal alignment. Any other input gives Left.
Imports System.Windows
Imports System.Windows.Data

Public Class HorizontaAlignmentToTextAlignment
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Left is the starting value, so null or a value of another type still returns a valid
        ' TextAlignment.
        Dim ta As TextAlignment = TextAlignment.Left
        If TypeOf value Is HorizontalAlignment Then
            Select Case value
                Case HorizontalAlignment.Center
                    ta = TextAlignment.Center
                Case HorizontalAlignment.Left
                    ta = TextAlignment.Left
                Case HorizontalAlignment.Right
                    ta = TextAlignment.Right
                ' Stretch is mapped to Justify, which spreads the text across the full line width.
                Case HorizontalAlignment.Stretch
                    ta = TextAlignment.Justify
            End Select
        End If
        Return ta
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New System.NotImplementedException()
    End Function
End Class

' Provides two one-way WPF binding converters: one maps an item count to a column count from 1 to
' 4, and the other returns the opposite of a boolean. Neither supports converting back, so both
' suit only one-way bindings.
Option Strict Off

Imports System.Windows.Data
Imports System.Globalization

Namespace Converters
    Public Class ColumnCountConvert
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' CInt turns Nothing into 0 and rounds fractional values, so a missing count yields
            ' one column.
            Dim number = CInt(value)

            If number <= 1 Then Return 1
            ' Checked in order, for example: 0 or 1 gives 1, 2 or 4 gives 2, 3, 5, 6, 9 or 10 give
            ' 3, and 7 or 8 give 4.
            If number Mod 2 = 0 AndAlso number <= 4 Then Return 2
            If number Mod 3 = 0 OrElse number Mod 5 = 0 Then Return 3
            Return 4
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Any binding that writes back to the source fails here.
            Throw New NotImplementedException
        End Function
        
    End Class

    Public Class InServiceConvert
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' Returns the inverse, so a True source disables or hides whatever the target property
            ' drives.
            If CBool(value) Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class
End Namespace

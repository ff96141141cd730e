' Compares the first two values of a multi-binding and returns True when they are equal and False
' otherwise. ConvertBack returns Nothing, so no value flows back to the sources.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    Public Class LanguageConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

            ' Object.Equals treats two Nothing values as equal. Only indexes 0 and 1 are read, so
            ' values must hold at least two entries.
            If Object.Equals(values(0), values(1)) Then
                Return True
            Else
                Return False
            End If
        End Function
        '============================================================================================================
        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

End Namespace

' Joins three multi-binding values into one display string and leaves out the separators for blank
' parts. ConvertBack only splits the text on spaces and does not rebuild the three original
' values.
Imports System.Globalization
Imports System.Windows.Data

Public Class UserNameConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        If String.IsNullOrWhiteSpace(values(1)) AndAlso String.IsNullOrWhiteSpace(values(2)) Then
            Return values(0)
        ElseIf String.IsNullOrWhiteSpace(values(1)) OrElse String.IsNullOrWhiteSpace(values(2)) Then
            ' Exactly one of the two is blank here, so concatenating both yields just the
            ' non-blank one, e.g. "x - B".
            Return values(0) & " - " & values(1) & values(2)
        Else
            ' With values "x", "B", "A" the result is "x - A, B", because values(2) is placed
            ' before values(1).
            Return values(0) & " - " & values(2) & ", " & values(1)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return CType(value, String).Split(" ")
    End Function
End Class

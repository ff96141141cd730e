' Maps a bound value to a WPF Visibility according to whether it is a ScheduledTask. The first
' converter shows the element only for a ScheduledTask, and the second is its mirror image, hiding
' the element only then. Both are one-way, so binding back from the target throws.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class ScheduledBackupVisibilityConverter : Implements IValueConverter

    ''' <summary>
    ''' A null value or any type other than ScheduledTask falls through to Collapsed, so a plain
    ''' string binding, for example, yields Collapsed.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If (value IsNot Nothing) Then
            If (TypeOf (value) Is ScheduledTask) Then
                Return Visibility.Visible
            End If
        End If

        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class InvertedScheduledBackupVisibilityConverter : Implements IValueConverter

    ''' <summary>
    ''' Same test as above with the results swapped, so a null or non-ScheduledTask binding leaves
    ''' the element visible.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If (value IsNot Nothing) Then
            If (TypeOf (value) Is ScheduledTask) Then
                Return Visibility.Collapsed
            End If
        End If

        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace

' Picks a resize cursor for a thumb from the converter parameter, which names an edge or a corner,
' when the bound value is a FrameworkElement. Any other value, or an unknown parameter, gets the
' arrow cursor. The conversion works one way only.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input

Public Class RotateThumbCursorConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim cur As Cursor = Cursors.Arrow

        Dim el = TryCast(value, FrameworkElement)
        If el IsNot Nothing Then
            Dim angle As Double = RotateInkThumb.RetrieveRotationAngle(el) * 100
            angle = If(angle < 0, angle * -1, angle)
            ' Top and bottom lines get the vertical resize cursor, left and right lines the
            ' horizontal one, and each pair of opposite corners the matching diagonal cursor.
            If parameter = "TopLine" Or parameter = "BottomLine" Then
                cur = Cursors.SizeNS
            ElseIf parameter = "LeftLine" Or parameter = "RightLine" Then
                cur = Cursors.SizeWE
            ElseIf parameter = "TopRight" Or parameter = "BottomLeft" Then
                cur = Cursors.SizeNESW
            ElseIf parameter = "TopLeft" Or parameter = "BottomRight" Then
                cur = Cursors.SizeNWSE

            End If
        End If


        Return cur
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' ConvertBack throws, so bindings using this converter must be one-way.
        Throw New NotImplementedException()
    End Function
End Class

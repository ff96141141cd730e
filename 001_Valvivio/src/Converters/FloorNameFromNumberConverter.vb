' Converts a mask into the Floor object that its FloorNumber points to, for one-way binding. This
' only works for a mask whose parent is an ECU: the floor is looked up in that ECU's bank. Any
' other value gives Nothing.
Imports System.Globalization
Imports System.Windows.Data
Namespace Converters
Friend Class FloorNameFromNumberConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim currentMask As KONEMask = TryCast(value, KONEMask)
        If currentMask IsNot Nothing AndAlso TypeOf currentMask.Parent Is ECU Then
            ' FirstOrDefault gives the default value when no floor in the bank has that number, so
            ' a mask whose floor number matches no floor binds to an empty result.
            Return DirectCast(currentMask.Parent.Bank.Floors, IEnumerable(Of Floor)).FirstOrDefault(Function(f) f.Number = currentMask.FloorNumber)
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack


        Return Nothing


    End Function

End Class
End Namespace

' Reports whether a person type is editable from its position in ApplicationSettings.PersonTypes.
Imports System.Windows.Data
Imports System.Globalization

Public Class PersonTypeEditable
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim epType As PersonType = CType(value, PersonType)

        If epType IsNot Nothing Then
            Dim index As Integer = ApplicationSettings.PersonTypes.ToList().FindIndex(Function(x) x.Equals(epType))
            ' The first two entries (index 0 and 1) give False and index 2 onward gives True. A
            ' type not in the list makes FindIndex return -1, which also gives False.
            Return index >= 2
        Else
            Return False
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

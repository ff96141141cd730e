Imports System.Globalization
Imports System.Security.Principal

''' <summary>
''' Shows the forced working sites page's add site button: a True value shows it to a user (the
''' parameter) in the Master role, the only one who may create a site; everyone else does not see it.
''' </summary>
Public Class AddSiteVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim principal As IPrincipal = TryCast(parameter, IPrincipal)
        Dim visible As Boolean = CBool(value) AndAlso principal IsNot Nothing AndAlso principal.IsInRole("Master")
        Return If(visible, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class

Imports System.Globalization
Imports System.Threading

''' <summary>
''' Shows or enables an element by the current user's rights. The parameter names the roles,
''' separated by "|"; holding any of them gives Visible (for a Visibility target) or True.
''' The bound value is not used, so the pages refresh these bindings when the user changes.
''' </summary>
Public Class RoleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim allowed As Boolean = CStr(parameter).Split("|"c).Any(Function(role) Thread.CurrentPrincipal.IsInRole(role))
        If targetType Is GetType(Visibility) Then Return If(allowed, Visibility.Visible, Visibility.Collapsed)
        Return allowed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class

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

''' <summary>
''' Checks the user page's permission boxes: the bindings are the account shown and the tree's
''' Permission or Group element. A Permission is checked when the account holds its role; a Group
''' when it holds all roles under it, unchecked when none, and undetermined (Nothing) otherwise.
''' </summary>
Public Class PermissionCheckedConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim principal As ValvivioPrincipal = TryCast(values(0), ValvivioPrincipal)
        Dim element As Xml.XmlElement = TryCast(values(1), Xml.XmlElement)
        If principal Is Nothing OrElse element Is Nothing Then Return False
        If element.Name = "Permission" Then Return principal.IsInRole(element.InnerText)

        Dim roles As List(Of String) = (From permission As Xml.XmlElement In element.SelectNodes(".//Permission") Select permission.InnerText).ToList
        Dim held As Integer = roles.Where(Function(role) principal.IsInRole(role)).Count
        If held = 0 Then Return False
        If held = roles.Count Then Return True
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

End Class

''' <summary>
''' Tells whether the current user holds Role; pages enable their editing controls by binding to
''' HasPermission. The value is read on each binding update, so the pages refresh the binding when
''' they load.
''' </summary>
Public Class WritePermissionChecker

    Public Property Role As String

    Public ReadOnly Property HasPermission As Boolean
        Get
            Return Thread.CurrentPrincipal.IsInRole(Role)
        End Get
    End Property

End Class

''' <summary>
''' Shows the user page's password reset: the bound value is the shown account's identity. Only a
''' Valvivio login (a ValvivioIdentity) has a password here to reset; a Windows account's user, or
''' a new user before his login is made, gives Collapsed (False). A Valvivio login gives what
''' RoleConverter gives for the roles in the parameter.
''' </summary>
Public Class ValvivioLoginRoleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim allowed As Boolean = TypeOf value Is ValvivioIdentity AndAlso CStr(parameter).Split("|"c).Any(Function(role) Thread.CurrentPrincipal.IsInRole(role))
        If targetType Is GetType(Visibility) Then Return If(allowed, Visibility.Visible, Visibility.Collapsed)
        Return allowed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class

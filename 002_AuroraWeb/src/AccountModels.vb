' Declares the sign-in form model and a small serializable record holding a user name and Guid
' identifier. The form's data-annotation attributes supply display labels, required checks and
' length limits, with messages read from the DataValidation resources.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Security
Imports System.Web.Mvc
Imports Valvivio

''' <summary>
''' The class-level check receives the two new-password property names and takes its mismatch
''' message from the PasswordDoesNotMatch resource.
''' </summary>
<PropertiesMustMatch("NewPassword", "NewPasswordVerification", ErrorMessageResourceName:="PasswordDoesNotMatch", ErrorMessageResourceType:=GetType(Valvivio.My.Resources.DataValidation))> _
Public Class LogOnModel

    <DisplayName("User Name"), Required(ErrorMessageResourceName:="RequiredUserName", ErrorMessageResourceType:=GetType(Valvivio.My.Resources.DataValidation))> _
    Public Property UserName As String

    <DataType(DataType.Password), Required(ErrorMessageResourceName:="PasswordRequired", ErrorMessageResourceType:=GetType(Valvivio.My.Resources.DataValidation)), DisplayName("Password")> _
    Public Property Password As String

    ''' <summary>
    ''' Without Required, an empty new password passes; MaxLength rejects only strings longer than
    ''' 225 characters.
    ''' </summary>
    <DataType(DataType.Password), DisplayName("New Password"), MaxLength(225, ErrorMessageResourceName:="LengthUserPassword", ErrorMessageResourceType:=GetType(Valvivio.My.Resources.DataValidation))> _
    Public Property NewPassword As String

    <DataType(DataType.Password), MaxLength(225, ErrorMessageResourceName:="LengthUserPassword", ErrorMessageResourceType:=GetType(Valvivio.My.Resources.DataValidation)), DisplayName("New Password Verification")> _
    Public Property NewPasswordVerification As String

    <DisplayName("Remember me?")> _
    Public Property RememberMe As Boolean
End Class

''' <summary>
''' Marked Serializable so instances can pass through .NET serializers that demand the attribute.
''' </summary>
<Serializable> _
Public Class CustomPrincipalSerializeModel
    Public Property UserName As String
    Public Property ID As Guid
End Class

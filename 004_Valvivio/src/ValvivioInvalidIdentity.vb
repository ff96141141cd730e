' Represents a failed or anonymous sign-in as a read-only IIdentity whose name comes from the
' caller or defaults to "NoUser", with the authentication type "FailedLogin".
Imports System.ComponentModel.DataAnnotations
Imports System.Security.Principal

Public Class ValvivioInvalidIdentity
    Implements IIdentity
#Region "Fields"
    Private _name As String
    Private _authenticated As Boolean
    Private _authenticationType As String
#End Region

#Region "Properties"
    ''' <summary>
    ''' Always False, because both constructors set the field to False and no other member writes
    ''' it.
    ''' </summary>
    Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
        Get
            Return _authenticated
        End Get
    End Property
    Public ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
        Get
            Return _authenticationType
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            Return _name
        End Get
    End Property
#End Region
#Region "Constructors"
    Protected Friend Sub New(ByVal name As String)
        'Use this constructor to track a logon attempt with an invalid user name that may not yet exist
        _name = name
        _authenticationType = "FailedLogin"
        _authenticated = False
    End Sub
    ''' <summary>
    ''' Used when no user name is known, so Name reports the fixed text "NoUser" rather than
    ''' Nothing.
    ''' </summary>
    Protected Friend Sub New()
        _name = "NoUser"
        _authenticationType = "FailedLogin"
        _authenticated = False
    End Sub
#End Region

End Class

Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal

''' <summary>
''' A directory account found by the Active Directory search: what the lists show of it, and the
''' SID a person or user account is linked to.
''' </summary>
Public Class DSPrincipal

    Private ReadOnly _name As String
    Private ReadOnly _displayName As String
    Private ReadOnly _sid As SecurityIdentifier

    ''' <summary>
    ''' Reads what is needed at once, so the entry stays usable after its directory context is
    ''' disposed.
    ''' </summary>
    Public Sub New(ByVal principal As UserPrincipal)
        _name = If(principal.UserPrincipalName, principal.SamAccountName)
        _displayName = principal.DisplayName
        _sid = principal.Sid
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return _displayName
        End Get
    End Property

    Public ReadOnly Property Sid As SecurityIdentifier
        Get
            Return _sid
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrWhiteSpace(_displayName), _name, String.Format("{0} ({1})", _displayName, _name))
    End Function

End Class

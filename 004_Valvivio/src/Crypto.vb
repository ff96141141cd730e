Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Password hashing and random values for logins and credentials. The salt is stored beside the
''' hash in the ValvivioIdentity row, so the same password hashes differently for every user.
''' </summary>
Public NotInheritable Class Crypto

    ''' <summary>
    ''' One generator for the whole process; RNGCryptoServiceProvider is safe across threads.
    ''' </summary>
    Private Shared ReadOnly _random As New RNGCryptoServiceProvider

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Hashes the password with the user's salt (SHA-256 over the UTF-8 text of password and salt)
    ''' and returns it as Base64, which fits the 255-character Password column. The same password
    ''' and salt always give the same text, so a login compares the results.
    ''' </summary>
    Public Shared Function HashPassword(ByVal password As String, ByVal salt As String) As String
        Using sha As New SHA256Managed
            Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(String.Concat(password, salt)))
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    ''' <summary>
    ''' Returns size random bytes as Base64 text. A size of 64 gives 88 characters, within the
    ''' 255-character Salt column.
    ''' </summary>
    Public Shared Function GenerateSalt(ByVal size As Integer) As String
        Dim bytes(size - 1) As Byte
        _random.GetBytes(bytes)
        Return Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Returns a random PIN from 1 to 65535, the range the PINNumber property accepts; 0 means no
    ''' PIN and is never returned.
    ''' </summary>
    Public Shared Function GeneratePIN() As Integer
        Dim bytes(1) As Byte
        Dim pin As Integer = 0
        While pin = 0
            _random.GetBytes(bytes)
            pin = BitConverter.ToUInt16(bytes, 0)
        End While
        Return pin
    End Function

End Class

Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' An opened mobile credentials file (.kbmc). The file holds an AES key encrypted with the
''' installation's RSA key, then the AES IV (16 bytes), then the credential list as AES-encrypted
''' XML: &lt;Credentials&gt;&lt;Credential OemInfo="..." RegistrationKey="..."/&gt;...&lt;/Credentials&gt;.
''' </summary>
Public Class MobileBLECredentialFile

    ''' <summary>
    ''' One phone credential of the file: the number printed for the credential (OemInfo) and the key
    ''' that registers it on the phone.
    ''' </summary>
    Public Class MobileBLECredential
        Public Property OemInfo As String
        Public Property RegistrationKey As String

        Public Overrides Function ToString() As String
            Return OemInfo
        End Function
    End Class

    Private ReadOnly _credentials As New List(Of MobileBLECredential)

    Public ReadOnly Property Credentials As List(Of MobileBLECredential)
        Get
            Return _credentials
        End Get
    End Property

    ''' <summary>
    ''' Reads and decrypts the file. A file too short for its parts, or one that does not decrypt
    ''' with the installation's key, throws InvalidDataException.
    ''' </summary>
    Public Shared Function DecryptMobileBLECredentialFile(ByVal fileName As String) As MobileBLECredentialFile
        Dim content As Byte() = File.ReadAllBytes(fileName)
        Dim result As New MobileBLECredentialFile

        Using rsa As New RSACryptoServiceProvider
            rsa.FromXmlString(ApplicationSettings.AppSettings.RSAKey)
            Dim keyLength As Integer = rsa.KeySize \ 8
            If content.Length <= keyLength + 16 Then Throw New InvalidDataException(ResourceTools.GetResource("MobileBLEFileError"))

            Dim aesKey As Byte()
            Try
                aesKey = rsa.Decrypt(content.Take(keyLength).ToArray, True)
            Catch ex As CryptographicException
                Throw New InvalidDataException(ResourceTools.GetResource("MobileBLEFileError"), ex)
            End Try

            Using aes As Aes = Aes.Create()
                aes.Key = aesKey
                aes.IV = content.Skip(keyLength).Take(16).ToArray
                Using input As New MemoryStream(content, keyLength + 16, content.Length - keyLength - 16),
                      decrypted As New CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read)
                    Dim list As XElement = XElement.Load(decrypted)
                    For Each c As XElement In list.Elements("Credential")
                        result._credentials.Add(New MobileBLECredential With {.OemInfo = CStr(c.Attribute("OemInfo")),
                                                                              .RegistrationKey = CStr(c.Attribute("RegistrationKey"))})
                    Next
                End Using
            End Using
        End Using

        Return result
    End Function

End Class

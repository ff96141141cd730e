''' <summary>
''' An opened mobile credentials file (.kbmc): the phone credentials it lists, each with the number
''' printed for it (OemInfo) and the key that registers it on the phone. The person page opens one
''' only when the installation holds its RSA key pair (ApplicationSettings.AppSettings.RSAKeyExists).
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
    ''' The credentials of the file the user picked. How its content is encrypted for the
    ''' installation's key and how the credentials are laid out in it is not in the program, so no
    ''' content is decoded here: every file is reported as one that cannot be read
    ''' (InvalidDataException with MobileBLEFileError), which the person page shows.
    ''' </summary>
    Public Shared Function DecryptMobileBLECredentialFile(ByVal fileName As String) As MobileBLECredentialFile
        Throw New IO.InvalidDataException(ResourceTools.GetResource("MobileBLEFileError"))
    End Function

End Class

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Class UIResource

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.UIResource", GetType(UIResource).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to This will add a mobile credential to this person..
        ''' </summary>
        Friend Shared ReadOnly Property AddMobileCredential() As String
            Get
                Return ResourceManager.GetString("AddMobileCredential", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Please note that the creation of the RSA key pair may take up to two minutes. Please do not cancel the creation of the keys.
        ''' </summary>
        Friend Shared ReadOnly Property CreateRSAKey() As String
            Get
                Return ResourceManager.GetString("CreateRSAKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Please note that, before exporting the public key to the mobile device, the RSA key pair must be created. This may take up to two minutes. Please do not cancel the creation of the keys.
        ''' </summary>
        Friend Shared ReadOnly Property ExportPublicKey() As String
            Get
                Return ResourceManager.GetString("ExportPublicKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The following email will be sent to {0}:.
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEEmailBody() As String
            Get
                Return ResourceManager.GetString("MobileBLEEmailBody", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Note that if the selected person does not have a valid email address, the system will attempt to send the email to other valid, active people in your database..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEEmailChoice() As String
            Get
                Return ResourceManager.GetString("MobileBLEEmailChoice", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Mobile Bluetooth Low Energy Credential.
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEEmailSubject() As String
            Get
                Return ResourceManager.GetString("MobileBLEEmailSubject", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Only the owner of the mobile device should open this file. This is a one time use file. Exposing this file to an unauthorized user would allow that user to copy the credential..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEExplain() As String
            Get
                Return ResourceManager.GetString("MobileBLEExplain", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to An error occurred reading the file. Please check the file and try again..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEFileError() As String
            Get
                Return ResourceManager.GetString("MobileBLEFileError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The public key has not been registered to this account..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEFileMissing() As String
            Get
                Return ResourceManager.GetString("MobileBLEFileMissing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to {0} does not have an email address listed..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLENoEmail() As String
            Get
                Return ResourceManager.GetString("MobileBLENoEmail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The selected credential does not have a matching public key associated with it. The credential cannot be exported for mobile use..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLESelectionError() As String
            Get
                Return ResourceManager.GetString("MobileBLESelectionError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Choose who you wish to send this credential to or choose cancel to save it to a specific location..
        ''' </summary>
        Friend Shared ReadOnly Property MobileBLEShowChoice() As String
            Get
                Return ResourceManager.GetString("MobileBLEShowChoice", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to OEM information:.
        ''' </summary>
        Friend Shared ReadOnly Property OemInfo() As String
            Get
                Return ResourceManager.GetString("OemInfo", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select the mobile credential file to open:.
        ''' </summary>
        Friend Shared ReadOnly Property OpenMobileBLEFile() As String
            Get
                Return ResourceManager.GetString("OpenMobileBLEFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Registration Key.
        ''' </summary>
        Friend Shared ReadOnly Property RegistrationKey() As String
            Get
                Return ResourceManager.GetString("RegistrationKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The RSA key pair has been created. You will now be able to export the public key to mobile devices..
        ''' </summary>
        Friend Shared ReadOnly Property RSAKeyCompleted() As String
            Get
                Return ResourceManager.GetString("RSAKeyCompleted", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to There is currently no public key pair generated for Mobile BLE credentials.
        '''    
        '''Proceeding with generation of RSA key pair may take up to two minutes. Please do not quit the application until this process is completed..
        ''' </summary>
        Friend Shared ReadOnly Property RSAKeyWarning() As String
            Get
                Return ResourceManager.GetString("RSAKeyWarning", resourceCulture)
            End Get
        End Property
    End Class
End Namespace

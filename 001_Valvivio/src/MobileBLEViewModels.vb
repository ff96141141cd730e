''' <summary>
''' Base of the mobile credential dialogs: Close (OK) sets the hosting window's DialogResult to True,
''' Cancel closes it without a result.
''' </summary>
Friend MustInherit Class MobileBLEDialogViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' The dialog window showing this view model; set before the window is shown.
    ''' </summary>
    Public Property ParentVisual As Window

    Protected Overrides Sub CloseChoice()
        WasCancelled = False
        ' Setting DialogResult closes the modal window.
        ParentVisual.DialogResult = True
    End Sub

End Class

''' <summary>
''' Lets the user pick one of the credentials of an opened mobile credentials file.
''' </summary>
Friend Class MobileBLESelectionViewModel
    Inherits MobileBLEDialogViewModel

    Private _file As MobileBLECredentialFile

    Public Sub New(ByVal file As MobileBLECredentialFile)
        _file = file
    End Sub

    Public ReadOnly Property Credentials As List(Of MobileBLECredentialFile.MobileBLECredential)
        Get
            Return _file.Credentials
        End Get
    End Property

    Public Property SelectedCredential As MobileBLECredentialFile.MobileBLECredential

    ''' <summary>
    ''' OK needs a chosen credential.
    ''' </summary>
    Protected Overrides Sub CloseChoice()
        If SelectedCredential Is Nothing Then
            MessageBox.Show(ResourceTools.GetResource("MobileBLESelectionError"), FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        MyBase.CloseChoice()
    End Sub

End Class

''' <summary>
''' Asks how the registration key reaches the phone: shown on screen, or mailed to the person.
''' </summary>
Friend Class MobileBLESendToPhoneViewModel
    Inherits MobileBLEDialogViewModel

    ''' <summary>
    ''' True shows the key on screen; False (the default) mails it to the person.
    ''' </summary>
    Public Property ShowKey As Boolean

End Class

''' <summary>
''' Shows a credential's registration key for typing into the phone.
''' </summary>
Friend Class MobileBLEShowKeyViewModel
    Inherits DialogViewModel

    Public Sub New(ByVal registrationKey As String)
        Me.RegistrationKey = registrationKey
    End Sub

    Public ReadOnly Property RegistrationKey As String

End Class

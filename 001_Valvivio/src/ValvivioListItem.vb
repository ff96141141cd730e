' Base for the list items. It holds a display Name resolved at construction from a name key and an
' optional resource key, and raises a change notification whenever Name is set.
Imports System.ComponentModel
Imports Valvivio.ResourceTools

Friend MustInherit Class ValvivioListItem
    Inherits ViewModelBase
    Private WithEvents locResources As LocalizationExtension
    Private NameChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("Name")

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaisePropertyChangedEvent(Me, NameChangedEventArgs)
        End Set
    End Property

    Protected _nameResourceKey As String
    Protected _resourceKey As String
    Private _name As String

    Sub New(nameResourceKey As String, Optional resourceKey As String = "")

        _nameResourceKey = nameResourceKey
        _resourceKey = resourceKey

        ' There are three lookup paths. With no resource key, GetResource is called with Nothing.
        ' With "TransactionTypes", Utils.GetEnumResource is called with the name key alone.
        ' Otherwise GetResource gets both keys. Writing _name directly raises no notification.
        If String.IsNullOrEmpty(resourceKey) Then
            _name = LocalizationExtension.GetResource(_nameResourceKey, Nothing)
        ElseIf _resourceKey = "TransactionTypes" Then
            _name = Utils.GetEnumResource(_nameResourceKey)
        Else
            _name = LocalizationExtension.GetResource(_nameResourceKey, _resourceKey)
        End If
    End Sub

    ''' <summary>
    ''' Accepts every property name.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim returnBool As Boolean = True

        Return returnBool
    End Function



    ''' <summary>
    ''' Re-resolves Name for the current culture and notifies through the setter. It uses only the
    ''' two GetResource paths, with no "TransactionTypes" branch.
    ''' </summary>
    Private Sub CultureChanged()

        If String.IsNullOrEmpty(_resourceKey) Then
            Name = LocalizationExtension.GetResource(_nameResourceKey, Nothing)
        Else
            Name = LocalizationExtension.GetResource(_nameResourceKey, _resourceKey)
        End If


    End Sub
End Class

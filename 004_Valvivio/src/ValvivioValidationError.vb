''' <summary>
''' One validation failure of a business object: the object, the properties concerned and the
''' message. InstanceName names the object in messages and defaults to its ToString.
''' </summary>
Public Class ValvivioValidationError

    Private _instance As Object
    Private _propertyNames As IList(Of String)
    Private ReadOnly _errorMessage As String
    Private ReadOnly _instanceName As String

    Public Sub New(ByVal instance As Object, ByVal propertyNames As String(), ByVal errorMessage As String, Optional ByVal instanceName As String = Nothing)
        _instance = instance
        _propertyNames = propertyNames
        _errorMessage = errorMessage
        _instanceName = If(instanceName, If(instance Is Nothing, String.Empty, instance.ToString))
    End Sub

    ''' <summary>
    ''' The object in error; a page may set the parent it shows in its place.
    ''' </summary>
    Public Property Instance() As Object
        Get
            Return _instance
        End Get
        Set(ByVal value As Object)
            _instance = value
        End Set
    End Property

    ''' <summary>
    ''' The properties in error; a page may set them in the form its controls are bound by.
    ''' </summary>
    Public Property PropertyNames() As IList(Of String)
        Get
            Return _propertyNames
        End Get
        Set(ByVal value As IList(Of String))
            _propertyNames = value
        End Set
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    Public ReadOnly Property InstanceName() As String
        Get
            Return _instanceName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _errorMessage
    End Function

End Class

''' <summary>
''' Wraps a Group for binding. Two wrappers are equal when their ID values match through
''' Object.Equals, which also holds when both are Nothing. Validate reports every property valid
''' without any checks, and the Group setter raises no change notice.
''' </summary>
Class GroupViewModel
    Inherits ViewModelBase
    Implements IEquatable(Of GroupViewModel)

#Region "Fields"
    Private _group As Group
#End Region
#Region "Public Properties"
    Public Property Group As Group
        Get
            Return _group
        End Get
        Set(value As Group)
            _group = value
        End Set
    End Property
#End Region
#Region "Events"
    Protected Shared ActivePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Active")
    Protected Shared IntrusionUserPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IntrusionUser")
#End Region
#Region "Constructors"
    Sub New(ByVal group As Group)
        Me.New()
        _group = group
    End Sub
    Sub New()
    End Sub
#End Region

#Region "Public Methods"
    Public Overloads Function Equals(ByVal other As GroupViewModel) As Boolean Implements IEquatable(Of GroupViewModel).Equals
        ' A null other gives False instead of an exception.
        Return other IsNot Nothing AndAlso Object.Equals(Me.ID, other.ID)
    End Function
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid = True
        Return valid
    End Function
#End Region
End Class

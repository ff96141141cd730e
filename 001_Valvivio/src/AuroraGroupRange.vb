''' <summary>
''' Holds a beginning group and an ending group and checks them as a range. Any change to either
''' end, or to the required flag, runs Validate, which clears the errors on both ends and then
''' records new ones. Each setter announces both properties because one end's validity depends on
''' the other, so a bound view must read both again. The range is ordered by each group's Number,
''' and two empty ends count as valid unless the range is required.
''' </summary>
Class AuroraGroupRange
    Inherits ViewModelBase

#Region "Fields"
    Private _beginningGroup As Group
    Private _endingGroup As Group
    Private _isRequired As Boolean
#End Region
#Region "Public Properties"
    Public Property BeginningGroup As Group
        Get
            Return _beginningGroup
        End Get
        Set(value As Group)
            _beginningGroup = value
            ' The ending side is raised as well so that a view can drop an error shown there, for
            ' example when the order is fixed from the beginning side.
            RaisePropertyChangedEvent(Me, BeginningGroupPropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, EndingGroupPropertyChangedEventArgs)
            Validate("BeginningGroup")
        End Set
    End Property

    Public Property EndingGroup As Group
        Get
            Return _endingGroup
        End Get
        Set(value As Group)
            _endingGroup = value
            RaisePropertyChangedEvent(Me, EndingGroupPropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, BeginningGroupPropertyChangedEventArgs)
            Validate("EndingGroup")
        End Set
    End Property

    Public Property IsRequired As Boolean
        Get
            Return _isRequired
        End Get
        Set(value As Boolean)
            _isRequired = value
            ' Both sides are re-validated because the required checks on each side depend on
            ' this flag. The beginning side is checked only when the ending side passes, since
            ' each call clears the errors found by the one before.
            If Validate("EndingGroup") Then Validate("BeginningGroup")
        End Set
    End Property
#End Region
#Region "Events"
    Protected Shared BeginningGroupPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("BeginningGroup")
    Protected Shared EndingGroupPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("EndingGroup")
#End Region
#Region "Constructors"
    Public Sub New(ByVal beginningGroup As Group, ByVal endingGroup As Group, Optional ByVal isRequired As Boolean = False)
        ' The fields are set directly, so the setters neither raise events nor validate a
        ' half-built range; assigning IsRequired through its property then validates both ends.
        _beginningGroup = beginningGroup
        _endingGroup = endingGroup
        Me.IsRequired = isRequired
    End Sub
    Public Sub New(Optional ByVal isRequired As Boolean = False)
        Me.New(Nothing, Nothing, isRequired)
    End Sub
#End Region
#Region "Public Methods"
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid = True
        ' Both ends are cleared on every call, so only the latest call's errors remain; a stale
        ' error on the other end goes away even though only propertyName is checked again below.
        Me.ClearPropertyErrors("BeginningGroup")
        Me.ClearPropertyErrors("EndingGroup")
        If Me._isRequired Then
            If Me.BeginningGroup Is Nothing Then
                valid = False
                Me.AddError("BeginningGroup", "Please provide a starting group for this group range", False)
            End If
            If Me.EndingGroup Is Nothing Then
                valid = False
                Me.AddError("EndingGroup", "Please provide an ending group for this group range", False)
            End If
            ' When the range is required and either end is missing, the order checks are skipped,
            ' because they need both groups.
            If Not valid Then Return valid
        End If
        ' Only the named end can get an error here. Example: a beginning Number of 5 and an ending
        ' Number of 3, validated for "EndingGroup", put the ordering message on EndingGroup alone.
        ' Equal numbers, such as 4 and 4, pass.
        If propertyName = "BeginningGroup" Then
            If Me.BeginningGroup Is Nothing AndAlso Me.EndingGroup IsNot Nothing Then
                valid = False
                Me.AddError(propertyName, "Please provide a starting group for this group range", False)
            ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > Me.EndingGroup.Number Then
                valid = False
                Me.AddError(propertyName, "Please select a starting group that is less than the ending group for this group range", False)
            End If
        ElseIf propertyName = "EndingGroup" Then
            If Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup Is Nothing Then
                valid = False
                Me.AddError(propertyName, "Please provide an ending group for this group range", False)
            ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > Me.EndingGroup.Number Then
                valid = False
                Me.AddError(propertyName, "Please select an ending group that is greater than the starting group for this group range", False)
            End If
        End If
        Return valid
    End Function
#End Region
End Class

' Wraps an arbitrary value as a selectable list item whose Name can follow that value. When the
' value implements INotifyPropertyChanged, the item subscribes to it. On a change to any property
' whose name contains "Name", the item copies that property's value into its own Name. The Value
' setter moves the subscription from the old value to the new one, so only the current value
' drives Name.
Imports System.ComponentModel
Imports Valvivio.ResourceTools

'An IsSelected boolean property is added to allow multipleListBox
Friend Class ListItem
    Inherits ValvivioListItem

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(newValue As Boolean)
            _isSelected = newValue
            RaisePropertyChangedEvent(Me, IsSelectedPropertyChangedEventArgs)
        End Set
    End Property
    Public Property Value As Object
        Get
            Return _value
        End Get
        Set(ByVal newValue As Object)
            ' The handler is removed from the previous value first, so a replaced value no longer
            ' changes this item's Name.
            Dim oldNotifier = TryCast(_value, INotifyPropertyChanged)
            If oldNotifier IsNot Nothing Then RemoveHandler oldNotifier.PropertyChanged, AddressOf ValuePropertyChanged
            _value = newValue
            Dim newNotifier = TryCast(newValue, INotifyPropertyChanged)
            If newNotifier IsNot Nothing Then AddHandler newNotifier.PropertyChanged, AddressOf ValuePropertyChanged
            RaisePropertyChangedEvent(Me, ValuePropertyChangedEventArgs)
        End Set
    End Property
    Private _isSelected As Boolean
    Private _value As Object

    Private IsSelectedPropertyChangedEventArgs = New ComponentModel.PropertyChangedEventArgs("IsSelected")
    Private ValuePropertyChangedEventArgs = New ComponentModel.PropertyChangedEventArgs("Value")


    Sub New()
        MyBase.New("", "")
    End Sub
    ''' <summary>
    ''' A non-empty resource key wins. Otherwise the explicit name is used, then value.ToString, so
    ''' ListItem(5) gets the Name "5".
    ''' </summary>
    Public Sub New(ByVal value As Object, Optional ByVal nameResourceKey As String = "", Optional ByRef name As String = "")
        MyBase.New(nameResourceKey)
        If String.IsNullOrEmpty(nameResourceKey) Then
            Me.Name = name
            If String.IsNullOrEmpty(Me.Name) And value IsNot Nothing Then
                Me.Name = value.ToString
            End If
        End If
        ' The field is set directly, so no Value change event is raised during construction.
        _value = value

        If value IsNot Nothing AndAlso GetType(INotifyPropertyChanged).IsAssignableFrom(value.GetType) Then
            AddHandler DirectCast(value, INotifyPropertyChanged).PropertyChanged, AddressOf ValuePropertyChanged
        End If
    End Sub

    Private Sub ValuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Matches any property whose name contains "Name", such as "Name" or "DisplayName". The
        ' property is read from the current Value, not from the sender.
        If e.PropertyName IsNot Nothing AndAlso e.PropertyName.Contains("Name") Then
            Dim PropertyInfo = Value.GetType.GetProperty(e.PropertyName)
            Dim thisNamePropertyInfo = Me.GetType.GetProperty("Name")
            ' Assigning Name raises the base class's Name change event.
            Name = PropertyInfo.GetValue(Value, Nothing)
        End If
    End Sub


End Class

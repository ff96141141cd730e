' Builds a device-level list item that holds one TransactionEnumListItem per value of an enum type
' and passes its own IsSelected down to the enabled children. Both constructors enumerate every
' value of the type of the enum passed in, so that value is used only for its type. Selection is
' kept only when transaction settings were supplied. The two-argument constructor leaves them
' unset, so setting IsSelected on such an item always stores False. IsVisible starts Collapsed.
Imports System.Windows
Imports Valvivio.Enums
Imports System.ComponentModel

Class DeviceTransactionEnumListItem
    Inherits ValvivioListItem

    ''' <summary>
    ''' Event args are created once per instance and reused on every raise.
    ''' </summary>
    Private IsSelectedPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("IsSelected")
    Private IsVisiblePropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("IsVisible")
    Private TransactionSettingsPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("TransactionSettings")

    Public ReadOnly Property Enums As List(Of TransactionEnumListItem)
        Get
            Return _enums
        End Get
    End Property
    Public Property IsVisible As Visibility
        Get
            Return _isVisible
        End Get
        Set(value As Visibility)
            _isVisible = value
            RaisePropertyChangedEvent(Me, IsVisiblePropertyChangedEventArgs)


        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' Without settings, selection is forced to False and the children are left untouched,
            ' but the change event is still raised.
            If _transactionSettings IsNot Nothing Then
                _isSelected = value
                For Each item As TransactionEnumListItem In Enums
                    ' Children whose IsEnabled is False keep their own selection; children built
                    ' by this class's constructors are always enabled.
                    If item.IsEnabled = True Then
                        item.IsSelected = value
                    End If
                Next
            Else
                _isSelected = False
            End If

            RaisePropertyChangedEvent(Me, IsSelectedPropertyChangedEventArgs)
        End Set
    End Property

    Private _enums As List(Of TransactionEnumListItem)
    Private _isVisible As Visibility = Windows.Visibility.Collapsed
    Private _isSelected As Boolean

    Private _transactionSettings As TransactionSettings

    Sub New(ByVal deviceType As DeviceType, ByVal theEnum As [Enum], ByVal newTransactionSettings As TransactionSettings)
        MyBase.New(deviceType)
        _enums = New List(Of TransactionEnumListItem)
        ' Enum.GetValues returns the members ordered by underlying value, so an enum with three
        ' members yields three children in that order.
        Dim enumValues As Array = System.Enum.GetValues(theEnum.GetType)
        For Each value In enumValues
            ' The member name from value.ToString becomes the name key, which
            ' TransactionEnumListItem resolves through the "TransactionTypes" path.
            Dim listItem As TransactionEnumListItem = New TransactionEnumListItem(value, value.ToString)
            Enums.Add(listItem)
        Next
        Me._transactionSettings = newTransactionSettings
    End Sub


    ''' <summary>
    ''' Leaves _transactionSettings as Nothing, so IsSelected can never become True on this
    ''' instance.
    ''' </summary>
    Sub New(ByVal deviceType As DeviceType, ByVal theEnum As [Enum])
        MyBase.New(deviceType)
        _enums = New List(Of TransactionEnumListItem)
        Dim enumValues As Array = System.Enum.GetValues(theEnum.GetType)
        For Each value In enumValues
            Dim listItem As TransactionEnumListItem = New TransactionEnumListItem(value, value.ToString)
            Enums.Add(listItem)
        Next

    End Sub

End Class

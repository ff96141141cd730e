' Wraps one enum value as a selectable, localized list item. When a name key is given, the base
' constructor resolves the display name. Otherwise the enum member's name becomes the key, the
' name is looked up without a resource set, and the raw member name is used when the lookup
' returns nothing.
Imports System.ComponentModel
Imports Valvivio.ResourceTools

'An IsSelected boolean property is added to allow multipleListBox
Friend Class EnumListItem
    Inherits ValvivioListItem

    Public Property TheEnum As [Enum]
        Get
            Return _theEnum
        End Get
        Set(value As [Enum])
            _theEnum = value
            RaisePropertyChangedEvent(Me, TheEnumPropertyChangedEventArgs)
        End Set
    End Property
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            RaisePropertyChangedEvent(Me, IsSelectedPropertyChangedEventArgs)
        End Set
    End Property
    Private _theEnum As [Enum]
    Private _isSelected As Boolean

    Private IsSelectedPropertyChangedEventArgs = New ComponentModel.PropertyChangedEventArgs("IsSelected")
    Private TheEnumPropertyChangedEventArgs = New ComponentModel.PropertyChangedEventArgs("TheEnum")

    Sub New(ByVal theEnum As [Enum], Optional ByVal nameKey As String = "", Optional ByVal resourceKey As String = "")
        MyBase.New(nameKey, resourceKey)

        ' With a key, Name keeps the value the base constructor resolved from that key and
        ' resource key.
        If Not String.IsNullOrEmpty(nameKey) Then
            Me._nameResourceKey = nameKey
        Else
            ' For a member named Open the key becomes "Open", and Name shows "Open" when no
            ' resource exists for it.
            Me._nameResourceKey = System.Enum.GetName(theEnum.GetType, theEnum)
            Me.Name = LocalizationExtension.GetResource(_nameResourceKey, Nothing)
            If String.IsNullOrEmpty(Me.Name) Then
                Me.Name = Me._nameResourceKey
            End If
        End If
        ' Assigned through the property, so a TheEnum change notification is raised during
        ' construction.
        Me.TheEnum = theEnum
    End Sub
End Class

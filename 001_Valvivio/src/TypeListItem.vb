Imports System.Collections.Generic
Imports Valvivio.ResourceTools

''' <summary>
''' A list entry that pairs a value type with its localized display name.
''' </summary>
Class TypeListItem
    Inherits ViewModelBase

#Region "Backing Fields"
    ''' <summary>
    ''' Holds a type paired with a display name that is looked up by resource key, and raises change
    ''' notifications through the base class. Each new item registers a weak reference in a shared
    ''' list. The shared constructor subscribes once to the culture-changed event. On that event,
    ''' every item still alive re-reads its name from its stored key. The weak references mean the
    ''' list never keeps an item alive on its own.
    ''' </summary>
    Private _valueType As Type
    Private _name As String
    Private _nameResourceKey As String
#End Region 'Backing Fields

#Region "PropertyChangedEventArgs"
    ''' <summary>
    ''' Created once per item and reused by every set of the matching property.
    ''' </summary>
    Private ValueTypeChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ValueType")
    Private NameChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
#End Region 'PropertyChangedEventArgs
    Public Property ValueType As Type
        Get
            Return _valueType
        End Get
        Set(value As Type)
            _valueType = value
            RaisePropertyChangedEvent(Me, ValueTypeChangedEventArgs)
        End Set
    End Property
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaisePropertyChangedEvent(Me, NameChangedEventArgs)
        End Set
    End Property

    Private Shared ReadOnly _liveItems As New List(Of WeakReference)

    ''' <summary>
    ''' Runs once per application domain before the class is first used, so the handler is attached
    ''' a single time for all items.
    ''' </summary>
    Shared Sub New()
        AddHandler LocalizationExtension.CurrentCultureChanged, AddressOf ReloadLiveItems
    End Sub

    Public Sub New(ByVal nameResourceKey As String, ByVal type As Type)
        ' The key is kept so the name can be reloaded when the culture changes.
        _nameResourceKey = nameResourceKey
        Name = CStr(LocalizationExtension.GetResource(_nameResourceKey, Nothing))
        ValueType = type
        ' Reloading Name on a culture change raises Name, so bound text switches language without
        ' rebuilding the list.
        SyncLock _liveItems
            ' Dead entries are pruned on each construction, so the list does not grow with
            ' collected items.
            _liveItems.RemoveAll(Function(r) Not r.IsAlive)
            _liveItems.Add(New WeakReference(Me))
        End SyncLock
    End Sub

    ''' <summary>
    ''' No property is ever invalid here; the result is always True.
    ''' </summary>
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid As Boolean = True
        Return valid
    End Function

    Private Sub CultureChanged()
        Name = CStr(LocalizationExtension.GetResource(_nameResourceKey, Nothing))
    End Sub

    Private Shared Sub ReloadLiveItems()
        ' Items are copied out under the lock and updated after it is released. A Name handler
        ' that builds a new item would otherwise add to the list while it is being enumerated.
        Dim items As New List(Of TypeListItem)
        SyncLock _liveItems
            _liveItems.RemoveAll(Function(r) Not r.IsAlive)
            For Each r As WeakReference In _liveItems
                Dim item As TypeListItem = TryCast(r.Target, TypeListItem)
                If item IsNot Nothing Then items.Add(item)
            Next
        End SyncLock
        For Each item As TypeListItem In items
            item.CultureChanged()
        Next
    End Sub
End Class

''' <summary>
''' Presents one person's value for one optional field to a binding view and keeps the view informed
''' when the field's name, the person's value, or the person's set of values changes. The field is
''' fixed at construction; assigning Person moves event subscriptions from the previous person's
''' CommonFields collection and its entry for this field to the new person's, then reloads the
''' values already used for the field. OptionalFieldValue looks the entry up in CommonFields on
''' every read and write, and a write creates the entry on first use. Person must be set before the
''' value properties are read.
''' </summary>
Public Class PersonOptionalFieldViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Backing Fields"
    Private _optionalField As OptionalField
    Private _person As Person
    Private _existingOptionalFieldValues As List(Of Object)
#End Region 'Backing Fields


    Friend Sub New(ByVal optionalField As OptionalField)
        _optionalField = optionalField
        ' Listens to the field definition itself so renaming it raises OptionalFieldName; the same
        ' handler also serves the person's value entries.
        AddHandler CType(_optionalField, UniqueBase).PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
    End Sub

    Friend Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            ' Unhooks from the outgoing person first so its collection and entry stop raising
            ' events on this view model after the switch.
            Dim oldOptValue As PersonOptionalField = Nothing
            If _person IsNot Nothing Then
                If _person.CommonFields IsNot Nothing Then
                    oldOptValue = _person.CommonFields.GetPersonOptionalField(_optionalField)
                End If
                RemoveHandler CType(_person.CommonFields, HelperClasses.MTObservableCollection(Of PersonOptionalField)).CollectionChanged, AddressOf PersonOptionFieldValue
                If oldOptValue IsNot Nothing Then
                    RemoveHandler oldOptValue.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                End If
            End If
            _person = value
            If _person IsNot Nothing Then
                If _person.CommonFields IsNot Nothing Then
                    oldOptValue = _person.CommonFields.GetPersonOptionalField(_optionalField)
                    AddHandler CType(_person.CommonFields, HelperClasses.MTObservableCollection(Of PersonOptionalField)).CollectionChanged, AddressOf PersonOptionFieldValue
                End If
                If oldOptValue IsNot Nothing Then
                    AddHandler oldOptValue.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                End If
            End If
            ' Recomputed on each assignment, including Nothing, then both dependent properties are
            ' announced so bound lists and value editors refresh.
            _existingOptionalFieldValues = Valvivio.PersonOptionalField.GetExistingValues(_optionalField)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExistingValues"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
        End Set
    End Property
    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
    End Property
    Public ReadOnly Property OptionalFieldName As String
        Get
            Return _optionalField.Name
        End Get
    End Property
    Public Property OptionalFieldValue As Object
        Get
            Dim optField As PersonOptionalField = _person.CommonFields.GetPersonOptionalField(_optionalField)
            ' A person with no entry for this field reads as Nothing rather than failing.
            Return If(optField IsNot Nothing, optField.Value, Nothing)
        End Get
        Set(value As Object)
            Dim optField As PersonOptionalField
            optField = _person.CommonFields.GetPersonOptionalField(_optionalField)
            If optField Is Nothing Then
                ' The entry is created lazily on the first write and subscribed at once, so later
                ' Value changes raise OptionalFieldValue.
                optField = _person.CommonFields.Create(_optionalField)
                AddHandler optField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            End If
            ' Values are stored as strings whatever their source type.
            optField.Value = CStr(value)
        End Set
    End Property
    Friend ReadOnly Property PersonOptionalField As PersonOptionalField
        Get
            Return _person.CommonFields.GetPersonOptionalField(_optionalField)
        End Get
    End Property

#Region "PersonOptionalField PropertyChanged"
    Private Sub PersonOptionalField_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Name changes come from the field definition and Value changes from a person entry; other
        ' property names are ignored.
        Select Case e.PropertyName
            Case "Name"
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("OptionalFieldName"))
            Case "Value"
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
        End Select
    End Sub
#End Region 'PersonOptionalField PropertyChanged

#Region "PersonOptionFieldValue"
    ''' <summary>
    ''' Handles CollectionChanged on the current person's CommonFields, wired and unwired by the
    ''' Person setter.
    ''' </summary>
    Private Sub PersonOptionFieldValue(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        Dim personOptField As Valvivio.PersonOptionalField = _person.CommonFields.GetPersonOptionalField(_optionalField)
        ' Subscribes only when the added items include this field's entry, so entries for other
        ' fields stay unwatched.
        If e.Action = Specialized.NotifyCollectionChangedAction.Add AndAlso e.NewItems.Contains(personOptField) Then
            AddHandler personOptField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
        End If
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            ' Every removed PersonOptionalField is unhooked, including those for other fields;
            ' removing a handler that was never added has no effect.
            For Each oldItem As Object In e.OldItems
                Dim oldOptField As PersonOptionalField = TryCast(oldItem, PersonOptionalField)
                If oldOptField IsNot Nothing Then
                    RemoveHandler oldOptField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                End If
            Next
        End If
        ' Raised for every collection change, since an add or remove may create or clear this
        ' field's value.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
    End Sub
#End Region 'PersonOptionFieldValue

    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            Return _existingOptionalFieldValues
        End Get
    End Property

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class

' Base for view models that supplies change notification, an ID, equality operators and a
' per-property error store for WPF validation through IDataErrorInfo. The binding engine reads
' Item, which first calls the subclass's Validate and then joins the messages stored for that
' property. Validate keeps the store current through AddError, RemoveError and
' ClearPropertyErrors. Error joins the messages of all properties into one indented block. The
' operators compare with Object.Equals, so they follow any Equals override and otherwise compare
' references.
Imports System.ComponentModel
Imports System.Text

Friend MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged, IDataErrorInfo
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public MustOverride Function Validate(propertyName As String) As Boolean

    Private _id As Guid
    Public Property ID As Guid
        Get
            Return _id
        End Get
        Set(value As Guid)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Keys are property names, and each list holds that property's messages with errors ahead of
    ''' warnings.
    ''' </summary>
    Private _errors As New Dictionary(Of String, List(Of String))
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim builder As New StringBuilder
            For Each key As String In _errors.Keys
                Dim errorList As List(Of String) = _errors(key)
                ' For example, a key Age with two messages produces the line "Age" and then each
                ' message on its own line, indented by five spaces.
                builder.Append(key)
                builder.Append(Environment.NewLine)
                For Each errorString As String In errorList
                    builder.Append("     ")
                    builder.Append(errorString)
                    builder.Append(Environment.NewLine)
                Next
            Next
            Return builder.ToString
        End Get
    End Property

    Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            Validate(propertyName)
            ' A property with no messages returns Nothing rather than text, which WPF treats as
            ' valid.
            If _errors Is Nothing OrElse
             Not _errors.ContainsKey(propertyName) Then Return Nothing
            Return String.Join(Environment.NewLine, _errors(propertyName))
        End Get
    End Property

#Region "Constructors"
    Public Sub New()

    End Sub
#End Region

    Public Sub AddError(propertyName As String, [error] As String, isWarning As Boolean)
        ' Duplicate messages are ignored. Errors go to the front and warnings to the back, so
        ' adding error A and then error B gives B, A, followed by any warnings.
        If Not _errors.ContainsKey(propertyName) Then _errors(propertyName) = New List(Of String)()
        If Not _errors(propertyName).Contains([error]) Then
            If isWarning Then
                _errors(propertyName).Add([error])
            Else
                _errors(propertyName).Insert(0, [error])
            End If
        End If
    End Sub

    Public Sub RemoveError(propertyName As String, [error] As String)
        If _errors.ContainsKey(propertyName) AndAlso
         _errors(propertyName).Contains([error]) Then
            _errors(propertyName).Remove([error])
            ' Removing the emptied list keeps Error from printing a property name that has no
            ' messages under it.
            If _errors(propertyName).Count = 0 Then _errors.Remove(propertyName)
        End If
    End Sub

    Public Sub ClearPropertyErrors(propertyName As String)
        If _errors.ContainsKey(propertyName) Then _errors.Remove(propertyName)
    End Sub


    Public Sub RaisePropertyChangedEvent(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' This field is shared and protected, so every subclass reuses one args instance for
    ''' AssignedTimeZone notices.
    ''' </summary>
    Protected Shared AssignedTimeZonePropertyChangedEventArgs As New PropertyChangedEventArgs("AssignedTimeZone")

    Public Shadows Shared Operator <>(left As ViewModelBase, right As ViewModelBase) As Boolean
        Return Not Object.Equals(left, right)
    End Operator

    Public Shadows Shared Operator <>(left As ViewModelBase, right As Object) As Boolean
        Return Not ((right Is Nothing OrElse TypeOf right Is ViewModelBase) AndAlso Object.Equals(left, right))
    End Operator

    Public Shadows Shared Operator <>(left As Object, right As ViewModelBase) As Boolean
        Return Not ((left Is Nothing OrElse TypeOf left Is ViewModelBase) AndAlso Object.Equals(left, right))
    End Operator

    Public Shadows Shared Operator =(left As ViewModelBase, right As ViewModelBase) As Boolean
        Return Object.Equals(left, right)
    End Operator

    Public Shadows Shared Operator =(left As Object, right As ViewModelBase) As Boolean
        Return (left Is Nothing OrElse TypeOf left Is ViewModelBase) AndAlso Object.Equals(left, right)
    End Operator

    Public Shadows Shared Operator =(left As ViewModelBase, right As Object) As Boolean
        ' A non-null operand that is not a ViewModelBase is unequal without calling Equals, while
        ' Nothing still passes through, so Nothing = Nothing is True.
        Return (right Is Nothing OrElse TypeOf right Is ViewModelBase) AndAlso Object.Equals(left, right)
    End Operator

End Class

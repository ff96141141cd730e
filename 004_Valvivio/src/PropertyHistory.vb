Imports System.Reflection

''' <summary>
''' One change of a property, kept for the system log until the object is saved or its changes
''' are dropped: the value before the change, the object it belongs to, and how it is logged.
''' The value after the change is read from the object when the entry is written out.
''' </summary>
Public Class PropertyHistory

#Region "Fields"

    Private ReadOnly _propertyName As String
    Private ReadOnly _oldValue As Object
    Private ReadOnly _item As Object
    Private ReadOnly _alwaysLog As Boolean
    Private ReadOnly _displayName As String
    Private ReadOnly _logValues As Boolean
    Private ReadOnly _newValue As Object

#End Region

#Region "Constructor"

    ''' <param name="alwaysLog">Logged even when the value ends up unchanged, so that the entry
    ''' always identifies the object (new objects log their first values this way).</param>
    ''' <param name="displayName">The name shown in the log instead of the property name.</param>
    ''' <param name="logValues">False for secrets: the log says that the property changed, not
    ''' to what.</param>
    ''' <param name="newValue">The value to log as the new one; when Nothing, the item's property
    ''' is read.</param>
    Public Sub New(ByVal propertyName As String, ByVal oldValue As Object, ByVal item As Object,
                   Optional ByVal alwaysLog As Boolean = False, Optional ByVal displayName As String = "",
                   Optional ByVal logValues As Boolean = True, Optional ByVal newValue As Object = Nothing)
        _propertyName = propertyName
        _oldValue = oldValue
        _item = item
        _alwaysLog = alwaysLog
        _displayName = displayName
        _logValues = logValues
        _newValue = newValue
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property PropertyName() As String
        Get
            Return _propertyName
        End Get
    End Property

    Public ReadOnly Property OldValue() As Object
        Get
            Return _oldValue
        End Get
    End Property

    Public ReadOnly Property Item() As Object
        Get
            Return _item
        End Get
    End Property

    ''' <summary>
    ''' The value now, read from the item's property of that name; Nothing when the item has no
    ''' such property.
    ''' </summary>
    Public ReadOnly Property NewValue() As Object
        Get
            If _newValue IsNot Nothing OrElse _item Is Nothing Then Return _newValue

            ' The most derived property of that name wins over ones it shadows.
            Dim itemProperty As PropertyInfo = _item.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).
                FirstOrDefault(Function(p) p.Name = _propertyName AndAlso p.GetIndexParameters().Length = 0)
            If itemProperty Is Nothing Then Return Nothing
            Return itemProperty.GetValue(_item, Nothing)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The log line: "Name: old -> new", "Name: new" when there was no value before, "Name
    ''' changed" when the values are not logged. Empty when the value is back to what it was,
    ''' unless the entry is always logged.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim name As String = If(String.IsNullOrEmpty(_displayName), _propertyName, _displayName)
        Dim oldText As String = FormatValue(_oldValue)
        Dim newText As String = FormatValue(NewValue)

        If Not _alwaysLog AndAlso oldText = newText Then Return String.Empty
        If Not _logValues Then Return String.Format("{0} changed", name)
        If _oldValue Is Nothing OrElse IsDBNull(_oldValue) Then Return String.Format("{0}: {1}", name, newText)
        Return String.Format("{0}: {1} -> {2}", name, oldText, newText)
    End Function

    Private Shared Function FormatValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
        If TypeOf value Is [Enum] Then Return Utils.GetEnumResource(DirectCast(value, [Enum]))
        Return value.ToString
    End Function

    ''' <summary>
    ''' A system log entry for the objects, listing the changes in history. details, when given,
    ''' describes the entry and the changes follow it; objectString names the objects in the log
    ''' instead of the first object's ToString.
    ''' </summary>
    Public Shared Function CreateSystemTransaction(ByVal type As Enums.SystemTransactionType, ByVal objects As List(Of Object),
                                                   ByVal history As PropertyHistoryList, ByVal site As Object,
                                                   Optional ByVal details As String = "", Optional ByVal objectString As String = "") As SystemTransaction
        Dim changes As String = If(history Is Nothing, String.Empty, history.ToString)
        Dim objectText As String = If(String.IsNullOrEmpty(objectString), Nothing, objectString)

        If String.IsNullOrEmpty(details) Then
            Return New SystemTransaction(type, changes, objects, site, String.Empty, objectText)
        End If
        Return New SystemTransaction(type, details, objects, site, changes, objectText)
    End Function

#End Region

End Class

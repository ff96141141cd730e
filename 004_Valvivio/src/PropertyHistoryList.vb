''' <summary>
''' The changes recorded on an object (or on an object and the parts that share its list) since it
''' was last saved. Only the first change of each property is kept, so the entry holds the value
''' the property had when it was loaded.
''' </summary>
Public Class PropertyHistoryList
    Inherits List(Of PropertyHistory)

    ''' <summary>
    ''' Records a change of the item's property, unless one is recorded already. See
    ''' PropertyHistory for the options.
    ''' </summary>
    Public Overloads Sub Add(ByVal propertyName As String, ByVal oldValue As Object, ByVal item As Object,
                             Optional ByVal alwaysLog As Boolean = False, Optional ByVal displayName As String = "",
                             Optional ByVal logValues As Boolean = True, Optional ByVal newValue As Object = Nothing)
        If Exists(Function(h) h.PropertyName = propertyName AndAlso h.Item Is item) Then Return
        Add(New PropertyHistory(propertyName, oldValue, item, alwaysLog, displayName, logValues, newValue))
    End Sub

    Public Function HasPropertyHistory(ByVal propertyName As String) As Boolean
        Return Exists(Function(h) h.PropertyName = propertyName)
    End Function

    ''' <summary>
    ''' The log lines of the changes, one per line, leaving out properties that are back to their
    ''' loaded value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Join(Environment.NewLine, From h As PropertyHistory In Me
                                                Let line = h.ToString
                                                Where Not String.IsNullOrEmpty(line)
                                                Select line)
    End Function

End Class

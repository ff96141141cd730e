''' <summary>
''' Combines any number of object predicates into one AND test: Filter returns False at the first
''' predicate that rejects the object, so later ones don't run, and returns True when the list is
''' empty.
''' </summary>
Friend Class ComplexFilter
    Private _internalFilters As New List(Of System.Predicate(Of Object))()
    Public Sub AddFilter(ByVal filter As System.Predicate(Of Object))
        _internalFilters.Add(filter)
    End Sub
    Public Sub RemoveFilter(ByVal filter As System.Predicate(Of Object))
        _internalFilters.Remove(filter)
    End Sub
    Public Sub ClearFilters()
        _internalFilters.Clear()
    End Sub
    Public Function Filter(ByVal obj As Object) As Boolean
        For Each predicate As System.Predicate(Of Object) In _internalFilters
            If (Not predicate(obj)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class

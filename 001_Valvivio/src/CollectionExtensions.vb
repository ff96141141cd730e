Imports System.Runtime.CompilerServices

''' <summary>
''' Adds a whole sequence to a collection such as an ObservableCollection, which has no AddRange
''' of its own; each item is added (and announced) in turn.
''' </summary>
Module CollectionExtensions

    <Extension()>
    Public Sub AddRange(Of T)(ByVal collection As ICollection(Of T), ByVal items As IEnumerable(Of T))
        For Each item In items
            collection.Add(item)
        Next
    End Sub

End Module

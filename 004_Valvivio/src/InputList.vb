Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The inputs of an ACU, by number.
''' </summary>
Public Class InputList
    Inherits ChildList(Of Input)

    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(parent, DAL.Input.GetInputs(parent))
    End Sub

    ''' <summary>
    ''' Loads the inputs the data layer returns for the panel; Create builds those of a new panel
    ''' instead.
    ''' </summary>
    Private Sub New(ByVal parent As ACU, ByVal items As IEnumerable(Of Input))
        ' Private, so only Create uses it, starting from an empty sequence.
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The inputs of a new panel, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal count As Integer) As InputList
        Dim list As New InputList(parent, Enumerable.Empty(Of Input))
        ' For a count of 3 this adds inputs numbered 1, 2 and 3; a count of 0 or less leaves the
        ' list empty.
        For number As Integer = 1 To count
            list.Add(New Input(parent, number))
        Next
        Return list
    End Function

    Protected Overrides Sub SaveItem(ByVal item As Input, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Input.Populate(CType(_parent, ACU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        ' Picks the cached Input rows whose Panel_ID is this panel's ID; NewItem wraps each such
        ' row in an Input.
        Return CachedRows("Input", "Panel_ID", CType(_parent, ACU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Input
        Return New Input(row, CType(_parent, ACU))
    End Function

End Class

Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The auxiliary outputs (relays) of an ACU, by number.
''' </summary>
Public Class AuxiliaryOutputList
    Inherits ChildList(Of AuxiliaryOutput)

    ''' <summary>
    ''' Loads the panel's existing outputs through the data layer, while Create starts from an empty
    ''' sequence, so a new panel needs no database read.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(parent, DAL.AuxiliaryOutput.GetAuxiliaryOutputs(parent))
    End Sub

    Private Sub New(ByVal parent As ACU, ByVal items As IEnumerable(Of AuxiliaryOutput))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The outputs of a new panel, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal count As Integer) As AuxiliaryOutputList
        Dim list As New AuxiliaryOutputList(parent, Enumerable.Empty(Of AuxiliaryOutput))
        ' Numbers run from 1, so a count of 3 adds outputs 1, 2 and 3, and a count of 0 or less
        ' adds none.
        For number As Integer = 1 To count
            list.Add(New AuxiliaryOutput(parent, CUInt(number)))
        Next
        Return list
    End Function

    Protected Overrides Sub SaveItem(ByVal item As AuxiliaryOutput, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        ' Reloads the rows for this panel's ID and passes on keepChanges and the IDs in
        ' modifiedIDs.
        DAL.AuxiliaryOutput.Populate(CType(_parent, ACU).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        ' Selects the cached AuxiliaryOutput rows whose Panel_ID equals the panel's ID.
        Return CachedRows("AuxiliaryOutput", "Panel_ID", CType(_parent, ACU).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As AuxiliaryOutput
        ' Wraps a row in an output that belongs to this list's panel.
        Return New AuxiliaryOutput(row, CType(_parent, ACU))
    End Function

End Class

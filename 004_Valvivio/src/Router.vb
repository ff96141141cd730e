Imports System.Data.Common

''' <summary>
''' A router of an E-Plex gateway's wireless network: a gateway row that is not a gateway, joined
''' to the gateway given by its ParentNumber. Routers join the network by themselves; the program
''' names and deletes them.
''' </summary>
Public Class Router
    Inherits Device

    Public Shadows ReadOnly Property Parent() As Gateway
        Get
            Return CType(MyBase.Parent, Gateway)
        End Get
    End Property

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Gateway)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.Router.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes the deletion of a deleted router; its other changes are kept in memory only.
    ''' </summary>
    Protected Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Deleted Then DAL.Router.Save(_row, transaction)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.Router.AcceptChanges(_row)
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class

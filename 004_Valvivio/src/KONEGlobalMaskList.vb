Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The global floor masks of a site's KONE elevators: for the DOP and for the COP operating
''' panels, one mask for each floor an elevator bank can have (40).
''' </summary>
Public Class KONEGlobalMaskList
    Inherits ChildList(Of KONEGlobalMask)

    ''' <summary>
    ''' Floors per operating-panel type; Create builds 2 × 40 = 80 masks.
    ''' </summary>
    Private Const MaxFloors As Integer = 40

    Public Event ChildPropertyChanged(ByVal sender As Object)

    Protected Friend Sub New(ByVal parent As Site)
        MyBase.New(parent, MasksOf(parent))
        ' Each mask edit reported by ItemChanged is re-raised as ChildPropertyChanged, with the
        ' mask as the sender.
        AddHandler ItemChanged, AddressOf MaskChanged
    End Sub

    ''' <summary>
    ''' The masks made by Create for a new site.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site, ByVal masks As ObservableCollection(Of KONEGlobalMask))
        ' Starts from the base constructor without items, then puts each mask made by Create
        ' through Add.
        MyBase.New(parent)
        For Each mask As KONEGlobalMask In masks
            Add(mask)
        Next
        ' Hooked here as well, so a new site's masks report their edits the same way as loaded
        ' ones.
        AddHandler ItemChanged, AddressOf MaskChanged
    End Sub

    Private Shared Function MasksOf(ByVal parent As Site) As IEnumerable(Of KONEGlobalMask)
        ' A new site has no stored masks, so no query is made.
        If parent.IsNew Then Return Enumerable.Empty(Of KONEGlobalMask)
        DAL.KONEGlobalMask.Populate(parent.ID)
        ' Populate loads the site's rows first. The masks are then ordered by Type and then by
        ' floor, so each type's floors run in ascending order.
        Return DAL.KONEGlobalMask.GetRows(parent.ID).Select(Function(row) New KONEGlobalMask(row, parent)).OrderBy(Function(m) m.Type).ThenBy(Function(m) m.FloorNumber).ToList
    End Function

    ''' <summary>
    ''' The masks of a new site: every floor connected, for both kinds of operating panel.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As Site) As ObservableCollection(Of KONEGlobalMask)
        Dim masks As New ObservableCollection(Of KONEGlobalMask)
        ' For each of the two types, floors 1 to 40 are made Connected. The masks are returned,
        ' not added; the caller passes them to the constructor.
        For Each type As Enums.MaskType In {Enums.MaskType.DOP, Enums.MaskType.COP}
            For floor As Integer = 1 To MaxFloors
                masks.Add(New KONEGlobalMask(parent, type, floor, Enums.State.Connected))
            Next
        Next
        Return masks
    End Function

    Public ReadOnly Property WasModified() As Boolean
        Get
            ' True for an added or removed mask, or for any edited one.
            Return _addedItems.Count > 0 OrElse _deletedItems.Count > 0 OrElse Items.Any(Function(m) m.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' Saves the changed masks in a transaction of their own and accepts them.
    ''' </summary>
    Public Overloads Sub Save()
        ' With no database connection, or if the connection does not open, the method returns
        ' without saving or accepting and raises no error.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch ex As Exception
                    ' {1} is the full exception text and {2} its stack trace, each followed by a
                    ' newline.
                    LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                    transaction.Rollback()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using
        ' Runs only after a commit. Any exception above skips it, so the pending changes stay for
        ' another attempt.
        AcceptChanges()
    End Sub

    Private Sub MaskChanged(ByVal sender As Object)
        RaiseEvent ChildPropertyChanged(sender)
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As KONEGlobalMask, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        ' Only keepChanges is passed on; modifiedIDs is not used here.
        DAL.KONEGlobalMask.Populate(CType(_parent, Site).ID, keepChanges)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        ' The current items are the DAL's rows for this site.
        Return DAL.KONEGlobalMask.GetRows(CType(_parent, Site).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As KONEGlobalMask
        Return New KONEGlobalMask(row, CType(_parent, Site))
    End Function

End Class

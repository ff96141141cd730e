Imports Valvivio.HelperClasses

''' <summary>
''' The panels of a site: ACUs, ECUs and ICUs. Each panel saves itself; the list follows the
''' database on Refresh and drops a new panel whose changes are rejected.
''' </summary>
Public Class PanelList
    Inherits MTObservableCollection(Of Panel)

    Private ReadOnly _site As Site

    Protected Friend Sub New(ByVal parent As Site)
        MyBase.New(DAL.Panel.GetPanels(parent))
        _site = parent
        For Each item As Panel In Items
            AddHandler item.RejectPanelChanges, AddressOf PanelRejected
        Next
    End Sub

    ''' <summary>
    ''' The panel of the row, by its panel type; Nothing for a type no panel class takes.
    ''' </summary>
    Private Function NewPanel(ByVal row As DataRow) As Panel
        Select Case CType(CInt(row("Type")), Enums.PanelType)
            Case Enums.PanelType.CA100, Enums.PanelType.CA200, Enums.PanelType.CA4000, Enums.PanelType.CA8000, Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN
                Return New ACU(row, _site)
            Case Enums.PanelType.EC1000, Enums.PanelType.EC2000, Enums.PanelType.CA150EVKX
                Return New ECU(row, _site)
            Case Enums.PanelType.DSCMaxsys, Enums.PanelType.DSCPC1616, Enums.PanelType.DSCPC1832, Enums.PanelType.DSCPC1864, Enums.PanelType.DMPXR550
                Return New ICU(row, _site)
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Panel)
        MyBase.InsertItem(index, item)
        AddHandler item.RejectPanelChanges, AddressOf PanelRejected
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        RemoveHandler Items(index).RejectPanelChanges, AddressOf PanelRejected
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Reloads the site's panels, keeping the edits of the modified ones when keepChanges is set:
    ''' panels gone from the database leave the list unless modified here, new ones join it. With
    ''' refreshChildren every panel reloads itself and its devices.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal refreshChildren As Boolean = False)
        Dim modifiedIDs As List(Of Guid) = (From p In Items Where p.WasModified Select p.ID).ToList
        DAL.Panel.Populate(_site.ID, keepChanges, modifiedIDs)
        DAL.ACU.Populate(_site.ID, keepChanges, modifiedIDs)
        DAL.ECU.Populate(_site.ID, keepChanges, modifiedIDs)

        Dim rows As List(Of DataRow) = DAL.Common.ds.Tables("Panel").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Site_ID"), _site.ID)).ToList
        For Each item As Panel In Items.ToList
            If Not item.WasModified AndAlso (item._row.RowState = DataRowState.Detached OrElse Not rows.Any(Function(r) Object.Equals(r("ID"), item.ID))) Then Remove(item)
        Next
        For Each row As DataRow In rows
            Dim id As Object = row("ID")
            If Not Items.Any(Function(p) Object.Equals(p.ID, id)) Then
                Dim panel As Panel = NewPanel(row)
                If panel IsNot Nothing Then Add(panel)
            End If
        Next

        For Each item As Panel In Items.ToList
            If refreshChildren Then
                item.Refresh(keepChanges)
            Else
                item.CheckForChanges()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks every panel and its devices deleted, for the save of the deleted site.
    ''' </summary>
    Friend Sub Delete()
        For Each item As Panel In Items.ToList
            If TypeOf item Is ACU Then
                CType(item, ACU).Delete(False)
            ElseIf TypeOf item Is ICU Then
                CType(item, ICU).Delete(False)
            Else
                item.Delete()
            End If
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item As Panel In Items.ToList
            item.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each item As Panel In Items.ToList
            item.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' A new panel whose changes were rejected was never saved, so it leaves the list.
    ''' </summary>
    Private Sub PanelRejected(ByVal sender As Panel)
        Remove(sender)
    End Sub

End Class

' Keeps an observable collection of card templates in step with the data layer, starting from the
' common card templates and then adding or removing items when data-layer events report a
' CardTemplate added or deleted. Delete enforces a role check before removal, and Refresh
' repopulates and then has earlier-held templates check themselves for changes.
Imports System.Threading
Imports System.Security

Public Class CardTemplateList
    Inherits HelperClasses.MTObservableCollection(Of CardTemplate)

    Public Sub New()
        MyBase.New(DAL.Template.GetCommonCardTemplates())

        AddHandler DAL.Template.TemplateAdded, AddressOf TemplateAdded
        AddHandler DAL.Template.TemplateDeleted, AddressOf TemplateRemoved
    End Sub

    Public Function Delete(item As CardTemplate) As Boolean
        ' Throws SecurityException unless the thread principal is a ValvivioPrincipal in the
        ' "Delete-CardTemplates" role, before anything is changed.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-CardTemplates") Then Throw New SecurityException

        Dim index As Integer = MyBase.Items.IndexOf(item)

        If index >= 0 Then
            item.Delete()
            MyBase.Remove(item)
            Return True
        End If

        ' A new item that was never listed is only rolled back, which still counts as success.
        If item.IsNew Then
            item.RejectChanges()
            Return True
        End If

        Return False

    End Function

    Public Sub Refresh(Optional keepChanges As Boolean = False)

        ' ToList copies the items, so changes to the collection during Populate cannot disturb the
        ' loop.
        Dim list As List(Of CardTemplate) = MyBase.Items.ToList
        ' Captured before Populate runs, so each template compares against the earlier maximum.
        Dim maxRowversion As Int64 = DAL.Template.GetMaxRowVersion

        DAL.Template.Populate(Guid.Empty, GetType(CardTemplate), keepChanges)
        For Each template As CardTemplate In list
            template.RefreshImages()
            template.CheckForChanges(maxRowversion)
        Next
    End Sub

    Private Sub TemplateRemoved(templateID As Guid, templateType As Type)

        Dim staleTemplate As CardTemplate = Nothing

        ' Deletions of other template types are ignored.
        If templateType IsNot Nothing AndAlso templateType Is GetType(CardTemplate) Then
            staleTemplate = MyBase.Items.FirstOrDefault(Function(x) x.ID.Equals(templateID))

            If staleTemplate IsNot Nothing Then
                MyBase.Remove(staleTemplate)
            End If

            Return
        End If

    End Sub

    Private Sub TemplateAdded(templateDetails As DataRow, templateType As Type)

        If templateType IsNot Nothing AndAlso templateType Is GetType(CardTemplate) Then
            ' Skipping known IDs prevents duplicate entries.
            Dim freshTemplate = MyBase.Items.FirstOrDefault(Function(x) x.ID.Equals(templateDetails("ID")))

            If freshTemplate Is Nothing Then
                freshTemplate = New CardTemplate(templateDetails)
                MyBase.Add(freshTemplate)
            End If

            Return
        End If

    End Sub

End Class

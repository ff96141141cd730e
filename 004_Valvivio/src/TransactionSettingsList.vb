''' <summary>
''' The event settings of one site. It follows the data layer's row events for that site, so
''' settings added or removed elsewhere appear or leave on the next refresh, and drops a setting
''' whose unsaved creation or deletion is rejected.
''' </summary>
Public Class TransactionSettingsList
    Inherits HelperClasses.MTObservableCollection(Of TransactionSettings)

    Private ReadOnly _parent As Site

    Protected Friend Sub New(ByVal parentSite As Site)
        MyBase.New(DAL.TransactionSettings.GetTransactionSettings(parentSite))
        _parent = parentSite

        For Each settings As TransactionSettings In Me.Items
            AddHandler settings.TransactionSettingsRejectedEvent, AddressOf TransactionSettingsRejectedEventHandler
        Next

        AddHandler DAL.TransactionSettings.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.TransactionSettings.RowDeletedEvent, AddressOf RowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' A new, unsaved setting of the site, added to the list. Without a name it is numbered after
    ''' the settings already in the list.
    ''' </summary>
    Public Function Create(Optional ByVal settingName As String = Nothing) As TransactionSettings
        Dim settings As New TransactionSettings(_parent, settingName)
        AddHandler settings.TransactionSettingsRejectedEvent, AddressOf TransactionSettingsRejectedEventHandler
        Add(settings)
        Return settings
    End Function

    ''' <summary>
    ''' Reloads the site's settings; with keepChanges the settings edited here keep their edits.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modifiedIDs As New List(Of Guid)(From settings As TransactionSettings In Me.Items Where settings.WasModified Select settings.ID)

        DAL.TransactionSettings.Populate(_parent.ID, keepChanges, modifiedIDs)

        For Each settings As TransactionSettings In Me.Items.ToList()
            settings.RefreshChildren(keepChanges)
        Next
    End Sub

    ''' <summary>
    ''' Marks every setting deleted with its site; the site's delete removes them from the database.
    ''' </summary>
    Friend Sub Delete()
        For Each settings As TransactionSettings In Me.Items
            settings.Delete(False)
        Next
    End Sub

    ''' <summary>
    ''' Called once the site's changes are committed.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each settings As TransactionSettings In Me.Items.ToList()
            settings.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Drops the pending changes of every setting; a setting whose creation is rejected leaves the
    ''' list through its rejected event.
    ''' </summary>
    Public Sub RejectChanges()
        For Each settings As TransactionSettings In Me.Items.ToList()
            settings.RejectChanges()
        Next
    End Sub

    Private Sub RowAddedEventHandler(ByVal row As DataRow, ByVal siteID As Guid)
        If Not siteID.Equals(_parent.ID) Then Return
        If Me.Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Return

        Dim settings As New TransactionSettings(row, _parent)
        AddHandler settings.TransactionSettingsRejectedEvent, AddressOf TransactionSettingsRejectedEventHandler
        Add(settings)
    End Sub

    Private Sub RowDeletedEventHandler(ByVal id As Guid, ByVal siteID As Guid)
        If Not siteID.Equals(_parent.ID) Then Return

        ' A setting modified here stays, so the user's edits survive (see TransactionSettings).
        Dim settings As TransactionSettings = Me.Items.FirstOrDefault(Function(x) x.ID.Equals(id))
        If settings IsNot Nothing AndAlso Not settings.WasModified Then Remove(settings)
    End Sub

    Private Sub TransactionSettingsRejectedEventHandler(ByVal sender As TransactionSettings)
        RemoveHandler sender.TransactionSettingsRejectedEvent, AddressOf TransactionSettingsRejectedEventHandler
        Remove(sender)
    End Sub

End Class

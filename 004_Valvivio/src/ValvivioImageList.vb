' Keeps the list of images that belong to one owner object, such as a person, a device subclass, a
' principal or a site, and links each image to its owner through join rows handled by
' DAL.JoinImageLookup. Pending changes are tracked in two dictionaries that map an image to its
' join row, one for additions and one for removals. Save writes those changes inside a
' transaction, AcceptChanges then commits them in memory, and RejectChanges undoes them. For a
' detached Person owner, all DAL calls get the tables of a private DataSet; every other owner
' passes Nothing. Handlers on the static DAL events ImageAdded and ImageRemoved keep the list in
' step with changes made elsewhere until Dispose unhooks them.
Imports System.ComponentModel
Imports System.Security
Imports Valvivio.Extensions
Imports Valvivio.HelperClasses

''' <summary>
''' While an image is pending addition it is in both Items and addedRows. After a saved image is
''' removed, it leaves Items but stays in deletedRows until AcceptChanges or RejectChanges clears
''' that dictionary.
''' </summary>
Public Class ValvivioImageList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of ValvivioImage)
    Implements IDisposable

    ''' <summary>
    ''' The base collection is seeded with whatever GetImageLookup returns for the owner. After
    ''' that, the constructor decides which tables to use, hooks child and DAL events, and reads the
    ''' starting default image.
    ''' </summary>
    Protected Friend Sub New(ByVal parentObject As Object)
        MyBase.New(DAL.JoinImageLookup.GetImageLookup(parentObject))
        parent = parentObject

        If TypeOf parent Is Person Then
            With CType(parent, Person)
                If .IsDetached Then
                    ' An empty list gets new tables with their schema filled in by the DAL.
                    ' Otherwise the DataSet of the first image's row is reused, so new rows go
                    ' into the same tables as the existing ones. VB runs field initializers after
                    ' MyBase.New and before this body, so tableName and joinTableName are already
                    ' set here.
                    If Items.Count = 0 Then
                        _directTables = New DataSet
                        _directTables.Tables.Add(tableName)
                        _directTables.Tables.Add(joinTableName)
                        DAL.Common.FillSchema(_directTables.Tables(tableName), tableName)
                        DAL.Common.FillSchema(_directTables.Tables(joinTableName), joinTableName)
                    Else
                        _directTables = Items(0).ImageRow.Table.DataSet
                    End If
                End If
            End With
        End If

        For Each item As ValvivioImage In Items
            AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next

        AddHandler Valvivio.DAL.JoinImageLookup.ImageRemoved, AddressOf ImageRemoved
        AddHandler Valvivio.DAL.JoinImageLookup.ImageAdded, AddressOf ImageAdded

        ' The original default is copied from the current one so that Save can later detect
        ' whether the default image changed.
        If _directTables Is Nothing Then
            _currentDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, Nothing)
        Else
            _currentDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, _directTables.Tables(tableName))
        End If
        _originalDefaultImageID = _currentDefaultImageID

    End Sub

    ''' <summary>
    ''' These are the table names inside _directTables and are used as keys wherever a local table
    ''' is passed to the DAL.
    ''' </summary>
    Private joinTableName As String = "ImageLookup"
    Private tableName As String = "ValvivioImage"

    ''' <summary>
    ''' This field is assigned only in the constructor, and only for a detached Person. When it is
    ''' Nothing, every DAL call in the class passes Nothing instead of a table.
    ''' </summary>
    Private _directTables As DataSet

    Private parent As Object
    ''' <summary>
    ''' Each addedRows entry holds a join row made by JoinImageLookup.Create that has not yet been
    ''' written. Each deletedRows entry holds the existing join row found with JoinImageLookup.Find
    ''' when its image was removed.
    ''' </summary>
    Private addedRows As New Dictionary(Of ValvivioImage, DataRow)
    Private deletedRows As New Dictionary(Of ValvivioImage, DataRow)
    ''' <summary>
    ''' Add, Remove, ClearItems and Delete paths set this flag. AcceptChanges and RejectChanges
    ''' clear it.
    ''' </summary>
    Private _wasModified As Boolean = False
    ''' <summary>
    ''' Save compares these two IDs to decide whether to log a default-photo change.
    ''' </summary>
    Private _originalDefaultImageID As Guid
    Private _currentDefaultImageID As Guid
    ''' <summary>
    ''' This is set whenever the default changes. Save reads it to decide whether to write the join
    ''' table.
    ''' </summary>
    Private _defaultImageReassigned As Boolean

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the first item whose Equals matches the current default ID. It returns
    ''' Nothing when no default is set or the default image is not in Items.
    ''' </summary>
    Public Property DefaultImage As ValvivioImage
        Get
            Return Items.FirstOrDefault(Function(img) img.Equals(_currentDefaultImageID))
        End Get
        Set(ByVal value As ValvivioImage)
            ' Despite its name, this flag is true whenever a default currently exists. Setting
            ' Nothing therefore does nothing, and raises no event, when there is no default.
            Dim changedDefaultImage As Boolean = Not Object.Equals(_currentDefaultImageID, Guid.Empty)
            If value Is Nothing Then
                If changedDefaultImage Then
                    If _directTables IsNot Nothing Then
                        DAL.JoinImageLookup.ClearDefault(CType(parent, Base).ID, _directTables.Tables(joinTableName))
                    Else
                        DAL.JoinImageLookup.ClearDefault(CType(parent, Base).ID, Nothing)
                    End If
                    _defaultImageReassigned = True
                    _currentDefaultImageID = Guid.Empty
                    RaiseEvent DefaultImageChanged(Me)
                End If
            ElseIf Not Object.Equals(_currentDefaultImageID, value.ID) Then
                Dim wasSaved As Boolean
                If _directTables IsNot Nothing Then
                    wasSaved = DAL.JoinImageLookup.SetDefault(CType(parent, Base).ID, value.ID, _directTables.Tables(joinTableName))
                Else
                    wasSaved = DAL.JoinImageLookup.SetDefault(CType(parent, Base).ID, value.ID, Nothing)
                End If
                If Not wasSaved Then
                    If Contains(value) Then
                        If addedRows.ContainsKey(value) Then
                            If _directTables IsNot Nothing Then
                                DAL.JoinImageLookup.Add(addedRows(value), _directTables.Tables(joinTableName))
                                DAL.JoinImageLookup.SetDefault(CType(parent, Base).ID, value.ID, _directTables.Tables(joinTableName))
                            Else
                                DAL.JoinImageLookup.Add(addedRows(value), Nothing)
                                DAL.JoinImageLookup.SetDefault(CType(parent, Base).ID, value.ID, Nothing)
                            End If
                            _currentDefaultImageID = value.ID
                            _defaultImageReassigned = True
                            RaiseEvent DefaultImageChanged(Me)
                        End If
                    End If
                Else
                    _currentDefaultImageID = value.ID
                    _defaultImageReassigned = True
                    RaiseEvent DefaultImageChanged(Me)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' This runs for every join row added anywhere, so it first filters on the row's ObjectID. The
    ''' image goes in through MyBase.Add, which skips the permission checks and addedRows, so it is
    ''' treated as already stored. An image already in the list, such as one added through this
    ''' class's own Add, is skipped.
    ''' </summary>
    Private Sub ImageAdded(ByVal e As DataRowChangeEventArgs)
        Dim p As Base = TryCast(parent, Base)
        If p Is Nothing Then Exit Sub
        If Object.Equals(p.ID, e.Row("ObjectID")) Then
            p.IsRefreshing = True
            If Me.FirstOrDefault(Function(x) Object.Equals(x.ID, e.Row("ValvivioImage_ID"))) Is Nothing Then
                Dim newitem As DataRow
                If _directTables IsNot Nothing Then
                    newitem = DAL.ValvivioImage.Find(e.Row("ValvivioImage_ID"), _directTables.Tables(tableName))
                Else
                    newitem = DAL.ValvivioImage.Find(e.Row("ValvivioImage_ID"), Nothing)
                End If
                If newitem IsNot Nothing Then
                    MyBase.Add(New ValvivioImage(newitem, parent))
                End If
            End If
            p.IsRefreshing = False
        End If
    End Sub

    ''' <summary>
    ''' The row arrives deleted, so its values are read from the Original version. An image still in
    ''' Items is removed and disposed. An image this list had already removed is taken out of
    ''' deletedRows, so Save will not delete it a second time.
    ''' </summary>
    Private Sub ImageRemoved(ByVal row As DataRow)
        Dim p As Base = TryCast(parent, Base)
        If p Is Nothing Then Exit Sub
        If Object.Equals(parent.id, row("ObjectID", DataRowVersion.Original)) Then
            p.IsRefreshing = True
            Dim removedImage = Items.ToList.FirstOrDefault(Function(x) Object.Equals(x.ID, row("ValvivioImage_ID", DataRowVersion.Original)))
            If removedImage IsNot Nothing Then
                MyBase.Remove(removedImage)
                removedImage.Dispose()
            Else
                removedImage = deletedRows.Keys.FirstOrDefault(Function(x) Object.Equals(x.ID, row("ValvivioImage_ID", DataRowVersion.Original)))
                If removedImage IsNot Nothing Then
                    deletedRows.Remove(removedImage)
                    removedImage.Dispose()
                End If
            End If
            p.IsRefreshing = False
        End If
    End Sub

    Friend Event DefaultImageChanged(ByVal sender As Object)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

#Region "Validation"
    ''' <summary>
    ''' Every image appends its errors to the same list. The result is true only when that list ends
    ''' up empty, so a caller passing a list that already holds errors always gets False.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each image In Items
            image.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function
#End Region

#Region "Add"

    ''' <summary>
    ''' The permission checks depend on the owner's type. The Device check uses IsSubclassOf, so an
    ''' owner whose type is exactly Device is not checked. A principal owner needs Edit-Users, or
    ''' Add-Users while the principal IsNew. A Site owner needs Edit-SiteInformation, or Master
    ''' while the site IsNew.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As ValvivioImage)

        Dim user As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then
            Throw New SecurityException("You must log in to use this feature")
        End If

        If parent.GetType.IsSubclassOf(GetType(Device)) Then
            If Not user.IsInRole("Add-DeviceImages") Then Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToAdd"), GetResource("Image")))
        End If

        If TypeOf parent Is Person Then
            If Not user.IsInRole("Add-PersonPhotos") Then Throw New SecurityException(String.Format(GetDataValidationResource("NoPermission"), GetResource("AddPersonPhotos")))
        End If

        If TypeOf parent Is ValvivioPrincipal Then
            If Not user.IsInRole("Edit-Users") Then
                If Not user.IsInRole("Add-Users") OrElse Not CType(parent, ValvivioPrincipal).IsNew Then
                    Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToAdd"), GetResource("Image")))
                End If
            End If
        End If

        If TypeOf parent Is Site Then
            If Not user.IsInRole("Edit-SiteInformation") Then
                If Not user.IsInRole("Master") OrElse Not CType(parent, Site).IsNew Then
                    Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToAdd"), GetResource("Image")))
                End If
            End If
        End If

        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an image")
        If Me.Contains(item) Then Throw New ArgumentException("This image already exists")

        ' Adding back an image that was removed earlier in the same edit simply cancels the
        ' pending delete and keeps its existing join row. Any other image gets a new join row that
        ' is tracked until Save.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            If _directTables IsNot Nothing Then
                addedRows.Add(item, DAL.JoinImageLookup.Create(parent.ID, item.ID, _directTables.Tables(joinTableName)))
            Else
                addedRows.Add(item, DAL.JoinImageLookup.Create(parent.ID, item.ID, Nothing))
            End If
        End If
        _wasModified = True
        MyBase.Add(item)
        AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        ' After MyBase.Add, Items.Count is at least 1. Items(0) is the oldest entry, which is not
        ' always the image just added, and it becomes the default only when no default exists.
        If Object.Equals(_currentDefaultImageID, Guid.Empty) AndAlso Items.Count > 0 Then
            DefaultImage = Items(0)
            _defaultImageReassigned = True
        End If

    End Sub

    ''' <summary>
    ''' These shorter overloads fill in this list's owner and resize False, then call the
    ''' five-argument Create.
    ''' </summary>
    Public Overloads Function Create(ByVal objectImage As Byte(), _
                                     ByVal imageType As Enums.ImageType, _
                                     ByVal extension As Enums.ImageExtension) As ValvivioImage
        Return Create(parent, objectImage, imageType, extension, False)
    End Function

    Public Overloads Function Create(ByVal objectImage As Byte(), _
                                     ByVal imageType As Enums.ImageType, _
                                     ByVal extension As Enums.ImageExtension, _
                                     ByVal resizeImage As Boolean) As ValvivioImage
        Return Create(parent, objectImage, imageType, extension, resizeImage)
    End Function

    Public Overloads Function Create(ByVal parentObject As Object, _
                                     ByVal objectImage As Byte(), _
                                     ByVal imageType As Enums.ImageType, _
                                     ByVal extension As Enums.ImageExtension) As ValvivioImage
        Return Create(parentObject, objectImage, imageType, extension, False)
    End Function

    ''' <summary>
    ''' The permission checks here look at this list's parent, not at parentObject, so the
    ''' collection's owner decides the rights. The checks follow the same rules as Add, and Add
    ''' repeats them when it is called at the end.
    ''' </summary>
    Public Overloads Function Create(ByVal parentObject As Object, _
                                     ByVal objectImage As Byte(), _
                                     ByVal imageType As Enums.ImageType, _
                                     ByVal extension As Enums.ImageExtension, _
                                     ByVal resizeImage As Boolean) As ValvivioImage

        Dim user As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then
            Throw New SecurityException("You must log in to use this feature")
        End If

        If parent.GetType.IsSubclassOf(GetType(Device)) Then
            If Not user.IsInRole("Add-DeviceImages") Then Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToAdd"), GetResource("Image")))
        End If

        If TypeOf parent Is Person Then
            If Not user.IsInRole("Add-PersonPhotos") Then Throw New SecurityException(String.Format(GetDataValidationResource("NoPermission"), GetResource("AddPersonPhotos")))
        End If

        If TypeOf parent Is ValvivioPrincipal Then
            If Not user.IsInRole("Edit-Users") Then
                If Not user.IsInRole("Add-Users") OrElse Not parent.IsNew Then
                    Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToAdd"), GetResource("Image")))
                End If
            End If
        End If

        If TypeOf parent Is Site Then
            If Not user.IsInRole("Edit-SiteInformation") Then
                If Not user.IsInRole("Master") OrElse Not CType(parent, Site).IsNew Then
                    Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToAdd"), GetResource("Image")))
                End If
            End If
        End If

        ' The checks run in this order: the bytes are present, the content passes IsContentValid,
        ' and an owner is given.
        If objectImage Is Nothing OrElse objectImage.Length = 0 Then Throw New ArgumentNullException(Nothing, "Please provide an image")
        If Not ValvivioImage.IsContentValid(objectImage) Then Throw New ArgumentException(GetDataValidationResource("InvalidImage"), "objectImage")
        If parentObject Is Nothing Then Throw New ArgumentNullException("Please provide the owner of the image", "parentObject")
        ' The size settings count in units of 256 KB. For example, ReducePhotosOverSize 4 gives
        ' 1,048,576 bytes and ReducePhotosToSize 2 gives 524,288, so a 2,000,000-byte image is
        ' passed to ResizeImage with a target of 524,288. If either setting is zero, resizing is
        ' skipped. A Nothing result from ResizeImage raises an error.
        If resizeImage Then
            Dim imageFormat = ValvivioImage.GetImageFormat(extension)
            Dim resizeOver = ApplicationSettings.AppSettings.ReducePhotosOverSize * 256 * 1024
            Dim resizeTo = ApplicationSettings.AppSettings.ReducePhotosToSize * 256 * 1024
            If objectImage.Length > resizeOver And resizeOver > 0 And resizeTo > 0 Then
                objectImage = ValvivioImage.ResizeImage(objectImage, resizeTo, imageFormat)
            End If
            If objectImage Is Nothing Then
                Throw New ArgumentException("Something went wrong resizing the image (see log for more details)", "objectImage")
            End If
        End If

        ' For a detached Person, the new image row is created in the local image table. Either
        ' way, the image then goes through Add so that its join row is recorded.
        Dim newImg As ValvivioImage
        If _directTables IsNot Nothing Then
            newImg = New ValvivioImage(parentObject, objectImage, imageType, extension, _directTables.Tables(tableName))
        Else
            newImg = New ValvivioImage(parentObject, objectImage, imageType, extension)
        End If
        Add(newImg)
        Return newImg

    End Function

#End Region

#Region "Remove"

    ''' <summary>
    ''' The permission rules mirror Add but use the Delete roles. An image that is not in the list
    ''' is ignored. Removing a pending addition rolls back its join row and image row, so nothing is
    ''' written for it. Removing a saved image records its existing join row for deletion at Save.
    ''' If the removed image was the default, the first remaining image takes over, or the default
    ''' is cleared.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As ValvivioImage)

        Dim user As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then
            Throw New SecurityException
        End If

        If parent.GetType.IsSubclassOf(GetType(Device)) Then
            If Not user.IsInRole("Delete-DeviceImages") Then Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToDelete"), GetResource("Image")))
        End If

        If TypeOf parent Is Person Then
            If Not user.IsInRole("Delete-PersonPhotos") Then Throw New SecurityException(String.Format(GetDataValidationResource("NoPermission"), GetResource("DeletePersonPhotos")))
        End If

        If TypeOf parent Is ValvivioPrincipal Then
            If Not user.IsInRole("Edit-Users") Then
                If Not user.IsInRole("Add-Users") OrElse CType(parent, ValvivioPrincipal).IsNew = False Then
                    Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToDelete"), GetResource("Image")))
                End If
            End If
        End If

        If TypeOf parent Is Site Then
            If Not user.IsInRole("Edit-SiteInformation") Then
                If Not user.IsInRole("Master") OrElse CType(parent, Site).IsNew = False Then
                    Throw New SecurityException(String.Format(GetDataValidationResource("NoPermissionToDelete"), GetResource("Image")))
                End If
            End If
        End If


        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an image")
        If Not Me.Contains(item) Then Exit Sub

        If addedRows.ContainsKey(item) Then
            addedRows(item).RejectChanges()
            addedRows.Remove(item)
            item.RejectChanges()
        Else
            If _directTables IsNot Nothing Then
                deletedRows.Add(item, DAL.JoinImageLookup.Find(parent.ID, item.ID, _directTables.Tables(joinTableName)))
            Else
                deletedRows.Add(item, DAL.JoinImageLookup.Find(parent.ID, item.ID, Nothing))
            End If
        End If
        _wasModified = True
        MyBase.Remove(item)
        RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        If Object.Equals(_currentDefaultImageID, item.ID) Then
            If Items.Count > 0 Then
                DefaultImage = Items(0)
            Else
                DefaultImage = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The base Clear calls this. No permission checks run here. Pending additions are only dropped
    ''' from addedRows, and every saved image has its join row recorded in deletedRows.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each img In Items
            If addedRows.ContainsKey(img) Then
                addedRows.Remove(img)
            Else
                If _directTables IsNot Nothing Then
                    deletedRows.Add(img, DAL.JoinImageLookup.Find(parent.ID, img.ID, _directTables.Tables(joinTableName)))
                Else
                    deletedRows.Add(img, DAL.JoinImageLookup.Find(parent.ID, img.ID, Nothing))
                End If
            End If
        Next
        _wasModified = True
        MyBase.ClearItems()
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Save runs in phases: validate, then deletes, then additions, then edits to existing images,
    ''' then the default and the join rows. For a Person owner, each phase needs its own role, and
    ''' without that role the pending changes are rolled back in memory instead of written. For a
    ''' Person owner, the method returns without doing anything when the user has none of the four
    ''' roles.
    ''' </summary>
    Friend Sub Save(ByVal transaction As Common.DbTransaction)

        If TypeOf parent Is Person Then
            If Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") Or _
                    System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") Or _
                    System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") Or _
                    System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People")) Then Exit Sub
        End If

        Dim peopleSaved As Boolean
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        ' The join row is deleted first, then the image is deleted and saved in the transaction.
        ' The deletedRows entries stay until AcceptChanges.
        If Not TypeOf parent Is Person OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") Then
            For Each img In deletedRows
                DAL.JoinImageLookup.Delete(img.Value)

                img.Key.Delete()
                img.Key.Save(transaction)
            Next
        Else
            ' This adds to the underlying Items list rather than going through Add, so no
            ' permission check or tracking happens. The join row is restored and its Default flag
            ' is cleared.
            If deletedRows.Count > 0 Then
                For Each img In deletedRows
                    Items.Add(img.Key)

                    img.Key.RejectChanges()
                    img.Value.RejectChanges()

                    img.Value.Item("Default") = False
                Next
                deletedRows.Clear()
            End If
        End If

        ' Each image row is saved before its join row is added to the lookup table. peopleSaved
        ' makes the later SaveAdded call run.
        If Not TypeOf parent Is Person OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") Then
            For Each img In addedRows
                img.Key.Save(transaction)
                If _directTables IsNot Nothing Then
                    DAL.JoinImageLookup.Add(img.Value, _directTables.Tables(joinTableName))
                Else
                    DAL.JoinImageLookup.Add(img.Value, Nothing)
                End If
            Next
            If addedRows.Count > 0 Then peopleSaved = True
        Else
            ' The discarded images may have included the default, so the default ID is read again
            ' from the DAL.
            If addedRows.Count > 0 Then
                For Each img In addedRows
                    Items.Remove(img.Key)

                    img.Key.RejectChanges()
                    img.Value.RejectChanges()
                Next
                addedRows.Clear()
                If _directTables Is Nothing Then
                    _currentDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, Nothing)
                Else
                    _currentDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, _directTables.Tables(tableName))
                End If
            End If
            peopleSaved = False
        End If

        ' Pending additions are skipped here because the addition phase already saved them. If
        ' that phase discarded them, addedRows is empty, so this phase saves or rejects every
        ' remaining item.
        If Not TypeOf parent Is Person OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") Then
            For Each img In Items
                If Not addedRows.ContainsKey(img) Then
                    img.Save(transaction)
                End If
            Next
        Else
            For Each img In Items
                If Not addedRows.ContainsKey(img) Then
                    img.RejectChanges()
                End If
            Next
        End If

        ' When there is no default, or the default is waiting to be deleted, the first item
        ' becomes the default.
        Dim currentDefault As ValvivioImage = DefaultImage
        If currentDefault Is Nothing OrElse deletedRows.ContainsKey(currentDefault) Then
            If Items.Count > 0 Then
                DefaultImage = Items(0)
                _defaultImageReassigned = True
            End If
        End If

        ' SaveAdded writes the new join rows. It also runs whenever the user has Edit-People, even
        ' if nothing was added.
        If peopleSaved OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
            If _directTables IsNot Nothing Then
                DAL.JoinImageLookup.SaveAdded(CType(parent, Base).ID, transaction, _directTables.Tables(joinTableName))
            Else
                DAL.JoinImageLookup.SaveAdded(CType(parent, Base).ID, transaction, Nothing)
            End If
        End If
        ' This writes the join row changes, including the Default flags, for this owner.
        If _defaultImageReassigned OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
            If _directTables IsNot Nothing Then
                DAL.JoinImageLookup.Save(CType(parent, Base).ID, transaction, _directTables.Tables(joinTableName))
            Else
                DAL.JoinImageLookup.Save(CType(parent, Base).ID, transaction, Nothing)
            End If
        End If
        ' The change is logged only when there was an original default and it differs from the
        ' current one. For example, going from Guid.Empty to some ID logs nothing, while going
        ' from A to B logs one DefaultPhotoChange entry.
        If Not Object.Equals(_originalDefaultImageID, Guid.Empty) AndAlso Not Object.Equals(_currentDefaultImageID, _originalDefaultImageID) Then
            Dim st = New SystemTransaction(Enums.SystemTransactionType.DefaultPhotoChange, "Default image changed", New List(Of Object)(New Object() {parent}), Nothing, "", Nothing)
            st.Save(transaction)
            st.Dispose()
        End If
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' All images are marked for deletion along with their owner. Pending additions are dropped.
    ''' For each saved image, the join row is found before the image is marked deleted, and both are
    ''' recorded in deletedRows for Save. MyBase.ClearItems is used because the overridden
    ''' ClearItems would call deletedRows.Add again for the same keys, and Dictionary.Add throws on
    ''' a duplicate key.
    ''' </summary>
    Friend Sub Delete()
        For Each img In Items
            If addedRows.ContainsKey(img) Then
                addedRows.Remove(img)
            Else
                Dim deleteRow As DataRow
                If _directTables IsNot Nothing Then
                    deleteRow = DAL.JoinImageLookup.Find(parent.ID, img.ID, _directTables.Tables(joinTableName))
                Else
                    deleteRow = DAL.JoinImageLookup.Find(parent.ID, img.ID, Nothing)
                End If
                img.Delete()
                DAL.JoinImageLookup.Delete(deleteRow)
                deletedRows.Add(img, deleteRow)
            End If
        Next
        MyBase.ClearItems()
    End Sub

#End Region

    ''' <summary>
    ''' Call this after the Save transaction commits. Deleted images are accepted and disposed, the
    ''' remaining items and all tracked join rows are accepted, the original default is updated to
    ''' the current one, and both trackers are cleared.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each img In deletedRows.Keys
            img.AcceptChanges()
            img.Dispose()
        Next
        For Each img In Items
            img.AcceptChanges()
        Next

        DAL.JoinImageLookup.AcceptChanges(deletedRows.Values.ToArray)
        DAL.JoinImageLookup.AcceptChanges(addedRows.Values.ToArray)

        If _directTables IsNot Nothing Then
            DAL.JoinImageLookup.AcceptChanges(CType(parent, Base).ID, _directTables.Tables(joinTableName))
        Else
            DAL.JoinImageLookup.AcceptChanges(CType(parent, Base).ID, Nothing)
        End If
        _originalDefaultImageID = _currentDefaultImageID

        addedRows.Clear()
        deletedRows.Clear()
        _wasModified = False

    End Sub

    ''' <summary>
    ''' Unless keepChanges is set, pending edits are discarded first. Image and join data for the
    ''' owner are then reloaded from the DAL, and the event is raised only if the default ID
    ''' changed. _originalDefaultImageID is left as it is.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If Not keepChanges Then RejectChanges()
        DAL.ValvivioImage.Populate(parent.ID, keepChanges, Nothing)
        DAL.JoinImageLookup.Populate(parent.ID, keepChanges, False, Nothing)
        Dim newDefaultImageID As Guid
        If _directTables Is Nothing Then
            newDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, Nothing)
        Else
            newDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, _directTables.Tables(tableName))
        End If
        If Not Object.Equals(_currentDefaultImageID, newDefaultImageID) Then
            _currentDefaultImageID = newDefaultImageID
            RaiseEvent DefaultImageChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Pending additions are rolled back and disposed. Pending deletions go back into the list
    ''' through MyBase.Add, which skips the permission checks and tracking. The owner's join rows
    ''' are then rolled back, and the default is read again and becomes the new original.
    ''' </summary>
    Public Sub RejectChanges()
        For Each a In addedRows
            ' This skips join rows that were never attached to a table.
            If Not a.Value.RowState = DataRowState.Detached Then
                a.Value.RejectChanges()
            End If
            MyBase.Remove(a.Key)
            a.Key.Dispose()
        Next
        For Each d In deletedRows
            If Not d.Value.RowState = DataRowState.Detached Then
                d.Value.RejectChanges()
            End If
            MyBase.Add(d.Key)
        Next
        For Each i In Items
            i.RejectChanges()
        Next
        If _directTables IsNot Nothing Then
            DAL.JoinImageLookup.RejectChanges(parent.ID, _directTables.Tables(joinTableName))
        Else
            DAL.JoinImageLookup.RejectChanges(parent.ID, Nothing)
        End If
        addedRows.Clear()
        deletedRows.Clear()
        Dim newDefaultImageID As Guid
        If _directTables Is Nothing Then
            newDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, Nothing)
        Else
            newDefaultImageID = DAL.JoinImageLookup.GetDefault(CType(parent, Base).ID, _directTables.Tables(tableName))
        End If
        If Not Object.Equals(_currentDefaultImageID, newDefaultImageID) Then
            _currentDefaultImageID = newDefaultImageID
            RaiseEvent DefaultImageChanged(Me)
        End If
        _originalDefaultImageID = _currentDefaultImageID
        _wasModified = False
    End Sub

    ''' <summary>
    ''' This forwards the child's PropertyChanged with the original sender, so listeners on the list
    ''' see changes to any image.
    ''' </summary>
    Private Sub ChildPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' For a Person owner without Edit-People, this returns true only when the user has
    ''' Add-PersonPhotos, the proposed ID is a pending addition, nothing is pending deletion, and
    ''' every item is a pending addition. For example, 2 saved images plus 1 new image gives
    ''' addedRows.Count 1 against Items.Count 3, so the result is False. Any other owner, or a user
    ''' with Edit-People, gets True.
    ''' </summary>
    Protected Friend Function CheckChangePersonDefaultPhotoWithAddPermissions(ByVal proposedID As Guid) As Boolean
        If TypeOf parent Is Person AndAlso Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
            If System.Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") Then
                If addedRows.Keys.FirstOrDefault(Function(x) Object.Equals(x.ID, proposedID)) IsNot Nothing AndAlso _
                   deletedRows.Count = 0 AndAlso _
                   addedRows.Count = Items.Count Then
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' The DAL events are static, so this list stays subscribed until the handlers are removed
    ''' here. On the first call both dictionaries still exist, which makes the unhook condition
    ''' true. Pending rows are rolled back and removed from their tables, and all images are
    ''' disposed. MyBase.ClearItems is used because the overridden ClearItems reads deletedRows,
    ''' which is Nothing by that point.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If deletedRows IsNot Nothing OrElse addedRows IsNot Nothing Then
                    RemoveHandler DAL.JoinImageLookup.ImageRemoved, AddressOf ImageRemoved
                    RemoveHandler DAL.JoinImageLookup.ImageAdded, AddressOf ImageAdded
                End If


                If deletedRows IsNot Nothing Then
                    For Each img In deletedRows
                        img.Key.Dispose()
                        img.Value.RejectChanges()
                        ' RejectChanges detaches an Added row, so this check skips such rows. A
                        ' deleted row is restored to its table, so it is removed explicitly.
                        If img.Value.RowState <> DataRowState.Detached Then
                            img.Value.Table.Rows.Remove(img.Value)
                        End If
                    Next
                    deletedRows.Clear()
                    deletedRows = Nothing
                End If
                If addedRows IsNot Nothing Then
                    For Each img In addedRows
                        img.Key.Dispose()
                        img.Value.RejectChanges()
                        If img.Value.RowState <> DataRowState.Detached Then
                            img.Value.Table.Rows.Remove(img.Value)
                        End If
                    Next
                    addedRows.Clear()
                    addedRows = Nothing
                End If
                For Each i In Items
                    i.Dispose()
                Next
                If _directTables IsNot Nothing Then
                    _directTables.Dispose()
                End If
                MyBase.ClearItems()


            End If

        End If
        ' This is set even when disposing is False, so later calls do nothing.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

''' <summary>
''' A designed page kept in the Template table: a card template (global or of a site) or a site's
''' map. Contents holds the serialized layout; the pictures it shows are its images, one of which
''' may be the background.
''' </summary>
Public MustInherit Class Template
    Inherits UniqueBase

    Protected _wasModified As Boolean

    Private _images As ValvivioImageList
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly HeightEventArgs As New PropertyChangedEventArgs("Height")
    Protected Shared ReadOnly WidthEventArgs As New PropertyChangedEventArgs("Width")
    Protected Shared ReadOnly ContentsEventArgs As New PropertyChangedEventArgs("Contents")
    Protected Shared ReadOnly ResizeDynamicContentToFitEventArgs As New PropertyChangedEventArgs("ResizeDynamicContentToFit")
    Protected Shared ReadOnly SecurityLevelEventArgs As New PropertyChangedEventArgs("SecurityLevel")
    Protected Shared ReadOnly BackgroundImageEventArgs As New PropertyChangedEventArgs("BackgroundImage")
    Protected Shared ReadOnly CardTemplateTypeEventArgs As New PropertyChangedEventArgs("CardTemplateType")

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        MyBase.New(row, parent)
    End Sub

#End Region

#Region "Properties"

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
        Get
            ' A deleted template still names itself, in the audit entry of its deletion.
            Dim version As DataRowVersion = If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
            Return If(IsDBNull(_row("Name", version)), String.Empty, CStr(_row("Name", version)))
        End Get
        Set(ByVal value As String)
            SetValue("Name", Name, value, NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The height in the template's unit (inches for cards, as the standard 2.125).
    ''' </summary>
    Public Property Height() As Double
        Get
            Return If(IsDBNull(_row("Height")), 0, CDbl(_row("Height")))
        End Get
        Set(ByVal value As Double)
            SetValue("Height", Height, value, HeightEventArgs)
        End Set
    End Property

    Public Property Width() As Double
        Get
            Return If(IsDBNull(_row("Width")), 0, CDbl(_row("Width")))
        End Get
        Set(ByVal value As Double)
            SetValue("Width", Width, value, WidthEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The serialized layout.
    ''' </summary>
    Public Property Contents() As Byte()
        Get
            Return If(IsDBNull(_row("Contents")), Nothing, CType(_row("Contents"), Byte()))
        End Get
        Set(ByVal value As Byte())
            SetValue("Contents", Nothing, If(value Is Nothing, CObj(DBNull.Value), value), ContentsEventArgs)
        End Set
    End Property

    Public Property ResizeDynamicContentToFit() As Boolean
        Get
            Return Not IsDBNull(_row("ResizeDynamicContentToFit")) AndAlso CBool(_row("ResizeDynamicContentToFit"))
        End Get
        Set(ByVal value As Boolean)
            SetValue("ResizeDynamicContentToFit", ResizeDynamicContentToFit, value, ResizeDynamicContentToFitEventArgs)
        End Set
    End Property

    Public Property SecurityLevel() As Integer
        Get
            Return If(IsDBNull(_row("SecurityLevel")), 0, CInt(_row("SecurityLevel")))
        End Get
        Set(ByVal value As Integer)
            SetValue("SecurityLevel", SecurityLevel, value, SecurityLevelEventArgs)
        End Set
    End Property

    Public Property CardTemplateType() As Enums.CardTemplateType
        Get
            Return If(IsDBNull(_row("CardTemplateType")), Enums.CardTemplateType.Global, CType(_row("CardTemplateType"), Enums.CardTemplateType))
        End Get
        Set(ByVal value As Enums.CardTemplateType)
            SetValue("CardTemplateType", CardTemplateType, value, CardTemplateTypeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The pictures of the template, saved with it.
    ''' </summary>
    Public ReadOnly Property Images() As ValvivioImageList
        Get
            If _images Is Nothing Then
                _images = New ValvivioImageList(Me)
                AddHandler _images.ChildPropertyChanged, AddressOf ImageChanged
            End If
            Return _images
        End Get
    End Property

    ''' <summary>
    ''' The image behind the layout, one of Images. A new image set here joins Images.
    ''' </summary>
    Public Property BackgroundImage() As ValvivioImage
        Get
            If IsDBNull(_row("BackgroundImage")) Then Return Nothing
            Dim id As Guid = CType(_row("BackgroundImage"), Guid)
            Return Images.FirstOrDefault(Function(i) i.ID = id)
        End Get
        Set(ByVal value As ValvivioImage)
            If value IsNot Nothing AndAlso Not Images.Contains(value) Then Images.Add(value)
            SetValue("BackgroundImage", If(IsDBNull(_row("BackgroundImage")), Nothing, _row("BackgroundImage")),
                     If(value Is Nothing, CObj(DBNull.Value), value.ID), BackgroundImageEventArgs)
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified OrElse (_images IsNot Nothing AndAlso _images.WasModified)
        End Get
    End Property

    Private Sub SetValue(ByVal column As String, ByVal oldValue As Object, ByVal value As Object, ByVal e As PropertyChangedEventArgs)
        _propertyHistory.Add(e.PropertyName, oldValue, Me, False, "", True, Nothing)
        _row(column) = value
        OnPropertyChanged(e)
        _wasModified = True
    End Sub

    Private Sub ImageChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then _wasModified = True
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the template with its images in a transaction of its own. Throws
    ''' ValvivioValidationException for an invalid template, ValvivioConcurrencyException when it
    ''' was changed elsewhere meanwhile and ValvivioDatabaseConnectionLostException when the
    ''' database cannot be reached.
    ''' </summary>
    Public Overridable Sub Save()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException
        If Not WasModified Then Exit Sub

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        AcceptChanges()
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        Dim transactionType As Enums.SystemTransactionType
        If IsNew Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then
            If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
            _validationErrors.Clear()
            If Not Validate(_validationErrors) Then Throw New ValvivioValidationException(_validationErrors)
            PreSave()
            ' The template row goes first, so its images' links find it.
            DAL.Template.Save(_row, transaction)
            If _images IsNot Nothing Then _images.Save(transaction)
        Else
            If _images IsNot Nothing Then _images.Save(transaction)
            DAL.Template.Save(_row, transaction)
        End If

        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Parent)
        _savedSystemTransaction.Save(transaction)
    End Sub

    ''' <summary>
    ''' A new template's row joins the Template table, so that it is inserted when saved.
    ''' </summary>
    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Template.Add(_row)
    End Sub

    ''' <summary>
    ''' Marks the template and its images deleted; they leave the database when saved.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Images.Delete()
        MyBase.Delete()
        _wasModified = True
    End Sub

    Friend Overrides Sub AcceptChanges()
        ' The images go first: they find their links through the template's ID, which a deleted
        ' template's row no longer holds once accepted.
        If _images IsNot Nothing Then _images.AcceptChanges()
        MyBase.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _images IsNot Nothing Then _images.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

#End Region

#Region "Refresh"

    ''' <summary>
    ''' Reloads the templates of the template's scope (its site, or the global ones) and its
    ''' images. Without keepChanges, pending changes are dropped first.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then RejectChanges()
        Dim siteID As Guid = If(IsDBNull(_row("Site_ID")), Guid.Empty, CType(_row("Site_ID"), Guid))
        Dim maxRowVersion As Long = If(siteID = Guid.Empty, DAL.Template.GetMaxRowVersion(), DAL.Template.GetMaxRowVersion(siteID))
        DAL.Template.Populate(siteID, Me.GetType, keepChanges)
        RefreshImages()
        CheckForChanges(maxRowVersion)
    End Sub

    ''' <summary>
    ''' Reloads the images, keeping unsaved ones.
    ''' </summary>
    Public Sub RefreshImages()
        If _images IsNot Nothing Then _images.Refresh(True)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        For Each e As PropertyChangedEventArgs In {NameEventArgs, HeightEventArgs, WidthEventArgs, ContentsEventArgs, ResizeDynamicContentToFitEventArgs,
                                                  SecurityLevelEventArgs, BackgroundImageEventArgs, CardTemplateTypeEventArgs}
            OnPropertyChanged(e)
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region

End Class

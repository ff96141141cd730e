' Code-behind for a WPF page that edits card templates on the theCardTemplate surface. It creates,
' clones, deletes, loads and saves templates held in ApplicationSettings.GlobalCardTemplates, and
' sets the template background from an image file. After a template from the list, a new one or a
' clone is loaded, the Template of the page's editorVM resource is pointed at the surface; the
' zoom, undo, style and type handlers then act through that view model. Field lists feed drag and
' drop through the shared _itemBeingDragged field: a left-button press stores the item, a move
' with the button held starts a drag in a named data format, and a left-button release on the page
' clears it. Adding and cloning first check the database connection and the Add-CardTemplates
' role, and leaving the page is cancelled unless the database connects and the surface confirms
' the exit.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Xml.Serialization
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension

Public Partial Class CardTemplateEditor : Inherits System.Windows.Controls.Page

#Region "Fields"

    ''' <summary>
    ''' Shared by all the field drag handlers. It is set to the pressed item's DataContext on a
    ''' left-button press and cleared by the page's left-button release; while it is non-null and
    ''' the left button is held, a mouse move starts a drag.
    ''' </summary>
    Private _itemBeingDragged As Object

#End Region

#Region "Construction"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub CardTemplateEditor_Loaded(sender As Object, e As RoutedEventArgs) _
    Handles Me.Loaded
        Me.UpdatePermissionBindings()

        ' Paired with the RemoveHandler in NavigationService_Navigating, which detaches this
        ' handler once navigation away is allowed.
        AddHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Me.OpenCardTemplate.Focus()

        ' The page still opens without a database; only an error message is shown.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, _
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
    ''' <summary>
    ''' Makes the Visibility binding on the NewCardTemplate button read its source again, so the
    ''' button reflects the state at the moment the page loads.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        Me.NewCardTemplate.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

#Region "Toolbar"

#Region "Background Layer"

    ''' <summary>
    ''' Lets the user pick one image file and hands its raw bytes and parsed extension to the
    ''' surface as the new background.
    ''' </summary>
    Private Sub getBackgroundPhoto_Click(sender As Object, e As RoutedEventArgs)
        Dim openBackgroundFileDialog As New Microsoft.Win32.OpenFileDialog()

        openBackgroundFileDialog.FileName = "CardTemplateBackground"
        openBackgroundFileDialog.DefaultExt = ".jpg"
        openBackgroundFileDialog.Filter = "Background files (*.bmp, *.jpg)|*.bmp;*.jpg|All files (*.*)|*.*"
        openBackgroundFileDialog.FilterIndex = 0
        openBackgroundFileDialog.Multiselect = False

        ' ShowDialog returns a nullable Boolean; GetValueOrDefault treats a dialog closed without
        ' a result the same as Cancel.
        Dim result? As Boolean = openBackgroundFileDialog.ShowDialog()

        If result.GetValueOrDefault Then
            ' Open document 
            For Each filename As String In openBackgroundFileDialog.FileNames
                ' With Multiselect off, this loop runs at most once. FileShare.Read lets other
                ' programs keep reading the file while it is open here.
                Using stream As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

                    'Read file to bytes
                    Dim contents() As Byte = New Byte(stream.Length - 1) {}
                    stream.Read(contents, 0, stream.Length)

                    'Get extension
                    Dim extension As String = System.IO.Path.GetExtension(filename).TrimStart("."c).ToLower()
                    ' The extension is lowercased and stripped of its dot, so "Photo.JPG" gives
                    ' "jpg". TryParse ignores case, its Boolean result is not checked, and text
                    ' that names no ImageExtension member leaves backgroundExtension at the enum's
                    ' default value.
                    Dim backgroundExtension As ImageExtension
                    [Enum].TryParse(extension, True, backgroundExtension)

                    'Add photo to CardTemplate
                    Me.theCardTemplate.ChangeTemplateBackground(contents, backgroundExtension)
                End Using
            Next
        End If
    End Sub

    Private Sub removeBackgroundImag_Click(sender As Object, e As RoutedEventArgs)
        ' Passing Nothing for both the bytes and the extension clears the background.
        Me.theCardTemplate.ChangeTemplateBackground(Nothing, Nothing)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Replaces the surface with a blank template. Each check that fails first, the connection and
    ''' then the Add-CardTemplates role, shows a message and stops.
    ''' </summary>
    Private Sub NewCardTemplate_Click(sender As Object, e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), _
                            GetResource("DatabaseConnectionLost", Nothing), _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Error)
            Exit Sub
        End If

        ' The current principal must be a ValvivioPrincipal here, because TryCast yields Nothing
        ' for any other type.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-CardTemplates") Then
            Dim caption As String = GetResource("CardTemplate", Nothing)
            Dim message As String = String.Format(GetResource("NoPermissionToAdd", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Me.theCardTemplate.Load(New CardTemplate())

        ' FindResource throws when no "editorVM" resource is found. Every later use of the view
        ' model in this page looks it up the same way.
        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        EditorVM.Template = theCardTemplate
    End Sub

    ''' <summary>
    ''' Builds a copy of the loaded template under a numbered copy name and loads it in place of the
    ''' source, without saving it. It runs the same connection and role checks as NewCardTemplate,
    ''' then requires a loaded template. Unsaved edits must first be saved or discarded.
    ''' </summary>
    Private Sub CloneCardTemplate_Click(sender As Object, e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), _
                            GetResource("DatabaseConnectionLost", Nothing), _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Error)
            Exit Sub
        End If

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-CardTemplates") Then
            Dim caption As String = GetResource("CardTemplate", Nothing)
            Dim message As String = String.Format(GetResource("NoPermissionToAdd", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Me.theCardTemplate.CardTemplate Is Nothing Then _
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("CardTemplateLoadBeforeClone", Nothing), _
                            ResourceTools.LocalizationExtension.GetResource("CardTemplate", Nothing), _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Error) : Exit Sub

        ' Yes saves first and goes on only if the save succeeds; Cancel stops; No discards the
        ' edits.
        If Me.theCardTemplate.ChangesWereMade Then
            Dim result As MessageBoxResult = MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("UnsavedChangesPrompt", Nothing), _
                                                             ResourceTools.LocalizationExtension.GetResource("UnsavedChangesTitle", Nothing), _
                                                             MessageBoxButton.YesNoCancel, _
                                                             MessageBoxImage.Question)
            If result = MessageBoxResult.Yes Then
                Try
                    ' Save shows its own message and returns False on failure, which ends the
                    ' clone here.
                    If Not Me.Save Then Exit Sub
                Catch ex As Exception
                    Dim userError As String = GetResource("SaveError", Nothing)
                    ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                    MessageBox.Show(userError, GetResource("CardTemplate", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try
            ElseIf result = MessageBoxResult.Cancel Then
                Exit Sub
            Else
                Me.theCardTemplate.RejectChanges()
                ' If discarding the edits leaves no template, there is nothing to copy, so a blank
                ' one is loaded instead and no clone is made.
                If Me.theCardTemplate.CardTemplate Is Nothing Then
                    Me.theCardTemplate.Load(New CardTemplate())
                    Dim newEditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
                    newEditorVM.Template = theCardTemplate
                    Exit Sub
                End If
            End If
        End If

        Dim cloneCardTemplate As New CardTemplate()

        Dim tempName As String = Me.theCardTemplate.CardTemplate.Name
        ' The base name drops any existing copy suffix. For example, if the "Copy" resource reads
        ' "Copy", the name "Badge - Copy(2)" contains " - Copy(" at index 5, so tempName becomes
        ' "Badge". A name without the suffix is used whole.
        Dim copyString = $" - {ResourceTools.LocalizationExtension.GetResource("Copy", Nothing)}("
        Dim copyStringIndex As Integer = Me.theCardTemplate.CardTemplate.Name.IndexOf(copyString, 0)
        If copyStringIndex >= 0 Then _
            tempName = Me.theCardTemplate.CardTemplate.Name.Substring(0, copyStringIndex)

        ' Matches the base name alone or followed by " - Copy(n)" with any digits, anchored at
        ' both ends. "Badge", "Badge - Copy(1)" and "Badge - Copy(7)" match, but "Badges" does
        ' not. Only tempName is escaped.
        Dim regexString = $"^{System.Text.RegularExpressions.Regex.Escape(tempName)}( - {ResourceTools.LocalizationExtension.GetResource("Copy", Nothing)}\([0-9]*\))?$"

        Dim regex As New Regex(regexString)
        Dim clones As IEnumerable(Of CardTemplate) = ApplicationSettings.GlobalCardTemplates.Where(Function(c) regex.IsMatch(c.Name))

        ' The suffix number is the count of matches. With "Badge", "Badge - Copy(1)" and "Badge -
        ' Copy(2)" in the list, the clone becomes "Badge - Copy(3)". The count is taken again each
        ' time Count is called, here once.
        cloneCardTemplate.Name = $"{tempName} - {ResourceTools.LocalizationExtension.GetResource("Copy", Nothing)}({clones.Count})"
        cloneCardTemplate.Height = Me.theCardTemplate.CardTemplate.Height
        cloneCardTemplate.Width = Me.theCardTemplate.CardTemplate.Width
        cloneCardTemplate.ResizeDynamicContentToFit = Me.theCardTemplate.CardTemplate.ResizeDynamicContentToFit
        cloneCardTemplate.SecurityLevel = Me.theCardTemplate.CardTemplate.SecurityLevel
        ' The background is copied into a new ValvivioImage owned by the clone rather than shared
        ' with the source.
        If Not Me.theCardTemplate.CardTemplate.BackgroundImage Is Nothing Then _
            cloneCardTemplate.BackgroundImage = _
            New ValvivioImage(cloneCardTemplate, Me.theCardTemplate.CardTemplate.BackgroundImage.Image, Me.theCardTemplate.CardTemplate.BackgroundImage.Type, Me.theCardTemplate.CardTemplate.BackgroundImage.Extension)

        ' Contents holds the template layout as XML of a SerializableTemplate. When the source has
        ' no Contents, contentSerialized stays Nothing and the clone gets no Contents.
        Dim contentSerialized As SerializableTemplate = Nothing

        Try
            If Me.theCardTemplate.CardTemplate.Contents IsNot Nothing Then
                Dim serializer As New XmlSerializer(GetType(SerializableTemplate))
                Using reader As New System.IO.MemoryStream(Me.theCardTemplate.CardTemplate.Contents)
                    contentSerialized = serializer.Deserialize(reader)
                End Using
            End If

            If contentSerialized IsNot Nothing Then

                For Each mapItem In contentSerialized.MapItems
                    'Replace images
                    If String.Compare(mapItem.ContentType, GetType(TemplateImage).Name, True) = 0 Or _
                       String.Compare(mapItem.ContentType, GetType(Image).Name, True) = 0 Then

                        ' For image items, DeviceID holds the ID of an entry in the template's
                        ' Images collection.
                        Dim imageID = mapItem.DeviceID

                        ' Find the image in the CardTemplate..
                        Dim currentImage As ValvivioImage = Me.theCardTemplate.CardTemplate.Images.FirstOrDefault(Function(x) x.ID = imageID)
                        ' An item whose image is missing or empty keeps its old DeviceID.
                        If currentImage Is Nothing OrElse currentImage.[Image] Is Nothing Then Continue For

                        Dim newImage As New ValvivioImage(cloneCardTemplate, currentImage.Image, currentImage.Type, currentImage.Extension)
                        cloneCardTemplate.Images.Add(newImage)

                        ' The item is pointed at the new image's ID, so the clone's layout refers
                        ' to images in the clone's own Images collection.
                        mapItem.DeviceID = newImage.ID

                    End If
                Next

                ' The edited item list is serialized back to bytes as the clone's Contents.
                Dim serializer As New XmlSerializer(GetType(SerializableTemplate))
                Using writer As New System.IO.MemoryStream()
                    serializer.Serialize(writer, contentSerialized)
                    cloneCardTemplate.Contents = writer.ToArray()
                End Using


            End If
        Catch ex As Exception
            ' The error is reported, but the clone is still loaded below. It has no Contents if
            ' the failure came before they were written, and it keeps any images already added.
            Dim userError As String = GetResource("LoadError", Nothing)
            ErrorManagement.LogError($"Clone Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(userError, GetResource("CardTemplate", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Me.theCardTemplate.Load(cloneCardTemplate)

        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        EditorVM.Template = theCardTemplate
    End Sub

    ''' <summary>
    ''' Deletes the card template shown, once the user confirms; a saved one leaves the database at
    ''' once, and the surface is left empty.
    ''' </summary>
    Private Sub DeleteCardTemplate_Click(sender As Object, e As RoutedEventArgs)
        Dim template As CardTemplate = Me.theCardTemplate.CardTemplate
        If template Is Nothing Then Exit Sub

        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Exit Sub
        End If

        Dim caption As String = GetResource("CardTemplate", Nothing)
        ' The template name is shown in the confirmation; declining leaves everything as it was.
        If Not HelperFunctions.ConfirmDelete(caption, template.Name, caption) Then Exit Sub

        Try
            ' Save only runs when Delete reports success for a template already stored; a new
            ' template is only taken out of the list. Load(Nothing) runs only if neither call
            ' throws.
            If ApplicationSettings.GlobalCardTemplates.Delete(template) AndAlso Not template.IsNew Then template.Save()
            Me.theCardTemplate.Load(Nothing)
        Catch ex As System.Security.SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The template comes back, unchanged, to the list it was taken from.
            template.RejectChanges()
            ' The Contains check keeps the template from being listed twice when Delete did not
            ' remove it.
            If Not ApplicationSettings.GlobalCardTemplates.Contains(template) Then ApplicationSettings.GlobalCardTemplates.Add(template)
            ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(GetResource("DeleteError", Nothing), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub TemplateEditor_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) _
    Handles Me.DataContextChanged
        ' When DataContext is cleared, the view model is left as it is.
        If Me.DataContext Is Nothing Then Exit Sub
        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        EditorVM.Template = theCardTemplate
    End Sub

    Private Sub CardTemplateListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Resetting SelectedIndex to -1 below raises this event again; this check ends that second
        ' call.
        If Me.CardTemplateListing.SelectedIndex < 0 Then Exit Sub
        If Me.CardTemplateListing.SelectedValue Is Nothing Then
            Me.CardTemplateListing.SelectedIndex = -1
            Exit Sub
        End If

        ' Opening a template also unchecks OpenCardTemplate.
        Me.theCardTemplate.Load(CType(CardTemplateListing.SelectedValue, CardTemplate))
        Me.OpenCardTemplate.IsChecked = False

        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        EditorVM.Template = theCardTemplate
        ' Clearing the selection lets the same template be picked again later, since reselecting
        ' an already selected item raises no SelectionChanged.
        Me.CardTemplateListing.SelectedIndex = -1
    End Sub

    Private Sub CardTemplateListing_MouseLeave(sender As Object, e As MouseEventArgs)
        Me.OpenCardTemplate.IsChecked = False
    End Sub

    ''' <summary>
    ''' Each colour picker popup opens on a mouse-up over its swatch and closes when the pointer
    ''' leaves the popup.
    ''' </summary>
    Private Sub Color1_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Me.Color1PickerPopup.IsOpen = True
    End Sub

    Private Sub Color1PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        Me.Color1PickerPopup.IsOpen = False
    End Sub

    Private Sub Color2_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Me.Color2PickerPopup.IsOpen = True
    End Sub

    Private Sub Color2PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        Me.Color2PickerPopup.IsOpen = False
    End Sub

    Private Sub TextColor1_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Me.TextColor1PickerPopup.IsOpen = True
    End Sub

    Private Sub TextColor1PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        Me.TextColor1PickerPopup.IsOpen = False
    End Sub

    Private Sub TextColor2_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Me.TextColor2PickerPopup.IsOpen = True
    End Sub

    Private Sub TextColor2PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        Me.TextColor2PickerPopup.IsOpen = False
    End Sub


    ''' <summary>
    ''' The pressed element's DataContext is the list item; it is only stored here, and a drag
    ''' starts on the next mouse move with the button held.
    ''' </summary>
    Private Sub VisitFieldItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub VisitFieldItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        ' Each drag source uses its own format name, so drop targets can tell which kind of field
        ' arrived; this one passes the item itself.
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then

            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("visitFieldFormat", _itemBeingDragged)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)

        End If
    End Sub

    Private Sub VisitFieldLabelItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub VisitFieldLabelItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            ' Label items are treated as resource keys, and the localized text for the key is
            ' dragged instead of the item.
            Dim accessor As New DataObject("visitFieldLabelFormat", CStr(GetResource(CStr(_itemBeingDragged), Nothing)))

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub

    Private Sub PersonFieldItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub PersonFieldItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then

            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("personFieldFormat", _itemBeingDragged)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)

        End If
    End Sub

    Private Sub PersonFieldLabelItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub PersonFieldLabelItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("personFieldLabelFormat", CStr(GetResource(CStr(_itemBeingDragged), Nothing)))

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub

    Private Sub OptionalFieldItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub OptionalFieldItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("optionalFieldFormat", _itemBeingDragged)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub

    Private Sub OptionalFieldLabel_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub OptionalFieldLabel_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            ' Unlike the visit, person and credential labels, optional and site optional labels
            ' drag the stored item itself rather than its localized text.
            Dim accessor As New DataObject("optionalFieldLabelFormat", _itemBeingDragged)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub

    Private Sub SiteOptionalFieldItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub SiteOptionalFieldItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("siteOptionalFieldFormat", _itemBeingDragged)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub

    Private Sub SiteOptionalFieldLabel_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub SiteOptionalFieldLabel_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("siteOptionalFieldLabelFormat", _itemBeingDragged)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub


    Private Sub CredentialFieldItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub CredentialFieldItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then

            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            ' This handler drags the DataContext of the element under the pointer rather than the
            ' stored item.
            Dim accessor As New DataObject("CredentialFieldFormat", currentFrameworkElement.DataContext)

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)

        End If
    End Sub

    Private Sub CredentialFieldLabelItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me._itemBeingDragged = CType(sender, FrameworkElement).DataContext
    End Sub

    Private Sub CredentialFieldLabelItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Me._itemBeingDragged IsNot Nothing Then
            Dim currentFrameworkElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            Dim accessor As New DataObject("CredentialFieldLabelFormat", CStr(GetResource(CStr(_itemBeingDragged), Nothing)))

            DragDrop.DoDragDrop(currentFrameworkElement, accessor, DragDropEffects.All)
        End If
    End Sub

    Private Sub CardTemplateEditor_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) _
    Handles Me.MouseLeftButtonUp
        ' Any left-button release on the page ends the pending drag, so a later move without a new
        ' press starts nothing.
        Me._itemBeingDragged = Nothing
    End Sub

    Private Sub CurrentLayerTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from selectors nested inside the tabs; only events raised by
        ' the tab control itself switch the layer.
        If Not Object.Equals(sender, e.OriginalSource) Then Exit Sub
        If Me.theCardTemplate Is Nothing Then Exit Sub
        If Me.CurrentLayerTabs.SelectedContent Is Nothing Then Exit Sub

        ' Tab 0 selects the text layer and tab 1 the background layer; any other index leaves the
        ' layer unchanged.
        Select Case Me.CurrentLayerTabs.SelectedIndex
            Case 0
                Me.theCardTemplate.EditorLayer = EditorLayer.Text
            Case 1
                Me.theCardTemplate.EditorLayer = EditorLayer.Background
        End Select

    End Sub

    Private Sub SaveCardTemplate_Click(sender As Object, e As RoutedEventArgs)
        Me.theCardTemplate.Save()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Saves the surface and returns True. On an exception it logs the error, shows a message and
    ''' returns False instead of throwing, which CloneCardTemplate_Click relies on.
    ''' </summary>
    Public Function Save() As Boolean
        Dim saved As Boolean = False
        Try
            Me.theCardTemplate.Save()
            saved = True
        Catch ex As Exception
            saved = False
            Dim userError As String = GetResource("SaveError", Nothing)
            ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(userError, GetResource("Template", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Return saved
    End Function

    ''' <summary>
    ''' Asks the surface whether leaving is allowed, and only then empties it.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim confirmed As Boolean = Me.theCardTemplate.ConfirmExit()
        If confirmed Then
            Me.theCardTemplate.Load(Nothing)
        End If
        Return confirmed
    End Function

    Public Sub Refresh()
        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        If EditorVM IsNot Nothing AndAlso EditorVM.Template IsNot Nothing Then
            ' The view model's Template is assumed to be an AuroraCardTemplate; any other type
            ' makes this cast throw.
            CType(EditorVM.Template, AuroraCardTemplate).Refresh()
        End If
    End Sub

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Leaving is allowed only when the database connects and ConfirmExit agrees; then the
        ' handler detaches itself. Without a connection, navigation is always cancelled and
        ' ConfirmExit is not called.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then RemoveHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating Else e.Cancel = True
    End Sub

    Private Sub TemplateEditor_KeyUp(sender As Object, e As KeyEventArgs) _
    Handles Me.KeyUp
        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        ' Keys are acted on only when they come from the page or a template control, so typing in
        ' other controls is not captured.
        If (TypeOf e.Source Is CardTemplateEditor Or TypeOf e.Source Is AuroraCardTemplate Or TypeOf e.Source Is AuroraTemplate) _
        AndAlso EditorVM IsNot Nothing AndAlso EditorVM.Template IsNot Nothing Then
            ' Both the main keyboard and the numeric keypad plus and minus keys change the zoom,
            ' with or without Ctrl.
            If e.Key = Key.OemPlus Or e.Key = Key.Add Then
                EditorVM.Template.IncreaseZoom()
                e.Handled = True
            ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then
                EditorVM.Template.DecreaseZoom()
                e.Handled = True
            ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Z Then
                EditorVM.Template.Undo()
                e.Handled = True
            ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Y Then
                EditorVM.Template.Redo()
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub CloseOpenTemplatePopup_Click(sender As Object, e As RoutedEventArgs)
        ' The popup is closed only if the page has one under that name.
        Dim storedPopup As Popup = Me.OpenTemplatePopup
        If storedPopup IsNot Nothing Then storedPopup.IsOpen = False
    End Sub

    Private Sub ApplyStyleFormats_Click(sender As Object, e As RoutedEventArgs)
        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        If EditorVM IsNot Nothing AndAlso EditorVM.Template IsNot Nothing Then
            ' Applies the surface's current format configuration; nothing happens when no template
            ' is loaded.
            CType(EditorVM.Template, AuroraCardTemplate).ApplyCurrentFormatConfiguration()
        End If
    End Sub

    Private Sub CardTypeValue_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim EditorVM As TemplateEditorViewModel = CType(Me.FindResource("editorVM"), TemplateEditorViewModel)
        If EditorVM IsNot Nothing AndAlso EditorVM.Template IsNot Nothing Then
            ' When the user declines, SetCurrentValue below sets the combo back to the current
            ' type, which raises this event again; this check ends that call. It also skips the
            ' prompt when the selection already matches.
            If CType(EditorVM.Template, AuroraCardTemplate).CardTemplateType = CType(sender, ComboBox).SelectedItem Then Exit Sub
            If MessageBox.Show($"{GetResource("ConfirmTemplateTypeChange", Nothing)} {Environment.NewLine} {GetResource("WouldYouLikeToContinue", Nothing)}",
                               GetResource("WouldYouLikeToContinue", Nothing),
                               MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                ' The previous type is kept so CleanupTemplateType can act on what changed after
                ' the new type is set.
                Dim previousType As CardTemplateType = CType(EditorVM.Template, AuroraCardTemplate).CardTemplateType
                CType(EditorVM.Template, AuroraCardTemplate).CardTemplateType = CType(CType(sender, ComboBox).SelectedItem, CardTemplateType)
                CType(EditorVM.Template, AuroraCardTemplate).CleanupTemplateType(previousType)
            Else
                ' SetCurrentValue keeps the combo's one-way binding to the template's type.
                CType(sender, ComboBox).SetCurrentValue(ComboBox.SelectedItemProperty, CType(EditorVM.Template, AuroraCardTemplate).CardTemplateType)
            End If
        End If
    End Sub

#End Region

End Class

' Shared UI helpers for the WPF screens: a recursive visual-tree search for a child by type and
' name, validation-mode switches for Telerik RadGridView grids, Yes/No delete confirmations and
' standard message boxes. Texts are localized resource strings filled in with String.Format. Each
' confirmation returns True only when the user picks Yes.
Imports System.Windows
Imports System.Windows.Media
Imports Telerik.Windows.Controls

Module HelperFunctions


    ''' <summary>
    ''' Depth-first search below parent, in child order. With a name, it returns the first T whose
    ''' Name equals childName; with Nothing or an empty name, it returns the first T reached; with
    ''' no match, it returns Nothing. For parent &gt; Border &gt; Grid &gt; TextBox "A", searching
    ''' for TextBox "A" recurses through Border and Grid, which are not TextBox, and returns the
    ''' TextBox.
    ''' </summary>
    Public Function FindChildByName(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
        If parent Is Nothing Then Return Nothing

        Dim foundChild As T, child As DependencyObject
        Dim numOfChild As Integer = VisualTreeHelper.GetChildrenCount(parent)

        For i As Integer = 0 To numOfChild - 1
            child = VisualTreeHelper.GetChild(parent, i)
            Dim typedChild As T = TryCast(child, T)

            ' Children that are not T, and a T with a different name, are searched further.
            If typedChild Is Nothing Then
                foundChild = FindChildByName(Of T)(child, childName)
                ' Deal with case where only one of the children is actually of type T.
                ' In this case, the searched children will be null, therefore, we need to continue the search.
                If foundChild Is Nothing Then Continue For
                Exit For
            Else
                If Not String.IsNullOrEmpty(childName) Then
                    Dim element As FrameworkElement = TryCast(child, FrameworkElement)
                    ' Name exists only on FrameworkElement, so a T that is not one can never match
                    ' a name, though its subtree is still searched next.
                    If element IsNot Nothing AndAlso element.Name = childName Then
                        foundChild = DirectCast(child, T)
                        Exit For
                    End If
                    foundChild = FindChildByName(Of T)(child, childName)
                    If foundChild IsNot Nothing Then Exit For
                Else
                    foundChild = DirectCast(child, T)
                    Exit For
                End If
            End If
        Next

        Return foundChild
    End Function

    ''' <summary>
    ''' Each grid helper sets ValidatesOnDataErrors and calls Rebind so the new mode takes effect.
    ''' This one shows data errors only while editing; DisplayValidationErrors uses edit and view
    ''' mode, ResetValidationErrors view mode only and ResetDependentValidationErrors none.
    ''' </summary>
    Public Sub DisplayDependentValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = GridViewValidationMode.InEditMode
        gridView.Rebind()
    End Sub

    Public Sub DisplayValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = GridViewValidationMode.InEditMode Or _
                                         GridViewValidationMode.InViewMode
        gridView.Rebind()
    End Sub

    Public Sub ResetValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = GridViewValidationMode.InViewMode
        gridView.Rebind()
    End Sub

    Public Sub ResetDependentValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = GridViewValidationMode.None
        gridView.Rebind()
    End Sub

    '\******************************************************************************
    ' Purpose: Checks with the end user if they really wish to delete a type.  
    '          This confirms deletion of the type of information selected
    '\******************************************************************************
    Public Function ConfirmDeleteType(type As String, Optional title As String = Nothing) As Boolean
        If title Is Nothing Then title = type
        ' No is the default result, so anything but an explicit Yes returns False; the
        ' ConfirmDeletionOfType text takes the type as {0}.
        Dim result = MessageBox.Show( _
            String.Format(Utils.GetResource("ConfirmDeletionOfType"), type), title, _
            MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)

        If result = MessageBoxResult.Yes Then Return True
        Return False
    End Function

    '  - Checks with the end user if they really wish to delete a type and name.  
    '    This confirms deletion of the type of information selected and its specific name
    '
    Public Function ConfirmDelete(type As String, name As String, Optional title As String = Nothing, Optional toLower As Boolean = True) As Boolean
        If title Is Nothing Then title = type
        ' The title is copied before the type is lowercased, so the caption keeps the original
        ' casing. Type "Valve" and name "V1" give caption "Valve" and a message with "valve" and
        ' "V1"; pass toLower False to keep the type as given.
        If toLower Then type = type.ToLower()
        Dim result = MessageBox.Show( _
            String.Format(Utils.GetResource("ConfirmDeletionOfTypeAndName"), type, name), title, _
            MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)

        If result = MessageBoxResult.Yes Then Return True
        Return False
    End Function


    '\******************************************************************************
    ' Purpose: Checks with the end user if they really wish to delete a type.  
    '         This confirms deletion of the type of information selected
    '\******************************************************************************
    Public Function ConfirmInstantDelete(type As String, name As String, Optional title As String = Nothing) As Boolean
        If title Is Nothing Then title = type
        ' Unlike ConfirmDelete, the type is always lowercased here, and the text comes from the
        ' ConfirmDeletion key through LocalizationExtension.
        Dim result = MessageBox.Show( _
           CStr(String.Format(ResourceTools.LocalizationExtension.GetResource("ConfirmDeletion", Nothing), type.ToLower, name)), title, _
           MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)

        If result = MessageBoxResult.Yes Then Return True
        Return False
    End Function

    Friend Sub DisplayInfoMessage(messageBoxText As String, title As String)
        MessageBox.Show(messageBoxText, title, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Friend Sub DisplayErrorMessage(messageBoxText As String, title As String)
        MessageBox.Show(messageBoxText, title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Friend Sub DisplayExceptionMessage(message As String, title As String, ex As Exception)
        ' The {1}{1} pair puts a blank line between the caller's message and the exception's
        ' message.
        MessageBox.Show(
            String.Format("{0}{1}{1}{2}", message, Environment.NewLine, ex.Message),
            title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Friend Sub DisplayDatabaseConnectionRunFailMessage()
        ' The four DatabaseConnection helpers share the DatabaseConnectionLost caption and differ
        ' only in the message key for the failed run, add, delete or save.
        DisplayErrorMessage(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseConnectionAddFailMessage()
        DisplayErrorMessage(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseConnectionDeleteFailMessage()
        DisplayErrorMessage(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseConnectionSaveFailMessage()
        DisplayErrorMessage(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseNotFoundMessage()
        ' Captioned with the assembly title rather than a resource string.
        DisplayErrorMessage(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle)
    End Sub
End Module

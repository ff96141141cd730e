' Handles card and image scanning for the person page and a few other page events. PerformScan
' dispatches to one of three scan routines; each checks the card-scanning license, then the loaded
' person, then drives a scanner object. The scan adds any returned images to the person's photos,
' refreshes the photo binding, and for card scans copies the recognised text into the name fields
' and the optional-field view models. The remaining handlers set the default photo, create a
' credential from a transaction row, step through a drop-down with the arrow keys, and defer
' keyboard focus.
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation

Partial Public Class PersonPage
  Inherits System.Windows.Controls.Page


#Region " Fields "

#End Region

#Region " Methods "

  ''' <summary>
  ''' Runs the scan chosen in the scan type drop-down.
  ''' </summary>
  Private Sub PerformScan()
    ' Any scan type other than these three falls through and does nothing.
    Select Case ScanTypes.SelectedType
      Case Enums.ScanType.DriversLicense
        ScanDriversLicense()
      Case Enums.ScanType.BusinessCard
        ScanBusinessCard()
      Case Enums.ScanType.ImageOnly
        ScanImageOnly()
    End Select
  End Sub

  Private Sub ScanDriversLicense()

    ' Counts the images added by this scan so the refresh below can start at the first new one.
    Dim images As Integer = 0

    ' The license check runs before the null-person check, so an unlicensed user gets the message
    ' even when no person is loaded.
    If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.CardScanning) Then
      MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("NoCardScanningLicenseAvailable", "BaseDataValidation"),
        FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    If _person Is Nothing Then Return


    ' The outer handler only sees a COMException raised outside the inner Try, such as while
    ' constructing the scanner, creating the wait cursor, or disposing them. COMExceptions thrown
    ' by Scan or the mapping are caught by the inner Exception handler instead.
    Try
      Using scanner = New ThirdParty.CSSN.SS800R()
        Using New WaitCursor
          Try
            ' Images added before a later failure stay in the person's photos, because the inner
            ' handler rolls nothing back.
            scanner.Scan()

            If scanner.ScannedPhoto IsNot Nothing Then
              ' The scanned photo is stored as Photo and the second scanned image as Signature,
              ' both as multi-page TIFF.
              _person.Photos.Add(New ValvivioImage(_person, scanner.ScannedPhoto, Enums.ImageType.Photo, Enums.ImageExtension.MultiPageTiff))
              images += 1
            End If

            If scanner.ScannedImage IsNot Nothing Then
              _person.Photos.Add(New ValvivioImage(_person, scanner.ScannedImage, Enums.ImageType.Signature, Enums.ImageExtension.MultiPageTiff))
              images += 1
            End If

            ' The argument is the position where the new images begin if Add appends. For example,
            ' 3 existing photos plus 2 new ones gives 5 - 2 = 3.
            If images > 0 Then
              'Refresh view 
              RefreshPhotoBinding(_person.Photos.Count - images)
            End If


            'Map the Scanned Data to the appropriate fields on the Person record.

            _person.GivenName = scanner.GivenName
            ' The names are overwritten with whatever the scanner returns, even if that is empty,
            ' which replaces values the user typed.
            _person.MiddleName = scanner.MiddleName
            _person.Surname = scanner.Surname

            'Look for a match between optional field headers and global AAMVA labels.
            ' If found a match, map the data to the corresponding optional field.
            For Each personOptionalFieldVM In _personfieldVMs
              ' Field names must match these strings exactly under the default binary comparison.
              ' A field with any other name keeps its value, and two fields sharing a name both
              ' receive the same data.
              Select Case personOptionalFieldVM.OptionalFieldName
                Case "Address"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Address

                Case "City"
                  personOptionalFieldVM.OptionalFieldValue = scanner.City

                Case "County"
                  personOptionalFieldVM.OptionalFieldValue = scanner.County

                Case "DateOfBirth", "DOB", "Date Of Birth"
                  personOptionalFieldVM.OptionalFieldValue = scanner.DateOfBirth

                Case "Eyes"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Eyes

                Case "Hair"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Hair

                Case "Height"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Height

                ' Both US and British spellings map to the same license number property.
                Case "License", "Driver's License", "Licence", "Driver's Licence"
                  personOptionalFieldVM.OptionalFieldValue = scanner.LicenseNumber

                Case "Sex", "Gender"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Sex

                Case "State", "Province"
                  personOptionalFieldVM.OptionalFieldValue = scanner.State

                Case "Weight"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Weight

                Case "Zip", "Zip Code", "Postal Code"
                  personOptionalFieldVM.OptionalFieldValue = scanner.ZipCode

              End Select
            Next

          Catch ex As Exception
            ' Errors during scanning or mapping are reported through the shared helper with a
            ' localized title.
            HelperFunctions.DisplayErrorMessage(ex.Message, Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError"))
          End Try
        End Using
      End Using

    Catch comex As System.Runtime.InteropServices.COMException
      ' Shows a localized missing-files message instead of the COM error text.
      HelperFunctions.DisplayErrorMessage(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerMissingFiles"), Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError"))
    End Try
  
  End Sub

  Private Sub ScanBusinessCard()

    If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.CardScanning) Then
      MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("NoCardScanningLicenseAvailable", "BaseDataValidation"),
        FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    Dim images As Integer = 0

    If _person Is Nothing Then Return


    Try
      ' Uses a different scanner class from the license scan. Only its ScannedImage is read, not a
      ' separate photo.
      Using scanner = New ThirdParty.CSSN.SS800NR()
        Using New WaitCursor
          Try
            scanner.Scan()

            If scanner.ScannedImage IsNot Nothing Then
              ' The single card image is stored with the Signature image type.
              _person.Photos.Add(New ValvivioImage(_person, scanner.ScannedImage, Enums.ImageType.Signature, Enums.ImageExtension.MultiPageTiff))
              images += 1
            End If

            ' With at most one image, this passes Count - 1, the index of the card image.
            If images > 0 Then
              'Refresh view 
              RefreshPhotoBinding(_person.Photos.Count - images)
            End If

            'Map the Scanned Data to the appropriate fields on the Person record.

            _person.GivenName = scanner.GivenName
            _person.MiddleName = scanner.MiddleName
            _person.Surname = scanner.Surname

            'Look for a match between optional field headers and global BCR labels.
            ' If found a match, map the data to the corresponding optional field.
            For Each personOptionalFieldVM In _personfieldVMs
              ' The same exact-match rule applies, but the list covers business-card fields such
              ' as company, email, fax and website.
              Select Case personOptionalFieldVM.OptionalFieldName
                Case "Address"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Address

                Case "City"
                  personOptionalFieldVM.OptionalFieldValue = scanner.City

                Case "Company"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Company

                Case "Country"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Country

                Case "Email", "E-mail", "Email Address", "E-mail Address"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Email

                Case "Fax", "Fax Number"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Fax

                Case "State", "Province"
                  personOptionalFieldVM.OptionalFieldValue = scanner.State

                Case "Telephone", "Telephone Number"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Telephone

                Case "Title"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Title

                Case "Website"
                  personOptionalFieldVM.OptionalFieldValue = scanner.Website

                Case "Zip", "Zip Code", "Postal Code"
                  personOptionalFieldVM.OptionalFieldValue = scanner.ZipCode

              End Select
            Next

          Catch ex As Exception
            ' Unlike the other two scans, errors here go straight to MessageBox rather than the
            ' shared helper.
            MessageBox.Show(ex.Message, Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError"), MessageBoxButton.OK, MessageBoxImage.Error)
          End Try
        End Using
      End Using

    Catch comex As System.Runtime.InteropServices.COMException
      ' This is the same missing-files message as the other scans, shown through MessageBox.
      MessageBox.Show(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerMissingFiles"), Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError"), MessageBoxButton.OK, MessageBoxImage.Error)
    End Try

  End Sub

  Private Sub ScanImageOnly()

    Dim images As Integer = 0

    If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.CardScanning) Then
      MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("NoCardScanningLicenseAvailable", "BaseDataValidation"),
        FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    If _person Is Nothing Then Return


    Try
      ' This reuses the license scanner and image handling, but copies no text into the person's
      ' fields.
      Using scanner = New ThirdParty.CSSN.SS800R()
        Using New WaitCursor
          Try
            scanner.Scan()

            If scanner.ScannedPhoto IsNot Nothing Then
              _person.Photos.Add(New ValvivioImage(_person, scanner.ScannedPhoto, Enums.ImageType.Photo, Enums.ImageExtension.MultiPageTiff))
              images += 1
            End If

            If scanner.ScannedImage IsNot Nothing Then
              _person.Photos.Add(New ValvivioImage(_person, scanner.ScannedImage, Enums.ImageType.Signature, Enums.ImageExtension.MultiPageTiff))
              images += 1
            End If

            ' Same refresh rule as the license scan: Count minus the number of images just added.
            If images > 0 Then
              'Refresh view 
              RefreshPhotoBinding(_person.Photos.Count - images)
            End If

          Catch ex As Exception
            ' Scan errors are reported through the shared helper with the scanning-error title.
            HelperFunctions.DisplayErrorMessage(ex.Message, Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError"))
          End Try
        End Using
      End Using

    Catch comex As System.Runtime.InteropServices.COMException
      ' A COMException outside the inner Try produces the localized missing-files message.
      HelperFunctions.DisplayErrorMessage(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerMissingFiles"), Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError"))
    End Try
   
  End Sub

  Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
    Try
      'Grab the selected item that is bound to the current clicked photoselectoritem
      CType(DataContext, Person).DefaultPhoto = CType(CType(e.Source, FrameworkElement).DataContext, ValvivioImage)
      ' Refreshes the selector so its items re-evaluate against the new DefaultPhoto.
      PhotoSelector.Items.Refresh()
    Catch vex As ValidationException
      ' Validation and security failures show their own message to the user.
      MessageBox.Show(vex.Message, Utils.GetResource("ErrorPrompt"), MessageBoxButton.OK, MessageBoxImage.Error)
    Catch secex As Security.SecurityException
      MessageBox.Show(secex.Message, Utils.GetResource("ErrorPrompt"), MessageBoxButton.OK, MessageBoxImage.Error)
    Catch ex As Exception
      Dim msg As String = Valvivio.ResourceTools.LocalizationExtension.GetResource("ErrorPrompt")
      ' Any other failure is logged with the full exception text and stack trace, while the user
      ' sees only a generic localized prompt.
      ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Error Setting Default Photo", Environment.NewLine, ex.ToString, ex.StackTrace))
      MessageBox.Show(msg, Valvivio.ResourceTools.LocalizationExtension.GetResource("ErrorPrompt"), MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
  End Sub

  Private Sub AddCredentialFromTransaction_Executed(sender As Object, e As ExecutedRoutedEventArgs)
    ' The transaction comes from the DataContext of the element that raised the command, and the
    ' command parameter selects the credential formatting.
    Dim t = CType(CType(e.OriginalSource, FrameworkElement).DataContext, Transaction)
    Dim cardnumber = t.GetFormattedCredentialNumber(e.Parameter)

    Dim c As Credential = Nothing

    Try
      If _person IsNot Nothing AndAlso _person.Credentials IsNot Nothing Then
        ' The _addingCredential flag is raised only for the duration of Create, presumably so
        ' other handlers can tell a programmatic add is in progress.
        _addingCredential = True
        ' If Create throws, c stays Nothing, so the catch block skips RejectChanges.
        c = _person.Credentials.Create(e.Parameter, cardnumber)
        _addingCredential = False
      End If
      ' The page switches to the credentials tab only when a credential was actually created.
      If c IsNot Nothing Then PersonTabs.SelectedItem = CredentialsTab
    Catch vex As ValidationException

      ' The flag is cleared here because the line after Create never ran.
      _addingCredential = False

      If c IsNot Nothing Then c.RejectChanges()

      ' The message reads as the card number in parentheses, then the localized failure text, then
      ' the validation detail.
      MessageBox.Show(String.Format("({0}) {1}{2}", cardnumber, Valvivio.ResourceTools.LocalizationExtension.GetResource("AddCredentialFailed"), vex.Message))

    End Try
  End Sub

  ''' <summary>
  ''' The sender is accessed late-bound through its dropdowncontent member, so a sender without that
  ''' member fails at run time.
  ''' </summary>
  Private Sub OtherCredentialTypes_KeyDown(sender As Object, e As KeyEventArgs)

    If e.Key = Key.Down Then

      ' SelectedIndex + 1 reaches Count when the last item is selected, which then stays
      ' selected; otherwise the else branch moves down one item.
      If sender.dropdowncontent.SelectedIndex + 1 >= sender.dropdowncontent.Items.Count Then
        ' For example, with 5 items and index 4 selected, 4 + 1 >= 5, so index 4 stays selected.
        ' An empty list gives 0 >= 0 and sets the index to -1.
        sender.dropdowncontent.selectedindex = sender.dropdowncontent.items.count - 1
        ' Marking the key handled stops the control's own arrow-key navigation from moving the
        ' selection again.
        e.Handled = True
      Else
        sender.dropdowncontent.SelectedIndex = sender.dropdowncontent.SelectedIndex + 1
        e.Handled = True
      End If

    End If

    If e.Key = Key.Up Then

      ' Index 0, or -1 when nothing is selected, fails this test and goes to the else branch,
      ' which pins the selection to the first item.
      If sender.dropdowncontent.selectedindex - 1 > -1 Then

        sender.dropdowncontent.SelectedIndex = sender.dropdowncontent.SelectedIndex - 1
        e.Handled = True

      Else
        sender.dropdowncontent.selectedindex = 0
        e.Handled = True
      End If

    End If

  End Sub

  Private Sub DelayedFocus(uiElement As UIElement)
    ' The call is queued on the element's dispatcher so focus is applied after the current event
    ' handling finishes rather than immediately.
    uiElement.Dispatcher.BeginInvoke(New Action(Sub() uiElement.Focus()))
  End Sub


#End Region

End Class

Imports Valvivio.Enums

Partial Public Class ImportPeopleSetup

    ''' <summary>
    ''' Reads the credential of one import row: type, batch and number, PIN, name, status, temporary
    ''' use and the groups of each import site. Every problem is written to the log as an error
    ''' line; the credential is returned only when the row has none.
    ''' </summary>
    Private Function CheckCredential(ByVal row As DataRow, ByVal personName As String, ByVal importPerson As ImportPerson, ByVal i As Integer, ByVal importSites As List(Of Site)) As ImportCredential
        ' Stays True when the default type is used. A file type that is empty or fails to parse
        ' turns it False, which skips the number checks, because Enum.TryParse leaves
        ' ImportCredentialType at the enum's default value on failure.
        Dim typeIsValid As Boolean = True

        ' The type comes from the chosen default, or else from the file's type column.
        If DefaultCredentialTypeComboBox.SelectedIndex > 0 Then
            ' Index 0 of the default combo box means no default, so the file's type column is read
            ' only then.
            ImportCredentialType = CType(DefaultCredentialTypeComboBox.SelectedItem, CredentialType)
        Else
            Dim typeText As String = ColumnText(row, CredentialTypeComboBox)
            ' Case and surrounding spaces are ignored, and an empty cell is an error too, so with
            ' no default every row must name its type.
            If String.IsNullOrWhiteSpace(typeText) OrElse Not [Enum].TryParse(typeText.Trim, True, ImportCredentialType) Then
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, typeText, Utils.GetResource("CredentialType")))
                ImportHasError = True
                typeIsValid = False
            End If
        End If

        Dim batch As String = ColumnText(row, BatchComboBox)
        Dim number As String = ColumnText(row, CredentialNumberComboBox)
        Dim credentialNo As String = String.Empty
        Dim credentialHex As String = String.Empty
        If String.IsNullOrWhiteSpace(number) Then
            LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, Utils.GetResource("Missing"), Utils.GetResource("CredentialNumber")))
            ImportHasError = True
        ElseIf typeIsValid Then
            Dim numberIsValid As Boolean = True
            ' credentialNo and credentialHex go in empty and are the values checked and stored
            ' afterwards. Each validation error gets its own log line, so one number can produce
            ' several.
            For Each validationError In Credential.ValidateCardNumber(ImportCredentialType, batch, number, credentialNo, credentialHex)
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, number, validationError.Message))
                ImportHasError = True
                numberIsValid = False
            Next
            ' A number already stored, used by a site's E-Plex master card, or met earlier in the file
            ' is refused.
            If numberIsValid AndAlso (ExistingHexCredentials.Contains(credentialHex) OrElse
                                           ExistingSiteEplexHexCredentials.Contains(Credential.FormatCredentialToEplexHex(credentialNo, ImportCredentialType))) Then
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, number, Utils.GetResource("CardNumberInUse")))
                ImportHasError = True
            End If
        End If

        ' Zero means no PIN. An explicit 0 passes without the in-use check, while negative or
        ' non-numeric text is refused.
        Dim pin As Integer = 0
        Dim pinText As String = ColumnText(row, PINComboBox)
        If Not String.IsNullOrWhiteSpace(pinText) Then
            If Not Integer.TryParse(pinText, pin) OrElse pin < 0 Then
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, pinText, Utils.GetResource("ProvideNumberValue")))
                ImportHasError = True
            ElseIf pin > 0 AndAlso Credential.PINExists(pin, ExistingPINs) Then
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, pinText, Utils.GetResource("PINInUse")))
                ImportHasError = True
            End If
        ElseIf ApplicationSettings.AppSettings.AutoGeneratePIN Then
            ' Only an empty PIN cell with AutoGeneratePIN on gets a PIN drawn here, and the draw
            ' repeats until the PIN is not in ExistingPINs.
            Do
                pin = Crypto.GeneratePIN()
            Loop While Credential.PINExists(pin, ExistingPINs)
        End If

        ' Cut to at most 50 characters; an unmapped column gives an empty name.
        Dim name As String = Left(ColumnText(row, CredentialNameComboBox), 50)
        ' Anything but an explicit no counts as active, while temporary needs an explicit yes. For
        ' example, "maybe" or an empty cell gives an active, non-temporary credential.
        Dim isActive As Boolean = Not IsNo(ColumnText(row, CredentialActiveComboBox))
        Dim isTemporary As Boolean = IsYes(ColumnText(row, TemporaryComboBox))

        Dim limitedUses As Integer? = Nothing
        Dim usesText As String = ColumnText(row, LimitedUsesComboBox)
        If Not String.IsNullOrWhiteSpace(usesText) Then
            Dim uses As Integer
            ' The range is 0 to 250 inclusive, so "251" or "-1" is logged. An empty cell leaves
            ' limitedUses Nothing, meaning no limit is set.
            If Integer.TryParse(usesText, uses) AndAlso uses >= 0 AndAlso uses <= 250 Then
                limitedUses = uses
            Else
                LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, usesText, Utils.GetResource("RangeLimitedUses")))
                ImportHasError = True
            End If
        End If

        ' A bad date is logged inside ColumnDate and returns Nothing, and the error flag it sets
        ' keeps the credential from being built below.
        Dim validFrom As Date? = ColumnDate(row, ValidFromComboBox, personName, i)
        Dim validTo As Date? = ColumnDate(row, ValidToComboBox, personName, i)

        Dim result As ImportCredential = Nothing
        ' ImportHasError is set but never cleared in this method. An error on an earlier row
        ' therefore also stops later rows from yielding a credential, while their own problems are
        ' still logged.
        If Not ImportHasError AndAlso importPerson IsNot Nothing Then
            result = New ImportCredential(importPerson, ImportCredentialType, credentialNo, credentialHex, pin, name, isActive, importSites, isTemporary, limitedUses, validFrom, validTo)

            Dim groupColumns As ComboBox() = {Group1ComboBox, Group2ComboBox, Group3ComboBox, Group4ComboBox, Group5ComboBox,
                                              Group6ComboBox, Group7ComboBox, Group8ComboBox, Group9ComboBox, Group10ComboBox}
            ' Every import site is checked against all ten group columns, and its credential count
            ' rises by one even when importGroups stays empty.
            For Each importSite As Site In importSites
                Dim importGroups As New List(Of Group)
                For Each groupColumn As ComboBox In groupColumns
                    CheckGroup(importSite, row, groupColumn, importGroups, personName, number, i)
                Next
                result.CredentialSiteGroups.Add(New ImportCredentialSiteGroups(importSite, result, importGroups))
                importSite.NumberOfCredentials += 1
            Next

            ' Recorded only after a credential is built, so a later row with the same number or
            ' PIN meets the in-use checks above.
            ExistingHexCredentials.Add(credentialHex)
            If pin > 0 Then ExistingPINs.Rows.Add(pin)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The row's text in the file column chosen in the combo box; empty when no column is chosen.
    ''' </summary>
    Private Function ColumnText(ByVal row As DataRow, ByVal columnComboBox As ComboBox) As String
        ' Index 0 of each column combo box stands for no column chosen.
        If columnComboBox.SelectedIndex <= 0 Then Return String.Empty
        ' The first entry of ImportFileColumns that contains the chosen item gives the cell index,
        ' so that list's order must match the row's columns.
        Dim targetIndex As Integer = ImportFileColumns.FindIndex(Function(x) x.Contains(CType(columnComboBox.SelectedItem, String)))
        If targetIndex < 0 OrElse IsDBNull(row.Item(targetIndex)) Then Return String.Empty
        Return row.Item(targetIndex).ToString
    End Function

    Private Function ColumnDate(ByVal row As DataRow, ByVal columnComboBox As ComboBox, ByVal personName As String, ByVal i As Integer) As Date?
        Dim text As String = ColumnText(row, columnComboBox)
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Dim value As Date
        ' Parsed with the current culture's date formats. Failure logs the text and marks the
        ' import as failed.
        If Date.TryParse(text, value) Then Return value
        LogWriter.WriteLine(String.Format(Utils.GetResource("ImportErrorLine"), i, personName, text, Utils.GetResource("ProvideDateValue")))
        ImportHasError = True
        Return Nothing
    End Function

    ''' <summary>
    ''' The same spellings the person columns accept: TRUE, YES or 1 (and FALSE, NO or 0).
    ''' </summary>
    Private Shared Function IsYes(ByVal text As String) As Boolean
        ' Trim and upper-casing make " yes " and "Yes" match. ColumnText's empty string for a
        ' missing cell matches neither list.
        Return {"TRUE", "YES", "1"}.Contains(text.Trim.ToUpper)
    End Function

    Private Shared Function IsNo(ByVal text As String) As Boolean
        Return {"FALSE", "NO", "0"}.Contains(text.Trim.ToUpper)
    End Function

End Class

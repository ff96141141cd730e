' Wraps one DataRow holding a card or PIN credential that belongs to a Person. Its properties
' validate each value, record it in the property history and write it straight into the row, and
' shared functions convert between the ".batch-number" display text, a raw hex form and an EPlex
' hex form with parity bits. Card numbers and PINs are checked against the DAL and the person's
' other credentials for duplicates, command cards and master values. Site enrolment lives in two
' lists: the full loaded list, and a filtered copy of the entries that pass
' ValvivioPrincipal.EnrolledSitesFilter, which handlers keep in step with the full list. Site
' changes queue communication rows per site, which Save writes together with the system
' transaction, the row and the site settings; AcceptChanges or RejectChanges then clears all
' pending state.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports System.Data.Common
Imports Valvivio.HelperClasses

<DataContract()> _
Public Class Credential
   Inherits UniqueBase

#Region "Declarations"

   ''' <summary>
   ''' Reports whether this credential's row is gone from the database. The answer latches: once
   ''' _rowWasDeletedInDatabase is true, either from the Deleted column seen here or from
   ''' ModifiedRowDeleted, the row is no longer consulted until AcceptChanges clears the flag.
   ''' </summary>
   Protected Overloads ReadOnly Property RowWasDeletedInDatabase() As Boolean
      Get
         If Not _rowWasDeletedInDatabase Then
            ' And binds tighter than AndAlso, so the Deleted column is read only when the row
            ' state is neither Detached nor Deleted.
            If Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Deleted AndAlso _
               CBool(_row.Item("Deleted")) Then _rowWasDeletedInDatabase = True
         End If

         Return _rowWasDeletedInDatabase
      End Get
   End Property

   ''' <summary>
   ''' Full list of per-site settings, including entries the current principal cannot see;
   ''' InitializeCredentialSettingsBySite creates it once, and it is saved, accepted and rejected as
   ''' a whole.
   ''' </summary>
   Private _settingsBySite As CredentialSettingsBySiteList
   ''' <summary>
   ''' Subset of _settingsBySite that passes ValvivioPrincipal.EnrolledSitesFilter, and what
   ''' SettingsBySite returns. FilterCredentialSitesAccordingToUser, RefreshSites and
   ''' ChildCollectionChangedHandler keep it in step with the full list, and AddToSite,
   ''' RemoveFromSite and the copy constructor edit it directly.
   ''' </summary>
   Private _filtedSettingsBySite As MTObservableCollection(Of CredentialSettingsBySite)
   Private _rowWasDeletedInDatabase As Boolean
   ''' <summary>
   ''' System transaction built from the property history by the last Save. A later Save rejects it
   ''' before building a new one, and AcceptChanges or RejectChanges settles it and drops the
   ''' reference.
   ''' </summary>
   Dim _savedSystemTransaction As SystemTransaction = Nothing
   ''' <summary>
   ''' Communication rows waiting to be written for this credential. Every producer first removes a
   ''' site's rows and then adds fresh ones from DAL.ServerPackage.CredentialPackages, so each site
   ''' holds one batch at a time: "N" for a new credential, "U" for an update, "D" after
   ''' RemoveFromSite. Save writes them, and AcceptChanges and RejectChanges empty the list.
   ''' </summary>
   Private _CommsCredentialRows As List(Of DataRow) = New List(Of DataRow)
   Private inSave As Boolean = False
   ''' <summary>
   ''' Dirty flag behind WasModified. Setters, site changes, Delete and the child handlers raise it;
   ''' Save(transaction) returns at once while it is false; AcceptChanges and RejectChanges clear
   ''' it.
   ''' </summary>
   Private _wasModified As Boolean
   ''' <summary>
   ''' Raised by the PINNumber and IsActive setters. In Save it makes communication rows get built
   ''' for every visible site that has none queued, just as uploadCredential does.
   ''' </summary>
   Private _updateCredential As Boolean = False
   ''' <summary>
   ''' Once the user has set the PIN, this blocks automatic PIN replacement during validation.
   ''' </summary>
   Private _pinModifiedByUser As Boolean = False

   ''' <summary>
   ''' Each context names the property whose data annotations Validator.ValidateProperty applies, so
   ''' MemberName must match the property name exactly; the PINNumber and Description setters pass
   ''' theirs.
   ''' </summary>
   Private CardNumberValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CardNumber"}
   Private PINValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PINNumber"}
   Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Description"}

   ''' <summary>
   ''' Shared instances reused on every notification; RaisePropertyChangedEvents sends four of them
   ''' together with a fresh "IsNew" notice.
   ''' </summary>
   Protected Shared ReadOnly CardNumberEventArgs As New PropertyChangedEventArgs("CardNumber")
   Protected Shared ReadOnly PINEventArgs As New PropertyChangedEventArgs("PINNumber")
   Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Description")
   Protected Shared ReadOnly IsActiveEventArgs As New PropertyChangedEventArgs("IsActive")
   ''' <summary>
   ''' The IsActive property, named by the bulk update settings.
   ''' </summary>
   Public Shared ReadOnly IsActiveProperty As Reflection.PropertyInfo = GetType(Credential).GetProperty("IsActive")
   Protected Shared ReadOnly RegistrationKeyEventArgs As New PropertyChangedEventArgs("RegistrationKey")

#Region "Events"

   ''' <summary>
   ''' Raised by AddToSite, and again when an entry of the settings list is unmarked for deletion,
   ''' so listeners treat both as joining the site.
   ''' </summary>
   Friend Event AddedToSiteEvent(ByVal credential As Credential, ByVal site As Site)
   ''' <summary>
   ''' Re-raised from the settings list before this class reacts to the change itself.
   ''' </summary>
   Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
   Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

#End Region

#End Region

#Region "Properties"

#Region "Public"

   ''' <summary>
   ''' Nothing when Parent is absent or is not a Person. ValidateCardNumber and the PIN checks reach
   ''' the person's other credentials through Parent, so those paths need a Person parent.
   ''' </summary>
   Public ReadOnly Property Person() As Person
      Get
         Return TryCast(Parent, Person)
      End Get
   End Property

   ''' <summary>
   ''' Reports only the class's own flag, not the DataRow's RowState, so a row edited outside these
   ''' setters does not count as modified.
   ''' </summary>
   Public Overrides ReadOnly Property WasModified() As Boolean
      Get
         Return _wasModified
      End Get
   End Property

   ''' <summary>
   ''' Reads DBNull as Nothing. Writes are allowed only on new credentials that are not PINOnly;
   ''' anything else throws InvalidOperationException.
   ''' </summary>
   <Required(ErrorMessageResourceName:="RequiredCardNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), DataMember(Name:="CardNumber", Order:=0)> _
   Public Property CardNumber() As String
      Get
         If IsDBNull(_row.Item("Number")) = True Then Return Nothing
         Return CStr(_row.Item("Number"))
      End Get
      Set(ByVal value As String)
         If Not IsNew OrElse Type = Enums.CredentialType.PINOnly Then Throw New InvalidOperationException
         ' value is passed ByRef, so on success it comes back padded: for type Valvivio, "12-345"
         ' returns as ".012-00345", and that padded text is what the row stores. Only the first
         ' error is thrown.
         Dim errors As List(Of ValidationException) = ValidateCardNumber(value)

         If errors IsNot Nothing AndAlso errors.Count > 0 Then Throw errors.Item(0)

         ' The history receives the old number before the row is overwritten.
         _propertyHistory.Add("CardNumber", CardNumber, Me, True)
         _row.Item("Number") = value
         ' Both hex columns are derived from the padded number in the same step, so Number,
         ' HexNumber and EPlexHexNumber change together here.
         _row.Item("HexNumber") = FormatCredentialToRawHex(value, Type)
         _row.Item("EPlexHexNumber") = FormatCredentialToEplexHex(value, Type)
         ' Types without a branch in FormatCredentialToEplexHex return an empty string, which is
         ' stored as DBNull so EPlexHexNumber reads back as Nothing.
         If String.IsNullOrWhiteSpace(CStr(_row.Item("EPlexHexNumber"))) Then _row.Item("EPlexHexNumber") = System.DBNull.Value
         _wasModified = True
         OnPropertyChanged(CardNumberEventArgs)
      End Set
   End Property

   ''' <summary>
   ''' Instance check built on the shared ValidateCardNumber. The shared call pads and range-checks
   ''' value for this credential's Type. This method then adds the all-zero and command-card tests
   ''' and, when the number differs from the saved one, duplicate lookups by raw hex and by EPlex
   ''' hex; the master-credential test runs last. With no error, value is replaced by the padded
   ''' number. The shared call throws SecurityException for principals lacking the credential roles.
   ''' </summary>
   Public Function ValidateCardNumber(ByRef value As String) As List(Of ValidationException)
      Dim errors As List(Of ValidationException) = New List(Of ValidationException)
      Dim credentialNo As String = String.Empty 'The true credential Number includes both batch and number. This variable helps us find the true CardNumber from the parameter value
      Dim eplexHex As String
      Dim credentialHex As String = String.Empty
      'Divide credential number and batch
      errors = Credential.ValidateCardNumber(Me.Type, String.Empty, value, credentialNo, credentialHex)

      eplexHex = String.Empty
      ' Ignoring "." and "-", a number made only of zeros, such as ".000-00000", is out of range.
      If value.Replace(".", String.Empty).Replace("-", String.Empty).All(Function(c As Char) c = "0") Then
         errors.Add(New ValidationException(Utils.GetDataValidationResource("CardNumberOutOfRange")))
      End If


      ' Runs only when no earlier error exists, and gets both encodings of the value as passed in,
      ' before padding replaces it.
      If errors.Count < 1 AndAlso Valvivio.DAL.Credential.CheckIfCommandCard(FormatCredentialToRawHex(value, Type), FormatCredentialToEplexHex(value, Type)) Then
         errors.Add(New ValidationException(Utils.GetDataValidationResource("IsCommandCard")))
      End If

      If errors.Count < 1 Then
         value = credentialNo
         eplexHex = FormatCredentialToEplexHex(credentialNo, Type)
         ' New rows have no Original version, so they are always checked; a saved credential
         ' revalidated with its stored number skips the duplicate lookups.
         If Not _row.HasVersion(DataRowVersion.Original) OrElse Not Object.Equals(_row.Item("Number", DataRowVersion.Original), credentialNo) Then

            ' A duplicate returns at once with a single error, so the master-credential test below
            ' is skipped.
            If Person.Credentials.CredentialExists(ID, credentialHex) Then
               errors.Add(New ValidationException(Utils.GetResource("CardNumberInUse")))
               Return errors
            End If

            If Person.Credentials.EPlexCredentialExists(ID, eplexHex) Then
               errors.Add(New ValidationException(Utils.GetResource("CardNumberInUse")))
               Return errors
            End If
         End If

         ' Unlike the duplicate lookups, this runs even when the number is unchanged.
         If Valvivio.DAL.Site.IsMasterCredential(eplexHex) Then errors.Add(New ValidationException(Utils.GetResource("CardNumberInUse")))
      End If
      Return errors
   End Function

   ''' <summary>
   ''' Builds the stored ".batch-number" text from either a separate batch and number or a combined
   ''' "batch-number", zero-padding each part to its type's width. Example: Valvivio with no batch
   ''' and "12-345" splits into "12" and "345" and returns ".012-00345"; H10304 pads to 5 and 6
   ''' digits instead. Corporate types fall back to the CorporateID application setting when no
   ''' batch is given. PINOnly and any type not listed throw ArgumentException. No range checking is
   ''' done here.
   ''' </summary>
   Public Shared Function ConstructCardNumber(ByVal credentialType As Enums.CredentialType, ByVal cardBatch As String, ByVal cardNumber As String) As String
      If String.IsNullOrEmpty(cardNumber) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardNumber")
      ' A batch given in both places is rejected before either is used.
      If Not String.IsNullOrEmpty(cardBatch) AndAlso cardNumber.Contains("-") Then Throw New ArgumentException("Batch information has been provided twice: through the cardBatch parameter and within the cardNumber parameter.")

      Dim value As String = String.Empty

      If String.IsNullOrEmpty(cardBatch) AndAlso cardNumber.Contains("-") Then
         ' Dots are removed before splitting, so ".12-345" gives "12" and "345"; any part after a
         ' second "-" is dropped.
         Dim st() = Split(cardNumber.Replace(".", ""), "-")
         cardBatch = st(0)
         cardNumber = st(1)
         ' A combined value ending in "-", such as the ".ID-" prefix the constructors write for
         ' corporate types, still needs its number part.
         If String.IsNullOrEmpty(cardNumber) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardNumber")
      End If

      Select Case credentialType

         ' Batch padded to 3 digits and number to 5, e.g. "7" and "42" give ".007-00042".
         Case Enums.CredentialType.Valvivio, Enums.CredentialType.Standard26, Enums.CredentialType.MobileBLE
             If String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardBatch")
             value = String.Format(".{0}-{1}", cardBatch.PadLeft(3, "0"), cardNumber.PadLeft(5, "0"))

         Case Enums.CredentialType.H10304
             If String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardBatch")
             value = String.Format(".{0}-{1}", cardBatch.PadLeft(5, "0"), cardNumber.PadLeft(6, "0"))

         Case Enums.CredentialType.Corporate1000
             If String.IsNullOrEmpty(cardBatch) Then
                 ' With no batch, CorporateID must be set and must parse as hex no higher than
                 ' FFFF. OrElse keeps Integer.Parse from running on a blank value, and a non-hex
                 ' value makes Integer.Parse throw.
                 If String.IsNullOrWhiteSpace(ApplicationSettings.AppSettings.CorporateID) OrElse Integer.Parse(ApplicationSettings.AppSettings.CorporateID, Globalization.NumberStyles.AllowHexSpecifier) > &HFFFF Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardBatch")
             End If
             If String.IsNullOrEmpty(cardBatch) Then
                 value = String.Format(".{0}-{1}", ApplicationSettings.AppSettings.CorporateID.PadLeft(4, "0"), cardNumber.PadLeft(7, "0"))
             Else
                 value = String.Format(".{0}-{1}", cardBatch.PadLeft(4, "0"), cardNumber.PadLeft(7, "0"))
             End If
         Case Enums.CredentialType.Corporate100048
             ' Only a non-blank CorporateID is required here; its width is not checked.
             If String.IsNullOrEmpty(cardBatch) AndAlso String.IsNullOrWhiteSpace(ApplicationSettings.AppSettings.CorporateID) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardBatch")
             If String.IsNullOrEmpty(cardBatch) Then
                 value = String.Format(".{0}-{1}", ApplicationSettings.AppSettings.CorporateID.PadLeft(6, "0"), cardNumber.PadLeft(7, "0"))
             Else
                 value = String.Format(".{0}-{1}", cardBatch.PadLeft(6, "0"), cardNumber.PadLeft(7, "0"))
             End If
         Case Enums.CredentialType.OEM20Bit
             If String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardBatch")
             value = String.Format(".{0}-{1}", cardBatch.PadLeft(8, "0"), cardNumber.PadLeft(7, "0"))


         Case Enums.CredentialType.OEM24Bit
             If String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException(Utils.GetDataValidationResource("RequiredCardNumber"), "cardBatch")
             value = String.Format(".{0}-{1}", cardBatch.PadLeft(8, "0"), cardNumber.PadLeft(8, "0"))

         ' Single-part decimal type: the number gains a leading "." if it lacks one, and a batch
         ' is an error.
         Case Enums.CredentialType.LargeCardDecimal
            If Not String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException("This card type does not have a batch", "cardBatch")
            If Not cardNumber.StartsWith(".") Then cardNumber = "." & cardNumber
            value = cardNumber

         ' Hex and 17-byte types are returned exactly as given, without a dot.
         Case Enums.CredentialType.LargeCardHex, Enums.CredentialType.H10302
            If Not String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException("This card type does not have a batch", "cardBatch")
            value = cardNumber

         Case Enums.CredentialType.SymelorIntegratedCredential17Byte
            If Not String.IsNullOrEmpty(cardBatch) Then Throw New ArgumentException("This card type does not have a batch", "cardBatch")
            value = cardNumber

         Case Else
            Throw New ArgumentException("This card type is not supported.", "credentialType")
      End Select
      Return value
   End Function

   ''' <summary>
   ''' Derived by the CardNumber and PINNumber setters; Nothing when the column is DBNull.
   ''' </summary>
   Public ReadOnly Property RawHexNumber() As String
      Get
         If IsDBNull(_row.Item("HexNumber")) Then Return Nothing
         Return CStr(_row.Item("HexNumber"))
      End Get
   End Property

   ''' <summary>
   ''' Derived by the CardNumber and PINNumber setters and by SetEPlexHex; Nothing when the column
   ''' is DBNull.
   ''' </summary>
   Public ReadOnly Property EPlexHexNumber() As String
      Get
         If IsDBNull(_row.Item("EPlexHexNumber")) Then Return Nothing
         Return CStr(_row.Item("EPlexHexNumber"))
      End Get
   End Property

   ''' <summary>
   ''' The getter hides saved PINs from principals outside the Master and Administrator roles by
   ''' returning Nothing, which an Integer reads as 0; new credentials always show their PIN.
   ''' </summary>
   <Range(0, 65535, ErrorMessageResourceName:="RequiredPIN", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
   Required(ErrorMessageResourceName:="RequiredPIN", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
   DataMember(Name:="PINNumber", Order:=1)> _
   Public Property PINNumber() As Integer
      Get
         If Not IsNew Then
            If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Else
               Return Nothing
            End If
         End If
         Return CInt(_row.Item("PIN"))
      End Get
      Set(ByVal value As Integer)
         ' The setter checks in this order: the role, for saved credentials; that a PINOnly PIN
         ' has not been saved; zero, refused for PINOnly or in Symelor integrated mode; the Range
         ' attribute of 0 to 65535; master PINs; duplicates, unless enabled; and the PIN count
         ' limit. Each failure throws.
         If Not IsNew AndAlso Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
         If Not IsNew AndAlso Type = Enums.CredentialType.PINOnly Then Throw New InvalidOperationException
         If value = 0 AndAlso (Type = Enums.CredentialType.PINOnly OrElse ApplicationSettings.AppSettings.SymelorIntegratedMode) Then Throw New ValidationException(Utils.GetDataValidationResource("RequiredPIN"))
         ' Both flags are raised before the remaining checks run.
         _pinModifiedByUser = True
         _updateCredential = True
         Validator.ValidateProperty(value, PINValidationContext)

         ' Site-scoped checks use the IDs of visible settings entries not marked for deletion; a
         ' zero PIN skips them.
         If value > 0 AndAlso Valvivio.DAL.Site.IsMasterPIN(value, (From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) Then Throw New ValidationException(Utils.GetDataValidationResource("PINAlreadyUsed"))

         If value > 0 And Not ApplicationSettings.AppSettings.DuplicatePINSEnabled Then
            ' Besides the database lookup, the person's other in-memory credentials are compared,
            ' so two unsaved credentials cannot share a PIN.
            If Valvivio.DAL.Credential.PINExists(value, ID, (From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) OrElse _
            CType(Parent, Person).Credentials.FirstOrDefault(Function(c As Credential) c.PINNumber = value AndAlso c.ID <> ID) IsNot Nothing Then Throw New ValidationException(Utils.GetDataValidationResource("PINAlreadyUsed"))
         End If

         ' The limit applies only when the row's current PIN is 0, that is, when a credential
         ' gains a PIN rather than changing one.
         If _row.Item("PIN") = 0 And Valvivio.DAL.Credential.ReachedMaxNumberOfPINs((From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) Then Throw New ValidationException(Utils.GetDataValidationResource("PINMaxCountReached"))

         ' The history records the PIN change with DBNull instead of the old value.
         _propertyHistory.Add("PINNumber", DBNull.Value, Me, True, "", False)
         _row.Item("PIN") = value
         ' A new PINOnly credential uses its PIN as its card number: Number gets the integer, and
         ' both hex columns are derived from its decimal text, e.g. "1234".
         If IsNew AndAlso Type = Enums.CredentialType.PINOnly Then
            _row.Item("Number") = value
            OnPropertyChanged(CardNumberEventArgs)
            _row.Item("HexNumber") = FormatCredentialToRawHex(CStr(value), Type)
            _row.Item("EPlexHexNumber") = FormatCredentialToEplexHex(CStr(value), Type)
         End If
         _wasModified = True
         OnPropertyChanged(PINEventArgs)
      End Set
   End Property

   ''' <summary>
   ''' Type is fixed after construction; the private setter silently ignores values that are not
   ''' members of CredentialType.
   ''' </summary>
   <DataMember(Name:="Type", Order:=2)> _
   Public Property Type() As Enums.CredentialType
      Get
         Return CType(_row.Item("Type"), Enums.CredentialType)
      End Get
      Private Set(ByVal value As Enums.CredentialType)
         If Not [Enum].IsDefined(GetType(Enums.CredentialType), value) Then Return
         _propertyHistory.Add("Type", Type, Me, True)
         _row.Item("Type") = value
      End Set
   End Property

   ''' <summary>
   ''' Every read creates the lists if needed and refilters them against the current principal, so
   ''' the result follows the principal's enrolled sites at that moment.
   ''' </summary>
   <DataMember(Name:="SettingsBySite", Order:=5)> _
   Public ReadOnly Property SettingsBySite() As MTObservableCollection(Of CredentialSettingsBySite)
      Get
         InitializeCredentialSettingsBySite()
         FilterCredentialSitesAccordingToUser()
         Return _filtedSettingsBySite
      End Get
   End Property

#End Region

#Region "Protected Internal"

   ''' <summary>
   ''' Unfiltered list, including sites the principal cannot see; used to save, create and remove
   ''' entries.
   ''' </summary>
   Protected Friend ReadOnly Property LoadedSettingsBySite() As CredentialSettingsBySiteList
      Get
         InitializeCredentialSettingsBySite()
         Return _settingsBySite
      End Get
   End Property

#End Region

#Region "Private"

   ''' <summary>
   ''' Creates the full list once and subscribes the three handlers. The filtered collection is
   ''' seeded once from the entries that pass EnrolledSitesFilter; after that the sync routines
   ''' change it.
   ''' </summary>
   Private Sub InitializeCredentialSettingsBySite()
      If _settingsBySite Is Nothing Then
         _settingsBySite = New CredentialSettingsBySiteList(Me)
         AddHandler _settingsBySite.CredentialSettingsBySiteUnMarkedForDeletionEvent, AddressOf UnMarkedForDeletionHandler
         AddHandler _settingsBySite.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
         AddHandler _settingsBySite.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
      End If

      If _filtedSettingsBySite Is Nothing Then _filtedSettingsBySite = New MTObservableCollection(Of CredentialSettingsBySite)((From csbs In _settingsBySite Where ValvivioPrincipal.EnrolledSitesFilter(csbs) Select csbs))

   End Sub

   ''' <summary>
   ''' This function will ensure that current enrolled sites are fresh and up to date
   ''' </summary>
   Friend Sub RefreshSites()
      ' There is nothing to sync until both lists exist. IsRefreshing stays true for the whole
      ' run, and ChildCollectionChangedHandler does not mark the credential modified while it is
      ' set.
      If _filtedSettingsBySite Is Nothing OrElse _settingsBySite Is Nothing Then Return
      IsRefreshing = True
      Dim EnrolledSitesToRemove As List(Of CredentialSettingsBySite) = New List(Of CredentialSettingsBySite)
      ' Entries that fail the filter are gathered first and removed afterwards, so the collection
      ' is not edited while it is enumerated.
      For Each csbs As CredentialSettingsBySite In _filtedSettingsBySite.ToList
         If ValvivioPrincipal.EnrolledSitesFilter(csbs) = False Then EnrolledSitesToRemove.Add(csbs)
      Next

      For Each csbs As CredentialSettingsBySite In EnrolledSitesToRemove

         Dim tmpID As Guid = If(csbs.Site IsNot Nothing, csbs.Site.ID, Guid.Empty)

         If Object.Equals(tmpID, Guid.Empty) OrElse _filtedSettingsBySite.FirstOrDefault(Function(x As CredentialSettingsBySite) x.Site IsNot Nothing AndAlso Object.Equals(x.Site.ID, tmpID)) IsNot Nothing Then

            ' A failed removal is swallowed so the rest of the list is still processed.
            Try
               _filtedSettingsBySite.Remove(csbs)
            Catch ex As Exception
               'Exception should never be expected
            End Try

         End If

      Next

      ' Second pass: entries of the full list that now pass the filter and are absent get added.
      For Each csbs As CredentialSettingsBySite In _settingsBySite
         If ValvivioPrincipal.EnrolledSitesFilter(csbs) AndAlso Not _filtedSettingsBySite.Contains(csbs) Then _filtedSettingsBySite.Add(csbs)
      Next

      IsRefreshing = False
   End Sub

   ''' <summary>
   ''' Two-pass sync of the filtered collection. Pass one removes entries that fail the filter or
   ''' are no longer in the full list, such as a site added and then rolled back by RejectChanges;
   ''' ToList takes a snapshot so removal is allowed during the loop. Pass two adds entries of the
   ''' full list that pass and are absent.
   ''' </summary>
   Private Sub FilterCredentialSitesAccordingToUser()
      For Each csbs In _filtedSettingsBySite.ToList
         If ValvivioPrincipal.EnrolledSitesFilter(csbs) Then
            If Not _settingsBySite.Contains(csbs) Then _filtedSettingsBySite.Remove(csbs)
         Else
            If _filtedSettingsBySite.Contains(csbs) Then _filtedSettingsBySite.Remove(csbs)
         End If
      Next

      For Each csbs In _settingsBySite
         If ValvivioPrincipal.EnrolledSitesFilter(csbs) Then
            If Not _filtedSettingsBySite.Contains(csbs) Then _filtedSettingsBySite.Add(csbs)
         Else
            If _filtedSettingsBySite.Contains(csbs) Then _filtedSettingsBySite.Remove(csbs)
         End If
      Next
   End Sub

#End Region

   ''' <summary>
   ''' Falls back to the card number when no description is stored, where Description returns
   ''' Nothing instead; both read the "Name" column.
   ''' </summary>
   Public Overloads ReadOnly Property Name() As String
      Get
         If IsDBNull(_row.Item("Name")) Then Return CardNumber
         Return CStr(_row.Item("Name"))
      End Get
   End Property

   ''' <summary>
   ''' The credential as lists and messages show it (see ToString): the card number, with the
   ''' description when there is one.
   ''' </summary>
   Public ReadOnly Property DisplayName() As String
      Get
         Return ToString()
      End Get
   End Property

   ''' <summary>
   ''' The StringLength attribute limits descriptions to 50 characters, and ValidateProperty applies
   ''' it before anything is written. Blank or whitespace text is stored as DBNull, so Name and
   ''' ToString fall back to the card number.
   ''' </summary>
   <StringLength(50, ErrorMessageResourceName:="LengthCredentialDescription", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), DataMember(Name:="Description", EmitDefaultValue:=False, Order:=3)> _
   Public Overloads Property Description() As String
      Get
         If IsDBNull(_row.Item("Name")) Then Return Nothing
         Return CStr(_row.Item("Name"))
      End Get
      Set(ByVal value As String)
         Validator.ValidateProperty(value, NameValidationContext)

         _propertyHistory.Add("Description", Description, Me, True)
         If String.IsNullOrWhiteSpace(value) Then
            _row.Item("Name") = DBNull.Value
         Else
            _row.Item("Name") = value
         End If
         _wasModified = True
         OnPropertyChanged(NameEventArgs)
      End Set
   End Property

   ''' <summary>
   ''' Besides the row value, _updateCredential is raised so Save sends communication rows for the
   ''' change.
   ''' </summary>
   <DataMember(Name:="IsActive", Order:=4)> _
   Public Property IsActive() As Boolean
      Get
         Return CType(_row.Item("IsActive"), Boolean)
      End Get
      Set(ByVal value As Boolean)
         _propertyHistory.Add("IsActive", IsActive, Me, True)
         _row.Item("IsActive") = value
         _wasModified = True
         _updateCredential = True
         OnPropertyChanged(IsActiveEventArgs)
      End Set
   End Property

   ''' <summary>
   ''' Error text for one property, empty when valid. Validate calls it for CardNumber and
   ''' PINNumber, and other names go to the base class. The annotation checks come first, each
   ''' message on its own line, and the business checks run only if those pass.
   ''' </summary>
   Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
      Get
         Dim result As String = String.Empty

         Select Case propertyName
            Case "CardNumber"
               Try
                  Dim errors As New List(Of ValidationResult)()
                  Dim vc As New ValidationContext(Me, Nothing, Nothing)
                  vc.MemberName = propertyName
                  ' CallByName reads the property through its getter; an ArgumentException, as for
                  ' an unknown property, leaves result empty.
                  Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, errors)

                  If errors.Count > 0 Then
                     Dim message As New StringBuilder()
                     For Each e In errors
                        message.AppendLine(e.ErrorMessage)
                     Next
                     result = message.ToString()
                  End If
               Catch ex As ArgumentException
                  ' In case validate a property that doesn't exist
               End Try
               If String.IsNullOrEmpty(result) Then

                  ' The stored number is copied into a local because ValidateCardNumber takes it
                  ' ByRef and would pad it; the row itself stays untouched.
                  Dim currentNumber As String = If(IsDBNull(_row.Item("Number")), String.Empty, CStr(_row.Item("Number")))

                  Dim errors As List(Of ValidationException) = ValidateCardNumber(currentNumber)

                  ' Only the first business error is shown.
                  If errors.Count > 0 Then result = errors.Item(0).Message
               End If

            Case "PINNumber"
               Try
                  Dim errors As New List(Of ValidationResult)()
                  Dim vc As New ValidationContext(Me, Nothing, Nothing)
                  vc.MemberName = propertyName
                  Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, errors)

                  If errors.Count > 0 Then
                     Dim message As New StringBuilder()
                     For Each e In errors
                        message.AppendLine(e.ErrorMessage)
                     Next
                     result = message.ToString()
                  End If
               Catch ex As ArgumentException
                  ' In case validate a property that doesn't exist
               End Try
               If String.IsNullOrEmpty(result) Then

                  ' Business checks on the stored PIN. Later checks overwrite result, so when
                  ' several fail the message shown follows this precedence, highest first:
                  ' EPlexPINRequired, RequiredPIN, master PIN, PIN count limit, duplicate.
                  If _row.Item("PIN") > 0 And Not ApplicationSettings.AppSettings.DuplicatePINSEnabled Then
                     If Valvivio.DAL.Credential.PINExists(CInt(_row.Item("PIN")), ID, (From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) OrElse _
                        CType(Parent, Person).Credentials.FirstOrDefault(Function(c As Credential) c.PINNumber = _row.Item("PIN") AndAlso c.ID <> ID) IsNot Nothing Then

                        ' A new credential whose PIN the user never set gets a fresh PIN instead
                        ' of an error, so reading this indexer can change the PIN.
                        If IsNew AndAlso Not _pinModifiedByUser AndAlso ApplicationSettings.AppSettings.AutoGeneratePIN Then
                           GeneratePIN()
                        Else
                           result = Utils.GetDataValidationResource("PINAlreadyUsed")
                        End If
                     End If
                     If IsNew OrElse _row.Item("PIN", DataRowVersion.Original) = 0 Then 'Only run this validation if the PIN is getting set. During an update we don't want to restrict it from updating if it already has a PIN. We've decided the usability advantages outweigh the disadvantages of having the possibility of a person having more than MAX PINs
                        'We only run this because a user could be ignoring the proper "PIN out of range" Error message and running down this path

                        If _row.Item("PIN") <> 0 AndAlso Valvivio.DAL.Credential.ReachedMaxNumberOfPINs((From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) Then result = Utils.GetDataValidationResource("PINMaxCountReached") 'Added this additional test because the NO-PIN error was overriding the max PINS error
                     End If
                  End If

                  ' Master PINs are refused even when duplicates are enabled.
                  If _row.Item("PIN") > 0 AndAlso Valvivio.DAL.Site.IsMasterPIN(CInt(_row.Item("PIN")), (From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) Then result = Utils.GetDataValidationResource("PINAlreadyUsed")

                  ' Zero is refused for PINOnly credentials or in Symelor integrated mode, as in
                  ' the setter.
                  If _row.Item("PIN") = 0 AndAlso (Type = Enums.CredentialType.PINOnly OrElse ApplicationSettings.AppSettings.SymelorIntegratedMode) Then result = Utils.GetDataValidationResource("RequiredPIN")
                  ' A PIN is also required when the person's type uses EPlex and any visible site
                  ' has an EPlex group assigned. The grouping only feeds the count, which is above
                  ' zero exactly when such a group exists.
                  If _row.Item("PIN") = 0 AndAlso CType(Parent, Person).Type.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed AndAlso _
                     (From csbs In Me.SettingsBySite
                        From csg In csbs.AssignedGroups.Where(Function(x) x.IsEPlex)
                        Group csg By csg Into grp = Group
                        Select grp).Count > 0 Then
                     result = Utils.GetDataValidationResource("EPlexPINRequired")
                  End If
               End If

            Case Else
               ' Maintain base functionality
               result = MyBase.Item(propertyName)
         End Select

         Return result
      End Get
   End Property

   ''' <summary>
   ''' Deleted column; the constructors for new credentials set it to False.
   ''' </summary>
   Public ReadOnly Property IsDeleted() As Boolean
      Get
         Return DirectCast(_row.Item("Deleted"), Boolean)
      End Get
   End Property

   ''' <summary>
   ''' Settable only on a new MobileBLE credential, with a key the DAL does not already hold;
   ''' otherwise it throws InvalidOperationException. Nothing when the column is DBNull.
   ''' </summary>
   Public Property RegistrationKey() As String
      Get
         If IsDBNull(_row.Item("RegistrationKey")) Then Return Nothing
         Return CStr(_row.Item("RegistrationKey"))
      End Get
      Set(ByVal value As String)
         If Type <> Enums.CredentialType.MobileBLE OrElse Not IsNew OrElse DAL.Credential.RegistrationKeyExists(value) Then Throw New InvalidOperationException
         _propertyHistory.Add("RegistrationKey", RegistrationKey, Me, True)
         _row.Item("RegistrationKey") = value
         _wasModified = True
         OnPropertyChanged(RegistrationKeyEventArgs)
      End Set
   End Property

#End Region

#Region "Constructors"

   ''' <summary>
   ''' Wraps an existing row with no parent; only CredentialUpdated is subscribed, so deletion
   ''' notices are not received.
   ''' </summary>
   Protected Friend Sub New(ByVal row As DataRow)
      MyBase.New(row)
      AddHandler Valvivio.DAL.Credential.CredentialUpdated, AddressOf CredentialUpdated
   End Sub

   ''' <summary>
   ''' Wraps an existing row under a Person and listens for both database notices about this
   ''' credential.
   ''' </summary>
   Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Person)
      MyBase.New(row, parent)
      AddHandler Valvivio.DAL.Credential.ModifiedCredentialRemoved, AddressOf ModifiedRowDeleted
      AddHandler Valvivio.DAL.Credential.CredentialUpdated, AddressOf CredentialUpdated
   End Sub

   ''' <summary>
   ''' Starts from DAL.Credential.Create for the given type. Corporate types get Number prefilled
   ''' with ".CorporateID-" under the same CorporateID conditions that ConstructCardNumber applies,
   ''' so only the card part remains to be entered.
   ''' </summary>
   Protected Friend Sub New(ByVal parent As Person, ByVal type As Enums.CredentialType)
      MyBase.New(DAL.Credential.Create, parent)

      If (((type = Enums.CredentialType.Corporate1000 AndAlso Not String.IsNullOrWhiteSpace(ApplicationSettings.AppSettings.CorporateID) AndAlso Integer.Parse(ApplicationSettings.AppSettings.CorporateID, Globalization.NumberStyles.AllowHexSpecifier) <= &HFFFF)) OrElse type = Enums.CredentialType.Corporate100048 AndAlso Not String.IsNullOrWhiteSpace(ApplicationSettings.AppSettings.CorporateID)) Then
          _row.Item("Number") = String.Format(".{0}-", ApplicationSettings.AppSettings.CorporateID)
      End If

      _row.Item("Type") = type
      _row.Item("Deleted") = False
      _row.Item("IsActive") = True

      ' Auto-enrols the credential in every working site where the person is already enrolled. The
      ' three handlers are detached during the loop, so AddToSite's entries do not also pass
      ' through ChildCollectionChangedHandler; AddToSite queues the communication rows itself.
      ' Sites that AddToSite refuses with InvalidOperationException are skipped.
      If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.AutoEnrollCredToAllPersonsSites Then
         InitializeCredentialSettingsBySite()

         If _settingsBySite IsNot Nothing Then
            RemoveHandler _settingsBySite.CredentialSettingsBySiteUnMarkedForDeletionEvent, AddressOf UnMarkedForDeletionHandler
            RemoveHandler _settingsBySite.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            RemoveHandler _settingsBySite.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
         End If

         For Each s In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            If parent.EnrolledSites.FirstOrDefault(Function(es As PersonSettingsBySite) Object.Equals(es.Site, s)) IsNot Nothing Then
               Try
                  AddToSite(s)
               Catch ex As InvalidOperationException
               End Try
            End If
         Next

         If _settingsBySite IsNot Nothing Then
            AddHandler _settingsBySite.CredentialSettingsBySiteUnMarkedForDeletionEvent, AddressOf UnMarkedForDeletionHandler
            AddHandler _settingsBySite.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler _settingsBySite.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
         End If
      End If

      ' Runs after enrolment, so the PIN checks, which are scoped to the credential's sites, see
      ' those sites.
      ConstructPIN()

      AddHandler Valvivio.DAL.Credential.ModifiedCredentialRemoved, AddressOf ModifiedRowDeleted
      AddHandler Valvivio.DAL.Credential.CredentialUpdated, AddressOf CredentialUpdated

   End Sub

   ''' <summary>
   ''' Type is always Valvivio, and the number and PIN are stored as given, without validation.
   ''' </summary>
   Protected Friend Sub New(ByVal cardNumber As UInt32, ByVal pin As Integer, ByVal parent As Person)
      ' No PIN is generated here, the site handlers stay attached during enrolment, and only
      ' ModifiedCredentialRemoved is subscribed.
      MyBase.New(DAL.Credential.Create, parent)

      _row.Item("Number") = cardNumber
      _row.Item("PIN") = pin
      _row.Item("Type") = Enums.CredentialType.Valvivio
      _row.Item("Deleted") = False
      _row.Item("IsActive") = True

      If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.AutoEnrollCredToAllPersonsSites Then
         For Each s In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            If parent.EnrolledSites.FirstOrDefault(Function(es As PersonSettingsBySite) Object.Equals(es.Site, s)) IsNot Nothing Then
               Try
                  AddToSite(s)
               Catch ex As InvalidOperationException
               End Try
            End If
         Next
      End If

      AddHandler Valvivio.DAL.Credential.ModifiedCredentialRemoved, AddressOf ModifiedRowDeleted
   End Sub

   ''' <summary>
   ''' Copy under the same Person with a new type, used by CloneAs. IsActive, SecurityLevel and the
   ''' visible site settings are copied. The card number is not, apart from the corporate prefix,
   ''' and a fresh PIN is generated.
   ''' </summary>
   Private Sub New(ByVal credential As Credential, ByVal type As Enums.CredentialType)
      MyBase.New(DAL.Credential.Create, credential.Person)

      If (((type = Enums.CredentialType.Corporate1000 AndAlso Not String.IsNullOrWhiteSpace(ApplicationSettings.AppSettings.CorporateID) AndAlso Integer.Parse(ApplicationSettings.AppSettings.CorporateID, Globalization.NumberStyles.AllowHexSpecifier) <= &HFFFF)) OrElse type = Enums.CredentialType.Corporate100048 AndAlso Not String.IsNullOrWhiteSpace(ApplicationSettings.AppSettings.CorporateID)) Then
         _row.Item("Number") = String.Format(".{0}-", ApplicationSettings.AppSettings.CorporateID)
      End If

      _row.Item("Type") = type
      _row.Item("IsActive") = credential.IsActive
      _row.Item("SecurityLevel") = credential._row.Item("SecurityLevel")       'Can be reformatted as more properties are added in the future.
      _row.Item("Deleted") = False

      For Each csbs In credential.SettingsBySite
         Try

            ' Entries without a Site, or whose site fails the filter, are not copied; a copy
            ' refused with InvalidOperationException is skipped.
            If csbs.Site IsNot Nothing AndAlso ValvivioPrincipal.EnrolledSitesFilter(csbs.Site) Then
               Dim csbsCopy As CredentialSettingsBySite = LoadedSettingsBySite.Create(Me, csbs)

               If csbsCopy IsNot Nothing Then _filtedSettingsBySite.Add(csbsCopy)

            End If

         Catch ex As InvalidOperationException

         End Try
      Next

      ConstructPIN()

      AddHandler Valvivio.DAL.Credential.ModifiedCredentialRemoved, AddressOf ModifiedRowDeleted

   End Sub
#End Region

   ''' <summary>
   ''' Resets the PIN to 0, then generates one when forced or when AutoGeneratePIN is on, unless
   ''' duplicates are disabled and the site PIN limit is reached. Candidates from Crypto.GeneratePIN
   ''' are drawn until one is not a master PIN and, with duplicates disabled, is not used in the
   ''' database or by the person's other credentials. The winner goes through the PINNumber setter,
   ''' so all its checks apply and may throw. When generation is skipped the PIN stays 0.
   ''' </summary>
   Private Sub ConstructPIN(Optional ByVal Generate As Boolean = False)
      _row.Item("PIN") = 0

      If ApplicationSettings.AppSettings IsNot Nothing AndAlso (Generate OrElse ApplicationSettings.AppSettings.AutoGeneratePIN) AndAlso _
         Not (Not ApplicationSettings.AppSettings.DuplicatePINSEnabled AndAlso _
         Valvivio.DAL.Credential.ReachedMaxNumberOfPINs((From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList)) Then

         While _row.Item("PIN") = 0
            Dim tmp As Integer
            tmp = Crypto.GeneratePIN

            If Valvivio.DAL.Site.IsMasterPIN(tmp, (From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) Then Continue While
            If (ApplicationSettings.AppSettings.DuplicatePINSEnabled) OrElse (Not Valvivio.DAL.Credential.PINExists(tmp, ID, (From s In SettingsBySite Where Not s.MarkedForDeletion Select s.Site.ID).ToList) AndAlso _
               CType(Parent, Person).Credentials.FirstOrDefault(Function(c As Credential) c.PINNumber = tmp AndAlso c.ID <> ID) Is Nothing) Then PINNumber = tmp

         End While
         ' The setter marked the PIN as set by the user; clearing the flag lets the indexer
         ' regenerate it later.
         _pinModifiedByUser = False
      End If
   End Sub

   ''' <summary>
   ''' The site must be in the principal's working Sites, otherwise it throws ArgumentException. The
   ''' entry is created in the full list and mirrored into the visible one if new, and
   ''' AddedToSiteEvent is raised even when Create returns Nothing. The site's pending communication
   ''' rows are then replaced with "N" rows for a new credential or "U" rows for a saved one.
   ''' </summary>
   Public Function AddToSite(ByVal site As Site) As CredentialSettingsBySite
      If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site) Then Throw New ArgumentException("You must be working with the site that you are adding the credential to.", "site")

      InitializeCredentialSettingsBySite()
      Dim sbs As CredentialSettingsBySite = LoadedSettingsBySite.Create(site)

      If sbs IsNot Nothing AndAlso Not _filtedSettingsBySite.Contains(sbs) Then
         _filtedSettingsBySite.Add(sbs)
         _wasModified = True
      End If

      RaiseEvent AddedToSiteEvent(Me, site)

      'Check to see if the communication rows for this credential occur in this site. If they do exist, then it's not a new site, so we don't need a communication row
      _CommsCredentialRows.RemoveAll(Function(x) Object.Equals(x.Item("Site_ID"), site.ID))


      For Each r As DataRow In DAL.ServerPackage.CredentialPackages(Me, site, If(IsNew, "N", "U"))
         _CommsCredentialRows.Add(r)
      Next


      Return sbs
   End Function

   ''' <summary>
   ''' Mirror of AddToSite: the site's pending rows are replaced with "D" rows, the entry leaves
   ''' both lists, and the credential is marked modified. The result is whatever the full list's
   ''' Remove returns.
   ''' </summary>
   Public Function RemoveFromSite(ByVal site As Site) As Object
      If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site) Then Throw New ArgumentException("You must be working with the site that you are removing the credential from.", "site")

      _CommsCredentialRows.RemoveAll(Function(x) Object.Equals(x.Item("Site_ID"), site.ID))

      For Each r As DataRow In DAL.ServerPackage.CredentialPackages(Me, site, "D")
         _CommsCredentialRows.Add(r)
      Next

      Dim removedSettingsBySite = LoadedSettingsBySite.Remove(site)
      Dim settingsBySite As CredentialSettingsBySite = _filtedSettingsBySite.FirstOrDefault(Function(x As CredentialSettingsBySite)
                                                                                               Return x.Site IsNot Nothing AndAlso x.Site.Equals(site)
                                                                                            End Function)

      If settingsBySite IsNot Nothing Then _filtedSettingsBySite.Remove(settingsBySite)

      _wasModified = True
      Return removedSettingsBySite

   End Function

   ''' <summary>
   ''' Searches the full list, so sites hidden from the principal count, but entries marked for
   ''' deletion do not. Each entry is compared with its own Equals against the Site.
   ''' </summary>
   Public Function HasSettingsForSite(ByVal site As Site) As Boolean
      For Each csbs As CredentialSettingsBySite In LoadedSettingsBySite
         If csbs.Equals(site) AndAlso Not csbs.MarkedForDeletion Then Return True
      Next

      Return False
   End Function

   ''' <summary>
   ''' Searches only the visible list and, unlike HasSettingsForSite, also returns entries marked
   ''' for deletion.
   ''' </summary>
   Public Function GetSettingsForSite(ByVal site As Site) As CredentialSettingsBySite
      For Each csbs As CredentialSettingsBySite In SettingsBySite
         If csbs.Equals(site) Then Return csbs
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Row-only save: the history, communication rows and site settings are not written.
   ''' </summary>
   Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction)
      If WasModified = False Then Return
      DAL.Credential.Save(_row, transaction)
   End Sub

   ''' <summary>
   ''' Full save inside the caller's transaction, in this order: PreSave, the system transaction
   ''' from the property history when the row has changes, the communication rows when neither the
   ''' person nor the credential is deleted, the credential row, then the site settings. It is
   ''' skipped only when nothing changed and no upload was asked for. A repeated Save before
   ''' AcceptChanges rejects the earlier system transaction and builds a new one.
   ''' </summary>
   Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction, ByVal uploadCredential As Boolean)
      If Not WasModified AndAlso Not uploadCredential Then Return

      MyBase.PreSave()

      If _row.RowState <> DataRowState.Unchanged Then
         Dim transactionType As Enums.SystemTransactionType = Nothing

         ' A Detached row has never been added to a table, so it is recorded as Created; any other
         ' changed state is recorded as Updated.
         If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
         Else
            transactionType = Enums.SystemTransactionType.Updated
         End If

         If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

         ' When there is any history entry, DBNull entries for CardNumber, PINNumber, Type and
         ' Description are appended before the transaction is built from it.
         If _propertyHistory.Count > 0 Then
            _propertyHistory.Add("CardNumber", DBNull.Value, Me, True)
            _propertyHistory.Add("PINNumber", DBNull.Value, Me, True, "", False)
            _propertyHistory.Add("Type", DBNull.Value, Me, True)
            _propertyHistory.Add("Description", DBNull.Value, Me, True)
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing)
            _savedSystemTransaction.Save(transaction)
         End If

      End If

      Dim currentComRow As DataRow
      Dim matchedRows As Integer

      If Not CType(Parent, Person).IsDeleted AndAlso Not IsDeleted Then
         ' Visible sites with no queued rows get fresh "N" or "U" rows; sites that already have
         ' rows keep them.
         If _updateCredential OrElse uploadCredential Then
            For Each csbs In SettingsBySite
               If ValvivioPrincipal.EnrolledSitesFilter(csbs) AndAlso csbs.Site IsNot Nothing Then

                  Dim tmpSiteId As Guid = csbs.Site.ID

                  matchedRows = _CommsCredentialRows.FindAll(Function(x) CType(x.Item("Site_ID"), Guid) = tmpSiteId).Count

                  If matchedRows < 1 Then
                     _CommsCredentialRows.RemoveAll(Function(x) Object.Equals(x.Item("Site_ID"), tmpSiteId))

                     For Each currentComRow In DAL.ServerPackage.CredentialPackages(Me, csbs.Site, If(IsNew, "N", "U"))
                        _CommsCredentialRows.Add(currentComRow)
                     Next

                  End If

               End If

            Next
         End If

         ' Every queued row, including "D" rows for removed sites, is added and saved in the same
         ' transaction before the credential row.
         For Each row As DataRow In _CommsCredentialRows
            DAL.ServerPackage.Add(row)
            DAL.ServerPackage.Save(row, transaction)
         Next
      End If

      ' The credential row is saved even when the person or the credential is deleted; only the
      ' communication rows are skipped then.
      DAL.Credential.Save(_row, transaction)

      LoadedSettingsBySite.Save(transaction)

   End Sub

   ''' <summary>
   ''' Settles a completed save. The row and the site list accept their changes, the history and
   ''' saved transaction are cleared, queued communication rows other than Detached ones are
   ''' accepted in the package store, and every pending flag is reset.
   ''' </summary>
   Friend Overloads Sub AcceptChanges()
      ' Push changed data into DataRow
      ' Change row state to Unchanged
      _row.AcceptChanges()
      _rowWasDeletedInDatabase = False
      If Not _settingsBySite Is Nothing Then _settingsBySite.AcceptChanges()

      _propertyHistory.Clear()
      If _savedSystemTransaction IsNot Nothing Then
         _savedSystemTransaction.AcceptChanges()
         _savedSystemTransaction = Nothing
      End If

      For Each r In _CommsCredentialRows.Where(Function(x) Not x.RowState = DataRowState.Detached)
         DAL.ServerPackage.AcceptChanges(r)
      Next

      If _validationErrors IsNot Nothing Then
         _validationErrors.Clear()
         _validationErrors = Nothing
      End If

      _CommsCredentialRows.Clear()
      _pinModifiedByUser = False
      _updateCredential = False
      _wasModified = False
   End Sub

   ''' <summary>
   ''' Rolls back to the last accepted state. The three handlers are detached while the site list
   ''' rolls back, so its change events neither mark the credential modified nor queue communication
   ''' rows; they are attached again at the end.
   ''' </summary>
   Public Overrides Sub RejectChanges()
      ' If rows a Detached (deleted) or Unchanged, RejectChanges will throw exception so this check is necessary
      ' If Detached, row has been removed - if Unchanged there are no changes on row to reject

      If Not _settingsBySite Is Nothing Then
         RemoveHandler _settingsBySite.CredentialSettingsBySiteUnMarkedForDeletionEvent, AddressOf UnMarkedForDeletionHandler
         RemoveHandler _settingsBySite.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
         RemoveHandler _settingsBySite.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
      End If

      If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
         _row.RejectChanges()

         ' Notifications are sent only here, because an Unchanged or Detached row had no values to
         ' roll back.
         RaisePropertyChangedEvents()

      End If

      ' After the full list rolls back, the visible collection is resynced so that sites added
      ' since the last accept disappear from it.
      If Not _settingsBySite Is Nothing Then _settingsBySite.RejectChanges()
      If Not _filtedSettingsBySite Is Nothing Then

         FilterCredentialSitesAccordingToUser()

      End If

      _propertyHistory.Clear()
      If _savedSystemTransaction IsNot Nothing Then
         _savedSystemTransaction.RejectChanges()
         _savedSystemTransaction = Nothing
      End If

      ' All queued rows, Detached ones included, are rolled back in the package store before the
      ' list is cleared.
      For Each r In _CommsCredentialRows
         DAL.ServerPackage.RejectChanges(r)
      Next

      If _validationErrors IsNot Nothing Then
         _validationErrors.Clear()
         _validationErrors = Nothing
      End If

      _CommsCredentialRows.Clear()

      _pinModifiedByUser = False
      _updateCredential = False
      _wasModified = False

      If Not _settingsBySite Is Nothing Then
         AddHandler _settingsBySite.CredentialSettingsBySiteUnMarkedForDeletionEvent, AddressOf UnMarkedForDeletionHandler
         AddHandler _settingsBySite.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
         AddHandler _settingsBySite.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
      End If
   End Sub

   ''' <summary>
   ''' Takes in newer database data. Notifications go out first if the row changed, then the site
   ''' list refreshes, all under IsRefreshing. Without keepChanges, local edits are then discarded
   ''' by RejectChanges after IsRefreshing is cleared.
   ''' </summary>
   Friend Overloads Sub Refresh(ByVal keepChanges As Boolean, ByVal previousMaxRowVersion As Long)
      IsRefreshing = True

      CheckForChanges(previousMaxRowVersion)

      If Not _settingsBySite Is Nothing Then _settingsBySite.Refresh(keepChanges)

      IsRefreshing = False
      If Not keepChanges Then RejectChanges()
   End Sub

   Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
      ' Notifies only when the row's version is newer than the caller's previous maximum, e.g. 42
      ' against 40, but not 40 against 40.
      If OriginalRowVersion > previousMaxRowVersion Then RaisePropertyChangedEvents()
   End Sub

   Protected Overrides Sub RaisePropertyChangedEvents()
      OnPropertyChanged(CardNumberEventArgs)
      OnPropertyChanged(PINEventArgs)
      OnPropertyChanged(NameEventArgs)
      OnPropertyChanged(IsActiveEventArgs)
      OnPropertyChanged(New PropertyChangedEventArgs("IsNew"))
   End Sub

   ''' <summary>
   ''' Marks the credential modified so Save(transaction) does not skip the deletion.
   ''' </summary>
   Protected Friend Overrides Sub Delete()
      _wasModified = True
      DAL.Credential.Delete(_row)
   End Sub

   ''' <summary>
   ''' Gives ".012-00345 - Front door" when a description exists, the bare number without one, and
   ''' the resource text named Credential when neither is stored.
   ''' </summary>
   Public Overrides Function ToString() As String
      If String.IsNullOrEmpty(Description) Then
         If Not String.IsNullOrEmpty(CardNumber) Then
            Return CardNumber
         Else
            Return Utils.GetResource("Credential")
         End If
      Else
         Return String.Format("{0} - {1}", CardNumber, Description)
      End If
   End Function

   ''' <summary>
   ''' Collects errors into the caller's list: base checks, the site list if loaded, the card number
   ''' except for PINOnly, then the PIN. The result is True only when the list is empty, counting
   ''' errors the caller put there before. Reading Item("PINNumber") may regenerate a new
   ''' credential's PIN.
   ''' </summary>
   Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
      MyBase.Validate(validationErrors)

      If Not _settingsBySite Is Nothing Then _settingsBySite.Validate(validationErrors)

      Dim error_text As String

      If Not Type = Enums.CredentialType.PINOnly Then
         error_text = Item("CardNumber")
         If Not String.IsNullOrEmpty(error_text) Then validationErrors.Add(New ValvivioValidationError(Me, New String() {"CardNumber"}, error_text))
      End If

      error_text = Item("PINNumber")
      If Not String.IsNullOrEmpty(error_text) Then validationErrors.Add(New ValvivioValidationError(Me, New String() {"PINNumber"}, error_text))

      Return (validationErrors.Count = 0)
   End Function

   ''' <summary>
   ''' Copy with another type; the private constructor decides what is carried over.
   ''' </summary>
   Friend Function CloneAs(ByVal type As Enums.CredentialType) As Credential
      Return New Credential(Me, type)
   End Function

#Region "EventHandlers"

   ''' <summary>
   ''' Handles the DAL notice that a credential was deleted. Only the matching ID reacts: it latches
   ''' the deleted flag and tells each loaded site entry.
   ''' </summary>
   Private Sub ModifiedRowDeleted(ByVal CredID As Guid)
      If Object.Equals(ID, CredID) Then
         _rowWasDeletedInDatabase = True
         If Not _settingsBySite Is Nothing Then
            For Each csbs As CredentialSettingsBySite In _settingsBySite
               csbs.CredModifiedDeleted()
            Next
         End If
      End If
   End Sub

#End Region

#Region "Static Functions"

   ''' <summary>
   ''' Turns a stored raw hex value back into display text. The value is parsed as one hex number
   ''' and split by shifts and masks per type. Example for Valvivio: "C0159" gives p = &amp;HC0159,
   ''' batch (p &gt;&gt; 16) And &amp;HFF = 12 and number p And &amp;HFFFF = 345, so ".012-00345".
   ''' The mask also drops a "384" prefix, as in "3840C0159". The 17-byte type, and types with no
   ''' layout here such as LargeCardHex, come back unchanged.
   ''' </summary>
   Public Shared Function RawHexToFormattedCredential(ByVal raw As String, ByVal type As Enums.CredentialType) As String
      Dim p As UInt64
      Select Case type
         Case Enums.CredentialType.SymelorIntegratedCredential17Byte
            Return raw
         Case Else
            p = CULng(String.Format("&H{0}", raw))
      End Select

      Select Case type
         Case Enums.CredentialType.Valvivio, Enums.CredentialType.Standard26
            Return String.Format(".{0:D3}-{1:D5}", CLng(p >> 16) And &HFF, CLng(p) And &HFFFF)
         Case Enums.CredentialType.Corporate1000
            ' Corporate1000 prints the 16-bit batch as four hex digits and the 20-bit number in
            ' decimal.
            Return String.Format(".{0:X4}-{1:D7}", CLng(p >> 20) And &HFFFF, CLng(p) And &HFFFFF)
         Case Enums.CredentialType.Corporate100048
            Return String.Format(".{0:X6}-{1:D7}", CLng(p >> 23) And &H3FFFFF, CLng(p) And &H7FFFFF)
         Case Enums.CredentialType.LargeCardDecimal
            Return String.Format(".{0}", p)
         Case Enums.CredentialType.H10304
            Return String.Format(".{0:D5}-{1:D6}", CLng(p >> 19) And &HFFFF, CLng(p) And &H7FFFF)
         Case Enums.CredentialType.OEM20Bit
            Return String.Format(".{0:D8}-{1:D7}", CLng(p >> 20) And &HFFFFFF, CLng(p) And &HFFFFF)
         Case Enums.CredentialType.OEM24Bit
            Return String.Format(".{0:D8}-{1:D8}", CLng(p >> 24) And &HFFFFFF, CLng(p) And &HFFFFFF)

         Case Else
            Return raw
      End Select

   End Function

   ''' <summary>
   ''' Reverses an EPlex hex value read as one hex number. For parity-carrying types, the top parity
   ''' bits are masked off and the trailing parity bit is shifted out before the same split as
   ''' RawHexToFormattedCredential; for Valvivio, (p And &amp;H1FFFFFF) &gt;&gt; 1 leaves 24 bits.
   ''' </summary>
   Public Shared Function EplexHexToFormattedCredential(ByVal raw As String, ByVal type As Enums.CredentialType) As String
      Dim p As Long

      Select Case type
         Case Enums.CredentialType.SymelorIntegratedCredential17Byte
            Return raw
         Case Else
            p = CLng(String.Format("&H{0}", raw))
      End Select

      Select Case type
         Case Enums.CredentialType.Valvivio, Enums.CredentialType.Standard26
            p = (p And &H1FFFFFF) >> 1
            Return String.Format(".{0:D3}-{1:D5}", CLng(p >> 16) And &HFF, CLng(p) And &HFFFF)
         Case Enums.CredentialType.Corporate1000
            p = (p And &H1FFFFFFFF) >> 1
            Return String.Format(".{0:X4}-{1:D7}", CLng(p >> 20) And &HFFFF, CLng(p) And &HFFFFF)
         Case Enums.CredentialType.Corporate100048
            p = (p And &H3FFFFFFFFFFF) >> 1
            Return String.Format(".{0:X6}-{1:D7}", CLng(p >> 23) And &H3FFFFF, CLng(p) And &H7FFFFF)
         Case Enums.CredentialType.LargeCardDecimal
            Return String.Format(".{0}", p)
         Case Enums.CredentialType.H10304, Enums.CredentialType.H10302
            p = (p And &HFFFFFFFFF) >> 1
            If type = Enums.CredentialType.H10304 Then
               Return String.Format(".{0:D5}-{1:D6}", CLng(p >> 19) And &HFFFF, CLng(p) And &H7FFFF)
            Else
               ' H10302 comes back as the bare hex of its payload.
               Return Hex(p)
            End If
         Case Enums.CredentialType.OEM20Bit
            Return String.Format(".{0:D8}-{1:D7}", CLng(p >> 20) And &HFFFFFF, CLng(p) And &HFFFFF)
         Case Enums.CredentialType.OEM24Bit
            Return String.Format(".{0:D8}-{1:D8}", CLng(p >> 24) And &HFFFFFF, CLng(p) And &HFFFFFF)

         ' SymelorUID reverses the eight bytes of p and keeps the low 32 bits.
         Case Enums.CredentialType.SymelorUID
            Dim temp As Byte()
            temp = BitConverter.GetBytes(p)
            Array.Reverse(temp)
            Return Hex(BitConverter.ToInt64(temp, 0) And &HFFFFFFFFL)

         Case Else
            Return raw
      End Select

   End Function

   ''' <summary>
   ''' Encodes display text as hex for the HexNumber column, removing dots first. Example for
   ''' Valvivio ".012-00345": Hex of 12 is "C", and Hex of 345 padded to four digits is "0159",
   ''' giving "C0159", which is padded to "00000000000C0159". Most types end padded to 16 digits;
   ''' the 17-byte type pads to 34, and PINOnly returns its own 16-digit form.
   ''' </summary>
   Public Shared Function FormatCredentialToRawHex(ByVal Number As String, type As Enums.CredentialType) As String

      Number = Number.Replace(".", String.Empty)
      Dim RawHexNumber As String

      Select Case type
         Case Enums.CredentialType.Valvivio, Enums.CredentialType.MobileBLE
            RawHexNumber = Hex(Number.Split("-")(0)) & Hex(Number.Split("-")(1)).PadLeft(4, "0")
            ' In large card mode the value is widened to six digits and prefixed, giving
            ' "3840C0159" for the example above.
            If ApplicationSettings.AppSettings.LargeCardMode Then RawHexNumber = "384" & RawHexNumber.PadLeft(6, "0")

         Case Enums.CredentialType.Standard26
            RawHexNumber = Hex(Number.Split("-")(0)) & Hex(Number.Split("-")(1)).PadLeft(4, "0")

         Case Enums.CredentialType.Corporate1000
            ' The Corporate1000 batch is already hex text and is only uppercased; the number
            ' becomes five hex digits.
            RawHexNumber = Number.Split("-")(0).ToUpper() & Hex(Number.Split("-")(1)).PadLeft(5, "0")

         Case Enums.CredentialType.Corporate100048
            ' The batch is read as hex and shifted left 23 bits, then OR'd with the decimal
            ' number; e.g. batch "1" and number 5 give &H800005.
            Dim temp As Long = ((Long.Parse(Number.Split("-")(0), Globalization.NumberStyles.AllowHexSpecifier)) << 23)
            RawHexNumber = Hex(temp Or Long.Parse(Number.Split("-")(1)))

         Case Enums.CredentialType.LargeCardDecimal
            RawHexNumber = Hex(Number)

         Case Enums.CredentialType.H10304
            ' The decimal batch is shifted to bit 19 and combined by XOR with the number; e.g.
            ' ".00001-000002" gives &H80002.
            Dim tmp As UInt64 = Convert.ToUInt64(Hex(Number.Split("-")(1)), 16)
            RawHexNumber = Hex((tmp) Xor Convert.ToUInt64(Hex(CLng((Number.Split("-")(0))) << 19), 16))

         Case Enums.CredentialType.OEM20Bit
            ' OEM20Bit joins six hex digits of batch with five of number; OEM24Bit uses six and
            ' six.
            RawHexNumber = Hex(Number.Split("-")(0)).PadLeft(6, "0") & Hex(Number.Split("-")(1)).PadLeft(5, "0")


         Case Enums.CredentialType.OEM24Bit
            RawHexNumber = Hex(Number.Split("-")(0)).PadLeft(6, "0") & Hex(Number.Split("-")(1)).PadLeft(6, "0")
         Case Enums.CredentialType.SymelorIntegratedCredential17Byte
            RawHexNumber = Number
            Return RawHexNumber.PadLeft(34, "0")

         Case Enums.CredentialType.PINOnly
            ' The value's eight little-endian bytes get byte 5 set to 255 and are reversed into
            ' big-endian text, so PIN 1234 gives "0000FF00000004D2".
            Dim intNum = BitConverter.GetBytes(CLng("&H" & Hex(Number)))
            intNum(5) = 255
            Array.Reverse(intNum)
            Return BitConverter.ToString(intNum).Replace("-", String.Empty)


         Case Else
            RawHexNumber = Number
      End Select

      Return RawHexNumber.PadLeft(16, "0")
   End Function

   ''' <summary>
   ''' Builds the EPlex hex for the EPlexHexNumber column from display text with dots removed. For
   ''' Valvivio, Standard26, H10304 and H10302, set bits are counted in an upper and a lower range,
   ''' the value is shifted left one place, a leading bit is set when the upper count is odd, and
   ''' bit 0 is set when the lower count is even. The corporate types use three counts instead.
   ''' </summary>
   Public Shared Function FormatCredentialToEplexHex(ByVal number As String, ByVal type As Enums.CredentialType) As String
      number = number.Replace(".", String.Empty)

      Dim p As Long

      ' Each branch builds p as the card value with its parity bits. The shared return at the end
      ' writes p's eight bytes in little-endian order, least significant byte first, so p =
      ' &H2020002 becomes "0200020200000000". SymelorUID and PINOnly return their own strings.
      ' Types without a branch return an empty string, which callers store as DBNull.
      Select Case type
         'This function could most likely be simplified using equations for even parity and odd parity instead of looping through every
         'bit in the hex number.
         Case Enums.CredentialType.Valvivio, Enums.CredentialType.MobileBLE
            ' Valvivio and MobileBLE prefix "384" to a two-digit batch and a four-digit number,
            ' e.g. &H3840C0159 for ".012-00345"; ones counts set bits 17 to 33, and zeros counts
            ' set bits 0 to 16.
            p = ("&H" & "384" & Hex(number.Split("-")(0)).PadLeft(2, "0") & _
                  Hex(number.Split("-")(1)).PadLeft(4, "0"))

            Dim ones As Integer = 0
            Dim zeros As Integer = 0

            'Adding up the sum of the last half of the number (Begining at &H0000E0000000)
            For i As Integer = 0 To 16
               If ((p >> (i + 17)) And 1) <> 0 Then ones += 1
               If ((p >> (i)) And 1) <> 0 Then zeros += 1
            Next

            'Shifting the number one bit to the left
            p = p << 1

            'Setting the parity bit for the first 12 bits
            If (ones) Mod 2 > 0 Then
               p = p Or &H800000000
            End If

            'Setting the parity bit for the last 12 bits
            If (zeros) Mod 2 = 0 Then
               p = p Or &H1
            End If

         Case Enums.CredentialType.Standard26
            ' Example for ".012-00345": p = &HC0159. Bits 12 to 23 hold two ones, an even count,
            ' so bit 25 stays clear; bits 0 to 11 hold five, an odd count, so bit 0 stays clear.
            ' After the shift p = &H1802B2, written "B202180000000000".
            p = ("&H") & Hex(number.Split("-")(0)) & _
                  Hex(number.Split("-")(1)).PadLeft(4, "0")

            Dim ones As Integer = 0
            Dim zeros As Integer = 0

            'Counting the ones in the last half of the number the begining of the number have been omitted
            For i As Integer = 0 To 11
               If ((p >> (i + 12)) And 1) <> 0 Then ones += 1
               If ((p >> (i)) And 1) <> 0 Then zeros += 1
            Next

            'Shifting the number one bit to the left
            p = p << 1

            'Inserting the parity bit
            If (ones) Mod 2 > 0 Then
               p = p Or &H2000000
            End If

            If (zeros) Mod 2 = 0 Then
               p = p Or &H1
            End If

         ' LargeCardDecimal and LargeCardHex carry no parity bits.
         Case Enums.CredentialType.LargeCardDecimal
            p = ("&H" & Hex(number))

         Case Enums.CredentialType.LargeCardHex
            p = ("&H" & number)

         Case Enums.CredentialType.Corporate1000
            p = ("&H") & number.Split("-")(0).ToUpper() & _
                  Hex(number.Split("-")(1)).PadLeft(5, "0")

            ' Over bits 0 to 31, onesLocal counts set bits whose index plus one is not a multiple
            ' of 3, onesGlobal counts set bits whose index is not a multiple of 3, and onesTotal
            ' counts every set bit.
            Dim onesLocal As Integer = 0
            Dim onesGlobal As Integer = 0
            Dim onesTotal As Integer = 0
            For i As Integer = 1 To 32
               If i Mod 3 <> 0 AndAlso ((p >> (i - 1)) And 1) <> 0 Then onesLocal += 1
               If ((i - 1) Mod 3 <> 0) AndAlso ((((p >> (i - 1))) And 1) <> 0) Then onesGlobal += 1
               If ((p >> (i - 1)) And 1) <> 0 Then onesTotal += 1
            Next

            p = p << 1

            ' After the shift, an odd onesLocal sets bit 33 and is counted in the other two
            ' totals, an even onesGlobal sets bit 0, and then an even onesTotal sets bit 34.
            If onesLocal Mod 2 > 0 Then
               p = p Or &H200000000
               onesGlobal += 1
               onesTotal += 1
            End If

            If onesGlobal Mod 2 = 0 Then
               p = p Or &H1
               onesTotal += 1
            End If

            If onesTotal Mod 2 = 0 Then
               p = p Or &H400000000
            End If

         Case Enums.CredentialType.Corporate100048
            ' Concatenation binds before <<, so the batch is read as hex, shifted 23 bits and OR'd
            ' with the decimal number, as in FormatCredentialToRawHex.
            p = ("&H") & number.Split("-")(0).ToUpper() << 23 Or number.Split("-")(1)

            ' The same three counts are taken over bits 0 to 44. After the shift, an odd onesLocal
            ' sets bit 46, an even onesGlobal sets bit 0, and an even onesTotal sets bit 47.
            Dim onesLocal As Integer = 0
            Dim onesGlobal As Integer = 0
            Dim onesTotal As Integer = 0
            For i As Integer = 1 To 45
               If i Mod 3 <> 0 AndAlso ((p >> (i - 1)) And 1) <> 0 Then onesLocal += 1
               If ((i - 1) Mod 3 <> 0) AndAlso ((p >> (i - 1)) And 1) <> 0 Then onesGlobal += 1
               If ((p >> (i - 1)) And 1) <> 0 Then onesTotal += 1
            Next


            p = p << 1

            If onesLocal Mod 2 > 0 Then
               p = p Or &H400000000000
               onesTotal += 1
            End If
            If onesGlobal Mod 2 = 0 Then
               p = p Or &H1
               onesTotal += 1
            End If

            If onesTotal Mod 2 = 0 Then
               p = p Or &H800000000000
            End If

         Case Enums.CredentialType.H10304
            ' The decimal batch is shifted to bit 19 and OR'd with the number. ones counts bits 17
            ' to 34 and zeros counts bits 0 to 17; after the shift, an odd ones sets bit 36 and an
            ' even zeros sets bit 0.
            p = (number.Split("-")(0) << 19 Or number.Split("-")(1))

            Dim ones As Integer = 0
            Dim zeros As Integer = 0
            For i As Integer = 0 To 17
               If ((p >> (i + 17)) And 1) <> 0 Then ones += 1
               If ((p >> (i)) And 1) <> 0 Then zeros += 1
            Next

            p = p << 1

            If ones Mod 2 > 0 Then
               p = p Or &H1000000000
            End If

            If zeros Mod 2 = 0 Then
               p = p Or &H1
            End If

         Case Enums.CredentialType.H10302
            ' H10302 takes the whole value as hex and applies the same parity rule as H10304.
            p = ("&H" & number)

            Dim ones As Integer = 0
            Dim zeros As Integer = 0
            For i As Integer = 0 To 17
               If ((p >> (i + 17)) And 1) <> 0 Then ones += 1
               If ((p >> (i)) And 1) <> 0 Then zeros += 1
            Next

            p = p << 1

            If ones Mod 2 > 0 Then
               p = p Or &H1000000000
            End If

            If zeros Mod 2 = 0 Then
               p = p Or &H1
            End If
         Case Enums.CredentialType.SymelorUID
            'Need to Reverse order of hex digit pairs
            'Need too add 32 bit, so data isn't lost
            Dim byte_result As Byte()
            Dim checksum As Byte
            Dim bytes As Byte()

            ' Leading zeros are dropped, and one is restored when needed for an even digit count.
            ' The checksum is the XOR of all eight bytes of the value and is written in front of
            ' it; e.g. "0012" gives checksum &H12 and the result "0000000000001212".
            Dim uid = number.TrimStart("0")
            If uid.Length Mod 2 <> 0 Then uid = "0" & uid
            p = "&H" & uid
            bytes = BitConverter.GetBytes(p)
            'adds the checksum -> Note: your result will only be ABCD for CardNumber: BCD
            checksum = 0
            Array.ForEach(bytes, Sub(x) checksum = checksum Xor x)

            byte_result = BitConverter.GetBytes(CLng(String.Format("&H{0:X}{1}", checksum, uid)))
            Array.Reverse(byte_result)
            Return BitConverter.ToString(byte_result).Replace("-", String.Empty).PadRight(8, "0")

         Case Enums.CredentialType.PINOnly
            ' Keeps little-endian order with byte 5 set to 255, so PIN 1234 gives
            ' "D204000000FF0000", the byte-reversed form of its raw hex.
            Dim intNum As Byte() = BitConverter.GetBytes(CLng("&H" & Hex(number)))
            intNum(5) = 255
            Return BitConverter.ToString(intNum).Replace("-", String.Empty)

         Case Else
            Return String.Empty
      End Select

      Return BitConverter.ToString(BitConverter.GetBytes(p)).Replace("-", String.Empty)

   End Function

#End Region

   ''' <summary>
   ''' Fills the EPlex hex from the stored card number only when none is stored yet; an empty
   ''' encoding becomes DBNull, as in the CardNumber setter.
   ''' </summary>
   Public Sub SetEPlexHex()
      If Me.EPlexHexNumber Is Nothing AndAlso Me.CardNumber IsNot Nothing Then
         _row.Item("EPlexHexNumber") = FormatCredentialToEplexHex(Me.CardNumber, Me.Type)
         If String.IsNullOrWhiteSpace(CStr(_row.Item("EPlexHexNumber"))) Then _row.Item("EPlexHexNumber") = System.DBNull.Value
      End If
   End Sub

   ''' <summary>
   ''' True when any entry of the full list has no Site object.
   ''' </summary>
   Public Function InSiteNotSeenByUser() As Boolean
      If (From sbs In LoadedSettingsBySite.ToList
          Where sbs.Site Is Nothing).Count > 0 Then Return True
      Return False
   End Function

   ''' <summary>
   ''' Forces generation even when AutoGeneratePIN is off, under the same role rule as the PIN
   ''' setter for saved credentials. ConstructPIN zeroes the PIN first, so when the PIN limit blocks
   ''' generation the credential is left with 0.
   ''' </summary>
   Public Sub GeneratePIN()
      If Not IsNew AndAlso Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
      ConstructPIN(True)
      _wasModified = True
      OnPropertyChanged(PINEventArgs)
   End Sub

   'Create some function that are used by the controller to help determine if a credential belongs to a person

   Public Shared Function Exists(ByVal type As Enums.CredentialType, ByVal number As String) As Boolean
      Dim hex As String = FormatCredentialToRawHex(number, type)
      Return Valvivio.DAL.Credential.CredentialExists(Guid.Empty, hex)
   End Function


   ''' <summary>
   ''' Requires a ValvivioPrincipal with an Edit, View or Add credentials role. credentialNo
   ''' receives the padded number as soon as batch and number are known, even when errors follow.
   ''' credentialHex is set only when no error was found.
   ''' </summary>
   Public Shared Function ValidateCardNumber(ByVal credentialType As Enums.CredentialType, ByVal cardBatch As String, ByVal cardNo As String, ByRef credentialNo As String, ByRef credentialHex As String) As List(Of ValidationException)
      ' Splits a combined "batch-number", pads each part for the type, and checks the padded text
      ' against the type's regular expression from the resources and the parts against their bit
      ' widths. It then rejects all-zero numbers and command cards. Example for H10304: "1-2"
      ' becomes ".00001-000002"; the batch may reach &HFFFF (65535) and the number &H7FFFF
      ' (524287). PINOnly returns right after its own check, so it never sets credentialHex.
      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
      If Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials") AndAlso Not Thread.CurrentPrincipal.IsInRole("View-Credentials") AndAlso Not Thread.CurrentPrincipal.IsInRole("Add-Credentials") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))

      Dim errors As New List(Of ValidationException)

      ' A separate cardBatch takes priority; otherwise dots are dropped and a combined value is
      ' split on "-".
      If String.IsNullOrEmpty(cardBatch) AndAlso cardNo.Contains("-") Then
         Dim st() = Split(cardNo.Replace(".", ""), "-")
         cardBatch = st(0)
         cardNo = st(1)
      End If

      Select Case credentialType
         Case Enums.CredentialType.Valvivio, Enums.CredentialType.Standard26, Enums.CredentialType.MobileBLE
            If cardBatch Is Nothing OrElse cardNo Is Nothing Then
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            Else
               credentialNo = String.Format(".{0}-{1}", cardBatch.PadLeft(3, "0"), cardNo.PadLeft(5, "0"))
               Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("ValvivioCardFormat"))
               If Not rx.IsMatch(credentialNo) Then errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            End If
         Case Enums.CredentialType.H10304
            If cardBatch Is Nothing OrElse cardNo Is Nothing Then
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            Else
               credentialNo = String.Format(".{0}-{1}", cardBatch.PadLeft(5, "0"), cardNo.PadLeft(6, "0"))
               Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericCardAndBatchFormat"))
               If rx.IsMatch(credentialNo) Then
                  If Integer.Parse(credentialNo.Substring(1, credentialNo.IndexOf("-") - 1)) > &HFFFF OrElse Integer.Parse(credentialNo.Substring(credentialNo.IndexOf("-") + 1)) > &H7FFFF Then errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               Else
                  errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               End If
            End If

         Case Enums.CredentialType.Corporate1000
            If cardBatch Is Nothing OrElse cardNo Is Nothing Then
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            Else
               credentialNo = String.Format(".{0}-{1}", cardBatch.PadLeft(4, "0"), cardNo.PadLeft(7, "0"))
               Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericCardAndBatchFormat"))
               If rx.IsMatch(credentialNo) Then
                  ' Corporate1000 reads the batch as hex up to FFFF and the number as decimal up
                  ' to &HFFFFF (1048575).
                  If Integer.Parse(credentialNo.Substring(1, credentialNo.IndexOf("-") - 1), Globalization.NumberStyles.AllowHexSpecifier) > &HFFFF OrElse Integer.Parse(credentialNo.Substring(credentialNo.IndexOf("-") + 1)) > &HFFFFF Then errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               Else
                  errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               End If
            End If
         Case Enums.CredentialType.Corporate100048
            If cardBatch Is Nothing OrElse cardNo Is Nothing Then
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            Else
               credentialNo = String.Format(".{0}-{1}", cardBatch.PadLeft(6, "0"), cardNo.PadLeft(7, "0"))
               Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericCardAndBatchFormat"))
               If rx.IsMatch(credentialNo) Then
                  ' Corporate100048 allows a hex batch up to 3FFFFF and a decimal number up to
                  ' &H7FFFFF (8388607).
                  If Integer.Parse(credentialNo.Substring(1, credentialNo.IndexOf("-") - 1), Globalization.NumberStyles.AllowHexSpecifier) > &H3FFFFF OrElse Integer.Parse(credentialNo.Substring(credentialNo.IndexOf("-") + 1)) > &H7FFFFF Then errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               Else
                  errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               End If
            End If
         Case Enums.CredentialType.OEM20Bit
            If cardBatch Is Nothing OrElse cardNo Is Nothing Then
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            Else
               credentialNo = String.Format(".{0}-{1}", cardBatch.PadLeft(8, "0"), cardNo.PadLeft(7, "0"))
               Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericOEMCardAndBatchFormat"))
               If rx.IsMatch(credentialNo) Then
                  ' Both OEM parts are decimal: the batch goes up to &HFFFFFF (16777215), and the
                  ' number up to &HFFFFF for 20 bits or &HFFFFFF for 24 bits.
                  If Integer.Parse(credentialNo.Substring(1, credentialNo.IndexOf("-") - 1)) > &HFFFFFF OrElse Integer.Parse(credentialNo.Substring(credentialNo.IndexOf("-") + 1)) > &HFFFFF Then errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               Else
                  errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               End If
            End If
         Case Enums.CredentialType.OEM24Bit
            If cardBatch Is Nothing OrElse cardNo Is Nothing Then
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            Else
               credentialNo = String.Format(".{0}-{1}", cardBatch.PadLeft(8, "0"), cardNo.PadLeft(8, "0"))
               Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericOEMCardAndBatchFormat"))
               If rx.IsMatch(credentialNo) Then
                  If Integer.Parse(credentialNo.Substring(1, credentialNo.IndexOf("-") - 1)) > &HFFFFFF OrElse Integer.Parse(credentialNo.Substring(credentialNo.IndexOf("-") + 1)) > &HFFFFFF Then errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               Else
                  errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
               End If
            End If

         Case Enums.CredentialType.LargeCardDecimal
            If Not cardNo.StartsWith(".") Then cardNo = "." & cardNo
            credentialNo = cardNo
            Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("LargeCardDecimalFormat"))
            If rx.IsMatch(credentialNo) Then
               Dim result As UInt64
               ' The digits after the dot must fit a UInt64 and must not be zero.
               If Not UInt64.TryParse(credentialNo.Substring(1), result) OrElse result = 0 Then
                  errors.Add(New ValidationException(Utils.GetResource("CardNumberOutOfRange")))
               End If
            Else
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            End If

         Case Enums.CredentialType.LargeCardHex, Enums.CredentialType.H10302
            credentialNo = cardNo
            Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("LargeCardHexFormat"))
            If rx.IsMatch(credentialNo) Then
               ' Zero is out of range for the hex types.
               If UInt64.Parse(credentialNo, Globalization.NumberStyles.AllowHexSpecifier) = 0 Then
                  errors.Add(New ValidationException(Utils.GetResource("CardNumberOutOfRange")))
               End If
            Else
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            End If

         Case Enums.CredentialType.SymelorIntegratedCredential17Byte
            credentialNo = cardNo
            Dim rx As New System.Text.RegularExpressions.Regex(RegularExpressionResources.GetString("Byte17CardFormat"))
            If rx.IsMatch(credentialNo) Then
               If credentialNo.Length > 34 Then 'The regular expression expression accepts numbers over 17 bytes
                  errors.Add(New ValidationException(Utils.GetResource("CardNumberOutOfRange")))
               End If
            Else
               errors.Add(New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
            End If

         Case Enums.CredentialType.PINOnly
             credentialNo = cardNo
             ' PINOnly parses the text as hex and refuses blank or zero.
             If String.IsNullOrWhiteSpace(cardNo) OrElse UInt64.Parse(credentialNo, Globalization.NumberStyles.AllowHexSpecifier) = 0 Then
                 errors.Add(New ValidationException(Utils.GetResource("RequiredPIN")))
             End If
             Return errors

      End Select
      If errors.Count = 0 Then
         ' The number is out of range when both the batch and the number are Nothing or all zeros,
         ' separators ignored.
         If cardBatch Is Nothing OrElse cardBatch.Replace(".", String.Empty).Replace("-", String.Empty).All(Function(c As Char) c = "0") Then
            If cardNo Is Nothing OrElse cardNo.Replace(".", String.Empty).Replace("-", String.Empty).All(Function(c As Char) c = "0") Then errors.Add(New ValidationException(Utils.GetDataValidationResource("CardNumberOutOfRange")))
         End If
      End If

      ' The command-card lookup gets both encodings of the padded number.
      If errors.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(credentialNo) AndAlso DAL.Credential.CheckIfCommandCard(FormatCredentialToRawHex(credentialNo, credentialType), FormatCredentialToEplexHex(credentialNo, credentialType)) Then errors.Add(New ValidationException(Utils.GetDataValidationResource("IsCommandCard")))

      If errors.Count = 0 Then credentialHex = FormatCredentialToRawHex(credentialNo, credentialType)

      Return errors

   End Function


   ''' <summary>
   ''' Master or Administrator only, otherwise SecurityException; GetPINs and both PINExists
   ''' overloads apply the same rule.
   ''' </summary>
   Public Shared Function GetHexCredentials() As List(Of String)
      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
      If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))

      Return Valvivio.DAL.Credential.GetHexCredentials

   End Function

   Public Shared Function GetPINs(ByVal SiteIDs As List(Of Guid)) As DataTable
      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
      If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))

      Return Valvivio.DAL.Credential.GetPINs(SiteIDs)

   End Function

   Public Shared Function PINExists(ByVal pin As Integer, ByVal existingPINs As DataTable) As Boolean

      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
      If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))

      ' Looks only in the given table, through a DataTable filter, without a database query.
      Dim r As DataRow = existingPINs.Select(String.Format("PIN = {0}", pin)).FirstOrDefault

      If r IsNot Nothing Then Return True

      Return False
   End Function

   Public Shared Function PINExists(ByVal credential_ID As Guid, ByVal site_ID As Guid) As Boolean
      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
      If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then Throw New System.Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))

      Return Valvivio.DAL.Credential.PINExists(credential_ID, site_ID)

   End Function

   ''' <summary>
   ''' Picks a random free PIN from 1 to 65535, minus the table's existing PINs unless duplicates
   ''' are enabled, and minus master PINs. Four bytes from the cryptographic generator, taken modulo
   ''' the candidate count, pick the index; with 3 candidates a random value of 10 selects the
   ''' second. Returns Nothing, which reads as 0, when no PIN is left.
   ''' </summary>
   Public Shared Function ConstructNewPIN(ByVal SiteIDs As List(Of Guid), ByVal existingPINs As DataTable) As Integer
      Dim unavailable As IEnumerable(Of Integer) = If(ApplicationSettings.AppSettings.DuplicatePINSEnabled, Enumerable.Empty(Of Integer), (From r As DataRow In existingPINs.Rows
                                                                         Select r.Field(Of Integer)("PIN")))

      Dim available As IEnumerable(Of Integer) = Enumerable.Range(1, 65535).Except(unavailable).Except(Valvivio.DAL.Site.GetMasterPINs)

      If available.Count = 0 Then Return Nothing

      Dim randomBytes(3) As Byte
      Using generator As New System.Security.Cryptography.RNGCryptoServiceProvider()
         generator.GetBytes(randomBytes)
      End Using
      Return available.ElementAt(CInt(BitConverter.ToUInt32(randomBytes, 0) Mod CUInt(available.Count)))

   End Function

   ''' <summary>
   ''' This function should be used for when the site is not available.
   ''' This will still cause problems though because there is no guarantee that each new credential will 
   ''' have the next PIN in the list.
   ''' </summary>
   Public Shared Function ConstructPIN(ByVal pins As IList(Of Integer)) As Integer
      ' Draws from Crypto.GeneratePIN until a value is absent from pins, or duplicates are
      ' enabled, then appends it to pins so later calls with the same list avoid it. A zero draw
      ' never ends the loop.
      Dim pin As Integer = 0
      While pin = 0
         Dim temp = Crypto.GeneratePIN
         If ApplicationSettings.AppSettings.DuplicatePINSEnabled OrElse Not pins.Contains(temp) Then pin = temp
      End While
      pins.Add(pin)
      Return pin
   End Function

   ''' <summary>
   ''' Unmarking an entry for deletion is reported as joining its site.
   ''' </summary>
   Private Sub UnMarkedForDeletionHandler(ByVal sender As CredentialSettingsBySite)
      RaiseEvent AddedToSiteEvent(Me, sender.Site)
   End Sub

   ''' <summary>
   ''' Re-raises the change. Outside a refresh it then marks the credential modified, and if the
   ''' changed collection's first item has a Site parent, replaces that site's pending communication
   ''' rows with "N" or "U" rows; sender is late-bound here. Finally, changes to the full list are
   ''' mirrored into the visible collection: filtered additions, removals, and a full resync on
   ''' Reset.
   ''' </summary>
   Private Sub ChildCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
      RaiseEvent ChildCollectionChanged(sender, e)
      If Not IsRefreshing Then
         _wasModified = True
         'Here we must handle the removal of a comms row 
         If sender.count > 0 Then
            Dim aSite = TryCast(sender(0).parent, Site)
            If aSite IsNot Nothing Then
               'The credential was added to a site. If the credential already has a communication row for this site, it must be modified into a updated communication row
               _CommsCredentialRows.RemoveAll(Function(x) Object.Equals(x.Item("Site_ID"), aSite.ID))

               For Each aRow As DataRow In DAL.ServerPackage.CredentialPackages(Me, aSite, If(IsNew, "N", "U"))
                  _CommsCredentialRows.Add(aRow)
               Next
            End If
         End If
      End If

      If TypeOf sender Is CredentialSettingsBySiteList Then
         Select Case e.Action
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Add
               For Each a In e.NewItems
                  If Not _filtedSettingsBySite.Contains(a) AndAlso ValvivioPrincipal.EnrolledSitesFilter(a) Then _filtedSettingsBySite.Add(a)
               Next

            Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove
               For Each b In e.OldItems
                  If _filtedSettingsBySite.Contains(b) Then _filtedSettingsBySite.Remove(b)
               Next

            Case System.Collections.Specialized.NotifyCollectionChangedAction.Reset
               RefreshSites()

            Case Else

         End Select
      End If

   End Sub

   ''' <summary>
   ''' Changes during a refresh and LastRefreshed changes are ignored, and MarkedForDeletion only
   ''' marks the credential modified. Any other setting change rebuilds the pending "N" or "U" rows
   ''' for every visible site that has a Site.
   ''' </summary>
   Private Sub ChildPropertyChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
      RaiseEvent ChildPropertyChanged(sender, e)
      If IsRefreshing OrElse e.PropertyName = "LastRefreshed" Then Return

      _wasModified = True

      If e.PropertyName = "MarkedForDeletion" Then Return

      'The settings by site was changed, so for each site that the credential was in, modify the comms row data 

      For Each s As CredentialSettingsBySite In SettingsBySite
         If s.Site Is Nothing Then Continue For

         Dim tmpSiteId As Guid = s.Site.ID
         _CommsCredentialRows.RemoveAll(Function(x) Object.Equals(x.Item("Site_ID"), tmpSiteId))

         For Each r As DataRow In DAL.ServerPackage.CredentialPackages(Me, s.Site, If(IsNew, "N", "U"))
            _CommsCredentialRows.Add(r)
         Next
      Next

   End Sub

   ''' <summary>
   ''' Re-sends the property notifications when the DAL reports this credential updated, holding the
   ''' person's IsRefreshing true around them.
   ''' </summary>
   Private Sub CredentialUpdated(ByVal updatedId As Guid)
      If Object.Equals(ID, updatedId) Then
         If Person IsNot Nothing Then Person.IsRefreshing = True
         RaisePropertyChangedEvents()
         If Person IsNot Nothing Then Person.IsRefreshing = False
      End If
   End Sub

End Class

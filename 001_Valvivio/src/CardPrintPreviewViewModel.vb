Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Documents
Imports Valvivio.Commands
Imports Valvivio.ResourceTools

''' <summary>
''' Prints credential cards from the card templates: one person's card from the person page (for the
''' chosen credential, or for a visit), or the cards the bulk print page lists. A card has a front
''' template and may have a back one; each side takes the site optional field values of the site
''' chosen for it. The previews show both sides filled for the person.
''' </summary>
Friend Class CardPrintPreviewViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

    Private _person As Person
    Private _credential As Credential
    Private _visit As Visit

    Private _cardTemplateOptions As List(Of CardTemplate)
    Private _siteOptions As List(Of Site)
    Private _selectedCardTemplate As CardTemplate
    Private _selectedCardBackTemplate As CardTemplate
    Private _selectedSite As Site
    Private _selectedBackSite As Site
    Private _batchSize As Integer = 1
    Private _cardHeight As Double
    Private _cardWidth As Double

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Bound to the preview window's Print button: prints the person's card and closes the window
    ''' once printed.
    ''' </summary>
    Public Property PrintCard As New RelayCommand(AddressOf PrintPersonCard)

#Region "Constructors"

    ''' <summary>
    ''' For the bulk print page, which hands the cards to Print.
    ''' </summary>
    Public Sub New()
        ReloadTemplateOptions()
        ResetCardTemplateSize()
    End Sub

    Public Sub New(ByVal person As Person)
        Me.New()
        _person = person
    End Sub

    ''' <summary>
    ''' The credential gives the card its number and dates.
    ''' </summary>
    Public Sub New(ByVal person As Person, ByVal credential As Credential)
        Me.New(person)
        _credential = credential
    End Sub

    ''' <summary>
    ''' A visitor's card: the visitor layouts are offered.
    ''' </summary>
    Public Sub New(ByVal person As Person, ByVal visit As Visit)
        Me.New(person)
        _visit = visit
        ReloadTemplateOptions()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The card templates to choose from: the visitor layouts for a visit, the others otherwise.
    ''' </summary>
    Public ReadOnly Property CardTemplateOptions As List(Of CardTemplate)
        Get
            Return _cardTemplateOptions
        End Get
    End Property

    ''' <summary>
    ''' The signed-in user's working sites, whose optional field values a side can show.
    ''' </summary>
    Public ReadOnly Property SiteOptions As List(Of Site)
        Get
            Return _siteOptions
        End Get
    End Property

    Public Property SelectedCardTemplate As CardTemplate
        Get
            Return _selectedCardTemplate
        End Get
        Set(value As CardTemplate)
            _selectedCardTemplate = value
            ResetCardTemplateSize()
            OnPropertyChanged("SelectedCardTemplate")
            OnPropertyChanged("FrontPreview")
        End Set
    End Property

    ''' <summary>
    ''' The back of the card; Nothing prints one side.
    ''' </summary>
    Public Property SelectedCardBackTemplate As CardTemplate
        Get
            Return _selectedCardBackTemplate
        End Get
        Set(value As CardTemplate)
            _selectedCardBackTemplate = value
            OnPropertyChanged("SelectedCardBackTemplate")
            OnPropertyChanged("BackPreview")
        End Set
    End Property

    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("FrontPreview")
        End Set
    End Property

    Public Property SelectedBackSite As Site
        Get
            Return _selectedBackSite
        End Get
        Set(value As Site)
            _selectedBackSite = value
            OnPropertyChanged("SelectedBackSite")
            OnPropertyChanged("BackPreview")
        End Set
    End Property

    ''' <summary>
    ''' How many cards go to the printer in one job. At least 1.
    ''' </summary>
    Public Property BatchSize As Integer
        Get
            Return _batchSize
        End Get
        Set(value As Integer)
            _batchSize = Math.Max(1, value)
            OnPropertyChanged("BatchSize")
        End Set
    End Property

    ''' <summary>
    ''' The card's height on the page, in WPF units (96 to the inch).
    ''' </summary>
    Public ReadOnly Property CardHeight As Double
        Get
            Return _cardHeight
        End Get
    End Property

    Public ReadOnly Property CardWidth As Double
        Get
            Return _cardWidth
        End Get
    End Property

    ''' <summary>
    ''' The front as it prints for the person, or Nothing without a template.
    ''' </summary>
    Public ReadOnly Property FrontPreview As AuroraCardTemplate
        Get
            Return FilledCard(_selectedCardTemplate, _selectedSite, _person, _credential, _visit)
        End Get
    End Property

    Public ReadOnly Property BackPreview As AuroraCardTemplate
        Get
            Return FilledCard(_selectedCardBackTemplate, _selectedBackSite, _person, _credential, _visit)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads the template and site lists again; choices no longer offered are cleared.
    ''' </summary>
    Public Sub ReloadTemplateOptions()
        Dim visitorLayout As Boolean = _visit IsNot Nothing
        _cardTemplateOptions = ApplicationSettings.GlobalCardTemplates.Where(
            Function(t) (t.CardTemplateType = Enums.CardTemplateType.VisitorCardLayout) = visitorLayout).OrderBy(Function(t) t.Name).ToList()

        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        _siteOptions = If(principal Is Nothing, New List(Of Site), principal.Sites.ToList())

        If Not _cardTemplateOptions.Contains(_selectedCardTemplate) Then SelectedCardTemplate = Nothing
        If Not _cardTemplateOptions.Contains(_selectedCardBackTemplate) Then SelectedCardBackTemplate = Nothing
        If Not _siteOptions.Contains(_selectedSite) Then SelectedSite = Nothing
        If Not _siteOptions.Contains(_selectedBackSite) Then SelectedBackSite = Nothing

        OnPropertyChanged("CardTemplateOptions")
        OnPropertyChanged("SiteOptions")
    End Sub

    ''' <summary>
    ''' Takes the size of the chosen front template, or the standard card (3.375 by 2.125 inches)
    ''' without one.
    ''' </summary>
    Public Sub ResetCardTemplateSize()
        Dim heightInches As Double = If(_selectedCardTemplate IsNot Nothing AndAlso _selectedCardTemplate.Height > 0, _selectedCardTemplate.Height, 2.125)
        Dim widthInches As Double = If(_selectedCardTemplate IsNot Nothing AndAlso _selectedCardTemplate.Width > 0, _selectedCardTemplate.Width, 3.375)
        _cardHeight = heightInches * AuroraCardTemplate.UnitsPerInch
        _cardWidth = widthInches * AuroraCardTemplate.UnitsPerInch
        OnPropertyChanged("CardHeight")
        OnPropertyChanged("CardWidth")
    End Sub

    ''' <summary>
    ''' Prints the cards of the table (columns owner_ID and card_number, in OrderNumber order) in
    ''' jobs of BatchSize cards. False when no front template is chosen or the print dialog is
    ''' cancelled.
    ''' </summary>
    Public Function Print(ByVal cards As DataTable) As Boolean
        If Not TemplateChosen() Then Return False

        Dim cardsToPrint As New List(Of Tuple(Of Person, Credential))
        Dim rows As IEnumerable(Of DataRow) = cards.Rows.Cast(Of DataRow)()
        If cards.Columns.Contains("OrderNumber") Then rows = rows.OrderBy(Function(r) r("OrderNumber"))
        For Each row As DataRow In rows
            Dim owner As New Person(CType(row("owner_ID"), Guid))
            Dim number As String = CStr(row("card_number"))
            cardsToPrint.Add(Tuple.Create(owner, owner.Credentials.FirstOrDefault(Function(c) c.CardNumber = number)))
        Next

        Return PrintCards(cardsToPrint, Nothing)
    End Function

    ''' <summary>
    ''' The person page's print: one card for the person, then the preview window closes.
    ''' </summary>
    Private Sub PrintPersonCard(ByVal parameter As Object)
        If _person Is Nothing OrElse Not TemplateChosen() Then Exit Sub
        If PrintCards({Tuple.Create(_person, _credential)}.ToList(), _visit) Then CloseChoice()
    End Sub

    Private Function TemplateChosen() As Boolean
        If _selectedCardTemplate IsNot Nothing Then Return True
        HelperFunctions.DisplayErrorMessage(Text("PleaseSelectCardTemplate"), Text("PrintCredential"))
        Return False
    End Function

    ''' <summary>
    ''' One page per side of each card, in jobs of BatchSize cards.
    ''' </summary>
    Private Function PrintCards(ByVal cardsToPrint As List(Of Tuple(Of Person, Credential)), ByVal visit As Visit) As Boolean
        Dim dialog As New PrintDialog()
        If dialog.ShowDialog() <> True Then Return False

        For first As Integer = 0 To cardsToPrint.Count - 1 Step _batchSize
            Dim document As New FixedDocument()
            For Each card In cardsToPrint.Skip(first).Take(_batchSize)
                AddPage(document, FilledCard(_selectedCardTemplate, _selectedSite, card.Item1, card.Item2, visit))
                If _selectedCardBackTemplate IsNot Nothing Then
                    AddPage(document, FilledCard(_selectedCardBackTemplate, _selectedBackSite, card.Item1, card.Item2, visit))
                End If
            Next
            dialog.PrintDocument(document.DocumentPaginator, Text("PrintCredential"))
        Next
        Return True
    End Function

    Private Shared Sub AddPage(ByVal document As FixedDocument, ByVal card As AuroraCardTemplate)
        Dim height As Double = card.CardHeight * AuroraCardTemplate.UnitsPerInch
        Dim width As Double = card.CardWidth * AuroraCardTemplate.UnitsPerInch
        Dim page As New FixedPage With {.Height = height, .Width = width}
        page.Children.Add(card)
        card.Measure(New Size(width, height))
        card.Arrange(New Rect(0, 0, width, height))
        card.UpdateLayout()

        Dim content As New PageContent()
        DirectCast(content, Markup.IAddChild).AddChild(page)
        document.Pages.Add(content)
    End Sub

    ''' <summary>
    ''' A read-only card of the template filled for the person; Nothing without a template.
    ''' </summary>
    Private Shared Function FilledCard(ByVal template As CardTemplate, ByVal site As Site, ByVal person As Person, ByVal credential As Credential, ByVal visit As Visit) As AuroraCardTemplate
        If template Is Nothing Then Return Nothing
        Dim card As New AuroraCardTemplate()
        card.ReadOnly = True
        card.Load(template)
        card.ShowPersonData(person, credential, visit, site)
        Return card
    End Function

    Private Shared Function Text(ByVal key As String) As String
        Dim value As String = TryCast(LocalizationExtension.GetResource(key, Nothing), String)
        Return If(value, key)
    End Function

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

End Class

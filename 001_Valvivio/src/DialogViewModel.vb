Imports System.Collections.ObjectModel
Imports Valvivio.Commands

''' <summary>
''' This is the base for dialog models. The Cancel and Close commands both raise CloseWindow, which
''' the hosting ValvivioDialogWindow turns into Close.
''' </summary>
Friend MustInherit Class DialogViewModel
    Public Event CloseWindow()
    Public Property Cancel As New RelayCommand(AddressOf CancelChoice) '' this is a type of "CommandBinding" link to Xaml
    Public Property Close As New RelayCommand(AddressOf CloseChoice) '' this is a type of "CommandBinding" link to Xaml

    Public Sub RaiseCloseWindow()
        RaiseEvent CloseWindow()
    End Sub

    ''' <summary>
    ''' This starts as True, so a window closed any other way counts as cancelled. Only CloseChoice
    ''' sets it to False.
    ''' </summary>
    Public Property WasCancelled As Boolean = True

    Public Overridable ReadOnly Property HelpPage() As String
        Get
            Return "Navigating_Aurora.htm"
        End Get
    End Property

    Private Sub CancelChoice()
        WasCancelled = True
        RaiseCloseWindow()
    End Sub

    Protected Overridable Sub CloseChoice()
        WasCancelled = False
        RaiseCloseWindow()
    End Sub

End Class

Friend Class BankSelectionViewModel
    Inherits DialogViewModel

    Private _bank As Bank
    Private _panelType As Enums.PanelType
    Private _numberOfFloors As Integer
    Public Property BankOptions As List(Of ListItem)

    ''' <summary>
    ''' For Creating a Bank
    ''' </summary>
    ''' <param name="bankOptions">Existing Bank Options</param>
    ''' <param name="type">Panel Type of parent, as bank cannot be of a different type</param>
    Public Sub New(bankOptions As ObservableCollection(Of Bank), type As Enums.PanelType)
        Me.BankOptions = New List(Of ListItem) ',itemkey as string, as del or GetItems Compiler certainly struggles if String..
        ' The current principal must be a ValvivioPrincipal. Users in "Add-Banks" get a first
        ' entry with no bank, to create a new one.
        If TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Banks") Then
            Me.BankOptions.Add(New ListItem(Nothing, "CreateNewBank", ""))
        End If
        ' A bank with no ECUs always qualifies. For a Koneio panel, a bank qualifies if any of its
        ' ECUs is Koneio; for other types, if any ECU is not Koneio. For example, a bank with only
        ' Koneio ECUs is not offered for a Keyio panel.
        For Each bank In From x In bankOptions Where If(x.ECUs.Count = 0, True, If(type = Enums.PanelType.Koneio, Not (x.ECUs.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.Koneio) Is Nothing), Not (x.ECUs.FirstOrDefault(Function(e) e.PanelType <> Enums.PanelType.Koneio) Is Nothing)))
            Me.BankOptions.Add(New ListItem(bank, "", bank.Name.Clone))
        Next
        _panelType = type

        Select Case _panelType
            Case Enums.PanelType.Koneio, Enums.PanelType.Keyio
                ' Koneio and Keyio panels default to 40 floors; all other types default to 16.
                NumberOfFloors = 40
            Case Else
                NumberOfFloors = 16
        End Select
    End Sub

    Public Property BankChoice As Bank
        Get
            Return _bank
        End Get
        Set(ByVal value As Bank)
            _bank = value
        End Set
    End Property

    Public ReadOnly Property PanelType As Enums.PanelType
        Get
            Return _panelType
        End Get
    End Property

    Public Property NumberOfFloors As Integer
        Get
            Return _numberOfFloors
        End Get
        Set(ByVal value As Integer)
            _numberOfFloors = value
        End Set
    End Property

End Class

Friend Class ChangeBankSelectionViewModel
    Inherits DialogViewModel

    Private _bank As Bank
    Public Property BankOptions As List(Of ListItem)

    ''' <param name="ecuBeingSwitched">ECU to find logical Banks for</param>
    Public Sub New(ecuBeingSwitched As ECU)
        BankOptions = New List(Of ListItem) ',itemkey as string, as del or GetItems Compiler certainly struggles if String..

        ' The ECU's Parent must be a Site, or DirectCast throws. The bank filter matches the one
        ' BankSelectionViewModel uses.
        For Each bank In From x In DirectCast(ecuBeingSwitched.Parent, Site).Banks Where If(x.ECUs.Count = 0, True, If(ecuBeingSwitched.PanelType = Enums.PanelType.Koneio, Not (x.ECUs.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.Koneio) Is Nothing), Not (x.ECUs.FirstOrDefault(Function(e) e.PanelType <> Enums.PanelType.Koneio) Is Nothing)))
            ' The bank the ECU is already in is skipped, compared by reference.
            If bank Is ecuBeingSwitched.Bank Then Continue For
            BankOptions.Add(New ListItem(bank, "", bank.Name.Clone))
        Next

    End Sub

    Public Property BankChoice As Bank
        Get
            Return _bank
        End Get
        Set(ByVal value As Bank)
            _bank = value
        End Set
    End Property
End Class


Friend Class NewKoneBankViewModel
    Inherits DialogViewModel

    Public Sub New()

    End Sub

    Public Property NumberOfFloors As Integer = 16

End Class

Friend Class CloneScheduleSiteSelectionViewModel
    Inherits DialogViewModel

    Private _site As Site

    Public Sub New(currentSite As Site)
        _site = currentSite
    End Sub

    Public Property SelectedSite As Site
        Get
            Return _site
        End Get
        Set(ValUE As Site)
            _site = Value
        End Set
    End Property

End Class
Friend Class MapSelectionViewModel
    Inherits DialogViewModel

    Private _map As Map
    Private _placement As LinkedMapPlacement
    Public Property MapOptions As ObservableCollection(Of Map)
    Public Property PlacementOptions As List(Of EnumListItem)

    Public Sub New(mapkOptions As ObservableCollection(Of Map), aboveMapAlreadyUsed As Boolean)
        MapOptions = mapkOptions
        ' mapkOptions must hold at least one map, and the first one becomes the default choice.
        MapChoice = MapOptions.Item(0)

        PlacementOptions = New List(Of EnumListItem) ',itemkey as string, as del or GetItems Compiler certainly struggles if String..

        For Each p In [Enum].GetValues(GetType(LinkedMapPlacement))
            ' Above is left out only when it is already used; every other placement is always
            ' offered.
            If p <> LinkedMapPlacement.Above Or Not aboveMapAlreadyUsed Then
                PlacementOptions.Add(New EnumListItem(p, "", ""))
            End If
        Next


    End Sub

    Public Property MapChoice As Map
        Get
            Return _map
        End Get
        Set(ByVal value As Map)
            _map = value
        End Set
    End Property

    Public Property LinkedMapPlacementChoice As LinkedMapPlacement
        Get
            Return _placement
        End Get
        Set(ByVal value As LinkedMapPlacement)
            _placement = value
        End Set
    End Property

End Class

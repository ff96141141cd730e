Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' The hardware setup's add list: the kinds of hardware a site can be given, and adding one; and
''' the site's ACUs and ICUs that its ACUs and intrusion tabs pick from.
''' </summary>
Partial Public Class SiteViewModel

    Private _hardwareDictionary As Dictionary(Of String, Object)
    Private _newHardwareType As KeyValuePair(Of String, Object)
    Private _acuViewModels As ObservableCollection(Of ACUViewModel)
    Private _icus As ObservableCollection(Of ICU)

    ''' <summary>
    ''' Display name of each kind of hardware that can be added, with the kind: a PanelType for
    ''' access and intrusion panels, a VideoDeviceManufacturerEnum for video devices, or the
    ''' DoorGroup type for an E-Plex door group. Elevator controllers are added to a bank.
    ''' </summary>
    Public ReadOnly Property HardwareDictionary As Dictionary(Of String, Object)
        Get
            If _hardwareDictionary Is Nothing Then
                _hardwareDictionary = New Dictionary(Of String, Object)
                For Each type As Enums.PanelType In [Enum].GetValues(GetType(Enums.PanelType))
                    If IsACUType(type) OrElse IsICUType(type) Then _hardwareDictionary(Utils.GetEnumResource(type)) = type
                Next
                For Each manufacturer As Enums.VideoDeviceManufacturerEnum In [Enum].GetValues(GetType(Enums.VideoDeviceManufacturerEnum))
                    _hardwareDictionary(Utils.GetEnumResource(manufacturer)) = manufacturer
                Next
                _hardwareDictionary(Utils.GetResource("DoorGroup")) = GetType(DoorGroup)
            End If
            Return _hardwareDictionary
        End Get
    End Property

    ''' <summary>
    ''' The entry of HardwareDictionary that AddNewHardware adds.
    ''' </summary>
    Public Property NewHardwareType As KeyValuePair(Of String, Object)
        Get
            Return _newHardwareType
        End Get
        Set(value As KeyValuePair(Of String, Object))
            _newHardwareType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewHardwareType"))
        End Set
    End Property

    ''' <summary>
    ''' Adds a new, unsaved device of NewHardwareType to the site's list for it.
    ''' </summary>
    Friend Sub AddNewHardware()
        If _site Is Nothing OrElse _newHardwareType.Value Is Nothing Then Return
        Dim kind = _newHardwareType.Value
        If TypeOf kind Is Enums.PanelType Then
            Dim type = CType(kind, Enums.PanelType)
            If IsACUType(type) Then
                _site.Panels.Add(New ACU(_site, type))
            ElseIf IsICUType(type) Then
                _site.Panels.Add(New ICU(_site, type))
            End If
        ElseIf TypeOf kind Is Enums.VideoDeviceManufacturerEnum Then
            _site.VideoDevices.Add(New VideoDevice(_site, CType(kind, Enums.VideoDeviceManufacturerEnum)))
        ElseIf Equals(kind, GetType(DoorGroup)) Then
            _site.DoorGroups.Add(New DoorGroup(_site))
        End If
    End Sub

    ''' <summary>
    ''' The site's ACUs, each wrapped once in the ACUViewModel that the ACUs tab's details read.
    ''' </summary>
    Public ReadOnly Property ACUViewModels As IList
        Get
            WatchPanels()
            Return _acuViewModels
        End Get
    End Property

    ''' <summary>
    ''' The site's intrusion panels.
    ''' </summary>
    Public ReadOnly Property ICUs As ObservableCollection(Of ICU)
        Get
            WatchPanels()
            Return _icus
        End Get
    End Property

    ''' <summary>
    ''' On first use fills ACUViewModels and ICUs from the site's panels, then follows the panel
    ''' list: a panel added, deleted or dropped by a refresh joins or leaves them, and an ACU that
    ''' stays keeps its view model.
    ''' </summary>
    Private Sub WatchPanels()
        If _acuViewModels IsNot Nothing OrElse _site Is Nothing Then Return
        _acuViewModels = New ObservableCollection(Of ACUViewModel)
        _icus = New ObservableCollection(Of ICU)
        AddHandler _site.Panels.CollectionChanged, AddressOf PanelsChanged
        PanelsChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Panels are matched by reference: a deleted panel's row can no longer be compared.
    ''' </summary>
    Private Sub PanelsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        Dim panels = _site.Panels.ToList
        For Each vm In _acuViewModels.Where(Function(v) Not panels.Any(Function(p) p Is v.ACU)).ToList
            _acuViewModels.Remove(vm)
        Next
        For Each gone In _icus.Where(Function(i) Not panels.Any(Function(p) p Is i)).ToList
            _icus.Remove(gone)
        Next
        For Each item In panels
            If TypeOf item Is ACU AndAlso Not _acuViewModels.Any(Function(v) v.ACU Is item) Then _acuViewModels.Add(New ACUViewModel(item, Me))
            If TypeOf item Is ICU AndAlso Not _icus.Any(Function(i) i Is item) Then _icus.Add(item)
        Next
    End Sub

    Private Shared Function IsACUType(ByVal type As Enums.PanelType) As Boolean
        Select Case type
            Case Enums.PanelType.CA100, Enums.PanelType.CA200, Enums.PanelType.CA4000, Enums.PanelType.CA8000, Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN
                Return True
        End Select
        Return False
    End Function

    Private Shared Function IsICUType(ByVal type As Enums.PanelType) As Boolean
        Select Case type
            Case Enums.PanelType.DSCMaxsys, Enums.PanelType.DSCPC1616, Enums.PanelType.DSCPC1832, Enums.PanelType.DSCPC1864, Enums.PanelType.DMPXR550
                Return True
        End Select
        Return False
    End Function

End Class

''' <summary>
''' Edits an IO rule for one ACU view model. The constructor gathers the possible inputs once from
''' the parent's ACU. The panel choices are built lazily from every ACU under the parent's parent,
''' leaving out four panel types. Each choice, an IORulePanelOption, shows that panel's outputs as
''' one sorted, filtered composite collection. Choosing an option writes its panel to the rule's
''' OutputPanel, and reading the choice looks it up again by that panel's ID.
''' </summary>
Class IORuleViewModel
    Inherits ViewModelBase
#Region "Fields"
    Private WithEvents _ioRule As IORule
    Private _inputs As ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _outputs As ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _acus As ObjectModel.ObservableCollection(Of Panel)
    Private _panelOptions As ObjectModel.ObservableCollection(Of IORulePanelOption)
    Private _panel As IORulePanelOption
    Private _parent As ACUViewModel
#End Region
#Region "Properties"
    Public ReadOnly Property Inputs As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            Return _inputs
        End Get
    End Property
    Public ReadOnly Property PanelOptions As ObjectModel.ObservableCollection(Of IORulePanelOption)
        Get
            ' The list is filled only while it is empty, so it is built on the first read and
            ' kept. If no ACU qualifies, it stays empty and the scan repeats on each read. A
            ' parent that has its own Parent must be set before this runs.
            If _panelOptions.Count = 0 Then
                For Each acuItem As ACU In _parent.Parent.ACUs
                    If acuItem.PanelType <> Enums.PanelType.Aurora_AFM _
                            AndAlso acuItem.PanelType <> Enums.PanelType.Aurora_AFM_SSL _
                            AndAlso acuItem.PanelType <> Enums.PanelType.LCM2 _
                            AndAlso acuItem.PanelType <> Enums.PanelType.Unknown Then
                        _panelOptions.Add(New IORulePanelOption(_parent.Parent.Site.Name, acuItem))
                    End If
                Next
            End If
            Return _panelOptions
        End Get
    End Property
    Public Property PanelOption() As IORulePanelOption
        Get
            ' The current choice is derived, not stored: it is the option whose panel ID matches
            ' the ID of the rule's OutputPanel. It is Nothing when the rule, its output panel or a
            ' matching option is missing.
            Dim output As IORulePanelOption = Me.PanelOptions.ToList.Find(Function(p) p IsNot Nothing AndAlso p.Panel IsNot Nothing AndAlso Me._ioRule IsNot Nothing AndAlso Me._ioRule.OutputPanel IsNot Nothing AndAlso p.Panel.ID = Me._ioRule.OutputPanel.ID)
            Return output
        End Get
        Set(value As IORulePanelOption)
            If value IsNot Nothing Then
                Me._ioRule.OutputPanel = value.Panel
                Me._panel = value
            Else
                ' A Nothing choice removes the output panel from the rule, so the getter then
                ' returns Nothing.
                Me._ioRule.OutputPanel = Nothing
                Me._panel = Me.PanelOptions(0)
            End If
            Me.RaisePropertyChangedEvent(Me, PanelChangedEventArgs)
        End Set
    End Property
    Public Property IORule As IORule
        Get
            Return _ioRule
        End Get
        Set(value As IORule)
            _ioRule = value
        End Set
    End Property
    Public ReadOnly Property Parent As ACUViewModel
        Get
            Return Me._parent
        End Get
    End Property
#End Region
#Region "PropertyChanged/Changing EventArgs"
    Public Shared PanelChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PanelOption")
#End Region
#Region "Constructor"
    Public Sub New(ByVal ioRule As IORule, ByVal parent As ACUViewModel)
        _ioRule = ioRule
        _parent = parent
        _inputs = New ObjectModel.ObservableCollection(Of TogglableDevice)
        ' Inputs are gathered in a fixed order: doors, then IOCB inputs when that list exists,
        ' then plain inputs. They are read only here and are not refreshed later. Without a parent
        ' the list stays empty.
        If Me._parent IsNot Nothing Then
            For Each doorItem As Door In Me._parent.ACU.Doors
                Me._inputs.Add(doorItem)
            Next
            If Me._parent.ACU.IOCBInputs IsNot Nothing Then
                For Each iocbItem As IOCB In Me._parent.ACU.IOCBInputs
                    Me._inputs.Add(iocbItem)
                Next
            End If
            For Each inputItem As Input In Me._parent.ACU.Inputs
                Me._inputs.Add(inputItem)
            Next
        End If
        _panelOptions = New ObjectModel.ObservableCollection(Of IORulePanelOption)
    End Sub
#End Region
#Region "Public Methods"
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid = True
        Return valid
    End Function
#End Region
End Class
''' <summary>
''' One output panel choice: it holds an ACU and its site name, and builds that panel's list of
''' outputs on the first read of OptionalOutputs.
''' </summary>
Class IORulePanelOption
    Inherits ViewModelBase
#Region "Fields"
    Private _outputs As Windows.Data.CompositeCollection
    Private _panel As ACU
    Private _auxOutputsCVS As Windows.Data.CollectionViewSource
    Private _iocbOutputsCVS As Windows.Data.CollectionViewSource
    Private _SiteName As String
#End Region
#Region "Properties"
    Public Property SiteName As String
        Get
            Return _SiteName
        End Get
        Set(value As String)
            _SiteName = value
        End Set
    End Property
    Public Property Panel As ACU
        Get
            Return _panel
        End Get
        Set(value As ACU)
            Me._panel = value
            ' Dropping the cached composite makes the next read of OptionalOutputs rebuild it from
            ' the new panel, which is why that property's change is raised as well.
            Me._outputs = Nothing
            Me.RaisePropertyChangedEvent(Me, PanelChangedEventArgs)
            Me.RaisePropertyChangedEvent(Me, OptionalOutputsChangedEventArgs)
        End Set
    End Property

    Public Sub New(ByVal siteName As String, ByVal panel As ACU)
        Me.SiteName = siteName
        ' The field is set directly, so construction raises no change notices.
        Me._panel = panel
    End Sub
    Public ReadOnly Property OptionalOutputs As Windows.Data.CompositeCollection
        Get
            If Me._outputs Is Nothing Then
                Me._outputs = New Windows.Data.CompositeCollection()
                ' Auxiliary outputs come first, then IOCB outputs, each sorted by Name; only the
                ' auxiliary view is filtered.
                Me._auxOutputsCVS = New Windows.Data.CollectionViewSource With {.Source = Me._panel.AuxiliaryOutputs}
                Me._auxOutputsCVS.SortDescriptions.Add(New ComponentModel.SortDescription("Name", ComponentModel.ListSortDirection.Ascending))
                AddHandler Me._auxOutputsCVS.Filter, AddressOf AuxOutputsCVS_Filter
                Me._iocbOutputsCVS = New Windows.Data.CollectionViewSource With {.Source = Me._panel.IOCBOutputs}
                Me._iocbOutputsCVS.SortDescriptions.Add(New ComponentModel.SortDescription("Name", ComponentModel.ListSortDirection.Ascending))
                Me._outputs.Add(New Windows.Data.CollectionContainer With {.Collection = Me._auxOutputsCVS.View})
                Me._outputs.Add(New Windows.Data.CollectionContainer With {.Collection = Me._iocbOutputsCVS.View})

            End If

            Return Me._outputs
        End Get
    End Property
    Private Sub AuxOutputsCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        ' Accepts auxiliary outputs whose Number is above 8: Number 9 is listed and Number 8 is
        ' not.
        If CType(e.Item, AuxiliaryOutput).Number > 8 Then e.Accepted = True Else e.Accepted = False
    End Sub
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Return True
    End Function

#End Region
#Region "Events"
    Public Shared PanelChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Panel")
    Public Shared OptionalOutputsChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("OptionalOutputs")
#End Region
End Class

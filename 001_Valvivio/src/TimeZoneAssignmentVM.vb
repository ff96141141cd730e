Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' Lists a site's devices by kind so time schedules can be assigned to them. Each list is filled
''' from the site on first read and kept until Site changes.
''' </summary>
Friend Class TimeZoneAssignmentVM
    Inherits ViewModelBase

#Region "Private Variables"
    Private _selectAllReaders As Boolean
    Private _selectAllDoors As Boolean
    Private _selectAllAuxOutputs As Boolean
    Private _selectAllInputs As Boolean
    Private _selectAllIOCBInputs As Boolean
    Private _selectAllIOCBOutputs As Boolean

    Private _site As Site
    ''' <summary>
    ''' Each event-args object names one property and is built once, so the Site setter raises its
    ''' notifications without creating new arguments on every change.
    ''' </summary>
    Private DoorTZAssignmentsPropertyChanged As New PropertyChangedEventArgs("DoorTZAssignments")
    Private AuxOutputTZAssignmentsPropertyChanged As New PropertyChangedEventArgs("AuxOutputTZAssignments")
    Private InputTZAssignmentsPropertyChanged As New PropertyChangedEventArgs("InputTZAssignments")
    Private ReaderTZAssignmentsPropertyChanged As New PropertyChangedEventArgs("ReaderTZAssignments")
    Private IOCBInputTZAssignmentsPropertyChanged As New PropertyChangedEventArgs("IOCBInputTZAssignments")
    Private IOCBOutputTZAssignmentsPropertyChanged As New PropertyChangedEventArgs("IOCBOutputTZAssignments")
    Private SitePropertyChanged As New PropertyChangedEventArgs("Site")
    ''' <summary>
    ''' The lists are created with the instance and are never replaced. The getters fill them on
    ''' first read, and the Site setter empties and refills the same instances, so a view bound to a
    ''' list keeps a valid reference.
    ''' </summary>
    Private _doorTZAssignments As New ObservableCollection(Of TogglableDevice)
    Private _auxOutputTZAssignments As New ObservableCollection(Of TogglableDevice)
    Private _inputTZAssignments As New ObservableCollection(Of TogglableDevice)
    Private _readerTZAssignments As New ObservableCollection(Of TogglableDevice)
    Private _IOCBInputTZAssignments As New ObservableCollection(Of TogglableDevice)
    Private _IOCBOutputTZAssignments As New ObservableCollection(Of TogglableDevice)
    Private _ePlexDoorTZAssignments As New ObservableCollection(Of TogglableDevice)

    ''' <summary>
    ''' Unlike the device lists, this holds Floor objects and is filled only from the site's banks,
    ''' never from panels.
    ''' </summary>
    Private _floors As New ObservableCollection(Of Floor)
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Filled only while empty. A site with no doors is scanned again on every read.
    ''' </summary>
    Public ReadOnly Property DoorTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            ' The lists are created at construction, so in the shown code this guard only runs if
            ' a field has been set to Nothing; it keeps the Count test below from failing.
            If _doorTZAssignments Is Nothing Then _doorTZAssignments =
                New ObservableCollection(Of TogglableDevice)
            ' VB gives And higher precedence than AndAlso, so Site.Panels is read only after Site
            ' is known to be non-null.
            If _doorTZAssignments.Count = 0 And _
                    Site IsNot Nothing AndAlso _
                    Site.Panels IsNot Nothing Then

                ' Only ACU panels contribute doors. Other panel types are skipped.
                For Each acuPanel In (From p In Site.Panels
                                      Where TypeOf p Is ACU
                                      Select CType(p, ACU))
                    ' An ACU whose Doors is Nothing is skipped, not treated as an error. Example:
                    ' an ACU with two doors, a non-ACU panel and an ACU with Doors set to Nothing
                    ' yield a list of two doors.
                    If acuPanel.Doors IsNot Nothing Then
                        For Each acuDoor In acuPanel.Doors
                            ' Doors keep panel order, and within a panel they keep that panel's
                            ' own door order.
                            _doorTZAssignments.Add(acuDoor)
                        Next
                    End If
                Next
            End If
            ' The same instance is returned on every read, so callers that keep it see later Clear
            ' and refill calls from the Site setter.
            Return _doorTZAssignments
        End Get
    End Property

    Public ReadOnly Property AuxOutputTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            If _auxOutputTZAssignments Is Nothing Then _auxOutputTZAssignments =
                New ObservableCollection(Of TogglableDevice)
            ' The empty test works as the "already filled" flag, so a site with no auxiliary
            ' outputs is scanned again on every read; the result is still an empty list.
            If _auxOutputTZAssignments.Count = 0 And _
                    Site IsNot Nothing AndAlso _
                    Site.Panels IsNot Nothing Then

                For Each acuPanel In (From p In Site.Panels
                                      Where TypeOf p Is ACU
                                      Select CType(p, ACU))
                    ' Auxiliary outputs of an ACU are skipped when its list is Nothing, the same
                    ' way as doors.
                    If acuPanel.AuxiliaryOutputs IsNot Nothing Then
                        For Each auxout In acuPanel.AuxiliaryOutputs
                            _auxOutputTZAssignments.Add(auxout)
                        Next
                    End If
                Next
            End If
            Return _auxOutputTZAssignments
        End Get
    End Property

    Public ReadOnly Property InputTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            If _inputTZAssignments Is Nothing Then
                _inputTZAssignments =
                New ObservableCollection(Of TogglableDevice)
            End If
            ' The same fill-once rule as the other lists: inputs are collected only while the list
            ' is empty, and only when the site and its panels exist.
            If _inputTZAssignments.Count = 0 And
                    Site IsNot Nothing AndAlso
                    Site.Panels IsNot Nothing Then

                For Each acuPanel In (From p In Site.Panels
                                     Where TypeOf p Is ACU
                                     Select CType(p, ACU))

                    If acuPanel.Inputs IsNot Nothing Then
                        For Each inp In acuPanel.Inputs
                            _inputTZAssignments.Add(inp)
                        Next
                    End If
                Next
            End If
            Return _inputTZAssignments
        End Get
    End Property

    Public ReadOnly Property ReaderTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            If _readerTZAssignments Is Nothing Then _readerTZAssignments =
                New ObservableCollection(Of TogglableDevice)
            ' Readers come from two sources: panel readers are added first, then readers of the
            ' ECUs in each bank.
            If _readerTZAssignments.Count = 0 And Site IsNot Nothing Then
                ' The Panels check is separate here, unlike the other lists, so the bank readers
                ' below are still collected when a site has banks but no Panels list.
                If Site.Panels IsNot Nothing Then
                    ' The TypeOf filter guarantees the implicit cast to ACU succeeds for every
                    ' element.
                    For Each acuPanel As ACU In (From x In Site.Panels
                                                 Where TypeOf x Is ACU)

                        ' Each reader of the ACU is appended before any bank reader.
                        For Each rdr In acuPanel.Readers
                            _readerTZAssignments.Add(rdr)
                        Next
                    Next
                End If

                If Site.Banks IsNot Nothing Then
                    ' The query flattens banks into ECUs and ECUs into readers, and skips banks
                    ' whose ECUs is Nothing. Example: bank A with ECUs Nothing and bank B with two
                    ' ECUs of three readers each add six readers after all panel readers.
                    For Each rdr In (From b In Site.Banks
                                     Where b.ECUs IsNot Nothing
                                     From e In b.ECUs
                                     From rd In e.Readers
                                     Select rd)

                        _readerTZAssignments.Add(rdr)
                    Next
                End If
            End If
            Return _readerTZAssignments
        End Get
    End Property

    Public ReadOnly Property IOCBInputTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            If _IOCBInputTZAssignments Is Nothing Then
                _IOCBInputTZAssignments = New ObservableCollection(Of TogglableDevice)
            End If
            If _IOCBInputTZAssignments.Count = 0 And
                Site IsNot Nothing AndAlso
                Site.Panels IsNot Nothing Then
                For Each acuPanel In (From p In Site.Panels
                                     Where TypeOf p Is ACU
                                     Select CType(p, ACU))
                    ' DGP_SNIB3, EdgeEVO and EPlex panels contribute no IOCB inputs, even when
                    ' their IOCBInputs list is set.
                    If acuPanel.PanelType <> Enums.PanelType.DGP_SNIB3 AndAlso
                        acuPanel.PanelType <> Enums.PanelType.EdgeEVO AndAlso
                        acuPanel.PanelType <> Enums.PanelType.EPlex Then
                        ' For ACUs of any other panel type, a Nothing IOCBInputs list is skipped
                        ' rather than failing.
                        If acuPanel.IOCBInputs IsNot Nothing Then
                            For Each input In acuPanel.IOCBInputs
                                _IOCBInputTZAssignments.Add(input)
                            Next
                        End If
                    End If
                Next
            End If
            Return _IOCBInputTZAssignments
        End Get
    End Property

    Public ReadOnly Property IOCBOutputTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            If _IOCBOutputTZAssignments Is Nothing Then
                _IOCBOutputTZAssignments = New ObservableCollection(Of TogglableDevice)
            End If
            If _IOCBOutputTZAssignments.Count = 0 And
                Site IsNot Nothing AndAlso
                Site.Panels IsNot Nothing Then
                For Each acuPanel In (From p In Site.Panels
                                     Where TypeOf p Is ACU
                                     Select CType(p, ACU))
                    ' Same panel-type exclusion as IOCBInputTZAssignments, so the two IOCB lists
                    ' cover the same panels.
                    If acuPanel.PanelType <> Enums.PanelType.DGP_SNIB3 AndAlso
                        acuPanel.PanelType <> Enums.PanelType.EdgeEVO AndAlso
                        acuPanel.PanelType <> Enums.PanelType.EPlex Then
                        ' IOCB outputs of the allowed panel types are appended in panel order, and
                        ' a Nothing list is skipped.
                        If acuPanel.IOCBOutputs IsNot Nothing Then
                            For Each output In acuPanel.IOCBOutputs
                                _IOCBOutputTZAssignments.Add(output)
                            Next
                        End If
                    End If
                Next
            End If
            Return _IOCBOutputTZAssignments
        End Get
    End Property

    Public ReadOnly Property EPlexDoorTZAssignments() As ObservableCollection(Of TogglableDevice)
        Get
            If _ePlexDoorTZAssignments Is Nothing Then
                _ePlexDoorTZAssignments =
                    New ObservableCollection(Of TogglableDevice)
            End If
            ' EPlex doors are taken from the site's door groups rather than from panels. A door
            ' assigned to several groups is added once per group.
            If _ePlexDoorTZAssignments.Count = 0 And
                Site IsNot Nothing AndAlso
                Site.DoorGroups IsNot Nothing Then
                ' Groups whose AssignedDoors is Nothing are skipped. Example: group 1 with doors X
                ' and Y and group 2 with door Y give the list X, Y, Y.
                For Each plexDoor In (From b In Site.DoorGroups
                                      Where b.AssignedDoors IsNot Nothing
                                      From e In b.AssignedDoors
                                      Select e)
                    _ePlexDoorTZAssignments.Add(plexDoor)
                Next
            End If
            Return _ePlexDoorTZAssignments
        End Get
    End Property

    ''' <summary>
    ''' This getter tests _site directly and uses AndAlso throughout, so Count and Banks are
    ''' evaluated only when a site is set. There is no Nothing guard because the Site setter always
    ''' reassigns the field from this getter.
    ''' </summary>
    Public ReadOnly Property Floors() As ObservableCollection(Of Floor)
        Get
            ' Floors from all banks are merged into one list in bank order.
            If _site IsNot Nothing AndAlso
                _floors.Count = 0 AndAlso
                Site.Banks IsNot Nothing Then
                For Each siteBank In Site.Banks
                    ' Banks whose Floors is Nothing add nothing, and an empty result is scanned
                    ' again on the next read.
                    If siteBank.Floors IsNot Nothing Then
                        For Each flr In siteBank.Floors
                            _floors.Add(flr)
                        Next
                    End If
                Next
            End If
            Return _floors
        End Get
    End Property

    ''' <summary>
    ''' Setting this property is the only step in the shown code that empties the lists, so each
    ''' list shows the devices of the site that was current when the list was filled.
    ''' </summary>
    Public Property Site() As Site
        Get
            Return _site
        End Get
        Set(ByVal value As Site)
            ' The new site must be stored before the lists are rebuilt, because the getters below
            ' read Site.
            _site = value
            ' Only lists that were already filled are rebuilt. Clear empties the list, and the
            ' getter then refills the same instance from the new site, so bound views keep their
            ' reference. Lists never read stay empty and fill on their next read.
            If _doorTZAssignments IsNot Nothing AndAlso
                _doorTZAssignments.Count > 0 Then

                _doorTZAssignments.Clear()
                ' The getter returns the instance it just refilled, so this assignment leaves the
                ' field pointing to the same object. Clear raises one Reset change on the
                ' collection, and the refill then raises one Add change for each device.
                _doorTZAssignments = DoorTZAssignments
            End If
            If _auxOutputTZAssignments IsNot Nothing AndAlso
                _auxOutputTZAssignments.Count > 0 Then

                _auxOutputTZAssignments.Clear()
                ' If the new site is Nothing, or has no auxiliary outputs, the getter adds nothing
                ' and the list stays empty until a later read finds devices.
                _auxOutputTZAssignments = AuxOutputTZAssignments
            End If
            If _inputTZAssignments IsNot Nothing AndAlso
                _inputTZAssignments.Count > 0 Then

                _inputTZAssignments.Clear()
                _inputTZAssignments = InputTZAssignments
            End If
            If _readerTZAssignments IsNot Nothing AndAlso
                _readerTZAssignments.Count > 0 Then
                _readerTZAssignments.Clear()
                ' The rebuild repeats both sources, panel readers first and then bank readers, so
                ' the order matches a first fill.
                _readerTZAssignments = ReaderTZAssignments
            End If
            If _IOCBInputTZAssignments IsNot Nothing AndAlso _
                _IOCBInputTZAssignments.Count > 0 Then

                _IOCBInputTZAssignments.Clear()
                _IOCBInputTZAssignments = IOCBInputTZAssignments
            End If
            If _IOCBOutputTZAssignments IsNot Nothing AndAlso _
                _IOCBOutputTZAssignments.Count > 0 Then

                _IOCBOutputTZAssignments.Clear()
                _IOCBOutputTZAssignments = IOCBOutputTZAssignments
            End If
            If _ePlexDoorTZAssignments IsNot Nothing AndAlso
                _ePlexDoorTZAssignments.Count > 0 Then

                _ePlexDoorTZAssignments.Clear()
                ' The EPlex list is rebuilt from the new site's door groups in the same way, so
                ' its instance also survives the change of site.
                _ePlexDoorTZAssignments = EPlexDoorTZAssignments
            End If
            If _floors IsNot Nothing AndAlso _floors.Count > 0 Then
                _floors.Clear()
                ' Floors is rebuilt last. Its getter needs _site, which is already set above.
                _floors = Floors
            End If
            ' Raised after every rebuild so bindings read the new contents.
            RaisePropertyChangedEvent(Me, SitePropertyChanged)
            ' These notifications are raised even for lists that were not rebuilt. A binding that
            ' reads the getter again then fills a still-empty list from the new site.
            RaisePropertyChangedEvent(Me, DoorTZAssignmentsPropertyChanged)
            RaisePropertyChangedEvent(Me, AuxOutputTZAssignmentsPropertyChanged)
            RaisePropertyChangedEvent(Me, InputTZAssignmentsPropertyChanged)
            RaisePropertyChangedEvent(Me, ReaderTZAssignmentsPropertyChanged)
            RaisePropertyChangedEvent(Me, IOCBInputTZAssignmentsPropertyChanged)
            RaisePropertyChangedEvent(Me, IOCBOutputTZAssignmentsPropertyChanged)
        End Set
    End Property

#End Region

#Region "Public Methods"

    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim result As Boolean
        Return result
    End Function
    ''' <summary>
    ''' keepChanges is passed unchanged to each ACU's children, to the banks and to the door groups.
    ''' </summary>
    Public Sub Refresh(keepChanges As Boolean)
        ' Refresh updates the site's model objects but not this class's lists. A list that is
        ' already filled keeps the objects it collected until Site is set again.
        If Site IsNot Nothing Then
            If Site.Panels IsNot Nothing Then
                For Each acuPanel In (From p In Site.Panels
                                      Where TypeOf p Is ACU
                                      Select CType(p, ACU))
                    ' Only ACU panels are refreshed here, matching the panels the device lists are
                    ' built from.
                    acuPanel.RefreshChildren(keepChanges)
                Next
            End If
            If Site.Banks IsNot Nothing Then
                ' Banks are refreshed as one collection, which covers the sources of the ECU
                ' readers and of the floors.
                Site.Banks.Refresh(keepChanges)
            End If
            If Site.DoorGroups IsNot Nothing Then
                ' Door groups, the source of the EPlex door list, receive Nothing as their second
                ' argument.
                Site.DoorGroups.Refresh(keepChanges, Nothing)
            End If
        End If
    End Sub
#End Region


End Class

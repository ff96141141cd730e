Imports System.Xml.Serialization
Imports System.Reflection
Imports Telerik.Windows.Controls

Namespace LayoutSerializer
    ''' <summary>
    ''' Saved state of one status widget. The base keeps the widget's title; each subclass adds the
    ''' selections of its widget's view model as attributes named like the view model's properties.
    ''' Objects are saved by ID (a time zone by its Id) and looked up again on restore.
    ''' </summary>
    Public Class Pane

        <XmlAttribute()> _
        Public Property Title As String

        ''' <summary>
        ''' Widget type of each pane type. A pane type not listed here restores as a plain Widget.
        ''' </summary>
        Private Shared ReadOnly WidgetTypes As New Dictionary(Of Type, Type) From {
            {GetType(DoorStatusPane), GetType(DoorStatusWidget)},
            {GetType(ReaderStatusPane), GetType(ReaderStatusWidget)},
            {GetType(EPlexDoorStatusPane), GetType(EPlexDoorStatusWidget)},
            {GetType(InputStatusPane), GetType(InputStatusWidget)},
            {GetType(AuxiliaryOutputStatusPane), GetType(AuxiliaryOutputStatusWidget)},
            {GetType(IOCBInputStatusPane), GetType(IOCBInputStatusWidget)},
            {GetType(IOCBOutputStatusPane), GetType(IOCBOutputStatusWidget)},
            {GetType(OnlineTransactionsPane), GetType(OnlineTransactionWidget)},
            {GetType(CredentialTransactionPhotosPane), GetType(CredentialTransactionPhotosWidget)},
            {GetType(FloorStatusPane), GetType(FloorStatusWidget)},
            {GetType(PanelCountPane), GetType(PanelCardCountWidget)},
            {GetType(PanelStatusPane), GetType(PanelStatusWidget)},
            {GetType(ResetAntiPassbackPane), GetType(ResetAntiPassbackWidget)},
            {GetType(ReaderDiagPane), GetType(ReaderDiagWidget)},
            {GetType(TimeZoneStatusPane), GetType(TimeZoneStatusWidget)},
            {GetType(PartitionStatusPane), GetType(PartitionStatusWidget)},
            {GetType(ZoneStatusPane), GetType(ZoneStatusWidget)},
            {GetType(AreaStatusPane), GetType(AreaStatusWidget)},
            {GetType(SoftwareConnectionsStatusPane), GetType(SoftwareConnectionsWidget)},
            {GetType(VisitStatusPane), GetType(VisitStatusWidget)},
            {GetType(PeopleLastSeenPane), GetType(PeopleLastSeenStatusWidget)},
            {GetType(GatewayStatusPane), GetType(GatewayStatusWidget)},
            {GetType(EPlexOperationPane), GetType(EPlexOperationWidget)},
            {GetType(CameraStatusPane), GetType(CameraStatusWidget)}}

        ''' <summary>
        ''' The widgets put their view model in Title, which keeps the title text as its own Title;
        ''' a plain Widget has the text in Title.
        ''' </summary>
        Public Shared Function CreateFromRadPane(ByVal existingRadPane As RadPane) As Pane
            Dim paneType = WidgetTypes.FirstOrDefault(Function(p) p.Value Is existingRadPane.GetType).Key
            Dim result As Pane = If(paneType Is Nothing, New Pane, DirectCast(Activator.CreateInstance(paneType), Pane))

            If paneType Is Nothing Then
                result.Title = CStr(existingRadPane.Title)
            Else
                Dim viewModel As Object = existingRadPane.Title
                result.Title = CStr(viewModel.Title)
                For Each prop In SavedProperties(paneType)
                    prop.SetValue(result, KeyOf(viewModel.GetType.GetProperty(prop.Name).GetValue(viewModel)))
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds the widget again and gives its view model the saved selections. A selection not
        ''' saved, or that no longer exists (deleted, or not among the user's sites), is left unset.
        ''' </summary>
        Public Function GetRadPane() As RadPane
            Dim widgetType As Type = Nothing
            If Not WidgetTypes.TryGetValue(Me.GetType, widgetType) Then Return New Widget(Title)

            Dim widget = DirectCast(Activator.CreateInstance(widgetType, Title), RadPane)
            Dim viewModel As Object = widget.Title
            For Each prop In SavedProperties(Me.GetType)
                Dim saved = prop.GetValue(Me)
                If saved Is Nothing Then Continue For
                Dim target = viewModel.GetType.GetProperty(prop.Name)
                If TypeOf saved Is String AndAlso target.PropertyType IsNot GetType(String) Then
                    saved = Lookup(prop.Name, CStr(saved), viewModel)
                    If saved Is Nothing Then Continue For
                End If
                target.SetValue(viewModel, saved)
            Next
            Return widget
        End Function

        ''' <summary>
        ''' The subclass's own properties, with SelectedSite and SelectedGateway first: setting
        ''' them clears the selections that belong to them.
        ''' </summary>
        Private Shared Function SavedProperties(ByVal paneType As Type) As IEnumerable(Of PropertyInfo)
            Return paneType.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).
                OrderBy(Function(p) If(p.Name = "SelectedSite" OrElse p.Name = "SelectedGateway", 0, 1))
        End Function

        Private Shared Function KeyOf(ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is String OrElse value.GetType.IsValueType Then Return value
            If TypeOf value Is TimeZoneInfo Then Return DirectCast(value, TimeZoneInfo).Id
            Dim idProperty = value.GetType.GetProperty("ID")
            If idProperty Is Nothing Then Return Nothing
            Return idProperty.GetValue(value).ToString
        End Function

        Private Shared Function Lookup(ByVal name As String, ByVal key As String, ByVal viewModel As Object) As Object
            Dim candidates As IEnumerable
            Select Case name
                Case "SelectedSite" : candidates = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                Case "SelectedGateway" : candidates = ApplicationSettings.Gateways
                Case "SelectedTimeZone"
                    Return TimeZoneInfo.GetSystemTimeZones.FirstOrDefault(Function(tz) tz.Id = key)
                Case Else
                    Dim owner As Object = If(name = "SelectedEPlexDoor", viewModel.SelectedGateway, viewModel.SelectedSite)
                    If owner Is Nothing Then Return Nothing
                    Select Case name
                        Case "SelectedPanel" : candidates = owner.Panels
                        Case "SelectedBank" : candidates = owner.Banks
                        Case "SelectedDoorGroup" : candidates = owner.DoorGroups
                        Case "SelectedVideoDevice" : candidates = owner.VideoDevices
                        Case "SelectedEPlexDoor" : candidates = owner.AssignedDoors
                        Case Else : Return Nothing
                    End Select
            End Select
            For Each candidate As Object In candidates
                If Object.Equals(KeyOf(candidate), key) Then Return candidate
            Next
            Return Nothing
        End Function

    End Class
End Namespace

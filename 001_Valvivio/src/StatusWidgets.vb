Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' A status widget showing one content control over one view model, built the way the camera,
''' gateway and software connection widgets are: Header keeps the title text, the view model keeps
''' it as Title and becomes the pane's Title, shown by the title template named by the subclass
''' (StylesDictionary.xaml), which holds the view model's site, panel or other selections.
''' </summary>
Friend MustInherit Class StatusWidget(Of TViewModel As New, TContent As UserControl)
    Inherits Widget

    ''' <summary>
    ''' Assigned once in the constructor. The New constraint on TViewModel is what lets it be
    ''' created without arguments.
    ''' </summary>
    Protected ReadOnly ViewModel As TViewModel

    Protected Sub New(title As Object, titleTemplateKey As String)
        MyBase.New(title)
        ' Header must take the title text before Title is replaced by the view model two steps
        ' later. After that, Me.Title would be the view model rather than the text.
        Me.Header = Me.Title
        ' TryFindResource returns Nothing for a missing key instead of throwing, and TryCast also
        ' gives Nothing for a resource that is not a DataTemplate. Either way the widget is built
        ' without a title template.
        Me.TitleTemplate = TryCast(Me.TryFindResource(titleTemplateKey), DataTemplate)

        ViewModel = New TViewModel
        ' Late bound: every status view model has a Title property, but no common base declares it.
        CObj(ViewModel).Title = Me.Title
        ' From here on, Title is the view model itself, so the title template binds to it. The
        ' text stays reachable through Header and the view model's own Title.
        Me.Title = ViewModel

        ' SetContent receives only the type of TContent. The next line casts Content to
        ' UserControl with DirectCast, which throws if the content is anything else.
        Me.SetContent(GetType(TContent))
        ' The content and the title template share this one view model instance, so a selection
        ' made in the title is what the content reads.
        DirectCast(Content, UserControl).DataContext = ViewModel
    End Sub

End Class

''' <summary>
''' SitePanelStatusWidgetTitleTemplate serves nine of the widgets below: door, reader, input,
''' auxiliary output, both IOCB widgets, online transactions, credential transaction photos and time
''' zone.
''' </summary>
Friend Class DoorStatusWidget : Inherits StatusWidget(Of DoorStatusViewModel, DoorStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class ReaderStatusWidget : Inherits StatusWidget(Of ReaderStatusViewModel, ReaderStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

''' <summary>
''' Uses a title template of its own, separate from the door widget above.
''' </summary>
Friend Class EPlexDoorStatusWidget : Inherits StatusWidget(Of EPlexDoorStatusViewModel, EPlexDoorStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "EPlexDoorStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class InputStatusWidget : Inherits StatusWidget(Of InputStatusViewModel, InputStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class AuxiliaryOutputStatusWidget : Inherits StatusWidget(Of AuxiliaryOutputStatusViewModel, AuxiliaryOutputStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class IOCBInputStatusWidget : Inherits StatusWidget(Of IOCBInputStatusViewModel, IOCBInputStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class IOCBOutputStatusWidget : Inherits StatusWidget(Of IOCBOutputStatusViewModel, IOCBOutputStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class OnlineTransactionWidget : Inherits StatusWidget(Of OnlineTransactionsViewModel, OnlineTransactionsContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class CredentialTransactionPhotosWidget : Inherits StatusWidget(Of CredentialTransactionPhotosViewModel, CredentialTransactionPhotosContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

''' <summary>
''' Floor status has its own title template.
''' </summary>
Friend Class FloorStatusWidget : Inherits StatusWidget(Of FloorStatusViewModel, FloorStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "FloorStatusWidgetTitleTemplate")
    End Sub
End Class

''' <summary>
''' SiteServedPanelStatusWidgetTitleTemplate is shared with the reader diagnostics, partition, zone
''' and area widgets.
''' </summary>
Friend Class PanelCardCountWidget : Inherits StatusWidget(Of PanelCardCountViewModel, PanelCardCountContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteServedPanelStatusWidgetTitleTemplate")
    End Sub
End Class

''' <summary>
''' SiteStatusWidgetTitleTemplate is used here and by ResetAntiPassbackWidget only.
''' </summary>
Friend Class PanelStatusWidget : Inherits StatusWidget(Of PanelStatusViewModel, PanelStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class ResetAntiPassbackWidget : Inherits StatusWidget(Of ResetAntiPassbackViewModel, ResetAntiPassbackContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class ReaderDiagWidget : Inherits StatusWidget(Of ReaderDiagViewModel, ReaderDiagContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteServedPanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class TimeZoneStatusWidget : Inherits StatusWidget(Of TimeZoneStatusViewModel, TimeZoneStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SitePanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class PartitionStatusWidget : Inherits StatusWidget(Of PartitionStatusViewModel, PartitionStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteServedPanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class ZoneStatusWidget : Inherits StatusWidget(Of ZoneStatusViewModel, ZoneStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteServedPanelStatusWidgetTitleTemplate")
    End Sub
End Class

Friend Class AreaStatusWidget : Inherits StatusWidget(Of AreaStatusViewModel, AreaStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "SiteServedPanelStatusWidgetTitleTemplate")
    End Sub
End Class

''' <summary>
''' The only widget here that uses the plain StatusWidgetTitleTemplate key.
''' </summary>
Friend Class VisitStatusWidget : Inherits StatusWidget(Of VisitStatusViewModel, VisitStatusContent)
    Public Sub New(title As Object)
        MyBase.New(title, "StatusWidgetTitleTemplate")
    End Sub
End Class

''' <summary>
''' Takes its own title template key, as EPlexDoorStatusWidget and FloorStatusWidget do.
''' </summary>
Friend Class EPlexOperationWidget : Inherits StatusWidget(Of EPlexOperationViewModel, EPlexOperationContent)
    Public Sub New(title As Object)
        MyBase.New(title, "EPlexOperationWidgetTitleTemplate")
    End Sub
End Class

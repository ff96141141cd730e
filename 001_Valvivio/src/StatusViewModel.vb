' Acts as the base for status view models. On construction it subscribes to the FilterReset event
' of the current principal's site collection. Whenever exactly one site is visible, it pushes that
' site into the derived class's SelectedSite. Derived types are matched by their exact runtime
' type, so a subclass that is not listed in GetOnlySite gets no automatic selection. It also
' raises PropertyChanged for subclasses. On Dispose it detaches the handler from the Sites of
' whatever principal is current at that moment.
Imports System.ComponentModel
Imports System.Threading

Friend Class StatusViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Sub New()
        ' The thread's principal must be a ValvivioPrincipal, or this cast fails. The handler
        ' keeps this instance reachable from Sites until Dispose removes it.
        AddHandler CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FilterReset, AddressOf Me.SiteFilterReset
        ' Runs once in the base constructor. The derived SelectedSite setter therefore runs before
        ' the derived constructor's own statements and field initializers.
        GetOnlySite()
    End Sub

    ''' <summary>
    ''' When Sites.Count is 1, selects Sites(0) in the matching subclass. With zero or several sites
    ''' it changes nothing and leaves the current selection as it is.
    ''' </summary>
    Sub GetOnlySite()
        With Me
            If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Count = 1 Then
                Dim site As Site = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites(0)
                ' Select Case compares the exact Type, so a class derived from one of these
                ' subclasses matches no case. The <> test uses the Site type's own operator and
                ' skips reassigning the same site. This matters because the door and reader
                ' setters clear SelectedPanel on every assignment.
                Select Case .GetType
                    Case GetType(DoorStatusViewModel)
                        If CType(Me, DoorStatusViewModel).SelectedSite <> site Then
                            CType(Me, DoorStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(ReaderStatusViewModel)
                        If CType(Me, ReaderStatusViewModel).SelectedSite <> site Then
                            CType(Me, ReaderStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(InputStatusViewModel)
                        If CType(Me, InputStatusViewModel).SelectedSite <> site Then
                            CType(Me, InputStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(AuxiliaryOutputStatusViewModel)
                        If CType(Me, AuxiliaryOutputStatusViewModel).SelectedSite <> site Then
                            CType(Me, AuxiliaryOutputStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(IOCBInputStatusViewModel)
                        If CType(Me, IOCBInputStatusViewModel).SelectedSite <> site Then
                            CType(Me, IOCBInputStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(IOCBOutputStatusViewModel)
                        If CType(Me, IOCBOutputStatusViewModel).SelectedSite <> site Then
                            CType(Me, IOCBOutputStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(PanelStatusViewModel)
                        If CType(Me, PanelStatusViewModel).SelectedSite <> site Then
                            CType(Me, PanelStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(FloorStatusViewModel)
                        If CType(Me, FloorStatusViewModel).SelectedSite <> site Then
                            CType(Me, FloorStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(PanelCardCountViewModel)
                        If CType(Me, PanelCardCountViewModel).SelectedSite <> site Then
                            CType(Me, PanelCardCountViewModel).SelectedSite = site
                        End If
                    Case GetType(ReaderDiagViewModel)
                        If CType(Me, ReaderDiagViewModel).SelectedSite <> site Then
                            CType(Me, ReaderDiagViewModel).SelectedSite = site
                        End If
                    Case GetType(TimeZoneStatusViewModel)
                        If CType(Me, TimeZoneStatusViewModel).SelectedSite <> site Then
                            CType(Me, TimeZoneStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(ZoneStatusViewModel)
                        If CType(Me, ZoneStatusViewModel).SelectedSite <> site Then
                            CType(Me, ZoneStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(ResetAntiPassbackViewModel)
                        If CType(Me, ResetAntiPassbackViewModel).SelectedSite <> site Then
                            CType(Me, ResetAntiPassbackViewModel).SelectedSite = site
                        End If
                    Case GetType(PartitionStatusViewModel)
                        If CType(Me, PartitionStatusViewModel).SelectedSite <> site Then
                            CType(Me, PartitionStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(AreaStatusViewModel)
                        If CType(Me, AreaStatusViewModel).SelectedSite <> site Then
                            CType(Me, AreaStatusViewModel).SelectedSite = site
                        End If
                    Case GetType(EPlexDoorStatusViewModel)
                        If CType(Me, EPlexDoorStatusViewModel).SelectedSite <> site Then
                            CType(Me, EPlexDoorStatusViewModel).SelectedSite = site
                        End If
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Runs after the visible sites change and re-applies the single-site rule. With several sites,
    ''' the old selection stays.
    ''' </summary>
    Private Sub SiteFilterReset()
        GetOnlySite()
    End Sub


    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises the event with this instance as sender. Property names are passed as literal strings,
    ''' so renaming a property means updating every call that names it.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The handler is removed only when the first call passes disposing True. disposedValue is set
    ''' even when disposing is False, so a later Dispose() skips the removal.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                RemoveHandler CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FilterReset, AddressOf Me.SiteFilterReset
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by Dispose(Boolean) so that the handler removal runs at most once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls
#End Region

End Class

' Wraps one Panel for the hardware page, exposing ping and version commands and an edit-permission
' check based on the current thread's principal. Identity is the ID copied from the panel, or a
' fresh Guid when created empty, and Equals and the = and <> operators compare that ID rather than
' the panel's contents. Ping sends one ICMP echo to the panel's configured IP address and reports
' success or failure in a localized message box, logging exceptions before display.
Imports Valvivio.ResourceTools

Class PanelViewModel
    Inherits DeviceViewModelBase
    Implements IEquatable(Of PanelViewModel)

#Region "Backing Fields"
    Private _panel As Panel
#End Region 'Backing Fields

    Private Shared PanelPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Panel")

    Public Property Ping As Commands.RelayCommand
    ''' <summary>
    ''' Whether the signed-in user may change the panel: the hardware page saves only for the
    ''' Edit-Hardware role.
    ''' </summary>
    Public ReadOnly Property CanEdit As Boolean
        Get
            Return TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Hardware")
        End Get
    End Property
    Public Property Version As Commands.RelayCommand
    Public Property Panel As Panel
        Get
            Return _panel
        End Get
        Set(value As Panel)
            _panel = value
            ' Only the setter notifies; the panel constructor writes the backing field, so no
            ' event fires during construction.
            RaisePropertyChangedEvent(Me, PanelPropertyChangedEventArgs)
        End Set
    End Property
    Public Sub New(ByVal panel As Panel)
        ' Runs the parameterless constructor first to build the Ping command, then replaces its
        ' freshly generated Guid with the panel's ID so this view model compares equal to any
        ' other wrapping the same panel.
        Me.New()
        Me.ID = panel.ID
        _panel = panel
    End Sub


    Public Sub New()
        ID = Guid.NewGuid
        ' Validate, which here always returns True, is given as the command's second delegate, the
        ' can-execute check.
        Ping = New Commands.RelayCommand(AddressOf PingPanel, AddressOf Me.Validate)
    End Sub

    Private Sub PingPanel()
        Dim title As String = CStr(LocalizationExtension.GetResource("Ping", Nothing))
        ' Blank or whitespace addresses are rejected before a Ping is created, so no echo is
        ' attempted without a target.
        If String.IsNullOrWhiteSpace(_panel.Communication.IP) Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("ProvideIPAddress", Nothing)), title)
            Exit Sub
        End If
        Dim pingSender As New System.Net.NetworkInformation.Ping
        Try
            Dim pingResult As System.Net.NetworkInformation.PingReply = pingSender.Send(_panel.Communication.IP)
            If pingResult.Status = System.Net.NetworkInformation.IPStatus.Success Then
                ' The PingSuccess resource takes four placeholders: reply address, echoed buffer
                ' length in bytes, round-trip time in milliseconds and the reply's time-to-live.
                HelperFunctions.DisplayInfoMessage(String.Format(LocalizationExtension.GetResource("PingSuccess", Nothing), pingResult.Address.ToString, pingResult.Buffer.Length, pingResult.RoundtripTime, pingResult.Options.Ttl), title)
            Else
                HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("PingFailed", Nothing), _panel.Communication.IP), title)
            End If
        Catch ex As Exception
            Dim message As String = String.Format(LocalizationExtension.GetResource("PingFailed", Nothing), _panel.Communication.IP)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Ping Failed", Environment.NewLine, ex.ToString, ex.StackTrace))
            ' Send reports most errors as a PingException wrapping the underlying cause, so the
            ' inner message is shown when present; the full exception and stack trace are logged
            ' either way.
            If ex.InnerException IsNot Nothing Then
                message = String.Format("{0}{1}{2}", message, Environment.NewLine, ex.InnerException.Message)
            Else
                message = String.Format("{0}{1}{2}", message, Environment.NewLine, ex.Message)
            End If
            HelperFunctions.DisplayErrorMessage(message, title)
        Finally
            ' Ping holds unmanaged resources, so it is disposed on success, failure and exception
            ' alike.
            pingSender.Dispose()
        End Try
    End Sub

    Public Overloads Function Equals(ByVal other As PanelViewModel) As Boolean Implements IEquatable(Of PanelViewModel).Equals
        ' Two view models are equal when their IDs match, even if they wrap different Panel
        ' instances; Nothing is never equal.
        Return other IsNot Nothing AndAlso Guid.Equals(ID, other.ID)
    End Function
    Public Shared Operator <>(ByVal left As PanelViewModel, ByVal right As PanelViewModel) As Boolean
        ' A Nothing left side differs only from a non-Nothing right side, so two Nothing operands
        ' compare equal.
        Return If(left Is Nothing, right IsNot Nothing, Not left.Equals(right))
    End Operator
    Public Shared Operator <>(ByVal left As PanelViewModel, right As Object) As Boolean
        ' Returns True unless both operands are exactly PanelViewModel at runtime; otherwise the
        ' ID comparison decides.
        If Not (left.GetType Is GetType(PanelViewModel) And right.GetType Is GetType(PanelViewModel)) Then Return True
        Return Not left.Equals(right)
    End Operator
    Public Shared Operator <>(ByVal left As Object, ByVal right As PanelViewModel) As Boolean
        If Not (left.GetType Is GetType(PanelViewModel) And right.GetType Is GetType(PanelViewModel)) Then Return True
        Return Not left.Equals(CType(right, Object))
    End Operator
    Public Shared Operator =(ByVal left As PanelViewModel, ByVal right As PanelViewModel) As Boolean
        ' Mirrors the typed <>: two Nothing values are equal, otherwise Equals decides by ID.
        Return If(left Is Nothing, right Is Nothing, left.Equals(right))
    End Operator
    Public Shared Operator =(ByVal left As Object, ByVal right As PanelViewModel) As Boolean
        Return left.GetType Is GetType(PanelViewModel) And right.GetType Is GetType(PanelViewModel) AndAlso left.Equals(right)
    End Operator
    Public Shared Operator =(ByVal left As PanelViewModel, right As Object) As Boolean
        Return left.GetType Is GetType(PanelViewModel) And right.GetType Is GetType(PanelViewModel) AndAlso left.Equals(right)
    End Operator

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid As Boolean = True
        Return valid
    End Function
End Class

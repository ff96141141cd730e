''' <summary>
''' A device view model whose only state is a shared list of timer minute choices; Validate reports
''' every property valid without any checks.
''' </summary>
Class IOCBViewModel
    Inherits DeviceViewModelBase
#Region "Constants"
    Private Const MaxTimerValue As Integer = 240
#End Region
#Region "Shared Fields"
    Private Shared _timerMinuteValues As ObjectModel.ObservableCollection(Of Integer) = Nothing
#End Region
#Region "Public Shared Properties"
    Public Shared ReadOnly Property TimerMinuteValues As ObjectModel.ObservableCollection(Of Integer)
        Get
            ' Built on the first read and reused by every instance after that: 0 through 240
            ' inclusive, which is 241 values.
            If _timerMinuteValues Is Nothing Then
                _timerMinuteValues = New ObjectModel.ObservableCollection(Of Integer)
                For i As UInteger = 0 To MaxTimerValue
                    _timerMinuteValues.Add(CInt(i))
                Next
            End If
            Return _timerMinuteValues
        End Get
    End Property
#End Region
#Region "Constructors"
    Public Sub New()
    End Sub
#End Region
#Region "Public Methods"
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid = True
        Return valid
    End Function
#End Region
End Class

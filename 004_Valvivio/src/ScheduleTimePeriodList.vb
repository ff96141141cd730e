Public Class ScheduleTimePeriodList
    Inherits HelperClasses.MTObservableCollection(Of TimePeriod)

    'max number of time periods, for reading from hardware firmware
    Private _maxTimePeriods As Integer

#Region "Accessors"


    Public ReadOnly Property MaxTimePeriods() As Integer
        Get
            Return _maxTimePeriods
        End Get
    End Property
#End Region

#Region "Constructors"

    Protected Friend Sub New()
        ' -1 marks no maximum, so Add never refuses.
        _maxTimePeriods = -1
    End Sub


    Protected Friend Sub New(maxNumberOfTimePeriods As Integer)
        Me.New()
        _maxTimePeriods = maxNumberOfTimePeriods
    End Sub


    Protected Friend Sub New(listOfTimePeriods As List(Of TimePeriod))
        ' Starts without a maximum, so the given list may hold any number of periods.
        MyBase.New(listOfTimePeriods)
        _maxTimePeriods = -1
    End Sub

#End Region

#Region "Custom Add and Remove Methods"

    ''' <summary>
    ''' Adds a new time period to the collection
    ''' </summary>
    Public Overloads Sub Add()
        ' A negative maximum means no limit and zero refuses every add; with a maximum of 4
        ' and 4 periods held, this throws.
        If _maxTimePeriods < 0 OrElse Me.Count < _maxTimePeriods Then
            MyBase.Add(New TimePeriod)
        Else
            Throw New ArgumentException("Could not add new item: at the maximum number of time periods.")
        End If
    End Sub


    ''' <summary>
    ''' Adds passed-in time period to the collection
    ''' </summary>
    ''' <param name="item">Time period to add to the collection</param>
    Public Overloads Sub Add(item As TimePeriod)
        ' Same limit check as the parameterless Add; keep both in step.
        If _maxTimePeriods < 0 OrElse Me.Count < _maxTimePeriods Then
            MyBase.Add(item)
        Else
            Throw New ArgumentException("Could not add new item: at the maximum number of time periods.")
        End If
    End Sub


    ''' <summary>
    ''' Removes the given object from the list; needed because adding/removing based on <c>Equals</c> override - in List(Of T).Contains - does not work
    ''' </summary>
    ''' <param name="item">Item to remove from the collection</param>
    Public Overloads Function Remove(item As Object) As Object
        ' Removes the first stored period that Equals item, so an equal copy removes the
        ' stored instance without needing the same reference.
        Return MyBase.Remove(DirectCast(Items, List(Of TimePeriod)).Find(Function(foundItem) foundItem.Equals(item)))
    End Function

#End Region

End Class

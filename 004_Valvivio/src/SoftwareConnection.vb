' Wraps one software-connection DataRow, exposing its principal, machine, software and timestamp
' columns as properties, and keeps the connection alive with a periodic heartbeat. StartHeartBeat
' starts a 30-second timer whose Elapsed handler calls UpdateConnection. UpdateConnection checks
' that the row still exists, belongs to the current thread's ValvivioPrincipal and was seen within
' 20 minutes, then passes it to DAL.SoftwareConnections; each failure raises
' ConnectionNoLongerValid. The owning list refreshes the data and calls CheckForChanges, which
' recomputes the display name and queues PropertyChanged for each property. Delete stops the timer
' before the row is removed, and Dispose releases it before base disposal.
Imports Valvivio.HelperClasses
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class SoftwareConnection
    Inherits Base
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements IEquatable(Of SoftwareConnection)

#Region "Private variables"

    ''' <summary>
    ''' Created lazily by HeartBeatTimer and stays Nothing until the first StartHeartBeat, which
    ''' lets StopHeartBeat and Dispose skip it when no heartbeat ever ran.
    ''' </summary>
    Private _heartbeatTimer As Timers.Timer

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Raised by UpdateConnection when the row is detached, when the connection is more than 20
    ''' minutes stale, or when the DAL update hits a concurrency conflict; listeners should stop
    ''' using this object.
    ''' </summary>
    Public Event ConnectionNoLongerValid()

#End Region

#Region "Read-only properties"

    ''' <summary>
    ''' Filled from the PrincipalID column in the constructor and not reread afterwards, unlike
    ''' LastSeen and PrincipalName, which read the row on every get.
    ''' </summary>
    Public ReadOnly Property PrincipalID As Guid

    Public ReadOnly Property MachineName As String

    Public ReadOnly Property LastSeen() As DateTime
        Get
            ' A detached row yields Nothing, which for DateTime is DateTime.MinValue; the stored
            ' value is UTC and is converted before it is returned.
            If _row.RowState = DataRowState.Detached Then Return Nothing
            Return ConvertDateFromUTCDate(CDate(_row("LastSeen")))
        End Get
    End Property

    Public ReadOnly Property LastLogIn As DateTime
        Get
            If _row.RowState = DataRowState.Detached Then Return Nothing

            Return ConvertDateFromUTCDate(CDate(_row("LastLogIn")))
        End Get
    End Property

    Public ReadOnly Property PrincipalName() As String
        Get
            If _row.RowState = DataRowState.Detached Then Return String.Empty
            Return CStr(_row("PrincipalName"))
        End Get
    End Property

    Private _name As String

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

#End Region

#Region "Read-Write Properties"
    Private _softwareVersion As String
    Public ReadOnly Property SoftwareVersion As String
        Get
            Return _softwareVersion
        End Get
    End Property

    Private _softwareName As String
    Public ReadOnly Property SoftwareName As String
        Get
            Return _softwareName
        End Get
    End Property

#End Region

#Region "New"

    ''' <summary>
    ''' Creates a new instance of a software connection.
    ''' This class is called by the software connections list.
    ''' Do not use this directly. To log in or log out see the
    ''' methods in Valvivio.DAL
    ''' </summary>
    ''' <param name="row">Used to create this software connection</param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)

        Me._principalID = CType(_row("PrincipalID"), Guid)
        Me._machineName = _row("MachineName").ToString
        Me._softwareName = CType(_row("SoftwareName"), String)
        Me._softwareVersion = CType(_row("SoftwareVersion"), String)

        ' Joins GivenName and Surname with one space, so columns "A" and "B" give "A B"; a DBNull
        ' column formats as empty, leaving a leading or trailing space.
        Me._name = String.Format("{0} {1}", _row("GivenName"), _row("Surname"))
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Updates the row in the database for the current software connection 
    ''' object. If the row was deleted then returns false. There is little 
    ''' point in continuing to use this software connection object once it 
    ''' has been deleted.
    ''' </summary>
    ''' <returns>False if the row was deleted</returns>
    ''' <remarks></remarks>
    Public Function UpdateConnection() As Boolean
        ' Checked first because the remaining steps read columns of the row.
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent ConnectionNoLongerValid()
            Return False
        End If

        ' Only the owning principal may heartbeat. If the current principal is not a
        ' ValvivioPrincipal, the cast throws.
        If Not Object.Equals(_row("PrincipalID"), CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID) Then
            Throw New InvalidOperationException("You cannot execute a heartbeat for a principal that is not running in the current thread.")
        End If

        ' LastSeen, already converted from UTC, is compared with Now, so with LastSeen 25 minutes
        ' ago TotalMinutes is 25, above 20, and the connection is declared invalid without
        ' touching the database.
        If (Now() - LastSeen).TotalMinutes > 20 Then
            RaiseEvent ConnectionNoLongerValid()
            Return False
        End If

        ' A DBConcurrencyException from the DAL means the update matched no expected row, so it is
        ' reported as an invalid connection rather than rethrown.
        Try
            Return DAL.SoftwareConnections.UpdateConnection(_row)
        Catch ex As DBConcurrencyException
            RaiseEvent ConnectionNoLongerValid()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a timer that uses the guid provided during construction to update the connecion
    ''' every so often telling the server that you are there.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartHeartBeat()
        If _row.RowState = DataRowState.Detached Then
            Throw New InvalidOperationException("Cannot start heartbeat because the software connection is no longer valid")
        End If

        ' Same ownership check as UpdateConnection, done up front so the timer is not started for
        ' another principal's connection.
        If Not Object.Equals(_row("PrincipalID"), CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID) Then
            Throw New InvalidOperationException("You cannot execute a heartbeat for a principal that is not running in the current thread.")
        End If

        ' System.Timers.Timer repeats by default, so from here UpdateConnection runs every 30
        ' seconds on a thread-pool thread until StopHeartBeat or Dispose.
        HeartBeatTimer.Start()
    End Sub

    Private ReadOnly Property HeartBeatTimer() As Timers.Timer
        Get
            If _heartbeatTimer Is Nothing Then
                ' The interval is in milliseconds: 30000 gives one heartbeat every 30 seconds,
                ' well inside the 20-minute staleness window.
                _heartbeatTimer = New Timers.Timer(30000)
                AddHandler _heartbeatTimer.Elapsed, AddressOf _heartbeatTimer_Elapsed
            End If

            Return _heartbeatTimer
        End Get
    End Property

    ''' <summary>
    ''' Stops the heartbeat timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopHeartBeat()
        ' Tests the field rather than the property, so stopping does not create a timer that was
        ' never started.
        If _heartbeatTimer IsNot Nothing Then
            HeartBeatTimer.Stop()
        End If
    End Sub

#End Region

#Region "Shared methods"

    Public Shared Function GetSoftwareConnections(ByVal userID As Guid, ByVal softwareName As String) As String
        Return DAL.SoftwareConnections.GetSoftwareConnections(userID, softwareName)
    End Function

#End Region

#Region "Deletion"

    Protected Friend Overloads Overrides Sub Delete()
        ' Uses the current thread's principal; the cast throws if that principal is not a
        ' ValvivioPrincipal.
        Delete(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
    End Sub

    Friend Overloads Sub Delete(principal As ValvivioPrincipal)
        ' Deleting an already removed row, or one owned by another principal, is silently ignored
        ' instead of throwing.
        If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Deleted Then Exit Sub

        If Not Object.Equals(_row("PrincipalID"), principal.ID) Then Exit Sub

        ' The heartbeat is stopped before removal so the timer does not keep updating a row that
        ' is gone.
        StopHeartBeat()
        DAL.SoftwareConnections.RemoveSoftwareConnection(_row)
    End Sub

#End Region

#Region "Check for changes"

    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
        ' This type tracks no row version, so the versioned overload inherited from Base always
        ' throws; callers use the parameterless overload.
        Throw New NotImplementedException("Software Connections do not have a row version. Please use the CheckForChanges method that takes no parameters.")
    End Sub

    Protected Friend Overloads Sub CheckForChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Only the display name is recomputed from the refreshed row; the other cached fields keep
        ' their construction values, while LastSeen and PrincipalName read the row live.
        _name = String.Format("{0} {1}", _row("GivenName"), _row("Surname"))

        OnPropertyChanged(PrincipalIDEventArgs)
        OnPropertyChanged(MachineNameEventArgs)
        OnPropertyChanged(LastSeenEventArgs)
        OnPropertyChanged(PrincipalNameEventArgs)
        OnPropertyChanged(SoftwareVersionEventArgs)
        OnPropertyChanged(SoftwareNameEventArgs)
        OnPropertyChanged(NameEventArgs)
    End Sub
#End Region

#Region "Auto heartbeat"
    Private Sub _heartbeatTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        UpdateConnection()
    End Sub
#End Region

#Region "Property change arguments"

    Protected Shared ReadOnly PrincipalIDEventArgs As New PropertyChangedEventArgs("PrincipalID")
    Protected Shared ReadOnly MachineNameEventArgs As New PropertyChangedEventArgs("MachineName")
    Protected Shared ReadOnly LastSeenEventArgs As New PropertyChangedEventArgs("LastSeen")
    Protected Shared ReadOnly PrincipalNameEventArgs As New PropertyChangedEventArgs("PrincipalName")
    Protected Shared ReadOnly SoftwareVersionEventArgs As New PropertyChangedEventArgs("SoftwareVersion")
    Protected Shared ReadOnly SoftwareNameEventArgs As New PropertyChangedEventArgs("SoftwareName")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly SecurityLevelEventArgs As New PropertyChangedEventArgs("SecurityLevel")

#End Region

#Region "Raise events"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Overloads Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' The event is handed to MTDispatchHelper.BeginInvoke rather than raised directly on the
        ' calling thread, which is often the list's refresh timer thread.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

#Region "IDisposable"
    Protected Overrides Sub Dispose(disposing as Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Managed cleanup only: the timer is disposed and cleared once, and base disposal
                ' runs on every call.
                If _heartbeatTimer IsNot Nothing Then
                    _heartbeatTimer.Dispose()
                    _heartbeatTimer = Nothing
                End If
            End If
        End If
        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub
#End Region

#Region "IEquatable"
    Public Overloads Function Equals(other As SoftwareConnection) As Boolean Implements IEquatable(Of SoftwareConnection).Equals
        ' Identity is the triple of principal, software name and machine name; version, timestamps
        ' and the row itself are ignored, so objects built from different rows with the same
        ' triple are equal.
        If Not Me.PrincipalID = other.PrincipalID Then Return False
        If Not Me._softwareName = other._softwareName Then Return False
        If Not Me._machineName = other._machineName Then Return False

        Return True
    End Function
#End Region

End Class

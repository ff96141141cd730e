Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.IO

''' <summary>
''' A sound of a site (a wave file kept in the database), which view filters play for the events
''' they show. One sound plays at a time.
''' </summary>
Public Class Sound
    Inherits UniqueBase

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly ContentsEventArgs As New PropertyChangedEventArgs("Contents")

    ''' <summary>
    ''' Raised when a sound starts playing and when it has stopped.
    ''' </summary>
    Public Shared Event SoundStarted()
    Public Shared Event SoundStopped()

    Private Shared _player As Media.SoundPlayer
    Private Shared ReadOnly _playerLock As New Object

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)
        MyBase.New(row, parentSite)
    End Sub

    Protected Friend Sub New(ByVal parentSite As Site)
        MyBase.New(DAL.Sound.Create(parentSite.ID), parentSite)
    End Sub

#Region "Properties"

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property Name() As String
        Get
            Return If(IsDBNull(_row("Name")), Nothing, _row("Name").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The wave file's bytes.
    ''' </summary>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredSound")>
    Public ReadOnly Property Contents() As Byte()
        Get
            Return If(IsDBNull(_row("Contents")), Nothing, DirectCast(_row("Contents"), Byte()))
        End Get
    End Property

#End Region

#Region "Playing"

    ''' <summary>
    ''' Takes the wave file as the sound's contents; a sound without a name is named after it.
    ''' </summary>
    Public Sub LoadSound(ByVal fileName As String)
        _propertyHistory.Add("Contents", Path.GetFileName(fileName), Me, False, "", True, Nothing)
        _row("Contents") = File.ReadAllBytes(fileName)
        OnPropertyChanged(ContentsEventArgs)
        If String.IsNullOrEmpty(Name) Then Name = Path.GetFileNameWithoutExtension(fileName)
    End Sub

    ''' <summary>
    ''' Plays the sound in the background, stopping the one playing. A sound without contents, or
    ''' whose contents are no wave file, throws InvalidOperationException.
    ''' </summary>
    Public Sub Play()
        If Contents Is Nothing Then Throw New InvalidOperationException(Utils.GetDataValidationResource("RequiredSound"))

        Dim player As New Media.SoundPlayer(New MemoryStream(Contents))
        ' Load reads the header, so a file that is no wave file fails here, on the caller's thread.
        player.Load()

        SyncLock _playerLock
            If _player IsNot Nothing Then _player.Stop()
            _player = player
        End SyncLock

        RaiseEvent SoundStarted()
        Threading.Tasks.Task.Run(Sub()
                                     Try
                                         player.PlaySync()
                                     Catch ex As Exception
                                         ErrorManagement.LogError(ex.ToString)
                                     End Try
                                     SyncLock _playerLock
                                         If _player Is player Then _player = Nothing
                                     End SyncLock
                                     RaiseEvent SoundStopped()
                                 End Sub)
    End Sub

    ''' <summary>
    ''' Stops the sound playing, whichever it is.
    ''' </summary>
    Public Sub [Stop]()
        SyncLock _playerLock
            If _player IsNot Nothing Then _player.Stop()
        End SyncLock
    End Sub

#End Region

    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        PreSave()
        DAL.Sound.Save(_row, transaction)
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(ContentsEventArgs)
    End Sub

End Class

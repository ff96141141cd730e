' Holds one device status together with at most one photo, kept as the first entry of its own
' image list. Setting Photo changes that list, saves it to the database at once in a transaction,
' and then raises a change notice for Photo. ImageSourceOf finds the entry for a status among the
' application settings and turns its image bytes into a frozen WPF bitmap. If there is no such
' picture, it loads a PNG packaged with the application.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Imports Valvivio.Enums
Imports Valvivio.DAL
Imports ErrorManagement

Public Class DeviceStatusImage
  Inherits UniqueBase
  Public ReadOnly Property Status As DeviceStatusImages
    Get
      ' The status is read from the backing row's integer "Status" column, which the constructor
      ' receives.
      Return CInt(_row.Item("Status"))
    End Get
  End Property

  Private _photos As ValvivioImageList
  Private PhotoValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Photo"}
  Protected Shared ReadOnly PhotoEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Photo")
  Public Property Photo As ValvivioImage
    Get
      If _photos Is Nothing Then
        _photos = New ValvivioImageList(Me)
      End If
      ' Only the first list entry counts as the photo, and an empty list yields Nothing.
      If _photos.Count <> 0 Then Return _photos.Item(0)

      Return Nothing
    End Get
    Set(ByVal value As ValvivioImage)
      If _photos Is Nothing Then
        _photos = New ValvivioImageList(Me)
      End If

      ' A value on an empty list is simply added. Otherwise the current photo is removed first, so
      ' assigning Nothing clears the photo and a new value replaces it.
      If ((Not value Is Nothing) And (_photos.Count = 0)) Then
        _photos.Add(value)
      Else
        If _photos.Count > 0 Then _photos.Remove(_photos(0))
        If (Not value Is Nothing) Then _photos.Add(value)
      End If
      ' The photo is saved before listeners are notified, so handlers see it only after the save
      ' has been tried.
      SavePhoto()
      OnPropertyChanged(PhotoEventArgs)
    End Set
  End Property

  Protected Friend Sub New(ByVal row As DataRow)
    MyBase.New(row)
    _photos = New ValvivioImageList(Me)
  End Sub

  ''' <summary>
  ''' The picture the client shows for a status: the one chosen for it among the device status
  ''' images, else the client's own picture of that name (Resources/builtInName.png of the running
  ''' program).
  ''' </summary>
  Friend Shared Function ImageSourceOf(ByVal status As DeviceStatusImages, ByVal builtInName As String) As System.Windows.Media.ImageSource
    Dim chosen As DeviceStatusImage = ApplicationSettings.DeviceStatusImages.FirstOrDefault(Function(x) x.Status = status)
    If chosen IsNot Nothing AndAlso chosen.Photo IsNot Nothing AndAlso chosen.Photo.Image IsNot Nothing Then
      Dim picture As New System.Windows.Media.Imaging.BitmapImage()
      Using stream As New IO.MemoryStream(chosen.Photo.Image)
        picture.BeginInit()
        ' OnLoad reads the whole stream during EndInit, so the stream can be disposed at the end
        ' of the Using block. Freeze lets the bitmap be used across threads.
        picture.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        picture.StreamSource = stream
        picture.EndInit()
      End Using
      picture.Freeze()
      Return picture
    End If
    Return New System.Windows.Media.Imaging.BitmapImage(New Uri(String.Format("pack://application:,,,/Resources/{0}.png", builtInName)))
  End Function

  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()
    OnPropertyChanged(PhotoEventArgs)
  End Sub

  Friend Sub PropertyWasChanged()
    RaisePropertyChangedEvents()
  End Sub

  Protected Friend Overrides Sub Delete()
    ' Deleting goes through the Photo setter, so removing the photo is saved like any other
    ' change.
    Me.Photo = Nothing
  End Sub

  Private Sub SavePhoto()
    Dim saveOk As Boolean = False
    ' No save is tried while the database is marked unreachable, and a failed Open sets that mark
    ' for later saves. In both cases the list stays as edited.
    If DbExtensions.DatabaseState.CanConnect Then
      Using conn As DbConnection = Common.GetNewConnection()
        Try
          conn.Open()
        Catch ex As Exception
          LogError(ex.ToString)
          DbExtensions.DatabaseState.CanConnect = False
          Return
        End Try

        Using trans As DbTransaction = conn.BeginTransaction()
          Try
            _photos.Save(trans)
            If Me.Photo IsNot Nothing Then
              ' This runs on the same transaction, so it is rolled back together with the photo
              ' save.
              JoinImageLookup.ClearImages(Me.ID, Photo.ID, trans)
            End If
            trans.Commit()
            saveOk = True
          Catch ex As Exception
            LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            trans.Rollback()
          End Try
        End Using
      End Using
      ' After a commit, the list accepts its changes and reloads. After a failure, it drops them
      ' so memory matches the database.
      If saveOk Then
        _photos.AcceptChanges()
        _photos.Refresh(False)
      Else
        _photos.RejectChanges()
      End If
    End If
  End Sub

  Friend Sub Refresh()
    If _photos IsNot Nothing Then
      _photos.Refresh(False)
      OnPropertyChanged(PhotoEventArgs)
    End If
  End Sub
End Class

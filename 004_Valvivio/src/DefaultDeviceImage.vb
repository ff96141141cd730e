Imports System.Data.Common

Imports Valvivio.Enums
Imports Valvivio.DAL

''' <summary>
''' The picture shown for every device of one type that has no image of its own. Holds at most
''' one image: setting Photo replaces it (Nothing removes it) and saves at once.
''' </summary>
Public Class DefaultDeviceImage
    Inherits UniqueBase

    Private _photos As ValvivioImageList
    Protected Shared ReadOnly PhotoEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Photo")

    Public ReadOnly Property Type As DeviceType
        Get
            Return CType(CInt(_row("Type")), DeviceType)
        End Get
    End Property

    Public Property Photo As ValvivioImage
        Get
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            If _photos.Count <> 0 Then Return _photos.Item(0)
            Return Nothing
        End Get
        Set(ByVal value As ValvivioImage)
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            If _photos.Count > 0 Then _photos.Remove(_photos(0))
            If value IsNot Nothing Then _photos.Add(value)
            SavePhoto()
            OnPropertyChanged(PhotoEventArgs)
        End Set
    End Property

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(PhotoEventArgs)
    End Sub

    ''' <summary>
    ''' Deleting the default image of a type means clearing its photo, which saves the removal.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Me.Photo = Nothing
    End Sub

    Private Sub SavePhoto()
        If Not DbExtensions.DatabaseState.CanConnect Then Return
        Dim saveOk As Boolean = False
        Using conn As DbConnection = Common.GetNewConnection()
            If Not Common.OpenConnection(conn) Then Return
            Using trans As DbTransaction = conn.BeginTransaction()
                Try
                    _photos.Save(trans)
                    trans.Commit()
                    saveOk = True
                Catch ex As Exception
                    LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                    trans.Rollback()
                End Try
            End Using
        End Using
        If saveOk Then
            _photos.AcceptChanges()
            _photos.Refresh(False)
        Else
            _photos.RejectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the image, as another user may have changed it.
    ''' </summary>
    Friend Sub Refresh()
        If _photos IsNot Nothing Then
            _photos.Refresh(False)
            OnPropertyChanged(PhotoEventArgs)
        End If
    End Sub

End Class

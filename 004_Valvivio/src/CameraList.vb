Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The cameras of a video device, by number.
''' </summary>
Public Class CameraList
    Inherits ChildList(Of Camera)

    Protected Friend Sub New(ByVal parent As VideoDevice)
        MyBase.New(parent, If(parent.IsNew, Enumerable.Empty(Of Camera), DAL.Camera.GetCameras(parent).OrderBy(Function(c) c.Number).ToList))
    End Sub

    Private Sub New(ByVal parent As VideoDevice, ByVal items As IEnumerable(Of Camera))
        MyBase.New(parent, items)
    End Sub

    ''' <summary>
    ''' The cameras of a new video device, numbered 1 to count.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As VideoDevice, ByVal count As Integer) As CameraList
        Dim list As New CameraList(parent, Enumerable.Empty(Of Camera))
        For number As Integer = 1 To count
            list.Add(New Camera(parent, number))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Marks every camera deleted with its deleted video device.
    ''' </summary>
    Friend Sub Delete()
        DeleteAllItems()
    End Sub

    Protected Overrides Sub SaveItem(ByVal item As Camera, ByVal transaction As DbTransaction)
        item.Save(transaction)
    End Sub

    Protected Overrides Sub PopulateItems(ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        DAL.Camera.Populate(CType(_parent, VideoDevice).ID, keepChanges, modifiedIDs)
    End Sub

    Protected Overrides Function CurrentRows() As IEnumerable(Of DataRow)
        Return CachedRows("Camera", "VideoDevice_ID", CType(_parent, VideoDevice).ID)
    End Function

    Protected Overrides Function NewItem(ByVal row As DataRow) As Camera
        Return New Camera(row, CType(_parent, VideoDevice))
    End Function

End Class

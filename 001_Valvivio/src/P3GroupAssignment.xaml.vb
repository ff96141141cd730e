' Code-behind handlers for group assignment: a button clears the GroupRange bound to it, and a
' collection view filter admits only groups numbered 255 or lower.
Imports System.Windows.Controls
Imports System.Windows.Data

Partial Public Class P3GroupAssignment

    Private Sub ClearGroupRangeButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' A sender whose DataContext is not a GroupRange is ignored.
        Dim range As GroupRange = TryCast(sender.DataContext, GroupRange)
        If Not range Is Nothing Then
            range.Clear()
        End If
    End Sub

    Private Sub Group255MaxCollectionViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim currentGroup As Group = DirectCast(e.Item, Group)
        If currentGroup.Number <= 255 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
End Class

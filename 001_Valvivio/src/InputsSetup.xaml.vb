''' <summary>
''' Setup view that re-reads its grid rows' IsEnabled bindings on load, so permission-based enabling
''' reflects the current user. A filter limits the listed auxiliary outputs to numbers below 9.
''' </summary>
Public Class InputsSetup
    Private Sub InputsSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim items As IEnumerable = TryCast(InputsSetupGrid.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each item As Object In items
                ' Rows not yet generated, such as virtualized rows out of view, have no container
                ' and are skipped.
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(InputsSetupGrid.ItemContainerGenerator.ContainerFromItem(item),  _
                    Telerik.Windows.Controls.GridView.GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

    Private Sub CollectionViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        ' For example, output 8 is listed and output 9 is hidden.
        If CType(e.Item, AuxiliaryOutput).Number < 9 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
End Class

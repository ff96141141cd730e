''' <summary>
''' Code-behind for a WPF view that edits a VideoDevice held as its DataContext, plus a converter
''' that shows Milestone-only parts of the view. Loading refreshes the IsEnabled bindings of the
''' panels and of each camera row. WPF's PasswordBox.Password cannot be bound, so the password is
''' copied in by hand when the DataContext changes and copied back when the box loses focus.
''' Resizing the camera list reports a bad count as a validation error on the count box, and the
''' authentication choice decides whether the login group is shown.
''' </summary>
Public Class VideoDeviceSetup

    ''' <summary>
    ''' The authentication choices of a Milestone device, each with its text.
    ''' </summary>
    Public ReadOnly Property Authentications As IEnumerable
        Get
            ' The choices come in enum declaration order, each wrapped with an empty second
            ' argument and its resource text, and a new list is built on every Get.
            Return (From value As Enums.MilestoneAuthenticationTypeEnum In [Enum].GetValues(GetType(Enums.MilestoneAuthenticationTypeEnum))
                    Select New ListItem(value, "", Utils.GetEnumResource(value))).ToList()
        End Get
    End Property

    Private Sub VideoDeviceSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' UpdateTarget makes each IsEnabled binding read its source again, so the panels and rows show
    ''' the current permissions without the source raising a change.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        Dim children As System.Collections.IEnumerable
        Dim child As Object
        Dim container As Telerik.Windows.Controls.GridView.GridViewRow

        'controls within the video device dockpanel
        VideoDeviceDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        LoginStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        CamerasStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        'iterate through the datagrid, set the enabled binding
        children = TryCast(CamerasGridView.ItemsSource, System.Collections.IEnumerable)
        If children IsNot Nothing Then
            For Each child In children
                container = TryCast(CamerasGridView.ItemContainerGenerator.ContainerFromItem(child), Telerik.Windows.Controls.GridView.GridViewRow)
                ' ContainerFromItem gives Nothing for rows that have no generated container, such
                ' as virtualized rows, and those rows are skipped.
                If container IsNot Nothing Then
                    container.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

    Private Sub VideoDeviceSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim passwordtext As String
        ' Only a VideoDevice context is copied, and a Nothing password shows as an empty box.
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is VideoDevice Then
            passwordtext = CType(Me.DataContext, VideoDevice).Password
            Me.PasswordBox.Password = If(passwordtext, String.Empty)
        End If
    End Sub

    Private Sub PasswordBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles PasswordBox.LostFocus
        Dim password As System.Windows.Controls.PasswordBox = CType(e.OriginalSource, System.Windows.Controls.PasswordBox)
        ' The device gets the typed password only when focus leaves the box. This line expects the
        ' DataContext to be a VideoDevice.
        CType(Me.DataContext, VideoDevice).Password = password.Password
    End Sub

    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click
        Dim binder As BindingExpression = System.Windows.Data.BindingOperations.GetBindingExpression(Me.CamerasCount, TextBox.TextProperty)
        Dim bindExpressionBase As BindingExpressionBase = System.Windows.Data.BindingOperations.GetBindingExpressionBase(Me.CamerasCount, TextBox.TextProperty)
        ' ArgumentOutOfRangeException and a count that cannot be read as a number become a validation error on the count box.
        Try
            ' CInt rounds to even, so "2.5" gives 2 and "3.5" gives 4. Text such as "abc" throws
            ' InvalidCastException, and "3000000000" throws OverflowException.
            CType(DataContext, VideoDevice).ResizeCameras(CInt(CamerasCount.Text))
            ' Re-reading ItemsSource makes the grid show the resized camera list.
            CamerasGridView.GetBindingExpression(Telerik.Windows.Controls.DataControl.ItemsSourceProperty).UpdateTarget()
            ' After a successful resize, any error left on the count box by an earlier attempt is
            ' removed.
            System.Windows.Controls.Validation.ClearInvalid(bindExpressionBase)
        Catch ex As Exception When TypeOf ex Is ArgumentOutOfRangeException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' The error is tied to the count box's binding, and its ErrorContent is the exception
            ' message.
            Dim bindingError As New ValidationError(New ExceptionValidationRule, binder)
            bindingError.Exception = ex
            bindingError.ErrorContent = ex.Message
            System.Windows.Controls.Validation.MarkInvalid(bindExpressionBase, bindingError)
        End Try
    End Sub

    Private Sub AuthenticationComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AuthenticationComboBox.SelectionChanged
        ' Login is shown by default and hidden only for a Milestone device whose Authentication is
        ' not Basic.
        Me.LoginGroupBox.Visibility = Windows.Visibility.Visible
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is VideoDevice Then 'check datatype = VideoDevice
            Dim device As VideoDevice
            device = Me.DataContext
            If device IsNot Nothing AndAlso device.Type = Enums.VideoDeviceManufacturerEnum.Milestone Then
                If device.Authentication <> Enums.MilestoneAuthenticationTypeEnum.Basic Then
                    Me.LoginGroupBox.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        End If
    End Sub

End Class

''' <summary>
''' Gives Visible only for a VideoDevice whose Type is Milestone. Anything else, Nothing included,
''' gives Hidden, which keeps the element's layout space.
''' </summary>
Public Class ManufacturerConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is VideoDevice Then
            Dim device As VideoDevice
            device = value
            If device IsNot Nothing AndAlso device.Type = Enums.VideoDeviceManufacturerEnum.Milestone Then
                Return Windows.Visibility.Visible
            End If
        End If
        Return Windows.Visibility.Hidden
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Converting back is not supported and always yields Nothing, so the converter is meant
        ' for one-way bindings.
        Return Nothing
    End Function
End Class

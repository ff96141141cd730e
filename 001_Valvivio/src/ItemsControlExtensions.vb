' Defines the attached property IsItemsEnabled, which defaults to True, with typed get and set
' accessors for any Control.
Imports System.Windows
Imports System.Windows.Controls

Public Class ItemsControlExtensions

    ''' <summary>
    ''' Registered with type Object, so the getter converts with CBool; the setter stores a Boolean.
    ''' </summary>
    Public Shared ReadOnly IsItemsEnabledProperty As DependencyProperty =
                        DependencyProperty.RegisterAttached("IsItemsEnabled",
                        GetType(Object),
                        GetType(ItemsControlExtensions),
                        New FrameworkPropertyMetadata(True))

    Public Shared Sub SetIsItemsEnabled(ByVal control As Control,
                                        ByVal value As Boolean)
        control.SetValue(IsItemsEnabledProperty, value)
    End Sub

    Public Shared Function GetIsItemsEnabled(ByVal control As Control) As Boolean
        Return CBool(control.GetValue(IsItemsEnabledProperty))
    End Function
End Class

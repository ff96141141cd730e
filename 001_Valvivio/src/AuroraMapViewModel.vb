' Wraps an AuroraMap as a bindable view model that exposes its name, height and width, passes
' edits to the map's Change methods and raises PropertyChanged for them. The Template setter
' unhooks the old map and its inner Map object, raises notifications for all four properties, then
' hooks the new pair. Change events from either object are then re-raised under this class's
' property names. Dispose unhooks the same pair, so it must mirror the setter or the old map's
' events keep this instance reachable.
Imports System.ComponentModel

Public Class AuroraMapViewModel
    Implements INotifyPropertyChanged, IDisposable
    Private _auroraMapTemplate As AuroraMap
    Friend Property Template As AuroraMap
        Get
            Return _auroraMapTemplate
        End Get
        Set(value As AuroraMap)
            If _auroraMapTemplate IsNot Nothing Then
                If _auroraMapTemplate.Map IsNot Nothing Then
                    ' DirectCast needs Map to be a UniqueBase to reach its event; any other type
                    ' throws InvalidCastException here and again when hooking or disposing.
                    RemoveHandler DirectCast(_auroraMapTemplate.Map, UniqueBase).PropertyChanged, AddressOf mapTemplatePropertyChanged
                End If
                RemoveHandler _auroraMapTemplate.PropertyChanged, AddressOf templatePropertyChanged
            End If
            _auroraMapTemplate = value
            ' The field is already replaced, so bindings that re-read after these events see the
            ' new map's values, or the empty or zero defaults when value is Nothing.
            RaiseEvent PropertyChanged(Me, TemplatePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, MapHeightPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, MapWidthPropertyChangedEventArgs)
            If value IsNot Nothing Then
                If value.Map IsNot Nothing Then
                    AddHandler DirectCast(_auroraMapTemplate.Map, UniqueBase).PropertyChanged, AddressOf mapTemplatePropertyChanged
                End If
                AddHandler _auroraMapTemplate.PropertyChanged, AddressOf templatePropertyChanged
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            If Template Is Nothing OrElse Template.Map Is Nothing Then
                Return String.Empty
            Else
                ' Gives an empty string rather than Nothing when either the template or its Map is
                ' missing, so a bound text field never receives a null.
                Return CType(Template.Map, Template).Name
            End If
        End Get
        Set(value As String)
            If Template IsNot Nothing Then
                Template.ChangeMapTemplateName(value)
                RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
            End If
        End Set
    End Property


    Public Sub New(ByVal map As AuroraMap)
        Template = map
    End Sub

    Public Property MapHeight As Double
        Get
            ' Falls back to 0 when no template is assigned; MapWidth below follows the same rule.
            Return If(Template Is Nothing, 0, Template.MapHeight)
        End Get
        Set(value As Double)
            ' Without a template the new value is dropped and no notification is raised.
            If Template IsNot Nothing AndAlso TypeOf Template Is AuroraMap Then
                Template.ChangeHeight(value)
                RaiseEvent PropertyChanged(Me, MapHeightPropertyChangedEventArgs)
            End If
        End Set
    End Property
    Public Property MapWidth As Double
        Get
            Return If(Template Is Nothing, 0, Template.MapWidth)
        End Get
        Set(value As Double)
            If Template IsNot Nothing AndAlso TypeOf Template Is AuroraMap Then
                Template.ChangeWidth(value)
                RaiseEvent PropertyChanged(Me, MapWidthPropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This method gets hooked into property changed events in child objects to bubble the appropriate property names up the object heirarchy, the viewModels and, thus, the viewmodel heirarchy classes will pass the call up to their parent.  the root viewModel will finally raise the notify event.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Each viewmodel should expose a public property (called the same thing in each viewModel) that indicates which property was changed in its state object.</remarks>
    Private Sub mapTemplatePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Translates the inner map's property names to this class's names. For example, "Width"
        ' raises "MapWidth" and "TemplateName" raises "Name"; any other name is ignored.
        If e.PropertyName = "Name" OrElse e.PropertyName = "TemplateName" Then
            RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
        ElseIf e.PropertyName = "Width" Then
            RaiseEvent PropertyChanged(Me, MapWidthPropertyChangedEventArgs)
        ElseIf e.PropertyName = "Height" Then
            RaiseEvent PropertyChanged(Me, MapHeightPropertyChangedEventArgs)
        End If
    End Sub

    Private Sub templatePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a name change is forwarded from the outer template; its size changes reach the view
        ' only through its Map.
        If e.PropertyName = "TemplateName" Then
            RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
        End If
    End Sub
#Region "Dispose"
    ''' <summary>
    ''' Shared, prebuilt event args are reused on every raise instead of allocating one per
    ''' notification.
    ''' </summary>
    Protected Shared ReadOnly MapHeightPropertyChangedEventArgs As New PropertyChangedEventArgs("MapHeight")
    Protected Shared ReadOnly MapWidthPropertyChangedEventArgs As New PropertyChangedEventArgs("MapWidth")
    Protected Shared ReadOnly NamePropertyChangedEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly TemplatePropertyChangedEventArgs As New PropertyChangedEventArgs("Template")

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The field is left pointing at the map, so a later Template assignment unhooks it a
        ' second time; RemoveHandler on an absent handler does nothing.
        If disposing AndAlso _auroraMapTemplate IsNot Nothing Then
            If _auroraMapTemplate.Map IsNot Nothing Then
                RemoveHandler DirectCast(_auroraMapTemplate.Map, UniqueBase).PropertyChanged, AddressOf mapTemplatePropertyChanged
            End If
            RemoveHandler _auroraMapTemplate.PropertyChanged, AddressOf templatePropertyChanged
        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        ' Every Dispose forces a full garbage collection after the handlers are detached.
        GC.Collect()
    End Sub

#End Region
End Class

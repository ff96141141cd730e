' Wraps an AuroraCardTemplate so a bound view can read and edit card name, size, unit,
' orientation, layout type and dynamic resize, and gets neutral defaults when no template is set.
' Sizes pass through unitModifier: getters divide the template's stored value by it and setters
' multiply before calling the template's Change methods, so the view works in the selected Unit.
' Setting Template detaches from the old template, announces every property, and subscribes to the
' new template and its CardTemplate so their changes are re-raised here under this class's
' property names. Notifications reuse shared PropertyChangedEventArgs instances declared at the
' end of the class.
Imports System.ComponentModel

Public Class AuroraCardViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Scale factor between the displayed size and the template's stored size: 1 for Pixels,
    ''' 0.03937 for Inches, and 0.03937 × 10 = 0.3937 for Centimeters; any other unit keeps the
    ''' 0.03937 start value. With Inches a stored width of 3.375 displays as 3.375 / 0.03937 ≈
    ''' 85.72, with Centimeters as ≈ 8.57, and with Pixels as 3.375.
    ''' </summary>
    Private ReadOnly Property unitModifier As Double
        Get
            Dim mVar As Double = 0.03937
            Select Case Unit
                Case Enums.MeasurementUnit.Pixels
                    mVar = 1
                Case Enums.MeasurementUnit.Inches
                    mVar = 0.03937
                Case Enums.MeasurementUnit.Centimeters
                    mVar *= 10
            End Select
            Return mVar
        End Get
    End Property

    Private _auroraCardTemplate As AuroraCardTemplate

    Friend Property Template As AuroraCardTemplate
        Get
            Return _auroraCardTemplate
        End Get
        Set(ByVal value As AuroraCardTemplate)
            ' Unsubscribe from the outgoing template first so it no longer forwards its changes
            ' here after being replaced.
            If _auroraCardTemplate IsNot Nothing Then
                If _auroraCardTemplate.CardTemplate IsNot Nothing Then
                    RemoveHandler _auroraCardTemplate.CardTemplate.PropertyChanged, AddressOf templatePropertyChanged
                End If
                RemoveHandler _auroraCardTemplate.PropertyChanged, AddressOf templatePropertyChanged
            End If

            _auroraCardTemplate = value
            ' Every dependent property is announced because each getter reads through the new
            ' template, or returns its default when value is Nothing.
            RaiseEvent PropertyChanged(Me, TemplatePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
            RaiseEvent PropertyChanged(Me, ResizeDynamicContentToFitPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardTemplateTypeEventArgs)

            ' Both the template and its inner CardTemplate feed templatePropertyChanged; the inner
            ' one is hooked only when present, matching the check on detach.
            If _auroraCardTemplate IsNot Nothing Then
                If _auroraCardTemplate.CardTemplate IsNot Nothing Then
                    AddHandler value.CardTemplate.PropertyChanged, AddressOf templatePropertyChanged
                End If
                AddHandler value.PropertyChanged, AddressOf templatePropertyChanged
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            ' Empty string rather than Nothing when there is no template or card template to read
            ' from.
            If _auroraCardTemplate Is Nothing OrElse _auroraCardTemplate.CardTemplate Is Nothing Then Return String.Empty
            Return _auroraCardTemplate.CardTemplate.Name
        End Get
        Set(ByVal value As String)
            ' The TypeOf test is true for any non-Nothing value of this field's type, so the
            ' setter runs whenever a template is set; with none, the new name is dropped without
            ' notice.
            If _auroraCardTemplate IsNot Nothing AndAlso TypeOf (_auroraCardTemplate) Is AuroraCardTemplate Then
                Template.ChangeCardTemplateName(value)
                RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
            End If
        End Set
    End Property

    Public Property CardHeight As Double
        Get
            Dim mvar As Double = 0
            ' Reports 0 until both the template and its CardTemplate exist; otherwise converts the
            ' stored height into the current Unit.
            If _auroraCardTemplate IsNot Nothing AndAlso _auroraCardTemplate.CardTemplate IsNot Nothing Then mvar = _auroraCardTemplate.CardHeight / unitModifier
            Return mvar
        End Get
        Set(ByVal value As Double)
            If _auroraCardTemplate IsNot Nothing AndAlso TypeOf (_auroraCardTemplate) Is AuroraCardTemplate Then
                Dim newVal As Double = value
                ' Converts back to the stored scale; with Centimeters, entering 8.5 stores 8.5 ×
                ' 0.3937 = 3.34645.
                newVal = value * unitModifier
                Template.ChangeCardHeight(newVal)
                RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
            End If
        End Set
    End Property

    Public Property CardWidth As Double
        Get
            Dim mvar As Double = 0
            If _auroraCardTemplate IsNot Nothing AndAlso _auroraCardTemplate.CardTemplate IsNot Nothing Then mvar = _auroraCardTemplate.CardWidth / unitModifier
            Return mvar
        End Get
        Set(ByVal value As Double)
            If _auroraCardTemplate IsNot Nothing AndAlso TypeOf (_auroraCardTemplate) Is AuroraCardTemplate Then

                Dim newVal As Double = value
                newVal = value * unitModifier
                Template.ChangeCardWidth(newVal)
                RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
            End If
        End Set
    End Property

    Public Property Unit As Enums.MeasurementUnit
        Get
            ' Pixels is reported when nothing is loaded, which also makes unitModifier 1 in that
            ' state.
            Return If(_auroraCardTemplate Is Nothing OrElse _auroraCardTemplate.CardTemplate Is Nothing, Enums.MeasurementUnit.Pixels, _auroraCardTemplate.Unit)
        End Get
        Set(ByVal value As Enums.MeasurementUnit)
            ' Unlike the other setters, this one also requires the CardTemplate to exist.
            If _auroraCardTemplate IsNot Nothing AndAlso _auroraCardTemplate.CardTemplate IsNot Nothing Then
                Template.ChangeCardUnit(value)

                ' Height and width are re-announced because their displayed values are divided by
                ' a unitModifier that depends on Unit.
                RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
                RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
                RaiseEvent PropertyChanged(Me, UnitsChangedEventArgs)
            End If
        End Set
    End Property

    Public Property CardOrientation As Enums.CardTemplateOrientation
        Get
            If _auroraCardTemplate Is Nothing Then Return Enums.CardTemplateOrientation.Other
            ' Compares the template's stored size, not the unit-converted values, against fixed
            ' pairs with exact equality; any size that does not match a pair exactly, e.g. width
            ' 3.375 with height 2.2, yields Other.
            If Template.CardWidth = 3.375 And Template.CardHeight = 2.125 Then Return Enums.CardTemplateOrientation.LandscapeCr
            If Template.CardHeight = 3.375 And Template.CardWidth = 2.125 Then Return Enums.CardTemplateOrientation.PortraitCr
            If Template.CardHeight = 3.303 And Template.CardWidth = 2.051 Then Return Enums.CardTemplateOrientation.PortraitHid
            If Template.CardHeight = 2.051 And Template.CardWidth = 3.303 Then Return Enums.CardTemplateOrientation.LandscapeStandardHid

            Return Enums.CardTemplateOrientation.Other
        End Get
        Set(ByVal value As Enums.CardTemplateOrientation)

            ' Each preset divides by unitModifier so the CardWidth and CardHeight setters, which
            ' multiply by it, hand the template the preset's constant in stored scale; width is
            ' set before height, so listeners can see an intermediate size. Other leaves the size
            ' alone, and with no template the size setters do nothing, yet CardOrientation is
            ' still announced in both cases.
            Select Case value
                Case Enums.CardTemplateOrientation.LandscapeCr
                    CardWidth = 3.375 / unitModifier
                    CardHeight = 2.125 / unitModifier
                Case Enums.CardTemplateOrientation.PortraitCr
                    CardWidth = 2.125 / unitModifier
                    CardHeight = 3.375 / unitModifier
                Case Enums.CardTemplateOrientation.LandscapeStandardHid
                    CardWidth = 3.303 / unitModifier
                    CardHeight = 2.051 / unitModifier
                Case Enums.CardTemplateOrientation.PortraitHid
                    CardWidth = 2.051 / unitModifier
                    CardHeight = 3.303 / unitModifier

            End Select
            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
        End Set
    End Property

    Public Property ResizeDynamicContentToFit As Boolean
        Get
            Return If(_auroraCardTemplate Is Nothing OrElse _auroraCardTemplate.CardTemplate Is Nothing, False, _auroraCardTemplate.CardTemplate.ResizeDynamicContentToFit)
        End Get
        Set(ByVal value As Boolean)
            If _auroraCardTemplate IsNot Nothing AndAlso TypeOf (_auroraCardTemplate) Is AuroraCardTemplate Then
                Template.ChangeCardDnyamicResize(value)
                RaiseEvent PropertyChanged(Me, ResizeDynamicContentToFitPropertyChangedEventArgs)
            End If
        End Set
    End Property

    Public Property CardTemplateType As Enums.CardTemplateType
        Get
            ' Nothing converts to the enum's default (zero) value, so that is what is returned
            ' when no template is set.
            If _auroraCardTemplate Is Nothing Then Return Nothing
            Return Template.CardTemplateType
        End Get
        Set(ByVal value As Enums.CardTemplateType)
            If _auroraCardTemplate IsNot Nothing AndAlso TypeOf (_auroraCardTemplate) Is AuroraCardTemplate Then
                Template.CardTemplateType = value
                RaiseEvent PropertyChanged(Me, CardTemplateTypeEventArgs)
            End If
        End Set
    End Property

    Private Sub templatePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Translates property names raised by the template or its CardTemplate into this class's
        ' names; Height and Width also change which preset the size matches, so CardOrientation is
        ' re-announced with them. Unrecognized names are ignored.
        If e.PropertyName = "Height" Then
            RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
        ElseIf e.PropertyName = "Width" Then
            RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
        ElseIf e.PropertyName = "CardOrientation" Then
            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
        ElseIf e.PropertyName = "CardTemplateType" Then
            RaiseEvent PropertyChanged(Me, CardTemplateTypeEventArgs)
        ElseIf e.PropertyName = "Name" Then
            RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
        ElseIf e.PropertyName = "ResizeDynamicContentToFit" Then
            RaiseEvent PropertyChanged(Me, ResizeDynamicContentToFitPropertyChangedEventArgs)
        ElseIf e.PropertyName = "Unit" Then
            ' A unit change alters the displayed height and width, so both are re-announced along
            ' with Unit.
            RaiseEvent PropertyChanged(Me, UnitsChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)

        End If
    End Sub

    Private Sub cardTemplatePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Maps the card template's TemplateName notification onto this class's Name.
        If e.PropertyName = "TemplateName" Then
            RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Shared argument instances reused for every raise; each string must match the property name
    ''' exactly or bindings will not refresh.
    ''' </summary>
    Protected Shared ReadOnly NameChangedEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly CardHeightChangedEventArgs As New PropertyChangedEventArgs("CardHeight")
    Protected Shared ReadOnly CardWidthChangedEventArgs As New PropertyChangedEventArgs("CardWidth")
    Protected Shared ReadOnly CardOrientationChangedEventArgs As New PropertyChangedEventArgs("CardOrientation")
    Protected Shared ReadOnly UnitsChangedEventArgs As New PropertyChangedEventArgs("Unit")
    Protected Shared ReadOnly CardTemplateTypeEventArgs As New PropertyChangedEventArgs("CardTemplateType")
    Protected Shared ReadOnly TemplatePropertyChangedEventArgs As New PropertyChangedEventArgs("Template")
    Protected Shared ReadOnly ResizeDynamicContentToFitPropertyChangedEventArgs As New PropertyChangedEventArgs("ResizeDynamicContentToFit")
End Class

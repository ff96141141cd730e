' Pairs one optional field with a site and exposes a two-way IsInSite flag that adds the field to,
' or removes it from, the site's OptionalFields collection, so a checkbox bound to it edits the
' site directly. A localized prompt describing the field's value type is chosen once at
' construction and exposed as Type. With either Site or OptionalField missing, IsInSite reads
' False and ignores writes.
Imports Valvivio.ResourceTools

Class OptionalFieldAssignmentViewModel
    Inherits ViewModelBase

#Region "Backing Fields"
    Private _optionalField As OptionalField
    Private _site As Site
    Private _typeText As String
#End Region 'Backing Fields

    ''' <summary>
    ''' Shared by all instances, so each IsInSite notification reuses one args object.
    ''' </summary>
    Private Shared IsInSitePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsInSite")

    Public Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
        Set(value As OptionalField)
            _optionalField = value
        End Set
    End Property
    Public ReadOnly Property Type As String
        Get
            Return _typeText
        End Get
    End Property
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property
    Public Property IsInSite As Boolean
        Get
            If Me.Site Is Nothing OrElse Me.OptionalField Is Nothing Then Return False
            Return Me.Site.OptionalFields.Contains(Me.OptionalField)
        End Get
        Set(value As Boolean)
            If Me.Site IsNot Nothing AndAlso Me.OptionalField IsNot Nothing Then
                If value Then
                    ' Checks before adding, so repeated True writes never put the field into the
                    ' site's collection twice.
                    If Not Me.Site.OptionalFields.Contains(Me.OptionalField) Then
                        Me.Site.OptionalFields.Add(Me.OptionalField)
                    End If
                Else
                    Me.Site.OptionalFields.Remove(Me.OptionalField)
                End If
                ' Raised even when membership did not change, so listeners such as the site-level
                ' SelectAll recompute on every write.
                RaisePropertyChangedEvent(Me, IsInSitePropertyChangedEventArgs)
            End If
        End Set
    End Property

    Public Sub New(ByVal site As Site, optField As OptionalField)
        Me.Site = site
        OptionalField = optField
        ' Reads ValueType through the backing field, so a Nothing optField throws here. Double
        ' maps to the IntegerPrompt text, Date to DatePrompt, and every other type to
        ' StringPrompt.
        Select Case _optionalField.ValueType
            Case GetType(Double)
                _typeText = CStr(LocalizationExtension.GetResource("IntegerPrompt", Nothing))
            Case GetType(Date)
                _typeText = CStr(LocalizationExtension.GetResource("DatePrompt", Nothing))
            Case Else
                _typeText = CStr(LocalizationExtension.GetResource("StringPrompt", Nothing))
        End Select
    End Sub


    Public Overrides Function Validate(propertyName As String) As Boolean
        Dim valid As Boolean = True
        Return valid
    End Function
End Class

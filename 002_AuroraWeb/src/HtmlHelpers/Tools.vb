' Defines small item types for building dropdown option lists. NullableListItem and GroupListItem
' pair a nullable Guid with display text, defaulting to Guid.Empty and the localized "NotAssigned"
' text when built without arguments. CustomSelectListItem extends the MVC SelectListItem with
' enabled and hidden flags.
Namespace HtmlHelpers

#Region "Classes Groups"
    Public Class NullableListItem
        Public Sub New()
            ' ID gets Guid.Empty rather than staying null, so the placeholder entry still carries
            ' a concrete value.
            Me.ID = Guid.Empty
            Me.Name = AuroraWebExtensions.RetrieveResource("NotAssigned")
        End Sub

        Public Sub New(ByVal nullValueText As String)
            Me.ID = Guid.Empty
            ' Caller-supplied text replaces the resource lookup; ID is still Guid.Empty.
            Me.Name = nullValueText
        End Sub

        Public Property ID As Guid?
        Public Property Name As String
    End Class

    Public Class GroupListItem
        Public Sub New()
            Me.ID = Guid.Empty
            Me.Name = AuroraWebExtensions.RetrieveResource("NotAssigned")
        End Sub

        Public Sub New(ByVal groupItem As Valvivio.Group)
            Me.ID = groupItem.ID
            ' A group named Sales with number 4 displays as "Sales (#4)".
            Me.Name = String.Format("{0} (#{1})", groupItem.Name, groupItem.Number)
        End Sub

        Public Property ID As Guid?
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Class that extends SelectListItem in order to have more flexibility on the option items.
    ''' </summary>
    Public Class CustomSelectListItem
        Inherits Web.Mvc.SelectListItem

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Starts True, so an option is selectable unless disabled.
        ''' </summary>
        Private _enabled As Boolean = True
        Public Property Enabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Starts False, so an option is shown unless set.
        ''' </summary>
        Private _hideOption As Boolean = False
        Public Property HideOption() As Boolean
            Get
                Return _hideOption
            End Get
            Set(ByVal value As Boolean)
                _hideOption = value
            End Set
        End Property
    End Class
#End Region

End Namespace

''' <summary>
''' A card template shared by all sites (ApplicationSettings.GlobalCardTemplates).
''' </summary>
Public Class CardTemplate
    Inherits Template

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' A new global card template of the standard card size, landscape: 3.375 wide by 2.125 high.
    ''' It joins ApplicationSettings.GlobalCardTemplates when first saved.
    ''' </summary>
    Public Sub New()
        MyBase.New(DAL.Template.Create())
        Name = String.Format("{0} # {1}", Utils.GetResource("CardTemplate"), ApplicationSettings.GlobalCardTemplates.Count + 1)
        CardTemplateType = Enums.CardTemplateType.Global
        Height = 2.125
        Width = 3.375
    End Sub

    Public Overrides Sub Save()
        Dim wasNew As Boolean = IsNew
        MyBase.Save()
        If wasNew AndAlso Not ApplicationSettings.GlobalCardTemplates.Contains(Me) Then ApplicationSettings.GlobalCardTemplates.Add(Me)
    End Sub

End Class

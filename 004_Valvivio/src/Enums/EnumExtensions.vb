Namespace Enums.EnumExtensions

    ''' <summary>
    ''' The name under which some enum files declare their localized descriptions. It is the
    ''' root Valvivio.LocalizedDescriptionAttribute under a second name, so GetEnumResource, which
    ''' looks for the root attribute, finds these too.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False, AllowMultiple:=True)> _
    Public NotInheritable Class LocalizedDescriptionAttribute
        Inherits Valvivio.LocalizedDescriptionAttribute

        Public Sub New(ByVal description As String, ByVal resourcesType As Type)
            MyBase.New(description, resourcesType)
        End Sub

    End Class

End Namespace

''' <summary>
''' Helpers the web front end shares with its views.
''' </summary>
Public Module AuroraWebExtensions

    ''' <summary>
    ''' The text of a resource key in the current UI culture: the library's resource files first,
    ''' then its enum texts, where keys such as NotAssigned stand.
    ''' </summary>
    Public Function RetrieveResource(ByVal key As String) As String
        Dim text As String = Valvivio.Utils.GetResource(key)
        If String.IsNullOrEmpty(text) Then text = Valvivio.Utils.GetEnumResource(key)
        Return text
    End Function

End Module

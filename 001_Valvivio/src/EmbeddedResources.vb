''' <summary>
''' Class to retrieve localisation from custom resources
''' </summary>
Friend NotInheritable Class EmbeddedResources
    Private Sub New()
    End Sub

    Private Shared _resourceManager As Resources.ResourceManager

    Private Shared ReadOnly Property TheResourceManager() As Resources.ResourceManager
        Get
            ' Created on first use for the Valvivio.BubbleBarResources base name in this assembly,
            ' then reused by every later lookup.
            If _resourceManager Is Nothing Then
                _resourceManager = New Resources.ResourceManager("Valvivio.BubbleBarResources",
                       Reflection.Assembly.GetExecutingAssembly())
            End If
            Return _resourceManager
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing: a missing key and any exception from the lookup, such as a missing
    ''' resource set, both give an empty string.
    ''' </summary>
    Public Shared Function GetString(ByVal key As String) As String
        Try
            Dim text As String = TheResourceManager.GetString(key)

            If text Is Nothing Then
                text = ""
            End If

            Return text
        Catch ex As Exception

            Return ""
        End Try

    End Function
End Class

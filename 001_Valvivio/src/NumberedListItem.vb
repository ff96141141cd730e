''' <summary>
''' Pairs a display name, resolved from its resource key, with an integer number.
''' </summary>
Class NumberedListItem
    Inherits ValvivioListItem
    Public Property Number As Integer

    Sub New(number As Integer, nameResourceKey As String)
        MyBase.New(nameResourceKey)
        Me.Number = number
    End Sub
End Class

''' <summary>
''' Used for populating the combobox with "All" corresponding to a list of items
''' </summary>
Public Class AllComboBoxItem
   Private _Name As String

   ''' <summary>
   ''' Stays Nothing until set; any string, even empty, is stored unchanged.
   ''' </summary>
   Public Property Name() As String
      Get
         Return _Name
      End Get
      Set(ByVal value As String)
         _Name = value
      End Set
   End Property

End Class

''' <summary>
''' Helpers for walking the WPF visual tree and transforming strings. FindAncestorOfType starts at
''' the element's parent and recurses upward. It returns the nearest ancestor that is an instance of
''' the type, or of a subclass, and Nothing at the root. The string helpers apply replacements in
''' array order, so a later entry also sees earlier output. For example, DoubleCharacters("a'b",
''' {"'"}) gives "a''b", and EscapeCharacters("50%", {"%"}) gives "50\%".
''' </summary>
Module Extensions
    Public Function FindAncestorOfType(obj As System.Windows.DependencyObject, type As Type) As System.Windows.DependencyObject
        Dim parentObj As System.Windows.DependencyObject = System.Windows.Media.VisualTreeHelper.GetParent(obj)

        If parentObj Is Nothing Then
            Return Nothing
        End If

        If type.IsInstanceOfType(parentObj) Then
            Return parentObj
        End If

        Return FindAncestorOfType(parentObj, type)
    End Function

    Public Function DoubleCharacters(original As String, characters() As String) As String
        Dim newString As String

        newString = original
        For i As Integer = 0 To characters.Length - 1
            newString = newString.Replace(characters(i), String.Format("{0}{0}", characters(i)))
        Next

        Return newString
    End Function

    Public Function EscapeCharacters(original As String, characters() As String) As String
        Dim newString As String

        newString = original
        For i As Integer = 0 To characters.Length - 1
            newString = newString.Replace(characters(i), String.Format("\{0}", characters(i)))
        Next

        Return newString
    End Function
End Module

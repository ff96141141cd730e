''' <summary>
''' Holds one import target field with its label and the header names it may match, and picks from
''' an import file's column list the column whose name matches one of those names, ignoring case.
''' </summary>
Public Class ImportColumn
    Public Property ID As Integer
    Public Property OptionalField_ID As Guid
    Public Property LabelContent As String
    Public Property ImportContent As List(Of String)
    Public Property Type As String
    Public Sub Update(importFileColumns As List(Of String))
        ' Rebuilt on every call, with a leading empty entry as a blank choice. Exit For leaves
        ' only the inner loop, so when several columns match, the last matching column becomes
        ' Type, and with no match Type keeps its prior value.
        _types = New List(Of String)
        _types.Add("")
        For p = 0 To importFileColumns.Count - 1
            _types.Add(importFileColumns(p).ToString)
        Next

        For Each t In _types
            For Each m In Me.ImportContent
                If m.ToUpper = t.ToUpper Then
                    Me.Type = t
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Stays Nothing until Update is first called.
    ''' </summary>
    Private _types As List(Of String)
    Public ReadOnly Property Types As List(Of String)
        Get
            Return _types
        End Get
    End Property
    Public Sub New(newID As Integer, label As String, content As List(Of String), fieldID As Guid)
        Me.ID = newID
        Me.OptionalField_ID = fieldID
        Me.LabelContent = label
        Me.ImportContent = content
    End Sub
End Class

''' <summary>
''' One line of panel memory read for the memory viewer: 16 bytes from a memory location, written
''' by the communication server for the user who asked for them.
''' </summary>
Public Class MemoryView
    Inherits Base

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' The memory location of the first byte, as four hexadecimal digits.
    ''' </summary>
    Public ReadOnly Property MemLoc() As String
        Get
            Return CInt(_row("MemLoc")).ToString("X4")
        End Get
    End Property

    ''' <summary>
    ''' The bytes read, each as two hexadecimal digits; empty before the answer arrives.
    ''' </summary>
    Public ReadOnly Property Answer() As String()
        Get
            If IsDBNull(_row("Answer")) Then Return New String() {}
            Return CType(_row("Answer"), Byte()).Select(Function(b) b.ToString("X2")).ToArray
        End Get
    End Property

End Class

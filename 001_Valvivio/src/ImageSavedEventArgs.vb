Friend Class ImageSavedEventArgs
    Inherits EventArgs
    Implements IDisposable
    Public Property NewImage As Byte()
    Public Property SaveImageExtension As Enums.ImageExtension
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only drops the byte array reference; disposedValue makes later calls skip that step.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects)
                _NewImage = Nothing
            End If

        End If
        disposedValue = True
    End Sub
    Public Sub New(newImg As Byte(), extension As Enums.ImageExtension)
        _NewImage = newImg
        SaveImageExtension = extension
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        ' Forces a full garbage collection on every call, repeated calls included.
        GC.Collect()
    End Sub

    
End Class

' Lazily creates the person reader access report and the reader access report. Each is built on
' first read and reused afterwards.
Partial Class MainWindow

#Region "People Location Management Reports"
    Private ReadOnly Property personReaderAccessReport As PersonReaderAccessReport
        Get
            If _personReaderAccessReport Is Nothing Then
                _personReaderAccessReport = New PersonReaderAccessReport
            End If
            Return _personReaderAccessReport
        End Get
    End Property

    ''' <summary>
    ''' Has its own backing field, so it is created only when readerAccessReport itself is read.
    ''' </summary>
    Private ReadOnly Property readerAccessReport As ReaderAccessReport
        Get
            If _readerAccessReport Is Nothing Then
                _readerAccessReport = New ReaderAccessReport
            End If
            Return _readerAccessReport
        End Get
    End Property
#End Region


End Class

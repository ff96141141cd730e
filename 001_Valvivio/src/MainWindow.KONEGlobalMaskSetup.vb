' Creates the KONE global mask setup page on first read and reuses it afterwards. Its WithEvents
' field lets Handles clauses bind to the page's events.
Partial Class MainWindow

#Region "Global Map Setup"
    Private WithEvents _koneGlobalMaskSetup As KONEGlobalMaskSetup

    Private ReadOnly Property koneGlobalMaskSetup As KONEGlobalMaskSetup
        Get
            If _koneGlobalMaskSetup Is Nothing Then
                _koneGlobalMaskSetup = New KONEGlobalMaskSetup
            End If
            Return _koneGlobalMaskSetup
        End Get
    End Property
#End Region
End Class

' Lazily creates the people import and export setup pages. Each page is built on its first read
' and cached for reuse.
Partial Class MainWindow
#Region "Import/Export Setup"
    Private ReadOnly Property importPeopleSetup As ImportPeopleSetup
        Get
            If _importPeopleSetup Is Nothing Then
                _importPeopleSetup = New ImportPeopleSetup
            End If
            Return _importPeopleSetup
        End Get
    End Property

    ''' <summary>
    ''' The export page has its own backing field, so opening the import page does not construct it.
    ''' </summary>
    Private ReadOnly Property exportPeopleSetup As ExportPeopleSetup
        Get
            If _exportPeopleSetup Is Nothing Then
                _exportPeopleSetup = New ExportPeopleSetup
            End If
            Return _exportPeopleSetup
        End Get
    End Property


#End Region
End Class

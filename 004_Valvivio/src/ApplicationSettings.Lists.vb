''' <summary>
''' The lists every part of the program shares, each made on first use and kept up to date by
''' the events of its data layer.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _timeZones As TimeZoneList
    Private Shared _deviceStatusImages As DeviceStatusImageList
    Private Shared _globalCardTemplates As CardTemplateList
    Private Shared ReadOnly _listsLock As New Object

    ''' <summary>
    ''' All schedules of the installation.
    ''' </summary>
    Public Shared ReadOnly Property TimeZones As TimeZoneList
        Get
            SyncLock _listsLock
                If _timeZones Is Nothing Then _timeZones = New TimeZoneList
            End SyncLock
            Return _timeZones
        End Get
    End Property

    ''' <summary>
    ''' The images that show device states.
    ''' </summary>
    Public Shared ReadOnly Property DeviceStatusImages As DeviceStatusImageList
        Get
            SyncLock _listsLock
                If _deviceStatusImages Is Nothing Then _deviceStatusImages = New DeviceStatusImageList
            End SyncLock
            Return _deviceStatusImages
        End Get
    End Property

    ''' <summary>
    ''' The card templates shared by all sites.
    ''' </summary>
    Public Shared ReadOnly Property GlobalCardTemplates As CardTemplateList
        Get
            SyncLock _listsLock
                If _globalCardTemplates Is Nothing Then _globalCardTemplates = New CardTemplateList
            End SyncLock
            Return _globalCardTemplates
        End Get
    End Property

End Class

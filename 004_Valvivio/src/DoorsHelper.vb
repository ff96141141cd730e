''' <summary>
''' Finds the site's setting of a time zone in a list of TimeZoneSettingsBySite, as Comms needs to
''' send the site's number of the time zone.
''' </summary>
Friend Class DoorsHelper

    Private ReadOnly _timeZone As TimeZone

    Friend Sub New(ByVal timeZone As TimeZone)
        _timeZone = timeZone
    End Sub

    ''' <summary>
    ''' True for the setting of the time zone given to the constructor.
    ''' </summary>
    Friend Function tzFinder(ByVal setting As TimeZoneSettingsBySite) As Boolean
        Return Object.Equals(setting.TimeZone, _timeZone)
    End Function

End Class

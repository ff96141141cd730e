''' <summary>
''' Provides a fixed table that maps two-letter zone codes to display names, and a fixed list of
''' zone numbers: 100, 200 and 300. Both getters refill their backing collection before returning
''' it, so a read always yields these defaults. Edits to a returned collection are lost on the next
''' read. The refill clears and repopulates whichever instance the field holds, so a collection
''' assigned through a setter is itself cleared and overwritten at the next read. The constructor
''' fills the same defaults up front.
''' </summary>
Public Class Zones
    Private _zoneListing As New Dictionary(Of String, String)
    Private _zoneNumbers As New List(Of Integer)

    Public Sub New()

        With _zoneListing
            .Add("--", "Blank")
            .Add("NT", "Night")
            .Add("DY", "Day")
            .Add("EX", "Exit")
            .Add("FI", "Fire")
            .Add("PN", "Panic")
            .Add("EM", "Emergency")
            .Add("SV", "Supervisory")
            .Add("A1", "Auxiliary 1")
            .Add("A2", "Auxiliary 2")
            .Add("FV", "Fire Verify")
            .Add("AR", "Arming")
        End With

        With _zoneNumbers
            .Add(100)
            .Add(200)
            .Add(300)
        End With
    End Sub

    Public Sub FillZoneNumbers()
        _zoneNumbers.Clear()
        With _zoneNumbers
            .Add(100)
            .Add(200)
            .Add(300)
        End With

    End Sub

    Public Sub FillZoneListing()
        _zoneListing.Clear()
        With _zoneListing
            .Add("--", "Blank")
            .Add("NT", "Night")
            .Add("DY", "Day")
            .Add("EX", "Exit")
            .Add("FI", "Fire")
            .Add("PN", "Panic")
            .Add("EM", "Emergency")
            .Add("SV", "Supervisory")
            .Add("A1", "Auxiliary 1")
            .Add("A2", "Auxiliary 2")
            .Add("FV", "Fire Verify")
            .Add("AR", "Arming")
        End With
    End Sub

    Public Property ZoneListing As Dictionary(Of String, String)
        Get
            FillZoneListing()
            Return _zoneListing
        End Get
        Set(value As Dictionary(Of String, String))
            _zoneListing = value
        End Set
    End Property

    Public Property ZoneNumbers As List(Of Integer)
        Get
            FillZoneNumbers()
            Return _zoneNumbers
        End Get
        Set(value As List(Of Integer))
            _zoneNumbers = value
        End Set
    End Property
End Class

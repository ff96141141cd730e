Imports System.Globalization

Namespace Converters.Data

    ''' <summary>
    ''' A site to the devices its maps can show (AuroraMap.SiteDevices), for the map editor's device
    ''' lists (AllEnabledDeviceCvs).
    ''' </summary>
    Public Class SiteDevicesConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim site As Site = TryCast(value, Site)
            If site Is Nothing Then Return Nothing
            Return AuroraMap.SiteDevices(site)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

    ''' <summary>
    ''' The list of the map editor a device is shown in; the names are the group names of
    ''' AllEnabledDeviceCvs, in the order of the editor's lists. Other devices belong to no list.
    ''' </summary>
    Public Class MapDeviceCategoryConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Door Then Return "Doors"
            If TypeOf value Is EPlexDoor Then Return "EplexDoors"
            If TypeOf value Is AuxiliaryOutput Then Return "Outputs"
            If TypeOf value Is Input Then Return "Inputs"
            If TypeOf value Is IOCB Then Return If(DirectCast(value, IOCB).Type = Enums.IOCBType.Input, "IOCBInputs", "IOCBs")
            If TypeOf value Is Floor Then Return "BenchBankZones"
            If TypeOf value Is IntrusionPartition Then Return "PiPartitions"
            If TypeOf value Is IntrusionZone Then Return "PiZones"
            If TypeOf value Is Gateway Then Return "Gateways"
            If TypeOf value Is Router Then Return "Routers"
            Return String.Empty
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace

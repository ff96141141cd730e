' Adds more members under the same interface names as NetScanW but with different GUIDs, so the
' two sets are separate COM interfaces, each bound by its own ids.
Imports Valvivio
Imports System.Runtime.InteropServices

Namespace Global.NetScanWex
    <ComImport(),
     Guid("A3D13F9A-EBD2-43DB-89AE-91CC1FDC2269"),
     InterfaceType(ComInterfaceType.InterfaceIsIDispatch),
     TypeLibType((TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable))>
    Public Interface IIdData

        ''' <summary>
        ''' Takes exactly seven region ids, passed by value in the order the sequence lists them.
        ''' </summary>
        <DispId(39)>
        Function RegionSetDetectionSequence(ByVal RegionId0 As Integer,
                                            ByVal RegionId1 As Integer,
                                            ByVal RegionId2 As Integer,
                                            ByVal RegionId3 As Integer,
                                            ByVal RegionId4 As Integer,
                                            ByVal RegionId5 As Integer,
                                            ByVal RegionId6 As Integer) As Integer
    End Interface


    <ComImport(),
     Guid("A7BAE800-F1D0-4CF2-847D-25B41E108158"),
     InterfaceType(ComInterfaceType.InterfaceIsIDispatch),
     TypeLibType((TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable))>
    Public Interface ISLibEx

        <DispId(1)>
        Function UnInit() As Integer

        ''' <summary>
        ''' ScannerIndex is marked In only, so nothing is written back to the caller.
        ''' </summary>
        <DispId(15)>
        Function SetCurrentScannerIndex(<[In]()> ByVal ScannerIndex As Integer) As Integer


    End Interface
End Namespace

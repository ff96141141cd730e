' Base class around scanner library objects: the constructor creates them, and Calibrate and Clean
' call the library, then raise an exception with a localized message when LastErrorStatus is below
' 1.
Namespace ThirdParty.CSSN

Public MustInherit Class Scanner
    Protected CScanEx As NetScanWex.SLibEx
    Protected CScan As NetScanW.SLibEx
    Protected ImageEx As NetScanW.CImage

    ''' <summary>
    ''' Protected, so only derived classes can construct it, and every library object exists before
    ''' any method runs.
    ''' </summary>
    Protected Sub New()
        CScanEx = New NetScanWex.SLibEx
        CScan = New NetScanW.SLibEx
        ImageEx = New NetScanW.CImage
    End Sub

#Region " Methods "

    Public Sub Calibrate()
        CScan.CalibrateScanner()
        ' A status of 1 or more counts as success, while zero or negative throws, so callers must
        ' handle the exception.
        If CScan.LastErrorStatus < 1 Then
            Throw New Exception(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerCalibrationFailed", Nothing)))
        End If
    End Sub

    Public Sub Clean()
        CScan.Clean()
        If CScan.LastErrorStatus < 1 Then
            Throw New Exception(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerCleanFailed", Nothing)))
        End If
    End Sub

#End Region

End Class

End Namespace

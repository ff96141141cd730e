' Declares two late-bound COM interfaces: one processes an image file and exposes text fields and
' a face image, and the other controls a scanner that writes its image to a file. Both are
' dispatch-only, so each call is routed through IDispatch by the member's DispId, and that number,
' not the declaration order, selects the method in the component. Input strings are marshalled as
' ANSI pointers and output strings as BSTRs.
Imports Valvivio
Imports System.Runtime.InteropServices

Namespace Global.NetScanW
''' <summary>
''' Declared under Global so these interface names stay outside the project's root namespace,
''' letting NetScanWex reuse them in its own namespace.
''' </summary>
<ComImport(),  _
 Guid("8AA8953F-CBED-499B-8001-BD49BAAEE280"),  _
 InterfaceType(ComInterfaceType.InterfaceIsIDispatch),  _
 TypeLibType((TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable))>  _
Public Interface IIdData
    
    <DispId(2)>  _
    Function RefreshData() As Integer
    
    <DispId(3)>  _
    ReadOnly Property Address() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(4)>  _
    ReadOnly Property City() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(5)>  _
    ReadOnly Property State() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(6)>  _
    ReadOnly Property Zip() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(7)>  _
    ReadOnly Property Id() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(10)>  _
    ReadOnly Property DateOfBirth() As <MarshalAs(UnmanagedType.BStr)> String
    
    ''' <summary>
    ''' Takes the file path as a null-terminated ANSI string plus an idState number, and returns an
    ''' integer result.
    ''' </summary>
    <DispId(11)>  _
    Function ProcState(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal FileName As String, ByVal idState As Integer) As Integer
    
    ''' <summary>
    ''' Source and Dest are both ANSI paths, so the face image is written to a file rather than
    ''' passed back through COM.
    ''' </summary>
    <DispId(12)>  _
    Function GetFaceImage(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal Source As String, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal Dest As String, ByVal idState As Integer) As Integer
    
    <DispId(14)>  _
    Function InitLibrary(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal license As String) As Integer
    
    <DispId(15)>  _
    ReadOnly Property license() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(20)>  _
    ReadOnly Property Eyes() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(21)>  _
    ReadOnly Property Hair() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(22)>  _
    ReadOnly Property Height() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(23)>  _
    ReadOnly Property Sex() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(24)>  _
    ReadOnly Property Weight() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(26)>  _
    ReadOnly Property County() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(39)>  _
    ReadOnly Property NameFirst() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(40)>  _
    ReadOnly Property NameMiddle() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(41)>  _
    ReadOnly Property NameLast() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(50)>  _
    ReadOnly Property Address2() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(51)>  _
    ReadOnly Property Address3() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(52)>  _
    ReadOnly Property Address4() As <MarshalAs(UnmanagedType.BStr)> String
    
    <DispId(59)>  _
    ReadOnly Property Address5() As <MarshalAs(UnmanagedType.BStr)> String
    
    ''' <summary>
    ''' Out ByRef lets the component write Angle back; the function's integer result is separate
    ''' from it.
    ''' </summary>
    <DispId(62)>  _
    Function AutoDetectStateEx(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal file As String, <Out()> ByRef Angle As Integer) As Integer
End Interface

<ComImport(),  _
 Guid("8D4747F6-64C0-4BD6-B759-6B3592B7D1E7"),  _
 InterfaceType(ComInterfaceType.InterfaceIsIDispatch),  _
 TypeLibType((TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable))>  _
Public Interface ISLibEx
    
    ''' <summary>
    ''' Properties here carry Short values, matching 16-bit integers in the dispatch interface.
    ''' </summary>
    <DispId(1)>  _
    Property Resolution() As Short
    
    <DispId(2)>  _
    Property ScanWidth() As Short
    
    <DispId(3)>  _
    Property ScanHeight() As Short
    
    <DispId(5)>  _
    Property LastErrorStatus() As Short
    
    <DispId(7)>  _
    ReadOnly Property IsScannerValid() As Short
    
    <DispId(8)>  _
    ReadOnly Property IsNeedCalibration() As Short
    
    <DispId(9)>  _
    Sub CalibrateScanner()
    
    ''' <summary>
    ''' Scanned output goes to the named file, passed as an ANSI path.
    ''' </summary>
    <DispId(11)>  _
    Function ScanToFile(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal FileName As String) As Integer
    
    ''' <summary>
    ''' Takes the license string as ANSI, like the IIdData method of the same name.
    ''' </summary>
    <DispId(13)>  _
    Function InitLibrary(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal license As String) As Integer
    
    <DispId(20)>  _
    Sub Clean()
End Interface
End Namespace

' Pairs a TransactionType value with a display name fetched lazily from resources; the empty
' partial page class adds no members here.
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Valvivio.Extensions
Imports System.ComponentModel
Imports Telerik.Reporting.Processing
Imports Telerik.Reporting
Imports System.Drawing.Printing
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

End Class

Class TransTypes
    Private _enum As TransactionType
    Private _friendlyName As String
    Public ReadOnly Property EnumValue As TransactionType
        Get
            Return _enum
        End Get
    End Property
    Public ReadOnly Property FriendlyName As String
        Get
            ' Resolved on the first read and cached in _friendlyName, so later reads skip the
            ' resource lookup.
            If _friendlyName Is Nothing Then _friendlyName = CStr(GetEnumResource(EnumValue, Nothing))
            Return _friendlyName
        End Get
    End Property
    ''' <summary>
    ''' Only the enum is stored here; no resource lookup happens until FriendlyName is read.
    ''' </summary>
    Public Sub New(value As TransactionType)
        _enum = value
    End Sub
End Class

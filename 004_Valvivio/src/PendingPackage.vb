Imports System.ComponentModel

''' <summary>
''' A package queued for a panel (a row of the ServerPackage table) that has not been downloaded
''' yet.
''' </summary>
Public Class PendingPackage
    Inherits UniqueBase

    Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")

    Private _lastStatus As Object

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _lastStatus = row("Status")
    End Sub

    Public ReadOnly Property Type() As Enums.PackageType
        Get
            Return If(IsDBNull(_row("Type")), CType(0, Enums.PackageType), CType(CInt(_row("Type")), Enums.PackageType))
        End Get
    End Property

    Public ReadOnly Property Status() As Enums.PackageStatus
        Get
            Return If(IsDBNull(_row("Status")), CType(0, Enums.PackageStatus), CType(CInt(_row("Status")), Enums.PackageStatus))
        End Get
    End Property

    ''' <summary>
    ''' When the package was queued, in local time (stored in UTC).
    ''' </summary>
    Public ReadOnly Property DateCreated() As DateTime
        Get
            If IsDBNull(_row("DateCreated")) Then Return Nothing
            Return Utils.ConvertDateFromUTCDate(CDate(_row("DateCreated")))
        End Get
    End Property

    Public ReadOnly Property Priority() As Integer
        Get
            Return If(IsDBNull(_row("Priority")), 0, CInt(_row("Priority")))
        End Get
    End Property

    Public ReadOnly Property PackageError() As String
        Get
            Return If(IsDBNull(_row("PackageError")), String.Empty, _row("PackageError").ToString)
        End Get
    End Property

    ''' <summary>
    ''' Announces Status when a reload changed it since the last check.
    ''' </summary>
    Friend Sub CheckStatusChange()
        If _row.RowState = DataRowState.Deleted OrElse _row.RowState = DataRowState.Detached Then Return
        If Not Object.Equals(_lastStatus, _row("Status")) Then
            _lastStatus = _row("Status")
            OnPropertyChanged(StatusEventArgs)
        End If
    End Sub

End Class

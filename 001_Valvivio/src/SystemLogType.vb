' Holds a system transaction type and lazily looks up its display name from resources, caching the
' result in a field on first read so later reads skip the lookup.
Imports Valvivio.ResourceTools

Friend Class SystemLogType
    Private _enum As Enums.SystemTransactionType
    Private _friendlyName As String

    Public ReadOnly Property EnumValue As Enums.SystemTransactionType
        Get
            Return Me._enum
        End Get
    End Property

    Public ReadOnly Property FriendlyName As String
        Get
            If Me._friendlyName Is Nothing Then
                Me._friendlyName = CStr(Me.EnumValue.GetEnumResource)
                If Me._friendlyName Is Nothing Then
                    ' The fallback looks up the enum name with "1" appended, so a value named
                    ' Audit is looked up as "Audit1". If both lookups give Nothing, the field
                    ' stays Nothing and both lookups run again on the next read.
                    Me._friendlyName = CStr((Me.EnumValue.ToString & 1).GetEnumResource)
                End If
            End If
            Return Me._friendlyName
        End Get
    End Property

    Public Sub New(ByVal value As Enums.SystemTransactionType)
        Me._enum = value
    End Sub
End Class

' Wraps a reverse-network license row held by a Panel that changes only through DAL claim and
' release calls inside a caller's transaction. Each call replaces the held row with the DAL's
' return value. Direct Save and Delete always throw. AcceptChanges and RejectChanges discard the
' row afterward, so Unclaimed returns True until a claim supplies a dated row.
Imports System.Data.Common

Public Class AssignableReverseNetworkLicense
    Inherits AssignableLicense

#Region " public interface "

    Public ReadOnly Property Unclaimed() As Boolean
        Get
            ' The result is True when there is no row or DateAssigned is DBNull.
            If (_row IsNot Nothing) AndAlso (Not IsDBNull(_row("DateAssigned"))) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shadows ReadOnly Property Parent() As Panel
        Get
            Return CType(MyBase.Parent, Panel)
        End Get
    End Property

#Region " Not Creatable "
    Protected Friend Sub New(ByVal row As DataRow, ByVal p As Panel)
        MyBase.New(row, p)
    End Sub
#End Region 'Not Creatable

#End Region

#Region " Base overrides"

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()

        'we do not need this row for AssignableReverseNetworkLicenses.
        Me._row = Nothing
    End Sub

    Public Overrides Sub RejectChanges()
        ' Detached rows are not rolled back, but the reference is cleared regardless.
        If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then _row.RejectChanges()
        Me._row = Nothing
    End Sub

    Protected Friend Overrides Sub Save(ByVal transaction As DbTransaction)
        Throw New InvalidOperationException("You cannot save an AssignableReverseNetworkLicense")
    End Sub

    Protected Friend Overrides Sub Delete()
        Throw New InvalidOperationException("You cannot Delete an AssignableReverseNetworkLicense")
    End Sub

#End Region

#Region " internal "

    Friend Overloads Sub Claim(ByVal transaction As DbTransaction)
        ' The DAL receives the possibly-Nothing current row, and its result replaces it.
        Me._row = DAL.AvailableLicenses.ClaimReverseNetworkLicense(Me.Parent, Me._row, transaction)
    End Sub

    Friend Overloads Sub Release(ByVal transaction As DbTransaction)
        Me._row = DAL.AvailableLicenses.ReleaseReverseNetwork(Me.Parent, Me._row, transaction)
    End Sub

#End Region

End Class

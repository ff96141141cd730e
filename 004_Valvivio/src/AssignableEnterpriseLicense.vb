' Wraps a license row held by a Panel that is obtained and given up only through DAL calls made
' inside a caller-supplied transaction. Claim and Release each replace the held row with whatever
' the DAL returns. Save and Delete always throw. AcceptChanges and RejectChanges drop the row, so
' Unclaimed reads True until a later Claim supplies a row whose DateAssigned is set.
Imports System.Data.Common

''' <summary>
''' Represents an license for a panel that controls the connectivity of a will call station.
''' </summary>
''' <remarks></remarks>
Public Class AssignableEnterpriseLicense
    Inherits AssignableLicense

#Region " public interface "

    Public ReadOnly Property Unclaimed() As Boolean
        Get
            ' A missing row counts as unclaimed, as does a row whose DateAssigned is DBNull; only
            ' a row with a date reports False.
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
        MyBase.Parent = p
    End Sub
#End Region 'Not Creatable

#End Region

#Region " Base overrides"

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()

        'we do not need this row for AssignableEnterpriseLicenses.
        Me._row = Nothing
    End Sub

    Public Overrides Sub RejectChanges()
        ' Only a row still attached to a table is rolled back. The reference is dropped in every
        ' case.
        If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then _row.RejectChanges()
        Me._row = Nothing
    End Sub

    Protected Friend Overrides Sub Save(ByVal transaction As DbTransaction)
        Throw New InvalidOperationException("You cannot save an AssignableEnterpriseLicense")
    End Sub

    Protected Friend Overrides Sub Delete()
        Throw New InvalidOperationException("You cannot Delete an AssignableEnterpriseLicense")
    End Sub

#End Region

#Region " class methods "
    Public Shared Function NewPanelLicenseAvailable() As Boolean
        ' Shared check that needs no instance or held row.
        Return DAL.AvailableLicenses.EnterpriseHardwareLicenseIsAvailable()
    End Function
#End Region

#Region " internal "

    Friend Overloads Sub Claim(ByVal transaction As DbTransaction)
        ' The current row, which may be Nothing, is passed to the DAL, and its return value
        ' becomes the held row that Unclaimed reads.
        Me._row = DAL.AvailableLicenses.ClaimEnterpriseLockoutLicense(Me.Parent, Me._row, transaction)
    End Sub

    Friend Overloads Sub Release(ByVal transaction As DbTransaction)
        Me._row = DAL.AvailableLicenses.ReleaseEnterpriseLockout(Me.Parent, Me._row, transaction)
    End Sub

#End Region

End Class

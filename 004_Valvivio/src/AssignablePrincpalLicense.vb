Imports System.Data.Common

''' <summary>
''' A license held by a ValvivioPrincipal. It is never saved or deleted directly. It is only
''' released through the DAL.
''' </summary>
Public Class AssignablePrincpalLicense
    Inherits AssignableLicense

#Region " public interface "

    Public Shadows ReadOnly Property Parent() As ValvivioPrincipal
        Get
            Return CType(MyBase.Parent, ValvivioPrincipal)
        End Get
    End Property

#Region " Not Creatable "
    Protected Friend Sub New(ByVal row As DataRow, ByVal owner As ValvivioPrincipal)
        MyBase.New(row, owner)
    End Sub
#End Region 'Not Creatable

#End Region

#Region " Base overrides"

    Protected Friend Overrides Sub Save(ByVal transaction As DbTransaction)
        ' Save and Delete throw so this license cannot be persisted through the base path.
        Throw New InvalidOperationException("You cannot Save an AssignablePrincpalLicense")
    End Sub

    Protected Friend Overrides Sub Delete()
        Throw New InvalidOperationException("You cannot Delete an AssignablePrincpalLicense")
    End Sub

#End Region

#Region " internal "
    Friend Sub Release(ByVal transaction As DbTransaction)
        DAL.AvailableLicenses.Release(_row, transaction)
    End Sub

    '''<exclude/>
    Friend Sub Release()
        DAL.AvailableLicenses.Release(_row)
    End Sub
#End Region

End Class

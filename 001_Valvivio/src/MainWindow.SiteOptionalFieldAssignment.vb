' Creates the site optional field assignment page on first read of assignSiteOptionalField and
' reuses it on every later read.
Partial Class MainWindow

#Region "Assign Site Optional Fields"
    Private ReadOnly Property assignSiteOptionalField As SiteOptionalFieldAssignment
        Get
            If _assignSiteOptionalField Is Nothing Then
                _assignSiteOptionalField = New SiteOptionalFieldAssignment
            End If
            Return _assignSiteOptionalField
        End Get
    End Property
#End Region

End Class

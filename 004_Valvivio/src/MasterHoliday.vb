''' <summary>
''' A holiday of the master library, shared by every site: sites take it up through their
''' SiteHoliday links and never edit it themselves. The library is ApplicationSettings.MasterHolidays.
''' </summary>
Public Class MasterHoliday
    Inherits Holiday

#Region "Constructors"

    ''' <summary>
    ''' A new master holiday, recurring once, with no name yet.
    ''' </summary>
    Public Sub New()
        MyBase.New(True)
    End Sub

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' True when a site of the installation uses the holiday, as the database says.
    ''' </summary>
    Public ReadOnly Property IsAssigned() As Boolean
        Get
            If IsNew Then Return False
            Return DAL.JoinSiteHolidays.IsAssigned(ID)
        End Get
    End Property

#End Region

End Class

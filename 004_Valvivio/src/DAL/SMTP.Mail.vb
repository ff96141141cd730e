Imports System.Net.Mail

Namespace DAL

Partial Friend Class SMTP

    ''' <summary>
    ''' Mails body to the addresses through the stored mail server, at once; the background agent
    ''' sends its escalations and reports this way. Failures are logged.
    ''' </summary>
    Public Shared Sub SendEmail(ByVal [to] As String(), ByVal subject As String, ByVal body As String, Optional ByVal attachment As Attachment = Nothing)
        Dim settings As Global.Valvivio.SMTP = GetSMTP()
        If settings Is Nothing Then Return
        settings.Send([to], subject, body, attachment)
    End Sub

End Class

End Namespace

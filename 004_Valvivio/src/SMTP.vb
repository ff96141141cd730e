Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Net
Imports System.Net.Mail
Imports System.Security

''' <summary>
''' The mail server the program sends its e-mails through (event actions, escalations, visits,
''' scheduled reports), kept in the one row of the SMTP table.
''' </summary>
Public Class SMTP
    Inherits UniqueBase

    ''' <summary>
    ''' Shared argument objects, reused by the setters and by RaisePropertyChangedEvents. Only these
    ''' four properties have one, so MailUser, Password, TimeOut, EnableSSL and
    ''' UseNonDefaultCredentials change without a PropertyChanged event.
    ''' </summary>
    Protected Shared ReadOnly HostEventArgs As New PropertyChangedEventArgs("Host")
    Protected Shared ReadOnly FromEventArgs As New PropertyChangedEventArgs("From")
    Protected Shared ReadOnly PortEventArgs As New PropertyChangedEventArgs("Port")
    Protected Shared ReadOnly AuthenticationTypeEventArgs As New PropertyChangedEventArgs("AuthenticationType")

    ''' <summary>
    ''' Wraps a row already loaded into the SMTP table. Every property reads and writes that row
    ''' directly, so edits stay pending in the row until Save.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#Region "Properties"

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredHost")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthHost")>
    Public Property Host() As String
        Get
            ' A DBNull column reads as Nothing, so an unset host and a cleared one look the same
            ' to callers.
            Return If(IsDBNull(_row("Host")), Nothing, _row("Host").ToString)
        End Get
        Set(ByVal value As String)
            ' The old value is read through the getter before the row is overwritten, so the
            ' history gets the value being replaced. Swapping these two lines would record the new
            ' value instead.
            _propertyHistory.Add("Host", Host, Me, False, "", True, Nothing)
            ' CObj gives both branches of If the type Object, which DBNull.Value and a String must
            ' share. Nothing is stored as DBNull, not as an empty string.
            _row("Host") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(HostEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The sender address of the mails.
    ''' </summary>
    Public Property From() As String
        Get
            Return If(IsDBNull(_row("From")), Nothing, _row("From").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("From", From, Me, False, "", True, Nothing)
            _row("From") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(FromEventArgs)
        End Set
    End Property

    Public Property MailUser() As String
        Get
            Return If(IsDBNull(_row("MailUser")), Nothing, _row("MailUser").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("MailUser", MailUser, Me, False, "", True, Nothing)
            _row("MailUser") = If(value Is Nothing, CObj(DBNull.Value), value)
        End Set
    End Property

    Public Property Password() As String
        Get
            Return If(IsDBNull(_row("Password")), Nothing, _row("Password").ToString)
        End Get
        Set(ByVal value As String)
            ' The history records that the password changed, not its value.
            _propertyHistory.Add("Password", String.Empty, Me, False, "", True, Nothing)
            _row("Password") = If(value Is Nothing, CObj(DBNull.Value), value)
        End Set
    End Property

    ''' <summary>
    ''' The time allowed for sending one mail, in milliseconds; Nothing for the default.
    ''' </summary>
    Public Property TimeOut() As Integer?
        Get
            ' A DBNull column means no timeout was set, and Send then leaves the SmtpClient's own
            ' default in place.
            If IsDBNull(_row("TimeOut")) Then Return Nothing
            Return CInt(_row("TimeOut"))
        End Get
        Set(ByVal value As Integer?)
            _propertyHistory.Add("TimeOut", TimeOut, Me, False, "", True, Nothing)
            ' Nothing becomes DBNull; the value is boxed with CObj so both branches are Object.
            _row("TimeOut") = If(value.HasValue, CObj(value.Value), DBNull.Value)
        End Set
    End Property

    Public Property AuthenticationType() As Enums.SMTPAuthenticationType
        Get
            ' An unset column reads as Anonymous, so Send then gives the server no credentials.
            Return If(IsDBNull(_row("AuthenticationType")), Enums.SMTPAuthenticationType.Anonymous, CType(CInt(_row("AuthenticationType")), Enums.SMTPAuthenticationType))
        End Get
        Set(ByVal value As Enums.SMTPAuthenticationType)
            _propertyHistory.Add("AuthenticationType", AuthenticationType, Me, False, "", True, Nothing)
            _row("AuthenticationType") = value
            OnPropertyChanged(AuthenticationTypeEventArgs)
        End Set
    End Property

    <Range(1, 65535, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredPort")>
    Public Property Port() As Integer
        Get
            ' An unset port reads as 0, which lies outside the 1 to 65535 Range declared above.
            Return If(IsDBNull(_row("Port")), 0, CInt(_row("Port")))
        End Get
        Set(ByVal value As Integer)
            _propertyHistory.Add("Port", Port, Me, False, "", True, Nothing)
            _row("Port") = value
            OnPropertyChanged(PortEventArgs)
        End Set
    End Property

    Public Property EnableSSL() As Boolean
        Get
            ' AndAlso stops before CBool when the column is DBNull, so an unset column reads as
            ' False instead of throwing.
            Return Not IsDBNull(_row("EnableSSL")) AndAlso CBool(_row("EnableSSL"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("EnableSSL", EnableSSL, Me, False, "", True, Nothing)
            _row("EnableSSL") = value
        End Set
    End Property

    ''' <summary>
    ''' True: the server is given MailUser and Password; False: the credentials of the account the
    ''' program runs under (unless authentication is Anonymous).
    ''' </summary>
    Public Property UseNonDefaultCredentials() As Boolean
        Get
            ' Unset reads as False, so by default a non-anonymous login uses the account the
            ' process runs under.
            Return Not IsDBNull(_row("UseNonDefaultCredentials")) AndAlso CBool(_row("UseNonDefaultCredentials"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("UseNonDefaultCredentials", UseNonDefaultCredentials, Me, False, "", True, Nothing)
            _row("UseNonDefaultCredentials") = value
        End Set
    End Property

#End Region

#Region "Sending"

    ''' <summary>
    ''' Mails body to the addresses. With async the mail is sent in the background and True is
    ''' returned at once; otherwise the result tells whether the server took it. Failures are
    ''' logged.
    ''' </summary>
    Public Function SendEmail(ByVal [to] As String(), ByVal subject As String, ByVal body As String,
                              Optional ByVal attachment As Attachment = Nothing, Optional ByVal async As Boolean = True) As Boolean
        ' The background task's Boolean is not observed here. On this path the caller always gets
        ' True, and a failure reaches only the error log through Send's Catch.
        If async Then
            Threading.Tasks.Task.Run(Function() Send([to], subject, body, attachment))
            Return True
        End If
        ' Synchronous path: the caller waits for the server and gets Send's own result.
        Return Send([to], subject, body, attachment)
    End Function

    ''' <summary>
    ''' Each call builds its own message and SmtpClient, so concurrent background sends share no
    ''' client. Every exception is caught, logged and turned into False, including a bad address or
    ''' a refused connection.
    ''' </summary>
    Friend Function Send(ByVal [to] As String(), ByVal subject As String, ByVal body As String, ByVal attachment As Attachment) As Boolean
        Try
            Using message As New MailMessage()
                ' With From unset, MailAddress throws on Nothing, so the send fails and is logged
                ' before any recipient is read.
                message.From = New MailAddress(From)
                For Each address As String In [to]
                    ' Blank entries are skipped and the rest are trimmed. For example, three
                    ' entries where one is blank and one has surrounding spaces give two
                    ' recipients. An address the collection cannot parse throws and ends the send
                    ' as False.
                    If Not String.IsNullOrWhiteSpace(address) Then message.To.Add(address.Trim())
                Next
                ' With no usable recipient, the method returns False without contacting the
                ' server; the Using block still disposes the message.
                If message.To.Count = 0 Then Return False

                message.Subject = subject
                message.Body = body
                ' Disposing the MailMessage at the end of the Using block also disposes its
                ' attachments, so the caller's attachment cannot be reused once it has been added
                ' here.
                If attachment IsNot Nothing Then message.Attachments.Add(attachment)

                Using client As New SmtpClient(Host, Port)
                    client.EnableSsl = EnableSSL
                    If TimeOut.HasValue Then client.Timeout = TimeOut.Value
                    ' There are three cases. Anonymous sends no credentials. Otherwise
                    ' UseNonDefaultCredentials chooses the stored MailUser and Password; when it
                    ' is False, the credentials of the running account are used.
                    If AuthenticationType = Enums.SMTPAuthenticationType.Anonymous Then
                        client.UseDefaultCredentials = False
                    ElseIf UseNonDefaultCredentials Then
                        client.Credentials = New NetworkCredential(MailUser, Password)
                    Else
                        client.UseDefaultCredentials = True
                    End If
                    ' Blocks until the server accepts or rejects the message; a rejection throws
                    ' and is caught below.
                    client.Send(message)
                End Using
            End Using
            Return True
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the settings; needs the Edit-SMTP role.
    ''' </summary>
    Public Sub Save()
        ' The role is checked before validation, so a user without Edit-SMTP gets a
        ' SecurityException even for valid settings.
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-SMTP") Then Throw New SecurityException()

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        ' When the database is marked unreachable, the method returns without writing or throwing,
        ' and the row keeps its pending changes.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        ' PreSave runs before the connection is opened, so it has already run if opening then
        ' fails.
        PreSave()
        Using connection As DbConnection = DAL.Common.GetNewConnection()
            ' A failed open also returns silently, before any transaction exists, and
            ' AcceptChanges is not reached.
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' The row goes to DAL.SMTP.Add and is then written by DAL.SMTP.Save inside the
                    ' transaction, both before the commit.
                    DAL.SMTP.Add(_row)
                    DAL.SMTP.Save(_row, transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using

        ' Changes are accepted only after a successful commit, so every earlier exit leaves the
        ' row still marked as changed.
        AcceptChanges()
    End Sub

#End Region

    ''' <summary>
    ''' Raises the four events after the base ones, so bound views reread Host, From, Port and
    ''' AuthenticationType.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(HostEventArgs)
        OnPropertyChanged(FromEventArgs)
        OnPropertyChanged(PortEventArgs)
        OnPropertyChanged(AuthenticationTypeEventArgs)
    End Sub

End Class
